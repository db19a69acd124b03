' Working replacement of tsWPF's screen frame, written from its callers in VelreRex: the toolbar
' (new, save, delete, cancel, refresh, search, print a template, run an action, select, layout,
' close and the state) above the screen. Screens reach it as ContenedorAplicacion / ContenedorCL /
' ContenedorL and show, hide or fill its items. Built in code.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors.Settings

Namespace tsWPF

    ''' <summary>What the frame, the grids and the layout items ask of the screen they belong to.</summary>
    Friend Interface IAplicacionTS
        Sub BotonPulsado(Boton As ContenedorAp.Botones, sender As Object, e As ItemClickEventArgs)
        Sub LanzaEnlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean)
        Sub ValidaControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs)
        ''' <summary>Layout function and the screen's EF context (layouts, grid row deletion).</summary>
        ReadOnly Property Diseño As ApCabLin.Diseño
        ReadOnly Property ContextoEF As System.Data.Objects.ObjectContext
        Sub NotificaError(ex As Exception, Mostrar As Boolean)
    End Interface

    ''' <summary>Frame of a screen whose save button and status item the screen may hide.</summary>
    Public Interface IPadreDetalleConBotones
        ReadOnly Property btGuardar As BarButtonItem
        ReadOnly Property siEstado As BarStaticItem
    End Interface

    Public Class ContenedorAp
        Inherits DockPanel
        Implements IPadreDetalleConBotones

        Friend Enum Botones
            Nuevo
            Guardar
            Eliminar
            Cancelar
            Refrescar
            Buscar
            Imprimir
            Accion
            Seleccionar
            Cerrar
        End Enum

        Public ReadOnly Barra As New ToolBarControl
        Public ReadOnly btNuevo As BarButtonItem
        Public ReadOnly Property btGuardar As BarButtonItem Implements IPadreDetalleConBotones.btGuardar
        Public ReadOnly btEliminar As BarButtonItem
        Public ReadOnly btCancelar As BarButtonItem
        Public ReadOnly btRefrescar As BarButtonItem
        Public ReadOnly btBuscar As BarButtonItem
        ''' <summary>Templates to print (a list of Plantilla); bePlantilla holds the chosen idPlantilla.</summary>
        Public ReadOnly cbPlantillaAImprimir As New ComboBoxEditSettings With {.DisplayMember = "Descripcion", .ValueMember = "idPlantilla"}
        Public ReadOnly bePlantilla As New BarEditItem With {.Content = "Plantilla", .EditWidth = 200}
        Public ReadOnly btImprimir As BarButtonItem
        ''' <summary>The screen's actions (a list of Accion); beAcciones holds the chosen idAccion.</summary>
        Public ReadOnly cbAcciones As New ComboBoxEditSettings With {.DisplayMember = "Descripcion", .ValueMember = "idAccion"}
        Public ReadOnly beAcciones As New BarEditItem With {.Content = "Acción", .EditWidth = 250}
        Public ReadOnly btAccion As BarButtonItem
        Public ReadOnly btSeleccionar As New BarCheckItem With {.Content = "Seleccionar"}
        ''' <summary>Layout of the main grid: store, store as, load, drop.</summary>
        Public ReadOnly btDiseño As New BarSubItem With {.Content = "Diseño"}
        Public ReadOnly btCerrar As BarButtonItem
        Public ReadOnly Property siEstado As BarStaticItem = New BarStaticItem Implements IPadreDetalleConBotones.siEstado

        Friend ReadOnly Property Aplicacion As Object
        Private ReadOnly _Destino As IAplicacionTS

        ''' <summary>Frame for Aplicacion (a tsUserControl or an ApCabLin / ApLineas) around Contenido.</summary>
        Friend Sub New(Destino As IAplicacionTS, Contenido As UIElement)
            _Destino = Destino
            Aplicacion = Destino
            btNuevo = Boton("Nuevo", Botones.Nuevo)
            btGuardar = Boton("Guardar", Botones.Guardar)
            btEliminar = Boton("Eliminar", Botones.Eliminar)
            btCancelar = Boton("Cancelar cambios", Botones.Cancelar)
            btRefrescar = Boton("Refrescar", Botones.Refrescar)
            btBuscar = Boton("Buscar", Botones.Buscar)
            bePlantilla.EditSettings = cbPlantillaAImprimir
            Barra.Items.Add(bePlantilla)
            btImprimir = Boton("Imprimir", Botones.Imprimir)
            beAcciones.EditSettings = cbAcciones
            Barra.Items.Add(beAcciones)
            btAccion = Boton("Ejecutar", Botones.Accion)
            AddHandler btSeleccionar.CheckedChanged, Sub(s, e) _Destino.BotonPulsado(Botones.Seleccionar, s, e)
            Barra.Items.Add(btSeleccionar)
            For Each op In {New KeyValuePair(Of String, OperacionDiseñoEnum)("Guardar diseño", OperacionDiseñoEnum.ViewDialogoOk),
                            New KeyValuePair(Of String, OperacionDiseñoEnum)("Guardar diseño como...", OperacionDiseñoEnum.ViewDialogoSaveAs),
                            New KeyValuePair(Of String, OperacionDiseñoEnum)("Cargar diseño...", OperacionDiseñoEnum.ViewDialogLoad),
                            New KeyValuePair(Of String, OperacionDiseñoEnum)("Restablecer diseño", OperacionDiseñoEnum.EliminaDiseño)}
                Dim Operacion = op.Value
                Dim b As New BarButtonItem With {.Content = op.Key}
                AddHandler b.ItemClick, Sub(s, e) Pantallas.OperacionDiseño(Contenido, _Destino.ContextoEF, _Destino.Diseño, Operacion)
                btDiseño.Items.Add(b)
            Next
            Barra.Items.Add(btDiseño)
            btCerrar = Boton("Cerrar", Botones.Cerrar)
            Barra.Items.Add(siEstado)
            btRefrescar.IsVisible = False
            btBuscar.IsVisible = False
            SetDock(Barra, Dock.Top)
            Children.Add(Barra)
            If Contenido IsNot Nothing Then Children.Add(Contenido)
        End Sub

        Private Function Boton(Texto As String, Cual As Botones) As BarButtonItem
            Dim b As New BarButtonItem With {.Content = Texto}
            AddHandler b.ItemClick, Sub(s, e) _Destino.BotonPulsado(Cual, s, e)
            Barra.Items.Add(b)
            Return b
        End Function

        ''' <summary>The screen (tsUserControl, ApCabLin or ApLineas) that element belongs to, through its frame.</summary>
        Friend Shared Function AplicacionDe(Elemento As DependencyObject) As IAplicacionTS
            Dim d = Elemento
            While d IsNot Nothing
                Dim c = TryCast(d, ContenedorAp)
                If c IsNot Nothing Then Return c._Destino
                Dim uc = TryCast(d, tsUserControl)
                If uc IsNot Nothing Then Return uc
                d = If(LogicalTreeHelper.GetParent(d), If(TypeOf d Is Media.Visual, Media.VisualTreeHelper.GetParent(d), Nothing))
            End While
            Return Nothing
        End Function
    End Class

End Namespace
