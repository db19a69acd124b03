Imports System.Windows.Controls
Imports bdCOASVD
Imports bdPlaneamiento
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Navigation
Imports tsl5.Extensiones.StringExtensions
Imports tsl5.tsl5.Security
Imports tsWPF
Imports tsWPF.Comun

Partial Public Class ucUsuarioUA
    Inherits tsWPF.tsUserControl
    ''' <summary>
    ''' Edits one usuariospap record inside the shared base user control. It either loads the record
    ''' for the identifier given to the constructor or starts a blank one, and it checks the email
    ''' and password before saving. ObtieneBD opens both entity contexts, and these fields stay
    ''' Nothing until it runs, so EstableceDCPrincipal and ObtienePermisos rely on it having been
    ''' called first. The save handler replaces the stored hash only after every check passes.
    ''' </summary>
    Dim bdC As COASVDEntities
    Dim bd As PLANEAMIENTOEntities
    ''' <summary>
    ''' When this has no value, EstableceDCPrincipal creates a new record instead of querying the
    ''' database.
    ''' </summary>
    Dim _idUsuario As Integer?
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            If Estado = 1 Then
                Return "Usuario UA.Nuevo"
            Else
                ' Reads the loaded record's key, so DataContext must already hold a usuariospap at
                ' this point.
                Return "Usuario UA." & DirectCast(DataContext, usuariospap).idUsuario.ToString()
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Usuario"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "usuariospap"
        End Get
    End Property
    Public Sub New(Optional idUsuario As Integer? = Nothing)
        MyBase.New()

        Me._idUsuario = idUsuario

        ' El Diseñador requiere esta llamada al método.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Usuario Urbanismo Abierto"
    End Sub

    Public Overrides Sub Cargado()
        ' Registers which control type serves as the search view for this editor.
        Tipo_ucControlBusqueda = GetType(ucUsuariosUA)

    End Sub

    Private Sub ucUsuario_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        Dim u As usuariospap = DataContext
        ' TryCast yields Nothing for non-string values, and VB string comparison treats Nothing as
        ' equal to "", so the checks below handle it as blank.
        Dim contraseña As String = TryCast(pbeContraseña.EditValue, String)
        Dim hsError As New Hashtable
        If u.Email.NothingAVacio <> "" And Not u.Email.EsEmailValido() Then
            hsError.Add("ALMACENAR-EMAIL_INVÁLIDO", "El email es inválido")
        End If
        If Estado = Comun.EstadosAplicacion.Nuevo Then
            If contraseña = "" Then
                hsError.Add("ALMACENAR-CONTRASEÑA_OBLIGATORIA", "La contraseña es obligatoria")
            End If
        End If

        Dim repeticion As String = TryCast(pbeRepeticion.EditValue, String)
        ' Returning here reports email and required-password errors on their own, before the two
        ' password boxes are compared.
        If hsError.Count > 0 Then
            MensajesError = hsError
            Cancelar = True
            Exit Sub
        End If
        ' For example, editing an existing user with both boxes blank skips this block and keeps
        ' the stored hash, while "abc" against a blank repetition is rejected.
        If contraseña <> "" Or repeticion <> "" Then
            If contraseña <> repeticion Then
                If Not hsError.ContainsKey("ALMACENAR-CONTRASEÑA_OBLIGATORIA") Then
                    hsError.Add("ALMACENAR-CONTRASEÑA_OBLIGATORIA", "La contraseña no coincide con la repetición")
                End If
            End If

            If hsError.Count > 0 Then
                MensajesError = hsError
                Cancelar = True
                Exit Sub
            End If
            ' Reached only when both entries match and are not both blank.
            u.SHA1Passwd = u.ObtieneSHA1Passwd(contraseña)

        End If

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim nuevo As usuariospap
        ' Hides the inherited Estado, so the returned value shows only whether a row was loaded.
        Dim Estado As Comun.EstadosAplicacion = Comun.EstadosAplicacion.Nuevo

        If FuerzaNuevo OrElse Not _idUsuario.HasValue Then
            nuevo = New usuariospap
        Else
            ' First throws if no row has that identifier.
            nuevo = (From p In bd.usuariospap
                     Where p.idUsuario = Me._idUsuario.Value
                     Select p).First
            Estado = Comun.EstadosAplicacion.Edicion

        End If
        DataContext = nuevo
        Return Estado

    End Function

    Public Overrides Function ObtieneBD() As Object
        bdC = Utilidades.NuevoContextoCOASVD
        bd = PLANEAMIENTOEntities.NuevaConexion

        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Queries permissions through bdC, which stays Nothing until ObtieneBD has run.
        Return bdCOASVD.permisos.ObtienePermisos(bdC, "AP.PLANEAMIENTO", Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucUsuarioUA.xaml.vb")
    End Function


End Class
