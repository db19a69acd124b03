Imports System.Data.SqlClient
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports tsWPF
Imports Utilidades
Imports BBDD
Imports TSUserControlsWPF
Imports ComunSolderel
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports InformesSOLDEREL

Partial Public Class ucColegiado
   Inherits tsUserControl

#Region "ucColegiado"


#End Region

#Region "Suscripciones"

#End Region

#Region "Datos Profesionales Judicial"

#End Region

#Region "Datos Profesionales Tasador"

#End Region

#Region "Datos Profesionales Terceros"

#End Region

#Region "Logs"

#End Region

End Class
