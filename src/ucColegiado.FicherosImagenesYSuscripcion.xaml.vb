' Keeps the photo, signature and full-signature images as byte arrays with change notification,
' and defines the subscription row type. Each setter in the nested class stores its array first
' and then raises PropertyChanged with the property's own name, so bound views read the new value.
' Suscripcion is an EntityObject whose TipoSuscripcion simply returns Descripcion.
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraReports.UserDesigner.DragCursor
Imports System.Data.Entity
Imports VelreRex.ucColegiado
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraRichEdit
Imports DevExpress.Xpf.Spreadsheet
Imports FluentFTP
Imports ComunSolderel
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Docking
Imports Microsoft.Web.WebView2.Core
Imports VelreRex.ucColegiados
Imports System.ComponentModel

Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Private to ucColegiado, so only that control can create or bind instances.
    ''' </summary>
    Private Class _FicherosImagenes
        Implements INotifyPropertyChanged

        Private _FicheroFoto As Byte()
        Public Property FicheroFoto As Byte()
            Get
                Return Me._FicheroFoto
            End Get
            Set(value As Byte())
                ' Storing before raising matters: a handler that reads the property during the
                ' event sees the new array, not the old one.
                Me._FicheroFoto = value
                OnPropertyChanged("FicheroFoto")
            End Set
        End Property

        Private _FicheroFirma As Byte()
        Public Property FicheroFirma As Byte()
            Get
                Return Me._FicheroFirma
            End Get
            Set(value As Byte())
                Me._FicheroFirma = value
                OnPropertyChanged("FicheroFirma")
            End Set
        End Property

        Private _FicheroFirmaCompleta As Byte()
        Public Property FicheroFirmaCompleta As Byte()
            Get
                Return Me._FicheroFirmaCompleta
            End Get
            Set(value As Byte())
                Me._FicheroFirmaCompleta = value
                OnPropertyChanged("FicheroFirmaCompleta")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(propName As String)
            ' RaiseEvent does nothing when no handler is attached, so a property can be set before
            ' any binding exists.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class
End Class

Public Class Suscripcion
    Inherits System.Data.Objects.DataClasses.EntityObject
    Public Property idTipoCategoria As Integer
    Public Property Descripcion As String
    ''' <summary>
    ''' The category as the subscriptions grid shows it.
    ''' </summary>
    Public ReadOnly Property TipoSuscripcion As String
        Get
            ' Descripcion is a plain auto-property that raises no change notification, so a grid
            ' bound to TipoSuscripcion is not told when Descripcion changes.
            Return Descripcion
        End Get
    End Property
    ''' <summary>
    ''' The authorization document, its revocation date and the certificate as the subscriptions
    ''' grid shows them. The category list fills none of them.
    ''' </summary>
    Public Property documentoAutorizacion As String
    ''' <summary>
    ''' Nothing means no revocation date is recorded.
    ''' </summary>
    Public Property fechaRevocacion As Nullable(Of Date)
    Public Property PKICertificado As String
End Class
