' Hosts a WPF user control for editing one clavescaja record from the COASVD entity context, with
' the tsUserControl base class calling the overrides. ObtieneBD creates the context and stores it
' in bd. EstableceDCPrincipal then either creates a blank record or loads the one whose id is in
' _idClave. It also fills the authorised-boxes grid and returns the resulting state.
' EstableceTitulo and idRegistroAplicacionActual build the caption and identifier strings from
' that state and the record's idClave.
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data.Filtering

''' <summary>
''' Interaction logic for ucClaveCaja.xaml
''' </summary>
Partial Public Class ucClaveCaja
    Inherits tsWPF.tsUserControl

#Region "Variables a NIVEL de Inicio"
    ''' <summary>
    ''' Assigned only in ObtieneBD. EstableceDCPrincipal and ObtienePermisos read it, so ObtieneBD
    ''' must run before either of them.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    Dim lClaves As List(Of clavescaja)

#End Region
    Public Overrides Sub Cargado()
        Me.Tipo_ucControlBusqueda = GetType(ucClavesCaja)
    End Sub
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    ''' <summary>
    ''' FuerzaNuevo wins over a set id. With _idClave = 7 and FuerzaNuevo True, a blank clavescaja
    ''' is still created and the method returns Nuevo.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim e As Comun.EstadosAplicacion
        Dim dc As bdCOASVD.clavescaja
        If FuerzaNuevo OrElse Not _idClave.HasValue Then
            dc = New clavescaja
            e = Comun.EstadosAplicacion.Nuevo
            ' A new key has no authorised boxes yet, so the grid is emptied.
            Me.gcCajasAutorizadas.DataContext = Nothing
        Else
            ' First throws if no row has this id; it does not return Nothing.
            dc = (From x In bd.clavescaja Where x.idClave = _idClave).First
            e = Comun.EstadosAplicacion.Modificando

            ' Binds the cajas that have at least one cajasautorizadas row with this idClave. The
            ' query is deferred, so it runs when the grid enumerates it, not here.
            Me.gcCajasAutorizadas.DataContext = (From x In bd.cajas Where x.cajasautorizadas.Any(Function(y) (y.idClave = _idClave)))

        End If
        Me.DataContext = dc


        Return e
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "clavescaja"
        End Get
    End Property

    ''' <summary>
    ''' Returns "Claves Caja.Nuevo" while new, otherwise the id appended, so id 15 gives "Claves
    ''' Caja.15". This is the same format EstableceTitulo writes to docpanel.Tag.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Claves Caja.Nuevo"
            Else
                Return "Claves Caja." & CType(Me.DataContext, clavescaja).idClave.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Claves Caja"
        End Get
    End Property

    ''' <summary>
    ''' Nothing means no record to load, which makes EstableceDCPrincipal start a new one.
    ''' </summary>
    Friend _idClave As Nullable(Of Integer)

    Public Sub New(Optional idFactura As Nullable(Of Integer) = Nothing)

        ' Llamada necesaria para diseñador.
        InitializeComponent()
        ' The argument, named idFactura, is stored as the key id.
        _idClave = idFactura
        ' Incluya cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' In Modificando the caption and tag carry the record's idClave; in every other state they
    ''' show the new-record texts.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Me.Estado = Comun.EstadosAplicacion.Modificando Then
            Dim dc = CType(Me.DataContext, clavescaja)
            docpanel.Caption = "Claves Caja " & dc.idClave
            docpanel.Tag = "Claves Caja." & dc.idClave
        Else
            docpanel.Caption = "Claves Caja Nueva"
            docpanel.Tag = "Claves Caja.Nuevo"
        End If
    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from the "AP.ADMINISTRATIVOS" entry for the current user. Eliminar is
        ' then forced off, so deleting stays disabled whatever is stored.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucClaveCaja.xaml.vb")
        p.Eliminar = False
        Return p
    End Function

    Private Sub ap_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        ' Late-bound through sender.parent; ps is Nothing when the editor's parent has no
        ' PropiedadesTS.
        Dim ps As PropiedadesTS = sender.parent.propiedadests
        Try
            If Not ps Is Nothing Then
                ' Clears any earlier error for this field, keyed "validando-" plus the field name.
                ErroresValidacion.EliminaError("validando-" & ps.NombreCampo)
                Dim dc = CType(Me.DataContext, clavescaja)
            End If
        Catch ex As Exception
            ' If clearing fails, a Critical error is reported under the same key, or "validando-"
            ' alone when ps is missing, and the value is marked invalid.
            Dim cad As String = "validando-"
            If Not ps Is Nothing Then cad = cad & ps.NombreCampo
            ev = New tsWPF.ErrorValidacion(cad, sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
        End Try
    End Sub


    Private Sub ap_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
    End Sub

    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
    End Sub

    Private Sub ap_EstadoCambiado(EstadoAnterior As Comun.EstadosAplicacion, EstadoNuevo As Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case Comun.EstadosAplicacion.Modificando
                Dim dc = CType(Me.DataContext, clavescaja)
        End Select
    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
    End Sub

    Private Sub ap_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
    End Sub
End Class
