' Edits one mail account row for the host held in apCL, which drives this control through the
' IApCabLin members. ObtieneContexto creates the entity context stored in bd, and permissions, row
' loading and the duplicate check all read that field, so it has to run before them.
' ObtieneDataContext supplies either a new row with id 0 or the stored row for the given key. The
' AntesGuardar handler can then veto a save whose address another row already uses.
Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports tsWPF
Imports tsl5.cDirectivas
Imports tsl5.Textos
Imports tsl5.Archivos
Imports tsl5.Diccionario
Imports tsl5.Extensiones
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD.AccesosWebSolderel
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

Public Class ucCuentaCorreo
    Implements IApCabLin

    Dim bd As COASVDEntities
    Private WithEvents apCL As ApCabLin

    Private _CuentaCorreo As String
    Public Sub New(ByVal CuentaCorreo As String)
        InitializeComponent()
        Me._CuentaCorreo = CuentaCorreo
    End Sub

    Public ReadOnly Property Titulo As String Implements tsWPF.IApCabLin.Titulo
        Get
            Return "Cuenta De Correo"
        End Get
    End Property

    Public ReadOnly Property CampoIndice As String Implements tsWPF.IApCabLin.CampoIndice
        Get
            Return "idCuenta"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements tsWPF.IApCabLin.NombreTablaBase
        Get
            Return "cuentascorreo"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements tsWPF.IApCabLin.EstableceApCabLin
        ' Assigning the WithEvents field attaches the AntesGuardar and Cargado handlers to this
        ' host, and detaches them from any earlier one.
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements tsWPF.IApCabLin.ObtieneContexto
        bd = NuevoContextoCOASVD()
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApCabLin.ObtienePermisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", idUsuario)
    End Function

    Public Function ObtieneTituloPestaña() As String Implements tsWPF.IApCabLin.ObtieneTituloPestaña
        ' The tab title is the address of the bound row, so the host's DataContext must already
        ' hold a cuentascorreo.
        Dim dgr As cuentascorreo = apCL.DataContext
        Return dgr.CuentaCorreo
    End Function

    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar

        Dim dgr As cuentascorreo = apCL.DataContext
        ' A blank or missing address skips the uniqueness check entirely.
        If dgr.CuentaCorreo.NothingAVacio <> "" Then
            ' The row's own id is excluded, because an existing account being edited would always
            ' match its own address.
            Dim idPropio As Integer = dgr.idCuenta
            ' Any runs as a query against saved rows. Editing id 5 with its own address matches
            ' only row 5, which is excluded, so the save goes on. A new row (id 0) reusing row 5's
            ' address matches, so the save is cancelled.
            If bd.cuentascorreo.Any(Function(x) x.CuentaCorreo = dgr.CuentaCorreo AndAlso x.idCuenta <> idPropio) Then
                Cancelar = True
                ' A fresh table replaces whatever messages the caller passed in, leaving only this
                ' one under key "1".
                MensajesError = New Collections.Hashtable
                MensajesError.Add("1", "Ya existe esa cuenta de correo")
            End If
        End If

    End Sub

    Private Sub apCL_Cargado() Handles apCL.Cargado


    End Sub

    Public Sub EstableceOrigenDatosAuxiliares(Optional ByVal BackGround As Boolean = False) Implements tsWPF.IApCabLin.EstableceOrigenDatosAuxiliares

    End Sub

    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements tsWPF.IApCabLin.ObtieneDataContext

        Dim dgr As cuentascorreo = Nothing
        Try
            ' A missing key means a new account, so the row is built in memory with id 0 rather
            ' than read from bd.
            If ValorCampoIndice Is Nothing Then
                dgr = New cuentascorreo
                dgr.idCuenta = 0

            Else
                Dim idCta As Integer = CInt(ValorCampoIndice)
                ' First throws when no row has that id, and the catch then returns Nothing.
                dgr = (From r In bd.cuentascorreo Where r.idCuenta = idCta).First

            End If
            Return dgr
        Catch ex As Exception
            ' The message box shows the stack trace. The method still returns dgr, which is
            ' Nothing if the lookup failed.
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Error en EstableceDataContext")
            Return dgr
        End Try

    End Function

End Class
