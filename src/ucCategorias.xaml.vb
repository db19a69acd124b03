' Shows the enumeration entries of the group whose Grupo is CATPUB in an editable grid and numbers
' new entries before saving. ObtieneBD creates the context kept in bd, which EstableceDCPrincipal
' and ObtienePermisos read, so it has to run before them. EstableceDCPrincipal keeps the group in
' ra and binds its Enumeraciones to gcEnumeraciones. AntesGuardar then fills missing codes in that
' same collection.
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class ucCategorias

    Private bd As bdCOASVD.COASVDEntities
    Private ra As bdCOASVD.GruposEnumeraciones

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "ucCategorias"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Categorias"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "gruposenumeraciones"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)


    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Categorías"
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Private Sub ucGrupoEnumeraciones_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' First throws when no group has Grupo CATPUB, so the view cannot load without that row.
        ra = (From X As bdCOASVD.GruposEnumeraciones In bd.GruposEnumeraciones Where X.Grupo = "CATPUB").First
        Me.DataContext = ra

        gcEnumeraciones.ItemsSource = ra.Enumeraciones

        Return tsWPF.Comun.EstadosAplicacion.Edicion

    End Function

    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As Permisos

        Dim permisosAp As tsWPF.Permisos

        permisosAp = bdCOASVD.permisos.ObtienePermisos(bd, "AP.GESTIONWEB", bdCOASVD.Utilidades.idUsuario)

        ' Adding and deleting are switched off whatever the AP.GESTIONWEB permissions say; only
        ' the remaining flags come from the stored permissions.
        permisosAp.Nuevos = False
        permisosAp.Eliminar = False

        ObtienePermisos = permisosAp

    End Function

    Private Sub tvEnumeraciones_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvEnumeraciones.CellValueChanged

    End Sub

    ''' <summary>
    ''' Never sets Cancelar or MensajesError, so it never blocks the save; it only gives a code to
    ''' each entry whose Codigo is Nothing or empty.
    ''' </summary>
    Private Sub ucCategorias_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar

        ' Obtener los objetos sin código
        Dim objetosSinCodigo = ra.Enumeraciones.Where(Function(x) IsNothing(x.Codigo) OrElse x.Codigo = "")

        ' Encontrar el mayor código existente
        Dim codigoExistente = ra.Enumeraciones.Where(Function(x) Not IsNothing(x.Codigo) AndAlso x.Codigo.StartsWith("CATPUB.") AndAlso Integer.TryParse(x.Codigo.Split("."c)(1), Nothing)).OrderByDescending(Function(x) CInt(x.Codigo.Split("."c)(1))).FirstOrDefault()

        Dim nuevoCodigo As Integer = 0

        If Not IsNothing(codigoExistente) Then
            ' The number is the text after the first dot; only codes where it is numeric were
            ' taken, so CInt does not throw here.
            nuevoCodigo = CInt(codigoExistente.Codigo.Split("."c)(1))
        End If

        ' Asignar nuevos códigos a objetos sin código contiguos
        For Each obj In objetosSinCodigo
            nuevoCodigo += 1
            ' Numbers continue from the highest numeric suffix without gaps: with CATPUB.012 as
            ' the highest and two uncoded entries, they get CATPUB.013 and CATPUB.014, and with no
            ' numeric code the first one is CATPUB.001. PadLeft only pads, so 1000 becomes
            ' CATPUB.1000.
            obj.Codigo = "CATPUB." & nuevoCodigo.ToString().PadLeft(3, "0"c)

        Next

    End Sub

End Class
