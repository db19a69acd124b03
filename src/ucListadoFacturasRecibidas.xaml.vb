' A user control that lists received invoices, filtered by a date range and an invoice type, and
' prints them through a stored report template. The host container calls the overrides. ObtieneBD
' creates the entity context kept in bd, which EstableceDCPrincipal, ObtienePermisos and the print
' handler all read, so it has to run before them. Cargado hides the save button and status item
' and presets the dates. The print handler queries the invoices, builds a header text and passes
' both to Comun.ImprimirPlantilla.
Imports System.Windows.Controls
Imports System.Data.Entity

Public Class ucListadoFacturasRecibidas

    ''' <summary>
    ''' Shared entity context. It is only assigned in ObtieneBD and stays Nothing until that runs.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    Public Sub New()
        MyBase.New

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub Cargado()
        'Condicionar los botones del panel
        DirectCast(ContenedorAplicacion, IPadreDetalleConBotones).btGuardar.IsVisible = False
        DirectCast(ContenedorAplicacion, IPadreDetalleConBotones).siEstado.IsVisible = False
        ' Defaults the range to the current year so far. For example, on 15 March it runs from 1
        ' January to 15 March of the same year.
        Dim Hoy As DateTime = DateTime.Today
        teFechaFin.EditValue = Hoy
        teFechaInicio.EditValue = New DateTime(Hoy.Year, 1, 1)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False,
                                                   Optional FuerzaNuevo As Boolean = False,
                                                   Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' Invoice types are the enumerations of group "TIPFR", with idEnumeracion as the combo
        ' value.
        Dim ListaTipos = (From tipo As bdCOASVD.Enumeraciones In bd.Enumeraciones
                                             Where tipo.GruposEnumeraciones.Grupo = "TIPFR"
                                             Select New tsl5.DescripcionValor With {.Valor = tipo.idEnumeracion,
                            .Descripcion = tipo.Descripcion}).ToList
        ' Appended after the real types. The print handler reads Valor 0 as "no type filter".
        ListaTipos.Add(New tsl5.DescripcionValor With {.Valor = 0, .Descripcion = " ** TODOS **"})
        cbTipo.ItemsSource = ListaTipos

        Return tsWPF.Comun.EstadosAplicacion.Nuevo

    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        'Este control no tiene secundarios
    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Listado Facturas Recibidas"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ListadoFacturasRecibidas"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "facturasrecibidas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Listado Facturas Recibidas"
        End Get
    End Property
    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Takes the user's permissions for "AP.CONTABILIDAD", then turns off creating, modifying
        ' and deleting so that this screen only lists.
        Dim Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)

        Permisos.Nuevos = False
        Permisos.Modificar = False
        Permisos.Eliminar = False

        Return Permisos

    End Function
    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado

        AbrirApEnPestaña(New ucFacturaRecibida(Nothing), OtrosParametros)

    End Sub
    Private Sub BtImprimir_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' An empty combo or date editor gives a nullable with no value, which the check below
        ' rejects.
        Dim tipoFactura As Integer? = DirectCast(cbTipo.EditValue, Integer?)
        Dim Inicio As DateTime? = DirectCast(teFechaInicio.EditValue, DateTime?)
        Dim Fin As DateTime? = DirectCast(teFechaFin.EditValue, DateTime?)

        ' Or evaluates all three tests, which does no harm because HasValue never throws.
        If Not tipoFactura.HasValue Or Not Inicio.HasValue Or Not Fin.HasValue Then
            DevExpress.Xpf.Core.DXMessageBox.Show("Las fechas de inicio, fin y tipo de factura son obligatorios.", "Atención")
            Exit Sub
        End If

        Dim ListaFacturas As List(Of bdCOASVD.FacturasRecibidas)

        ' Both date bounds are inclusive. Include loads supplier and type with each invoice so the
        ' template can read them. Rows are ordered by supplier CIF, then by registration date.
        If tipoFactura.Value = 0 Then
            ListaFacturas = (From Factura As bdCOASVD.FacturasRecibidas In bd.FacturasRecibidas.
                                             Include(Function(x) x.proveedores).
                                                 Include(Function(x) x.Enumeraciones).
                                                 Where(Function(x) (x.FechaFactura >= Inicio.Value) And (x.FechaFactura <= Fin.Value)).
                                                 OrderBy(Function(x) x.proveedores.CIF).ThenBy(Function(x) x.FechaRegistro)).ToList
        Else
            ListaFacturas = (From Factura As bdCOASVD.FacturasRecibidas In bd.FacturasRecibidas.
                                                     Include(Function(x) x.proveedores).
                                                     Include(Function(x) x.Enumeraciones).
                                                 Where(Function(x) (x.FechaFactura >= Inicio.Value) And (x.FechaFactura <= Fin.Value) _
                                                 And x.idTipo = tipoFactura.Value).
                                                 OrderBy(Function(x) x.proveedores.CIF).ThenBy(Function(x) x.FechaRegistro)).ToList
        End If

        ' Stops before the template lookup and printing when nothing matches.
        If ListaFacturas.Count = 0 Then
            DevExpress.Xpf.Core.DXMessageBox.Show("No existen facturas de este tipo en el periodo seleccionado")
            Exit Sub
        End If

        ' First throws an exception if no template has code "LOFR".
        Dim idPlantilla As Integer = bd.plantillas.First(Function(x) x.Codigo = "LOFR").idPlantilla

        Dim tabla As New Hashtable
        Dim cadTipoFac As String

        If tipoFactura.Value = 0 Then
            cadTipoFac = "Registros de facturas recibidas"
        Else
            ' DisplayText is the description shown for the selected type.
            cadTipoFac = "Registros de" & " " & cbTipo.DisplayText
        End If

        ' The "dd/MMMM/yyyy" format writes the full month name in the current culture.
        tabla.Add("Cabecera", cadTipoFac & " " & "desde" & " " & Inicio.Value.ToString("dd/MMMM/yyyy") &
                                        " " & "al" & " " & Fin.Value.ToString("dd/MMMM/yyyy"))

        ' The Hashtable carries the "Cabecera" header text alongside the invoice list.
        Comun.ImprimirPlantilla(bd, idPlantilla, ListaFacturas, False, 1, tabla)

    End Sub

End Class
