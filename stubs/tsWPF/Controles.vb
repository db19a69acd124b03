' Working replacement of tsWPF's grid and layout controls, written from their callers in VelreRex:
' tsGridControl opens the double-clicked cell through the screen's Enlazar event, gives the
' selected rows, generates the columns of a grid that declares none that show a field, and shows
' its new-item row where its rows take new ones or its XAML asks for one, whose rows join the screen's context;
' tsLayoutItem hands its editor's validation to the screen (ValidarControl) with the field it
' edits (PropiedadesTS); modExtensiones.AgregaTodosCampos adds a column per field; Pantallas
' joins every bound editor of a screen to its CampoActualizado and ValidarControl.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid

Namespace tsWPF

    ''' <summary>What a tsLayoutItem edits: the field name (ValidarControl handlers switch on it) and the object number.</summary>
    Public Class PropiedadesTS
        Public Property NombreCampo As String
        Public Property NumeroObjeto As Integer
    End Class

    ''' <summary>A grid whose XAML content may hold its columns and its view.</summary>
    <ContentProperty("Contenido")>
    Public Class tsGridControl
        Inherits GridControl

        ''' <summary>What XAML puts inside the grid: a view becomes its View, a column joins its Columns.</summary>
        Public ReadOnly Property Contenido As IList
            Get
                Return New ContenidoRejilla(Me)
            End Get
        End Property

        Private Class ContenidoRejilla
            Inherits System.Collections.ObjectModel.Collection(Of Object)
            Private ReadOnly _Grid As tsGridControl
            Sub New(Grid As tsGridControl)
                _Grid = Grid
            End Sub
            Protected Overrides Sub InsertItem(index As Integer, item As Object)
                If TypeOf item Is DataViewBase Then
                    _Grid.View = DirectCast(item, DataViewBase)
                ElseIf TypeOf item Is GridColumn Then
                    _Grid.Columns.Add(DirectCast(item, GridColumn))
                Else
                    Throw New ArgumentException("Una rejilla solo contiene columnas y su vista")
                End If
            End Sub
        End Class

        ''' <summary>Before the grid deletes its focused row (Ctrl+Supr, or Supr when its view has Comun.RegistroEliminado); Cancelar keeps it.</summary>
        Public Event AntesEliminar(gc As tsGridControl, ByRef Cancelar As Boolean)
        ''' <summary>After the grid deleted a row.</summary>
        Public Event DespuesEliminar(gc As tsGridControl)

        Public Sub New()
            AddHandler MouseDoubleClick, AddressOf DobleClick
            AddHandler PreviewKeyDown, AddressOf TeclaPulsada
            AddHandler Loaded, AddressOf AplicaVista
            AddHandler Initialized, Sub(s, e) GeneraColumnas()
            ' A menu the screens add their items to; it opens once it has some.
            ContextMenu = New ContextMenu
        End Sub

        ''' <summary>Named sets of columns (tsTableDefinition); the first gives a grid that declares none its columns.</summary>
        Public ReadOnly Property TableDefinitions As New List(Of Object)
        ''' <summary>Generates the columns of a grid that declares none (AutoPopulateColumns="False" or any AutoGenerateColumns in XAML opts out).</summary>
        Public Property AutoPopulateColumns As Boolean = True

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is ItemsSourceProperty AndAlso IsInitialized Then GeneraColumnas()
            If e.Property Is ItemsSourceProperty AndAlso IsLoaded Then AplicaFilaNueva()
            If e.Property Is ContextMenuProperty Then MenuAsignado(ContextMenu)
            If e.Property IsNot ViewProperty Then Exit Sub
            ' InitNewRow is TableView's, RowUpdated and RowCanceled GridViewBase's.
            If TypeOf e.NewValue Is TableView Then AddHandler DirectCast(e.NewValue, TableView).InitNewRow, Sub(s, a) _FilaNueva = GetRow(a.RowHandle)
            If TypeOf e.NewValue Is GridViewBase Then
                AddHandler DirectCast(e.NewValue, GridViewBase).RowUpdated, AddressOf FilaActualizada
                AddHandler DirectCast(e.NewValue, GridViewBase).RowCanceled, Sub(s, a) _FilaNueva = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The grid's menu (its own, or one XAML gives it) is enabled while it has items, so an empty
        ''' one neither opens nor keeps the menus of the cells or of the screen from opening.
        ''' </summary>
        Private Sub MenuAsignado(Menu As ContextMenu)
            ContextMenuService.SetIsEnabled(Me, Menu IsNot Nothing AndAlso Menu.Items.Count > 0)
            If Menu IsNot Nothing Then AddHandler DirectCast(Menu.Items, Specialized.INotifyCollectionChanged).CollectionChanged,
                Sub(s, a) If ContextMenu Is Menu Then ContextMenuService.SetIsEnabled(Me, Menu.Items.Count > 0)
        End Sub

        ''' <summary>The row the user is entering in the new-item row (or that AddNewRow started), until it is committed or cancelled.</summary>
        Private _FilaNueva As Object

        ''' <summary>
        ''' The row committed from the new-item row joins the screen's context, by its type, when it is
        ''' an entity the context does not track yet (the rows of a plain list); rows a screen adds
        ''' itself (a BindingList's AddingNew) are tracked already.
        ''' </summary>
        Private Sub FilaActualizada(sender As Object, e As RowEventArgs)
            If _FilaNueva Is Nothing OrElse e.Row IsNot _FilaNueva Then Exit Sub
            _FilaNueva = Nothing
            Dim ap = ContenedorAp.AplicacionDe(Me)
            If ap Is Nothing Then Exit Sub
            Try
                tsUserControl.AgregaRegistroNuevo(ap.ContextoEF, e.Row)
            Catch ex As Exception
                ap.NotificaError(ex, True)
            End Try
        End Sub

        ''' <summary>Whether the grid, as XAML declared it, has a column that shows a field (FieldName or Binding).</summary>
        Private _DeclaraColumnas As Boolean?

        ''' <summary>
        ''' A grid that declares no column takes those of its first table definition. A grid whose
        ''' declared columns are all hidden or show no field (or that has none) also gets a column
        ''' for each field of the rows it shows, beside its own.
        ''' </summary>
        Private Sub GeneraColumnas()
            Dim tv = TryCast(View, tsTableView)
            If _DeclaraColumnas Is Nothing Then
                tv?.PasaColumnas(Me)
                If Columns.Count = 0 AndAlso Bands.Count = 0 Then
                    For Each c In TableDefinitions.OfType(Of tsTableDefinition).Take(1).SelectMany(Function(d) d.Columns.OfType(Of GridColumn)).ToList
                        Columns.Add(c)
                    Next
                End If
                _DeclaraColumnas = Bands.Count > 0 OrElse Columns.Any(Function(c) c.Visible AndAlso (Not String.IsNullOrEmpty(c.FieldName) OrElse c.Binding IsNot Nothing))
            End If
            If _DeclaraColumnas OrElse Not AutoPopulateColumns OrElse ReadLocalValue(AutoGenerateColumnsProperty) IsNot DependencyProperty.UnsetValue Then Exit Sub
            Dim Tipo = TipoFilas(ItemsSource)
            If Tipo IsNot Nothing Then AgregaTodosCampos(Tipo, False, False)
        End Sub

        ''' <summary>The type of the rows of a list: its element type, else the type of its first row.</summary>
        Private Shared Function TipoFilas(Filas As Object) As Type
            If Filas Is Nothing OrElse TypeOf Filas Is String OrElse TypeOf Filas Is ComponentModel.ITypedList Then Return Nothing
            Dim Generica = Filas.GetType.GetInterfaces.FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition Is GetType(IEnumerable(Of )))
            If Generica IsNot Nothing AndAlso Generica.GetGenericArguments(0) IsNot GetType(Object) Then Return Generica.GetGenericArguments(0)
            Return TryCast(Filas, IEnumerable)?.Cast(Of Object).FirstOrDefault?.GetType
        End Function

        ''' <summary>The rows the user selected (SelectedItems).</summary>
        Public ReadOnly Property ElementosSeleccionados As IList
            Get
                Return SelectedItems
            End Get
        End Property

        ''' <summary>Lets the user tick several rows (the screen's select button).</summary>
        Public Property SeleccionMultiple As Boolean
            Get
                Return SelectionMode = MultiSelectMode.MultipleRow
            End Get
            Set(value As Boolean)
                SelectionMode = If(value, MultiSelectMode.MultipleRow, MultiSelectMode.Row)
                Dim tv = TryCast(View, TableView)
                If tv IsNot Nothing Then tv.ShowCheckBoxSelectorColumn = value
            End Set
        End Property

        ''' <summary>
        ''' Adds a column for each public field of Tipo the grid does not show yet: text, numbers,
        ''' dates, booleans and enums (and related records too with IncluirRelaciones). With
        ''' Ocultas the new columns start hidden, offered in the column chooser, when the grid
        ''' already shows columns of its own.
        ''' </summary>
        Public Sub AgregaTodosCampos(Tipo As Type, IncluirRelaciones As Boolean, Ocultas As Boolean)
            modExtensiones.AgregaTodosCampos(Me, Tipo, IncluirRelaciones, Ocultas)
        End Sub

        ''' <summary>Back to single-row selection (the select button off).</summary>
        Public Sub DeshabilitaSeleccionMultiple()
            SeleccionMultiple = False
        End Sub

#Region "Opciones que XAML da a la rejilla y pasan a su vista"
        Public Property EnlazarGridConDoubleClick As Boolean = True
        Public Property tsPermitirEliminar As Boolean = True
        ''' <summary>True shows the new-item row, False hides it; not given, the grid's rows and its view's XAML decide (AplicaFilaNueva).</summary>
        Public Property tsPermitirInsertar As Boolean?
        Public Property AutoWidth As Boolean?
        Public Property ShowGroupPanel As Boolean?
        Public Property ShowTotalSummary As Boolean?
        Public Property ShowNewItemRow As Boolean?
        Public Property ShowBandsPanel As Boolean?
        Public Property AllowColumnFiltering As Boolean?
        Public Property AllowConditionalFormattingMenu As Boolean?
        Public Property AllowGrouping As Object
        Public Property [ReadOnly] As Boolean
        Public Property RowIndicatorWidth As Double?
        Public Property VerticalScrollBarVisibility As ScrollBarVisibility?
        Public Property ScrollBars As String
        ''' <summary>A view given as tsGridControl.TableView becomes the grid's view.</summary>
        Public Property TableView As TableView
            Get
                Return TryCast(View, TableView)
            End Get
            Set(value As TableView)
                View = value
            End Set
        End Property
        Public Shared ReadOnly AllowEditingProperty As DependencyProperty = DependencyProperty.Register("AllowEditing", GetType(Boolean?), GetType(tsGridControl))
        Public Property AllowEditing As Boolean?
            Get
                Return CType(GetValue(AllowEditingProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(AllowEditingProperty, value)
            End Set
        End Property

        Private Sub AplicaVista(sender As Object, e As RoutedEventArgs)
            Dim tv = TryCast(View, TableView)
            If tv Is Nothing Then Exit Sub
            If AutoWidth.HasValue Then tv.AutoWidth = AutoWidth.Value
            If ShowGroupPanel.HasValue Then tv.ShowGroupPanel = ShowGroupPanel.Value
            If ShowTotalSummary.HasValue Then tv.ShowTotalSummary = ShowTotalSummary.Value
            If ShowBandsPanel.HasValue Then tv.ShowBandsPanel = ShowBandsPanel.Value
            If AllowColumnFiltering.HasValue Then tv.AllowColumnFiltering = AllowColumnFiltering.Value
            If AllowConditionalFormattingMenu.HasValue Then tv.AllowConditionalFormattingMenu = AllowConditionalFormattingMenu.Value
            If TypeOf AllowGrouping Is Boolean Then tv.AllowGrouping = CBool(AllowGrouping)
            If AllowEditing.HasValue Then tv.AllowEditing = AllowEditing.Value
            If [ReadOnly] Then tv.AllowEditing = False
            If RowIndicatorWidth.HasValue Then tv.IndicatorWidth = RowIndicatorWidth.Value
            If VerticalScrollBarVisibility.HasValue Then tv.VerticalScrollbarVisibility = VerticalScrollBarVisibility.Value
            AplicaFilaNueva()
        End Sub

        ''' <summary>Whether the view's XAML placed the new-item row itself (NewItemRowPosition), read before the grid sets it.</summary>
        Private _PosicionDeVista As Boolean?

        ''' <summary>
        ''' The new-item row: ShowNewItemRow or tsPermitirInsertar False hides it, a position the view's
        ''' XAML gives stays; otherwise an editable grid shows it while its XAML asks for it or its rows
        ''' take new ones (FilasAdmitenNuevas), on top unless the XAML asks for the bottom. Applied when
        ''' the grid loads, when its rows change and when it is made read-only or editable again.
        ''' </summary>
        Friend Sub AplicaFilaNueva()
            Dim tv = TryCast(View, TableView)
            If tv Is Nothing Then Exit Sub
            If _PosicionDeVista Is Nothing Then _PosicionDeVista = tv.ReadLocalValue(TableView.NewItemRowPositionProperty) IsNot DependencyProperty.UnsetValue
            Dim tsv = TryCast(tv, tsTableView)
            If ShowNewItemRow = False OrElse tsPermitirInsertar = False Then
                tv.NewItemRowPosition = NewItemRowPosition.None
            ElseIf Not _PosicionDeVista Then
                Dim Pedida = ShowNewItemRow.GetValueOrDefault OrElse tsPermitirInsertar.GetValueOrDefault OrElse
                             tsv IsNot Nothing AndAlso (tsv.NewItemPlaceTop.HasValue OrElse Not String.IsNullOrEmpty(tsv.NewRowPosition))
                Dim Abajo = tsv IsNot Nothing AndAlso (tsv.NewItemPlaceTop = False OrElse String.Equals(tsv.NewRowPosition, "Bottom", StringComparison.OrdinalIgnoreCase))
                tv.NewItemRowPosition = If(Not tv.AllowEditing OrElse Not (Pedida OrElse FilasAdmitenNuevas(ItemsSource)), NewItemRowPosition.None,
                                           If(Abajo, NewItemRowPosition.Bottom, NewItemRowPosition.Top))
            End If
        End Sub

        ''' <summary>
        ''' Rows that take new ones: a BindingList that allows them (a screen's AddingNew makes it so),
        ''' or a record's child collection or another collection that is not read-only; not a list of
        ''' results (a List or an array, as ToList gives them) nor a query.
        ''' </summary>
        Private Shared Function FilasAdmitenNuevas(Filas As Object) As Boolean
            If TypeOf Filas Is ComponentModel.IBindingList Then Return DirectCast(Filas, ComponentModel.IBindingList).AllowNew
            If Filas Is Nothing OrElse TypeOf Filas Is Array OrElse Filas.GetType.IsGenericType AndAlso Filas.GetType.GetGenericTypeDefinition Is GetType(List(Of )) Then Return False
            Dim Coleccion = Filas.GetType.GetInterfaces.FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition Is GetType(ICollection(Of )))
            Return Coleccion IsNot Nothing AndAlso Not CBool(Coleccion.GetProperty("IsReadOnly").GetValue(Filas, Nothing))
        End Function
#End Region

#Region "Opciones que XAML da y la rejilla solo guarda"
        Public Property verDocumento As Boolean
        Public Property eliminar As Boolean
        Public Property verMenu As Boolean
        Public Property exportarvisible As Boolean
        Public Property SerializacionLocal As Boolean
        Public Property ShowTouchUI As Boolean
        Public Property EnableAdvancedCustomizationMenu As Boolean
        Public Property AllowKeepGroupedColumns As Boolean
        Public Property AllowLoadingAnimation As Boolean
        Public Property AllowGroupSummaries As String
        ''' <summary>Fields whose totals the grid shows (comma separated).</summary>
        Public Property TotalSummaryFtAZ As String
        Public Property TotalSummaryBalance As String
        Public Property Campos As String
        Public Property DisplayMemberPath As String
        Public Property ValueMemberPath As String
        Public Property SelectionBrush As Media.Brush
        Public Property ClipboardMode As String
        ''' <summary>Name of the control this grid works with.</summary>
        Public Property tsControlAsociado As String
        Public Shared ReadOnly ShowCSVProperty As DependencyProperty = DependencyProperty.Register("ShowCSV", GetType(Object), GetType(tsGridControl))
        Public Property ShowCSV As Object
            Get
                Return GetValue(ShowCSVProperty)
            End Get
            Set(value As Object)
                SetValue(ShowCSVProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ShowDescAUProperty As DependencyProperty = DependencyProperty.Register("ShowDescAU", GetType(Object), GetType(tsGridControl))
        Public Property ShowDescAU As Object
            Get
                Return GetValue(ShowDescAUProperty)
            End Get
            Set(value As Object)
                SetValue(ShowDescAUProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ShowEditarProperty As DependencyProperty = DependencyProperty.Register("ShowEditar", GetType(Object), GetType(tsGridControl))
        Public Property ShowEditar As Object
            Get
                Return GetValue(ShowEditarProperty)
            End Get
            Set(value As Object)
                SetValue(ShowEditarProperty, value)
            End Set
        End Property
#End Region

        ''' <summary>
        ''' A double click on a data cell (not of the new-item row) raises the screen's Enlazar with that cell: Defecto is False
        ''' when the column is a link column (Enlace or tsGridEdicion.Enlazador, or any column when the
        ''' view has Comun.EnlazarTodasLasColumnas), True otherwise.
        ''' </summary>
        Private Sub DobleClick(sender As Object, e As MouseButtonEventArgs)
            If Not EnlazarGridConDoubleClick Then Exit Sub
            Dim Celda = CeldaDe(TryCast(e.OriginalSource, DependencyObject))
            ' The new-item row holds no record to open.
            If Celda Is Nothing OrElse Celda.RowData?.RowHandle?.Value = NewItemRowHandle OrElse View?.FocusedRowHandle = NewItemRowHandle Then Exit Sub
            Dim ap = ContenedorAp.AplicacionDe(Me)
            If ap Is Nothing Then Exit Sub
            e.Handled = True
            Dim Columna = TryCast(Celda.Column, tsGridColumn)
            Dim EsEnlace = (Columna IsNot Nothing AndAlso (Columna.Enlace OrElse tsGridEdicion.GetEnlazador(Columna) IsNot Nothing)) OrElse
                           (View IsNot Nothing AndAlso Comun.GetEnlazarTodasLasColumnas(View) <> 0)
            ap.LanzaEnlazar(Celda, Not EsEnlace)
        End Sub

        ''' <summary>The cell data a visual element of a cell shows (its DataContext), walking up from it.</summary>
        Private Shared Function CeldaDe(d As DependencyObject) As EditGridCellData
            While d IsNot Nothing
                Dim fe = TryCast(d, FrameworkElement)
                If fe IsNot Nothing AndAlso TypeOf fe.DataContext Is EditGridCellData Then Return DirectCast(fe.DataContext, EditGridCellData)
                d = If(TypeOf d Is Media.Visual, Media.VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            End While
            Return Nothing
        End Function

        Private Sub TeclaPulsada(sender As Object, e As KeyEventArgs)
            Dim SoloSupr = View IsNot Nothing AndAlso Comun.GetRegistroEliminado(View) <> 0 AndAlso View.ActiveEditor Is Nothing
            If e.Key = Key.Delete AndAlso (Keyboard.Modifiers = ModifierKeys.Control OrElse SoloSupr) Then
                e.Handled = True
                EliminaFilaActual()
            End If
        End Sub

        ''' <summary>
        ''' Deletes the focused row (when deleting is allowed and AntesEliminar does not cancel): it
        ''' leaves the grid's list and, when it is a record of the screen's context, the context
        ''' (saved with the screen). DespuesEliminar follows.
        ''' </summary>
        Public Sub EliminaFilaActual()
            Dim Fila = CurrentItem
            If Not tsPermitirEliminar OrElse Fila Is Nothing Then Exit Sub
            Dim Cancelar As Boolean = False
            RaiseEvent AntesEliminar(Me, Cancelar)
            If Cancelar Then Exit Sub
            Dim Lista = TryCast(ItemsSource, IList)
            If Lista IsNot Nothing AndAlso Not Lista.IsReadOnly AndAlso Not Lista.IsFixedSize Then Lista.Remove(Fila)
            Dim ap = ContenedorAp.AplicacionDe(Me)
            Dim Contexto = If(ap Is Nothing, Nothing, ap.ContextoEF)
            Dim Entrada As System.Data.Objects.ObjectStateEntry = Nothing
            If Contexto IsNot Nothing AndAlso Contexto.ObjectStateManager.TryGetObjectStateEntry(Fila, Entrada) Then Contexto.DeleteObject(Fila)
            RefreshData()
            RaiseEvent DespuesEliminar(Me)
        End Sub
    End Class

    ''' <summary>A table view; columns XAML puts inside it join its grid's columns.</summary>
    <ContentProperty("Columns")>
    Public Class tsTableView
        Inherits TableView

        Public Sub New()
            AddHandler Loaded, Sub(s, e) If TypeOf DataControl Is GridControl Then PasaColumnas(DirectCast(DataControl, GridControl))
        End Sub

        ''' <summary>Gives the grid the columns declared in the view (a tsGridControlColumn as its Columna) that it lacks.</summary>
        Friend Sub PasaColumnas(g As GridControl)
            For Each c In Columns.Select(Function(x) If(TryCast(x, GridColumn), TryCast(x, tsGridControlColumn)?.Columna)).ToList
                If c IsNot Nothing AndAlso Not g.Columns.Contains(c) Then g.Columns.Add(c)
            Next
        End Sub

        Public Shared ReadOnly NombreVistaProperty As DependencyProperty = DependencyProperty.Register("NombreVista", GetType(String), GetType(tsTableView))
        ''' <summary>Name of the view (its stored layouts).</summary>
        Public Property NombreVista As String
            Get
                Return CStr(GetValue(NombreVistaProperty))
            End Get
            Set(value As String)
                SetValue(NombreVistaProperty, value)
            End Set
        End Property

        ''' <summary>Key field of the rows of a grid (set on the grid).</summary>
        Public Shared ReadOnly keyFieldProperty As DependencyProperty = DependencyProperty.RegisterAttached("keyField", GetType(String), GetType(tsTableView))
        Public Shared Function GetkeyField(d As DependencyObject) As String
            Return CStr(d.GetValue(keyFieldProperty))
        End Function
        Public Shared Sub SetkeyField(d As DependencyObject, v As String)
            d.SetValue(keyFieldProperty, v)
        End Sub

        ''' <summary>Read-only: no editing in the view.</summary>
        Public Property IsReadOnly As Boolean
            Get
                Return Not AllowEditing
            End Get
            Set(value As Boolean)
                AllowEditing = Not value
            End Set
        End Property
        Public Property ColumnAutoWidth As Boolean
            Get
                Return AutoWidth
            End Get
            Set(value As Boolean)
                AutoWidth = value
            End Set
        End Property
        Public Property MinRowHeight As Double
            Get
                Return RowMinHeight
            End Get
            Set(value As Double)
                RowMinHeight = value
            End Set
        End Property

        Public Property tsNombreTablaBase As String
        Public Property KeyFieldName As String
        Public Property ClassName As String
        Public Property DocumentName As String
        Public Property NavigateClientEnabled As Boolean
        Public Property RowsDimmedAfterDeletion As Boolean
        Public Property ValidationTrigger As String
        Public Property PreviewCriteria As Boolean
        Public Property NewRowPosition As String
        Public Property FieldNameCaseSensitive As Boolean
        Public Property ColumnMenuMode As String
        Public Property Ascending As Boolean
        Public Property ExportAllPages As Boolean
        Public Property ExportSelectionOnly As Boolean
        Public Property ExportSelectedRowsOnly As Boolean
        Public Property SearchPanelFindFilterText As String
        Public Property BandRowHeaderWidth As Double
        ''' <summary>False puts the grid's new-item row at the bottom.</summary>
        Public Property NewItemPlaceTop As Boolean?
        Public Property AllowConditionalFormattingManagerImageViewer As Boolean
        Public Property AllowConditionalFormattingDialog As Boolean
        Public Property ShowBackgroundImage As Boolean
        Public Property AllowBandMenu As Boolean
        Public Property AllowColumnMenu As Boolean
        Public Property AllowExporting As Boolean
        Public Property ShowFilterAnimationControl As Boolean
        Public Property FilterApplyMode As String
        Public Property AllowDeleteRows As Boolean
        Public Property ShowValidationMenu As Boolean
        Public Property RestoreAllowGrouping As Boolean
        Public Property HeaderFilterButtonShowMode As String
        Public Property UseDefaultRowAnimation As Boolean
        Public Property WordWrap As Boolean
        Public Property RowStyleSettings As Object
        Public ReadOnly Property Columns As New List(Of Object)
        Public ReadOnly Property GroupSummary As New List(Of Object)
    End Class

    Public Class tsGridColumn
        Inherits GridColumn
        ''' <summary>A link column: its cells open (Enlazar) with Defecto False.</summary>
        Public Property Enlace As Boolean
        ''' <summary>Template of the cells (CellTemplate).</summary>
        Public Property DataTemplate As DataTemplate
            Get
                Return CellTemplate
            End Get
            Set(value As DataTemplate)
                CellTemplate = value
            End Set
        End Property
        Public Property HorizontalAlign As String
        Public Property DisplayMember As String
        Public Property VisibleNewName As String
        Public Property Not_NullValue As Boolean
        Public Property Ordenamiento As String
    End Class

    ''' <summary>A layout item whose editor reports its validation to the screen.</summary>
    Public Class tsLayoutItem
        Inherits DevExpress.Xpf.LayoutControl.LayoutItem

        Public Shared ReadOnly PropiedadesTSProperty As DependencyProperty = DependencyProperty.Register("PropiedadesTS", GetType(PropiedadesTS), GetType(tsLayoutItem))
        ''' <summary>What the item edits. When not given, the field its editor is bound to (its EditValue, else its Text).</summary>
        Public Property PropiedadesTS As PropiedadesTS
            Get
                Dim p = CType(GetValue(PropiedadesTSProperty), PropiedadesTS)
                If p Is Nothing AndAlso TypeOf Content Is BaseEdit Then
                    Dim Campo = Pantallas.CampoEnlazado(DirectCast(Content, BaseEdit), BaseEdit.EditValueProperty)
                    If Campo IsNot Nothing Then p = New PropiedadesTS With {.NombreCampo = Campo}
                End If
                Return p
            End Get
            Set(value As PropiedadesTS)
                SetValue(PropiedadesTSProperty, value)
            End Set
        End Property

        ''' <summary>The field must have a value: an empty editor is not valid.</summary>
        Public Property EsObligatorio As Boolean
        Public Property LabelWidth As Double

        Private _Editor As BaseEdit

        Public Sub New()
            AddHandler Loaded, AddressOf Conecta
        End Sub

        Private Sub Conecta(sender As Object, e As RoutedEventArgs)
            Dim Editor = TryCast(Content, BaseEdit)
            If Editor Is _Editor Then Exit Sub
            If _Editor IsNot Nothing Then RemoveHandler _Editor.Validate, AddressOf Valida
            _Editor = Editor
            If Editor IsNot Nothing Then AddHandler Editor.Validate, AddressOf Valida
        End Sub

        Private Sub Valida(sender As Object, e As ValidationEventArgs)
            If EsObligatorio AndAlso (e.Value Is Nothing OrElse CStr(e.Value) = "") Then
                e.IsValid = False
                e.ErrorContent = "Campo obligatorio"
                Exit Sub
            End If
            Dim ap = ContenedorAp.AplicacionDe(Me)
            If ap IsNot Nothing Then ap.ValidaControl(sender, e)
        End Sub
    End Class

    Public Module modExtensiones
        ''' <summary>Adds the fields of Tipo as columns of Grid (see tsGridControl.AgregaTodosCampos).</summary>
        <Extension>
        Public Sub AgregaTodosCampos(Grid As GridControl, Tipo As Type, IncluirRelaciones As Boolean, Ocultas As Boolean)
            Dim Existentes = New HashSet(Of String)(Grid.Columns.Select(Function(c) c.FieldName), StringComparer.OrdinalIgnoreCase)
            ' Hidden extras go beside columns the grid shows; a grid that shows none shows them.
            Ocultas = Ocultas AndAlso Grid.Columns.Any(Function(c) c.Visible)
            For Each p In Tipo.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If p.GetIndexParameters.Length > 0 OrElse Existentes.Contains(p.Name) Then Continue For
                If Not IncluirRelaciones AndAlso Not EsEscalar(p.PropertyType) Then Continue For
                Grid.Columns.Add(New tsGridColumn With {.FieldName = p.Name, .Header = p.Name, .Visible = Not Ocultas})
            Next
        End Sub

        Private Function EsEscalar(t As Type) As Boolean
            t = If(Nullable.GetUnderlyingType(t), t)
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) OrElse t Is GetType(DateTimeOffset) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid)
        End Function
    End Module

    ''' <summary>Helpers the screens' frames share: read-only mode, validation results and grid layouts.</summary>
    Friend Module Pantallas

        ''' <summary>Makes the editors, text boxes, check boxes and grids under Elemento read-only (or editable).</summary>
        Sub EstableceSoloLectura(Elemento As DependencyObject, SoloLectura As Boolean)
            If TypeOf Elemento Is BaseEdit Then
                DirectCast(Elemento, BaseEdit).IsReadOnly = SoloLectura
            ElseIf TypeOf Elemento Is TextBoxBase Then
                DirectCast(Elemento, TextBoxBase).IsReadOnly = SoloLectura
            ElseIf TypeOf Elemento Is ToggleButton Then
                DirectCast(Elemento, ToggleButton).IsEnabled = Not SoloLectura
            ElseIf TypeOf Elemento Is GridControl Then
                Dim v = TryCast(DirectCast(Elemento, GridControl).View, DataViewBase)
                If v IsNot Nothing Then v.AllowEditing = Not SoloLectura
                TryCast(Elemento, tsGridControl)?.AplicaFilaNueva()
                Exit Sub
            End If
            For Each h In LogicalTreeHelper.GetChildren(Elemento).OfType(Of DependencyObject).ToList
                EstableceSoloLectura(h, SoloLectura)
            Next
        End Sub

        ''' <summary>
        ''' Applies what a ValidarControl handler answered: an ErrorValidacion is kept (the screen
        ''' will not save) and shown on the editor; without it, earlier errors of the editor go. When
        ''' the handler changed the stored value, the editor shows the record's value again.
        ''' </summary>
        Sub AplicaValidacion(Errores As ListaErroresValidacion, sender As Object, e As ValidationEventArgs, ev As ErrorValidacion, ValorOriginalCambiado As Object)
            Errores.ValidaControl(sender, ev)
            If ev IsNot Nothing Then
                e.IsValid = False
                e.ErrorContent = ev.Mensaje
            ElseIf ValorOriginalCambiado IsNot Nothing Then
                Dim Editor = TryCast(sender, BaseEdit)
                If Editor IsNot Nothing Then
                    Editor.Dispatcher.BeginInvoke(Sub() BindingOperations.GetBindingExpression(Editor, BaseEdit.EditValueProperty)?.UpdateTarget())
                End If
            End If
        End Sub

        ''' <summary>
        ''' Joins the editors of a screen to its CampoActualizado and ValidarControl, whatever their
        ''' binding and layout: each binding of the screen reports when it writes its record
        ''' (NotifyOnSourceUpdated), and an editor that is not the content of a tsLayoutItem hands
        ''' its validation to the screen as one in a tsLayoutItem does.
        ''' </summary>
        Sub ConectaCampos(Raiz As DependencyObject)
            For Each el In Descendientes(Of FrameworkElement)(Raiz).ToList
                Dim Propiedades As New List(Of DependencyProperty)
                Dim en = el.GetLocalValueEnumerator
                While en.MoveNext
                    Propiedades.Add(en.Current.Property)
                End While
                For Each p In Propiedades
                    Dim b = BindingOperations.GetBinding(el, p)
                    If b IsNot Nothing AndAlso Not b.NotifyOnSourceUpdated Then BindingOperations.SetBinding(el, p, CopiaNotificando(b))
                Next
                If TypeOf el Is BaseEdit AndAlso Not TypeOf el.Parent Is tsLayoutItem AndAlso Propiedades.Any(Function(p) BindingOperations.GetBinding(el, p) IsNot Nothing) Then
                    AddHandler DirectCast(el, BaseEdit).Validate, Sub(s, e) ContenedorAp.AplicacionDe(el)?.ValidaControl(s, e)
                End If
            Next
        End Sub

        ''' <summary>The binding b, reporting when it writes its source.</summary>
        Private Function CopiaNotificando(b As Binding) As Binding
            Dim c As New Binding With {.Path = b.Path, .XPath = b.XPath, .Mode = b.Mode, .UpdateSourceTrigger = b.UpdateSourceTrigger, .Converter = b.Converter,
                .ConverterParameter = b.ConverterParameter, .ConverterCulture = b.ConverterCulture, .StringFormat = b.StringFormat, .TargetNullValue = b.TargetNullValue,
                .FallbackValue = b.FallbackValue, .Delay = b.Delay, .IsAsync = b.IsAsync, .BindsDirectlyToSource = b.BindsDirectlyToSource, .BindingGroupName = b.BindingGroupName,
                .NotifyOnTargetUpdated = b.NotifyOnTargetUpdated, .NotifyOnValidationError = b.NotifyOnValidationError, .ValidatesOnDataErrors = b.ValidatesOnDataErrors,
                .ValidatesOnExceptions = b.ValidatesOnExceptions, .ValidatesOnNotifyDataErrors = b.ValidatesOnNotifyDataErrors,
                .UpdateSourceExceptionFilter = b.UpdateSourceExceptionFilter, .NotifyOnSourceUpdated = True}
            If b.ElementName IsNot Nothing Then c.ElementName = b.ElementName
            If b.RelativeSource IsNot Nothing Then c.RelativeSource = b.RelativeSource
            If b.Source IsNot Nothing Then c.Source = b.Source
            For Each r In b.ValidationRules
                c.ValidationRules.Add(r)
            Next
            Return c
        End Function

        ''' <summary>The field Editor is bound to through Propiedad, else through its Text (an editor bound by its Text); Nothing when neither is bound.</summary>
        Function CampoEnlazado(Editor As FrameworkElement, Propiedad As DependencyProperty) As String
            Dim b = If(Editor Is Nothing OrElse Propiedad Is Nothing, Nothing, BindingOperations.GetBinding(Editor, Propiedad))
            If b Is Nothing AndAlso TypeOf Editor Is TextEditBase Then b = BindingOperations.GetBinding(Editor, TextEditBase.TextProperty)
            Return b?.Path?.Path
        End Function

        ''' <summary>
        ''' The sender CampoActualizado and ValidarControl give the screen for an editor. The
        ''' handlers read the field from sender.Parent.PropiedadesTS (the editor's tsLayoutItem), or
        ''' take the sender as the tsLayoutItem: the sender is a layout item inside one, both with
        ''' the field of the editor's tsLayoutItem or, without one, the path of its binding of Propiedad
        ''' (else of its Text).
        ''' </summary>
        Function Remitente(Editor As Object, Propiedad As DependencyProperty) As tsLayoutItem
            Dim fe = TryCast(Editor, FrameworkElement)
            Dim Campo = TryCast(fe?.Parent, tsLayoutItem)?.PropiedadesTS
            If Campo Is Nothing Then Campo = New PropiedadesTS With {.NombreCampo = If(CampoEnlazado(fe, Propiedad), "")}
            Dim Item As New tsLayoutItem With {.PropiedadesTS = Campo}
            ' The item's Parent.
            Dim Titular As New tsLayoutItem With {.PropiedadesTS = Campo, .Content = Item}
            Return Item
        End Function

        ''' <summary>The screen's main grid: the one marked EsGridControlPrincipal, else the first tsGridControl.</summary>
        Function GridPrincipal(Raiz As DependencyObject) As tsGridControl
            Dim Grids = Descendientes(Of tsGridControl)(Raiz).ToList
            Return If(Grids.FirstOrDefault(Function(g) Comun.GetEsGridControlPrincipal(g)), Grids.FirstOrDefault)
        End Function

        Iterator Function Descendientes(Of T As DependencyObject)(Raiz As DependencyObject) As IEnumerable(Of T)
            For Each h In LogicalTreeHelper.GetChildren(Raiz).OfType(Of DependencyObject)
                If TypeOf h Is T Then Yield DirectCast(h, T)
                For Each n In Descendientes(Of T)(h)
                    Yield n
                Next
            Next
        End Function

        Private Function CodigoDiseño(Raiz As DependencyObject, Grid As tsGridControl) As String
            Return Raiz.GetType.Name & "." & If(Grid.Name, "")
        End Function

        ''' <summary>Restores the user's stored layout of the main grid, when there is one.</summary>
        Sub RestauraDiseños(Raiz As DependencyObject, Contexto As System.Data.Objects.ObjectContext, Diseño As ApCabLin.Diseño)
            Dim Grid = GridPrincipal(Raiz)
            If Diseño Is Nothing OrElse Grid Is Nothing Then Exit Sub
            Dim Descripcion As String = Nothing
            Dim Todos As Boolean = False
            Dim b = Diseño(Contexto, OperacionDiseñoEnum.DiseñoPorDefecto, CodigoDiseño(Raiz, Grid), Descripcion, Todos, Nothing)
            If b IsNot Nothing Then Grid.RestoreLayoutFromStream(New MemoryStream(b))
        End Sub

        ''' <summary>Runs a layout operation on the main grid: stores it, stores it under a name, loads one or drops the stored one.</summary>
        Sub OperacionDiseño(Raiz As DependencyObject, Contexto As System.Data.Objects.ObjectContext, Diseño As ApCabLin.Diseño, Operacion As OperacionDiseñoEnum)
            Dim Grid = GridPrincipal(Raiz)
            If Diseño Is Nothing OrElse Grid Is Nothing Then Exit Sub
            Dim Descripcion As String = Nothing
            Dim Todos As Boolean = False
            Dim Actual As Byte() = Nothing
            If Operacion = OperacionDiseñoEnum.ViewDialogoOk OrElse Operacion = OperacionDiseñoEnum.ViewDialogoSaveAs Then
                Using ms As New MemoryStream
                    Grid.SaveLayoutToStream(ms)
                    Actual = ms.ToArray
                End Using
            End If
            Dim b = Diseño(Contexto, Operacion, CodigoDiseño(Raiz, Grid), Descripcion, Todos, Actual)
            If Operacion = OperacionDiseñoEnum.ViewDialogLoad AndAlso b IsNot Nothing Then Grid.RestoreLayoutFromStream(New MemoryStream(b))
        End Sub
    End Module

End Namespace
