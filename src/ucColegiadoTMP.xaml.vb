' Edits one Colegiados record in a WPF control and fills grids with that member's incoming and
' outgoing registry entries, case files, issued invoices and documents. The tsUserControl base
' calls the overrides. ObtieneBD creates the context kept in bd, and the other overrides query it.
' EstableceDCPrincipal loads or creates the record and returns the resulting state, which then
' drives the title and the registry key. When the base raises Enlazar for a cell in the
' incoming-entries view, that entry opens in a new tab.
Imports tsWPF
Imports tsWPF.Comun
Imports System.Data.Entity
Imports bdCOASVD
Public Class ucColegiadoTMP
    Inherits tsWPF.tsUserControl
    Private bd As COASVDEntities
    ''' <summary>
    ''' Nothing means a new record is being created; the constructor sets it and
    ''' EstableceDCPrincipal reads it.
    ''' </summary>
    Friend _idColegiado As Nullable(Of Integer)
    Public Sub New(Optional idColegiado As Nullable(Of Integer) = Nothing)

        ' Llamada necesaria al diseñador.
        Me.InitializeComponent()
        _idColegiado = idColegiado
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' The key depends on Estado, so a loaded record with idColegiado 42 yields
            ' "Colegiado.42".
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Return "Colegiado.Nuevo"
            Else
                Return "Colegiado." & CType(DataContext, Colegiados).idColegiado.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Colegiado"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Colegiados"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        ' Address-type options are the Enumeraciones rows whose group code is "TD".
        cbTipoDomicilio.ItemsSource = (From t As Enumeraciones In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD")
        cbPoblacion.ItemsSource = bd.ObtieneMunicipios
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Me.Estado = EstadosAplicacion.Modificar Then
            Dim Colegiado As Colegiados = CType(DataContext, Colegiados)
            Me.docpanel.Caption = "Colegiado Nº " & Colegiado.NumeroColegiado.ToString
            Me.docpanel.Tag = "Colegiado Nº" & Colegiado.NumeroColegiado.ToString
        Else
            Me.docpanel.Caption = "Colegiado Nuevo"
            Me.docpanel.Tag = "Colegiado.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        Dim Estado As EstadosAplicacion
        Dim Colegiado As Colegiados
        ' FuerzaNuevo forces a blank record even when an id was given.
        If FuerzaNuevo OrElse _idColegiado Is Nothing Then
            Colegiado = New Colegiados
            Estado = EstadosAplicacion.Nuevo
        Else
            ' First throws if no row has that id, so the id must exist in the database.
            Colegiado = (From x As Colegiados In bd.Colegiados Where x.idColegiado = _idColegiado).First
            Estado = EstadosAplicacion.Modificar
        End If

        ' These queries are deferred and run only at the ToList calls below, so the confidential
        ' filter added later is part of the SQL that is sent.
        Dim Entradas = From x As RegistroEntrada In bd.RegistroEntrada Where x.idColegiado = CType(Colegiado.idColegiado, Integer?) Order By x.FechaEntrada
        Dim Salidas = From x As RegistroSalida In bd.RegistroSalida Where x.idColegiado = CType(Colegiado.idColegiado, Integer?) Order By x.FechaCreacion
        Dim expedientescolegiados = From x As expedientescolegiados In bd.expedientescolegiados Where x.idColegiado = CType(Colegiado.idColegiado, Integer?) Order By x.Fecha
        ' Invoices are matched by the member's NIF, not by idColegiado.
        Dim facturasemitidas = From x As facturasemitidas In bd.facturasemitidas Where x.NIF = Colegiado.NIF Order By x.FechaFactura
        Dim Documentos = (From x As ArqInter In bd.ArqInter Where x.idColegiado = Colegiado.idColegiado Select Doc = x.Documentos).OrderBy(Function(x) x.FechaCreacion)
        DataContext = Colegiado
        ' Without the confidential permission, only incoming and outgoing entries are filtered;
        ' case files, invoices and documents are shown in full.
        If PermisoConfidenciales = False Then
            Entradas = Entradas.Where(Function(x) x.Confidencial = False)
            Salidas = Salidas.Where(Function(x) x.Confidencial = False)
        End If

        gcRegistrosEntrada.ItemsSource = Entradas.ToList
        gcRegistrosSalida.ItemsSource = Salidas.ToList
        gcExpedientes.ItemsSource = expedientescolegiados.ToList
        gcFacturas.ItemsSource = facturasemitidas.ToList
        gcDocumentos.ItemsSource = Documentos.ToList
        Return Estado
    End Function
    Public Overrides Function ObtieneBD() As Object
        ' Uses the first configured database and stores the context in bd, which the other
        ' overrides need.
        bd = bdCOASVD.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are checked against the "AP.ADMINISTRADORES" group for the current user.
        Dim ret = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", dsc.idUsuario)
        Return ret
    End Function


    Private Sub ucColegiado_EstadoCambiado(ByVal EstadoAnterior As tsWPF.Comun.EstadosAplicacion, ByVal EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles MyBase.EstadoCambiado
        Select Case EstadoNuevo
            Case tsWPF.Comun.EstadosAplicacion.Modificar
                Dim Colegiado As Colegiados = CType(DataContext, Colegiados)

        End Select
    End Sub

    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles MyBase.Enlazar
        Dim Colegiado As Colegiados = CType(DataContext, Colegiados)

        ' The view name is lowercased so the match does not depend on its letter case.
        Select Case CType(Celda.View, DevExpress.Xpf.Grid.TableView).Name.ToLower
            Case "tvregistrosentrada"
                ' Takes the grid's current row rather than the row from Celda, so a row must be
                ' selected.
                Dim Entrada = CType(gcRegistrosEntrada.CurrentItem, RegistroEntrada)
                Dim id As Integer = Entrada.idRegistroEntrada
                Dim x As New ucRegistroEnt(id, Nothing)
                AbrirApEnPestaña(x, OtrosParametros)
        End Select
    End Sub

End Class
