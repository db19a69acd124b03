' Edits one GruposEnumeraciones record and its Enumeraciones child rows inside the tsUserControl
' framework. The constructor records which group to open. ObtieneBD must run before
' EstableceDCPrincipal, which either builds a new group or loads the stored one, puts it in
' DataContext and binds the child grid. After a save the group's id is kept, so later reloads
' fetch the saved record. Codes typed in the child grid get the group name as a prefix.
Imports bdCOASVD
Imports tsWPF
Imports bdCOASVD.Utilidades
Imports DevExpress.Xpf.Grid
Public Class ucGrupoEnumeraciones


    Inherits tsUserControl

    Private bd As bdCOASVD.COASVDEntities
    Private _idGrupo As Integer?
    Private ra As bdCOASVD.GruposEnumeraciones


    ''' <summary>
    ''' Passing Nothing for idGrupo makes the editor start on a new record.
    ''' </summary>
    Public Sub New(Optional ByVal idGrupo As Integer? = Nothing)


        ' Llamada necesaria para el diseñador.
        _idGrupo = idGrupo
        InitializeComponent()


        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().


    End Sub


    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String

        Get
            ' A new record has no id yet, so a fixed key is returned instead of reading the id
            ' from DataContext.
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then

                Return "Grupo Enumeración .Nuevo"

            Else

                Return "Grupo Enumeración." & CType(DataContext, bdCOASVD.GruposEnumeraciones).idGrupoEnumeracion.ToString

            End If


        End Get

    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Grupo Enumeraciones"

        End Get
    End Property


    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "GruposEnumeraciones"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)


    End Sub


    Public Overrides Sub EstableceTitulo()

        docpanel.Caption = "Grupo Enumeraciones"
    End Sub


    Public Overrides Sub Cargado()
    End Sub


    Private Sub ucGrupoEnumeraciones_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar

        ' Keeping the saved id makes the next EstableceDCPrincipal call load this record instead
        ' of creating a new one.
        _idGrupo = CType(DataContext, bdCOASVD.GruposEnumeraciones).idGrupoEnumeracion
    End Sub


    Private Sub ucGrupoEnumeraciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar


    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        Dim estado As tsWPF.Comun.EstadosAplicacion


        ' FuerzaNuevo forces a new record even when an id is stored.
        If FuerzaNuevo OrElse _idGrupo Is Nothing Then
            ra = New bdCOASVD.GruposEnumeraciones
            estado = tsWPF.Comun.EstadosAplicacion.Nuevo

            ra.Oculto = False

        Else
            ' First throws if no group has that id.
            ra = (From X As bdCOASVD.GruposEnumeraciones In bd.GruposEnumeraciones Where X.idGrupoEnumeracion = _idGrupo).First
            estado = tsWPF.Comun.EstadosAplicacion.Modificar

        End If


        DataContext = ra

        gcEnumeraciones.ItemsSource = ra.Enumeraciones

        Return estado
    End Function


    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD()
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ENUMERACIONES", Utilidades.dsc.idUsuario)
        Return p
    End Function


    Private Sub tvEnumeraciones_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvEnumeraciones.CellValueChanged

        Select Case e.Column.FieldName.ToLower

            Case "codigo"
                ' For example, with Grupo "EST", typing "01" stores "EST.01", while typing
                ' "EST.01" leaves the value unchanged. Empty codes are left as typed, and so are
                ' all codes when the group has no name.
                If Not e.Value Is Nothing AndAlso e.Value.ToString.Length > 0 AndAlso Not String.IsNullOrEmpty(ra.Grupo) Then
                    If Not e.Value.ToString.StartsWith(ra.Grupo & ".") Then
                        CType(e.Row, bdCOASVD.Enumeraciones).Codigo = ra.Grupo & "." & e.Value

                    End If
                End If


        End Select

    End Sub
End Class
