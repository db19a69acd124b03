' Working replacement of the pieces of tsWPF that the screens' XAML names, written from that XAML:
' markup extensions ({tsBind}, {tsButtonEditDefecto}), converters, small controls and the attached
' properties the screens set. Most only keep what XAML gives them; the few with an obvious effect
' (binding, required field, theme, empty text, link column, wrapping, link, HTML) have it.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Editors

<Assembly: XmlnsDefinition("http://www.jalberen.es/tsWPF", "tsWPF")>
<Assembly: XmlnsDefinition("http://www.jalberen.es/base", "tsWPF")>

Namespace tsWPF

    ''' <summary>Registers the attached properties below (each keeps what XAML sets).</summary>
    Friend Module Adjuntas
        Function Registra(Nombre As String, Tipo As Type, Propietario As Type, Optional Cambio As PropertyChangedCallback = Nothing) As DependencyProperty
            Return DependencyProperty.RegisterAttached(Nombre, Tipo, Propietario, New PropertyMetadata(Nothing, Cambio))
        End Function
    End Module

    ''' <summary>A converter made from a function.</summary>
    Friend Class ConversorFuncion
        Implements IValueConverter
        Private ReadOnly _f As Func(Of Object, Object)
        Sub New(f As Func(Of Object, Object))
            _f = f
        End Sub
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return _f(value)
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

#Region "Extensiones de marcado y conversores"
    ''' <summary>The binding of an editor to a field of the record: two-way, written as typed, and reported to the screen (CampoActualizado).</summary>
    Public Class tsBind
        Inherits Binding
        Public Sub New()
            Mode = BindingMode.TwoWay
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            NotifyOnSourceUpdated = True
            ValidatesOnExceptions = True
        End Sub
        Public Sub New(Path As String)
            MyBase.New(Path)
            Mode = BindingMode.TwoWay
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            NotifyOnSourceUpdated = True
            ValidatesOnExceptions = True
        End Sub
    End Class

    ''' <summary>The buttons of a search editor: its default button only.</summary>
    Public Class tsButtonEditDefecto
        Inherits MarkupExtension
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New ButtonInfoCollection From {New ButtonInfo With {.IsDefaultButton = True}}
        End Function
    End Class

    ''' <summary>As its name says: "Mostrar" for an empty text, "Oculto" otherwise (ucRegistroEnt shows the new-procedure button while no procedure is linked, and view/unlink once one is).</summary>
    Public Class ConvertVacioMostrarOculto
        Public Shared ReadOnly Property Convert As IValueConverter = New ConversorFuncion(Function(v) If(String.IsNullOrEmpty(CStr(v)), "Mostrar", "Oculto"))
    End Class

    ''' <summary>The name of a type (or of the type of an object).</summary>
    Public Class TypeNameConverter
        Public Shared ReadOnly Property Converter As IValueConverter = New ConversorFuncion(
            Function(v) If(v Is Nothing, Nothing, If(TypeOf v Is Type, DirectCast(v, Type).Name, If(TypeOf v Is String, v, v.GetType.Name))))
    End Class

    ''' <summary>
    ''' Grid columns and views of the procedure lists: the field a column shows (CampoBase), the
    ''' classifications that colour rows (a JSON list of field, value and colour), the key and the
    ''' preference factor.
    ''' </summary>
    Public Class tsGrid
        ''' <summary>The classifications on the procedure's own fields.</summary>
        Public Shared ReadOnly ClasificacionesTramite As String = "[{""Campo"": ""RegistroEntrada.tramites.FechaEnCurso"", ""Factores"":[{""Nombre"":""Retraso"",""Valor"":""true"",""Pintar"":""MediumSpringGreen""}]}, {""Campo"": ""RegistroEntrada.tramites.esPreferente"", ""Factores"":[{""Nombre"":""Peferente"",""Valor"":""true"",""Pintar"":""Orange""}]}, {""Campo"": ""RegistroEntrada.tramites.MotivoPreferente"", ""Factores"":[{""Nombre"":""Incidencias"",""Valor"":""true"",""Pintar"":""IndianRed""}]}, {""Campo"": ""RegistroEntrada.tramites.MotivoSuspension"", ""Factores"":[{""Nombre"":""Incidencias"",""Valor"":""true"",""Pintar"":""IndianRed""}]}, {""Campo"": ""RegistroEntrada.tramites.preferente"", ""Factores"":[{""Nombre"":""Cartas"",""Valor"":""true"",""Pintar"":""LightGray""}]}]"
        ''' <summary>The classifications on the entry register's fields.</summary>
        Public Shared ReadOnly ClasificacionesRegistro As String = "[{""Campo"": ""RegistroEntrada.Origen"", ""Factores"":[{""Nombre"":""Solicitudes Urgentes"",""Valor"":""280"",""Pintar"":""DeepPink""}]}, {""Campo"": ""RegistroEntrada.FechaParalizado"", ""Factores"":[{""Nombre"":""Incidencias"",""Valor"":""true"",""Pintar"":""IndianRed""}]}, {""Campo"": ""RegistroEntrada.FechaParalizadoAlErroneo"", ""Factores"":[{""Nombre"":""Incidencias"",""Valor"":""true"",""Pintar"":""IndianRed""}]}]"

        Public Shared ReadOnly CampoBaseProperty As DependencyProperty = Registra("CampoBase", GetType(String), GetType(tsGrid))
        Public Shared Function GetCampoBase(d As DependencyObject) As String
            Return CStr(d.GetValue(CampoBaseProperty))
        End Function
        Public Shared Sub SetCampoBase(d As DependencyObject, v As String)
            d.SetValue(CampoBaseProperty, v)
        End Sub
        Public Shared ReadOnly ClasificacionesProperty As DependencyProperty = Registra("Clasificaciones", GetType(String), GetType(tsGrid))
        Public Shared Function GetClasificaciones(d As DependencyObject) As String
            Return CStr(d.GetValue(ClasificacionesProperty))
        End Function
        Public Shared Sub SetClasificaciones(d As DependencyObject, v As String)
            d.SetValue(ClasificacionesProperty, v)
        End Sub
        Public Shared ReadOnly ClaveIdProperty As DependencyProperty = Registra("ClaveId", GetType(String), GetType(tsGrid))
        Public Shared Function GetClaveId(d As DependencyObject) As String
            Return CStr(d.GetValue(ClaveIdProperty))
        End Function
        Public Shared Sub SetClaveId(d As DependencyObject, v As String)
            d.SetValue(ClaveIdProperty, v)
        End Sub
        Public Shared ReadOnly FactorPreferenteProperty As DependencyProperty = Registra("FactorPreferente", GetType(Object), GetType(tsGrid))
        Public Shared Function GetFactorPreferente(d As DependencyObject) As Object
            Return d.GetValue(FactorPreferenteProperty)
        End Function
        Public Shared Sub SetFactorPreferente(d As DependencyObject, v As Object)
            d.SetValue(FactorPreferenteProperty, v)
        End Sub
    End Class
#End Region

#Region "Propiedades adjuntas"
    ''' <summary>Editing options of grid columns. A column with Enlazador opens its cell (Enlazar with Defecto False).</summary>
    Public Class tsGridEdicion
        Public Shared ReadOnly EnlazadorProperty As DependencyProperty = Registra("Enlazador", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetEnlazador(d As DependencyObject) As Object
            Return d.GetValue(EnlazadorProperty)
        End Function
        Public Shared Sub SetEnlazador(d As DependencyObject, v As Object)
            d.SetValue(EnlazadorProperty, v)
        End Sub
        Public Shared ReadOnly EditorHierarchyProperty As DependencyProperty = Registra("EditorHierarchy", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetEditorHierarchy(d As DependencyObject) As Object
            Return d.GetValue(EditorHierarchyProperty)
        End Function
        Public Shared Sub SetEditorHierarchy(d As DependencyObject, v As Object)
            d.SetValue(EditorHierarchyProperty, v)
        End Sub
        Public Shared ReadOnly ExclusionesDefectoProperty As DependencyProperty = Registra("ExclusionesDefecto", GetType(String), GetType(tsGridEdicion))
        Public Shared Function GetExclusionesDefecto(d As DependencyObject) As String
            Return CStr(d.GetValue(ExclusionesDefectoProperty))
        End Function
        Public Shared Sub SetExclusionesDefecto(d As DependencyObject, v As String)
            d.SetValue(ExclusionesDefectoProperty, v)
        End Sub
        Public Shared ReadOnly UsarExclusionesDefectoProperty As DependencyProperty = Registra("UsarExclusionesDefecto", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetUsarExclusionesDefecto(d As DependencyObject) As Object
            Return d.GetValue(UsarExclusionesDefectoProperty)
        End Function
        Public Shared Sub SetUsarExclusionesDefecto(d As DependencyObject, v As Object)
            d.SetValue(UsarExclusionesDefectoProperty, v)
        End Sub
        Public Shared ReadOnly NoCargarValorOriginalProperty As DependencyProperty = Registra("NoCargarValorOriginal", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetNoCargarValorOriginal(d As DependencyObject) As Object
            Return d.GetValue(NoCargarValorOriginalProperty)
        End Function
        Public Shared Sub SetNoCargarValorOriginal(d As DependencyObject, v As Object)
            d.SetValue(NoCargarValorOriginalProperty, v)
        End Sub
        Public Shared ReadOnly NoIncluirCeldaEnEeBuscadoresProperty As DependencyProperty = Registra("NoIncluirCeldaEnEeBuscadores", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetNoIncluirCeldaEnEeBuscadores(d As DependencyObject) As Object
            Return d.GetValue(NoIncluirCeldaEnEeBuscadoresProperty)
        End Function
        Public Shared Sub SetNoIncluirCeldaEnEeBuscadores(d As DependencyObject, v As Object)
            d.SetValue(NoIncluirCeldaEnEeBuscadoresProperty, v)
        End Sub
        Public Shared ReadOnly NoMostrarComboSiEsUnicoProperty As DependencyProperty = Registra("NoMostrarComboSiEsUnico", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetNoMostrarComboSiEsUnico(d As DependencyObject) As Object
            Return d.GetValue(NoMostrarComboSiEsUnicoProperty)
        End Function
        Public Shared Sub SetNoMostrarComboSiEsUnico(d As DependencyObject, v As Object)
            d.SetValue(NoMostrarComboSiEsUnicoProperty, v)
        End Sub
        Public Shared ReadOnly NoMostrarModoEdicionProperty As DependencyProperty = Registra("NoMostrarModoEdicion", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetNoMostrarModoEdicion(d As DependencyObject) As Object
            Return d.GetValue(NoMostrarModoEdicionProperty)
        End Function
        Public Shared Sub SetNoMostrarModoEdicion(d As DependencyObject, v As Object)
            d.SetValue(NoMostrarModoEdicionProperty, v)
        End Sub
        Public Shared ReadOnly OpcionBuscadorProperty As DependencyProperty = Registra("OpcionBuscador", GetType(String), GetType(tsGridEdicion))
        Public Shared Function GetOpcionBuscador(d As DependencyObject) As String
            Return CStr(d.GetValue(OpcionBuscadorProperty))
        End Function
        Public Shared Sub SetOpcionBuscador(d As DependencyObject, v As String)
            d.SetValue(OpcionBuscadorProperty, v)
        End Sub
        Public Shared ReadOnly SeleccionarTextoProperty As DependencyProperty = Registra("SeleccionarTexto", GetType(Object), GetType(tsGridEdicion))
        Public Shared Function GetSeleccionarTexto(d As DependencyObject) As Object
            Return d.GetValue(SeleccionarTextoProperty)
        End Function
        Public Shared Sub SetSeleccionarTexto(d As DependencyObject, v As Object)
            d.SetValue(SeleccionarTextoProperty, v)
        End Sub
    End Class

    ''' <summary>Names a component for the permission tables.</summary>
    Public Class tsPermisos
        Public Shared ReadOnly IdComponenteProperty As DependencyProperty = Registra("IdComponente", GetType(String), GetType(tsPermisos))
        Public Shared Function GetIdComponente(d As DependencyObject) As String
            Return CStr(d.GetValue(IdComponenteProperty))
        End Function
        Public Shared Sub SetIdComponente(d As DependencyObject, v As String)
            d.SetValue(IdComponenteProperty, v)
        End Sub
    End Class

    Public Class tsSelector
        Public Shared ReadOnly ShowSelectorProperty As DependencyProperty = Registra("ShowSelector", GetType(String), GetType(tsSelector))
        Public Shared Function GetShowSelector(d As DependencyObject) As String
            Return CStr(d.GetValue(ShowSelectorProperty))
        End Function
        Public Shared Sub SetShowSelector(d As DependencyObject, v As String)
            d.SetValue(ShowSelectorProperty, v)
        End Sub
        Public Shared ReadOnly TablasFiltradoProperty As DependencyProperty = Registra("TablasFiltrado", GetType(String), GetType(tsSelector))
        Public Shared Function GetTablasFiltrado(d As DependencyObject) As String
            Return CStr(d.GetValue(TablasFiltradoProperty))
        End Function
        Public Shared Sub SetTablasFiltrado(d As DependencyObject, v As String)
            d.SetValue(TablasFiltradoProperty, v)
        End Sub
    End Class

    ''' <summary>The DevExpress theme of an element.</summary>
    Public Class tsSkin
        Public Shared ReadOnly ThemeProperty As DependencyProperty = Registra("Theme", GetType(String), GetType(tsSkin),
            Sub(d, e) DevExpress.Xpf.Core.ThemeManager.SetThemeName(d, CStr(e.NewValue)))
        Public Shared Function GetTheme(d As DependencyObject) As String
            Return CStr(d.GetValue(ThemeProperty))
        End Function
        Public Shared Sub SetTheme(d As DependencyObject, v As String)
            d.SetValue(ThemeProperty, v)
        End Sub
    End Class

    Public Class tsBase
        Public Shared ReadOnly MovimientoRapidoProperty As DependencyProperty = Registra("MovimientoRapido", GetType(Object), GetType(tsBase))
        Public Shared Function GetMovimientoRapido(d As DependencyObject) As Object
            Return d.GetValue(MovimientoRapidoProperty)
        End Function
        Public Shared Sub SetMovimientoRapido(d As DependencyObject, v As Object)
            d.SetValue(MovimientoRapidoProperty, v)
        End Sub
    End Class

    Public Class tsControl
        Public Shared ReadOnly IsMaximizedProperty As DependencyProperty = Registra("IsMaximized", GetType(Object), GetType(tsControl))
        Public Shared Function GetIsMaximized(d As DependencyObject) As Object
            Return d.GetValue(IsMaximizedProperty)
        End Function
        Public Shared Sub SetIsMaximized(d As DependencyObject, v As Object)
            d.SetValue(IsMaximizedProperty, v)
        End Sub
    End Class

    Public Class tsView
        Public Shared ReadOnly ExportarTodasColumnasProperty As DependencyProperty = Registra("ExportarTodasColumnas", GetType(Object), GetType(tsView))
        Public Shared Function GetExportarTodasColumnas(d As DependencyObject) As Object
            Return d.GetValue(ExportarTodasColumnasProperty)
        End Function
        Public Shared Sub SetExportarTodasColumnas(d As DependencyObject, v As Object)
            d.SetValue(ExportarTodasColumnasProperty, v)
        End Sub
        Public Shared ReadOnly NoImportarCondicionesProperty As DependencyProperty = Registra("NoImportarCondiciones", GetType(Object), GetType(tsView))
        Public Shared Function GetNoImportarCondiciones(d As DependencyObject) As Object
            Return d.GetValue(NoImportarCondicionesProperty)
        End Function
        Public Shared Sub SetNoImportarCondiciones(d As DependencyObject, v As Object)
            d.SetValue(NoImportarCondicionesProperty, v)
        End Sub
    End Class

    ''' <summary>Names the screen content an element stands for.</summary>
    Public Class FrameworkElementAttach
        Public Shared ReadOnly ContenidoUserControlProperty As DependencyProperty = Registra("ContenidoUserControl", GetType(String), GetType(FrameworkElementAttach))
        Public Shared Function GetContenidoUserControl(d As DependencyObject) As String
            Return CStr(d.GetValue(ContenidoUserControlProperty))
        End Function
        Public Shared Sub SetContenidoUserControl(d As DependencyObject, v As String)
            d.SetValue(ContenidoUserControlProperty, v)
        End Sub
    End Class

    Public Class LayoutControlHelper
        Public Shared ReadOnly FillContentProperty As DependencyProperty = Registra("FillContent", GetType(Object), GetType(LayoutControlHelper))
        Public Shared Function GetFillContent(d As DependencyObject) As Object
            Return d.GetValue(FillContentProperty)
        End Function
        Public Shared Sub SetFillContent(d As DependencyObject, v As Object)
            d.SetValue(FillContentProperty, v)
        End Sub
    End Class

    ''' <summary>The text an empty editor shows (its NullText).</summary>
    Public Class ControlesVarios
        Public Shared ReadOnly AvisoVacioProperty As DependencyProperty = Registra("AvisoVacio", GetType(String), GetType(ControlesVarios),
            Sub(d, e)
                If TypeOf d Is BaseEdit Then DirectCast(d, BaseEdit).NullText = CStr(e.NewValue)
            End Sub)
        Public Shared Function GetAvisoVacio(d As DependencyObject) As String
            Return CStr(d.GetValue(AvisoVacioProperty))
        End Function
        Public Shared Sub SetAvisoVacio(d As DependencyObject, v As String)
            d.SetValue(AvisoVacioProperty, v)
        End Sub
    End Class

    ''' <summary>The quick filter block of a screen's layout (a tsFilterControl).</summary>
    Public Class tsUserControlDock
        Public Shared ReadOnly MostrarFiltroRapidoProperty As DependencyProperty = Registra("MostrarFiltroRapido", GetType(Object), GetType(tsUserControlDock))
        Public Shared Function GetMostrarFiltroRapido(d As DependencyObject) As Object
            Return d.GetValue(MostrarFiltroRapidoProperty)
        End Function
        Public Shared Sub SetMostrarFiltroRapido(d As DependencyObject, v As Object)
            d.SetValue(MostrarFiltroRapidoProperty, v)
        End Sub
    End Class

    ''' <summary>The quick search box and the text naming the searched fields of a filter block.</summary>
    Public Class tsUserControlFilter
        Public Shared ReadOnly BusquedaRapidaProperty As DependencyProperty = Registra("BusquedaRapida", GetType(Object), GetType(tsUserControlFilter))
        Public Shared Function GetBusquedaRapida(d As DependencyObject) As Object
            Return d.GetValue(BusquedaRapidaProperty)
        End Function
        Public Shared Sub SetBusquedaRapida(d As DependencyObject, v As Object)
            d.SetValue(BusquedaRapidaProperty, v)
        End Sub
        Public Shared ReadOnly TextoCamposBusquedaProperty As DependencyProperty = Registra("TextoCamposBusqueda", GetType(Object), GetType(tsUserControlFilter))
        Public Shared Function GetTextoCamposBusqueda(d As DependencyObject) As Object
            Return d.GetValue(TextoCamposBusquedaProperty)
        End Function
        Public Shared Sub SetTextoCamposBusqueda(d As DependencyObject, v As Object)
            d.SetValue(TextoCamposBusquedaProperty, v)
        End Sub
    End Class
#End Region

#Region "Controles"
    ''' <summary>Access levels of the screen's commands, as a resource.</summary>
    Public Class tsCommandAccess
        Public Property Administrador As String
        Public Property [ReadOnly] As String
    End Class

    ''' <summary>The quick filter of a screen: a search control that holds the filter layout given in XAML.</summary>
    <ContentProperty("Contenido")>
    Public Class tsFilterControl
        Inherits SearchControl
        Public Property Contenido As Object
        ''' <summary>Name the filter is stored under, and whether to load it on opening.</summary>
        Public Property Slug As String
        Public Property CargarFiltro As Boolean
    End Class

    ''' <summary>A text block that wraps.</summary>
    Public Class TextBlockW
        Inherits TextBlock
        Public Sub New()
            TextWrapping = TextWrapping.Wrap
        End Sub
    End Class

    ''' <summary>A link: clicking it opens NavigateUri.</summary>
    Public Class HyperlinkEdit
        Inherits ContentControl
        Public Shared ReadOnly NavigateUriProperty As DependencyProperty = DependencyProperty.Register("NavigateUri", GetType(Object), GetType(HyperlinkEdit))
        Public Property NavigateUri As Object
            Get
                Return GetValue(NavigateUriProperty)
            End Get
            Set(value As Object)
                SetValue(NavigateUriProperty, value)
            End Set
        End Property
        Public Sub New()
            Cursor = Input.Cursors.Hand
            AddHandler MouseLeftButtonUp, Sub(s, e) If NavigateUri IsNot Nothing AndAlso CStr(NavigateUri.ToString) <> "" Then Process.Start(NavigateUri.ToString)
        End Sub
    End Class

    ''' <summary>Shows an HTML text.</summary>
    Public Class HtmlContentView
        Inherits ContentControl
        Public Shared ReadOnly HtmlContentProperty As DependencyProperty = DependencyProperty.Register("HtmlContent", GetType(String), GetType(HtmlContentView),
            New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, HtmlContentView).Muestra(CStr(e.NewValue))))
        Public Property HtmlContent As String
            Get
                Return CStr(GetValue(HtmlContentProperty))
            End Get
            Set(value As String)
                SetValue(HtmlContentProperty, value)
            End Set
        End Property
        Private Sub Muestra(Html As String)
            Dim Navegador = TryCast(Content, WebBrowser)
            If Navegador Is Nothing Then
                Navegador = New WebBrowser
                Content = Navegador
            End If
            Navegador.NavigateToString(If(String.IsNullOrEmpty(Html), "<html></html>", Html))
        End Sub
    End Class

    ''' <summary>A combo bound to a field of a grid row or a record.</summary>
    Public Class tsComboBoxEdit
        Inherits ComboBoxEdit
        Public Property tsLimpiables As Boolean = True
        Public Property tsNombreCampo As String
        Public Property tsNombreControlReferencia As String
        Public Property tsNoFiltrarPorUsuarioVisado As Boolean
        ''' <summary>Template that shows the chosen value.</summary>
        Public Property DisplayTemplate As ControlTemplate
    End Class

    ''' <summary>A date editor; with EsObligatorio an empty date is not valid.</summary>
    Public Class tsDateEdit
        Inherits DateEdit
        Public Property EsObligatorio As Boolean
        Public Sub New()
            AddHandler Validate, Sub(s, e)
                                     If EsObligatorio AndAlso e.Value Is Nothing Then
                                         e.IsValid = False
                                         e.ErrorContent = "Indique la fecha"
                                     End If
                                 End Sub
        End Sub
    End Class

    ''' <summary>An amount editor (two decimals, right aligned).</summary>
    Public Class tsDecimalEdit
        Inherits TextEdit
        Public Sub New()
            Mask = "n2"
        End Sub
    End Class

    Public Class tsTextBox
        Inherits TextBox
    End Class

    ''' <summary>A text box for a field (FieldName), with its translation label and kind of text.</summary>
    Public Class tsTextBoxEdit
        Inherits TextBox
        ''' <summary>The field of the record the text edits: given, it binds the text to it (as tsBind).</summary>
        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = value
                If Not String.IsNullOrEmpty(value) Then SetBinding(TextProperty, New tsBind(value))
            End Set
        End Property
        Private _FieldName As String
        Public Property Tipo As String
        Public Property EtiquetaTraduccion As String
    End Class

    ''' <summary>Filters a detail list by the master's date and value.</summary>
    Public Class tsEnlazadorMaestroDetalle
        Inherits Control
        Public Property FechaAFiltrar As String
        Public Property FechaEspecial As Boolean
        Public Property FechaMaestraDetalle As String
        Public Property DetallesMaestroDetalle As Boolean
        Public Property MemberPath As String
        Public Property MemberValue As String
    End Class

    ''' <summary>An edit button of a grid row for records of type ContextType.</summary>
    <ContentProperty("Acciones")>
    Public Class tsButtonWrapper
        Inherits Button
        Public Property Glyph As Object
        Public Property EsEditar As Boolean
        Public Property ContextType As Type
        Public ReadOnly Property Acciones As New List(Of Object)
    End Class

    <ContentProperty("Acciones")>
    Public Class tsButtonWrapperActionItem
        Inherits FrameworkContentElement
        Public ReadOnly Property Acciones As New List(Of Object)
    End Class

    ''' <summary>Runs the command bound to EventoPrincipal.</summary>
    Public Class InvokeRelayEventCommand
        Inherits FrameworkContentElement
        Public Shared ReadOnly EventoPrincipalProperty As DependencyProperty = DependencyProperty.Register("EventoPrincipal", GetType(Object), GetType(InvokeRelayEventCommand))
        Public Property EventoPrincipal As Object
            Get
                Return GetValue(EventoPrincipalProperty)
            End Get
            Set(value As Object)
                SetValue(EventoPrincipalProperty, value)
            End Set
        End Property
    End Class

    Public Class GridColumnHP
        Inherits tsGridColumn
    End Class

    Public Class UnboundTypeGridColumn
        Inherits tsGridColumn
    End Class

    ''' <summary>A column declared in a tsTableView's Columns (ucTabla); the view's grid shows it as Columna.</summary>
    Public Class tsGridControlColumn
        Inherits FrameworkContentElement
        Public Property Caption As String
        Public Property FieldName As String
        Public Property Width As String
        Public Property EditSettings As DevExpress.Xpf.Editors.Settings.BaseEditSettings

        Private _Columna As DevExpress.Xpf.Grid.GridColumn
        ''' <summary>The grid column this declares (the same one each time).</summary>
        Public ReadOnly Property Columna As DevExpress.Xpf.Grid.GridColumn
            Get
                If _Columna Is Nothing Then
                    _Columna = New tsGridColumn With {.FieldName = FieldName, .Header = Caption, .EditSettings = EditSettings}
                    If Not String.IsNullOrEmpty(Width) Then _Columna.Width = CType(ComponentModel.TypeDescriptor.GetConverter(GetType(DevExpress.Xpf.Grid.GridColumnWidth)).ConvertFrom(Width), DevExpress.Xpf.Grid.GridColumnWidth)
                End If
                Return _Columna
            End Get
        End Property
    End Class

    ''' <summary>A named set of columns a grid can show.</summary>
    <ContentProperty("Columns")>
    Public Class tsTableDefinition
        Inherits DependencyObject
        ''' <summary>The definition's name (several grids may share one, so it declares no field).</summary>
        Public Property Name As String
        Public ReadOnly Property Columns As New List(Of Object)
    End Class

    ''' <summary>A rule that styles the rows matching its triggers.</summary>
    <ContentProperty("Triggers")>
    Public Class tsRowStyleRule
        Inherits FrameworkContentElement
        Public ReadOnly Property Triggers As New List(Of Object)
    End Class

    <ContentProperty("Reglas")>
    Public Class tsRowStyleSettings
        Inherits FrameworkContentElement
        Public ReadOnly Property Reglas As New List(Of Object)
    End Class
#End Region

End Namespace

Namespace tsWPF.Utilidades
    ''' <summary>A date and time shown as a short date.</summary>
    Public Class FechaHoraToShotDateConverter
        Public Shared ReadOnly Property Instance As IValueConverter = New ConversorFuncion(Function(v) If(TypeOf v Is Date, CDate(v).ToShortDateString, v))
    End Class

    ''' <summary>The icon of the application with the given name.</summary>
    Public Class NombreTemaConverter
        Public Shared ReadOnly Property Instance As IValueConverter = New ConversorFuncion(
            Function(v) If(String.IsNullOrEmpty(CStr(v)), Nothing, New BitmapImage(New Uri("pack://application:,,,/" & Reflection.Assembly.GetEntryAssembly.GetName.Name & ";component/logos/iconos cinta/" & CStr(v) & ".png"))))
    End Class
End Namespace

Namespace tsWPF.Controles
    ''' <summary>True when the bound value is not Nothing.</summary>
    Public Class ProPiedadNoNulaAEsVerdadero
        Inherits MarkupExtension
        Implements IValueConverter
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Me
        End Function
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value IsNot Nothing
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class
End Namespace

Namespace tsWPF.Res
    ''' <summary>Whether the experimental features are on (Activo, off unless the program turns it on).</summary>
    Public Class Experimentando
        Inherits MarkupExtension
        Public Shared Property Activo As Boolean
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Activo
        End Function
    End Class
End Namespace

Namespace tsWPF.Conversores
    ''' <summary>The kind of value a grid cell validates.</summary>
    Public Class tsParamsValidacionBehavior
        Public Shared ReadOnly TipoProperty As DependencyProperty = DependencyProperty.RegisterAttached("Tipo", GetType(Object), GetType(tsParamsValidacionBehavior))
        Public Shared Function GetTipo(d As DependencyObject) As Object
            Return d.GetValue(TipoProperty)
        End Function
        Public Shared Sub SetTipo(d As DependencyObject, v As Object)
            d.SetValue(TipoProperty, v)
        End Sub
    End Class
End Namespace

Namespace tsWPF.Controls
    Public Class tsValidableTextBox
        Inherits TextBox
    End Class
End Namespace

Namespace tsWPF.Controls.ListView
    Public Class tsListView
        Inherits System.Windows.Controls.ListView
    End Class
End Namespace
