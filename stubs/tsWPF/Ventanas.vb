' Working replacement of tsWPF's windows, written from their callers in VelreRex and built in code:
' the window that hosts a screen (dxwGenerica), the date range, text and amount dialogs, the message
' window, the grid layout chooser, the splash screens and the PDF viewer tab.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DevExpress.Xpf.Core

Namespace tsWPF

    ''' <summary>Builds the small pieces the dialogs share.</summary>
    Friend Module Dialogos
        ''' <summary>A vertical panel with the content and an OK / Cancel row; OK runs Aceptar, which says whether the window may close.</summary>
        Function Marco(Ventana As Window, Contenido As UIElement, Aceptar As Func(Of Boolean)) As UIElement
            Dim Botones As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            Dim Ok As New Button With {.Content = "Aceptar", .IsDefault = True, .MinWidth = 80, .Margin = New Thickness(0, 0, 8, 0)}
            Dim Cancelar As New Button With {.Content = "Cancelar", .IsCancel = True, .MinWidth = 80}
            AddHandler Ok.Click, Sub(s, e) If Aceptar() Then Ventana.DialogResult = True
            Botones.Children.Add(Ok)
            Botones.Children.Add(Cancelar)
            Dim Panel As New DockPanel With {.Margin = New Thickness(10)}
            DockPanel.SetDock(Botones, Dock.Bottom)
            Panel.Children.Add(Botones)
            Panel.Children.Add(Contenido)
            Return Panel
        End Function
    End Module

    ''' <summary>A window that shows a screen with its toolbar (tsUserControl.AbreVentanaGenerica).</summary>
    Public Class dxwGenerica
        Inherits DXWindow

        Friend Sub New(Contenedor As ContenedorAp)
            Width = 900
            Height = 650
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            Content = Contenedor
            AddHandler Closing, Sub(s, e)
                                    Dim uc = TryCast(Contenedor.Aplicacion, tsUserControl)
                                    If uc Is Nothing Then Exit Sub
                                    If tsUserControl.HayCambios(uc.Contexto) AndAlso DXMessageBox.Show("Hay cambios sin guardar. ¿Desea cerrar sin guardar?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
                                        e.Cancel = True
                                    Else
                                        uc.Libera()
                                    End If
                                End Sub
        End Sub
    End Class

    ''' <summary>Asks for a date range. FechaInicial / FechaFinal hold the answer; each can be required.</summary>
    Public Class dxwIntervaloFechas
        Inherits DXWindow

        Public Property FechaInicial As Date?
        Public Property FechaFinal As Date?

        Public Sub New(FechaInicial As Date?, FechaFinal As Date?, Titulo As String, InicialObligatoria As Boolean, FinalObligatoria As Boolean)
            Title = Titulo
            SizeToContent = SizeToContent.WidthAndHeight
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            Dim dpInicio As New DatePicker With {.SelectedDate = FechaInicial, .Margin = New Thickness(0, 0, 0, 6)}
            Dim dpFin As New DatePicker With {.SelectedDate = FechaFinal}
            Dim Campos As New StackPanel With {.MinWidth = 260}
            Campos.Children.Add(New TextBlock With {.Text = "Desde"})
            Campos.Children.Add(dpInicio)
            Campos.Children.Add(New TextBlock With {.Text = "Hasta"})
            Campos.Children.Add(dpFin)
            Content = Marco(Me, Campos, Function()
                                            If (InicialObligatoria AndAlso Not dpInicio.SelectedDate.HasValue) OrElse (FinalObligatoria AndAlso Not dpFin.SelectedDate.HasValue) Then
                                                DXMessageBox.Show("Indique las dos fechas", Titulo)
                                                Return False
                                            End If
                                            If dpInicio.SelectedDate.HasValue AndAlso dpFin.SelectedDate.HasValue AndAlso dpInicio.SelectedDate > dpFin.SelectedDate Then
                                                DXMessageBox.Show("La fecha inicial es posterior a la final", Titulo)
                                                Return False
                                            End If
                                            Me.FechaInicial = dpInicio.SelectedDate
                                            Me.FechaFinal = dpFin.SelectedDate
                                            Return True
                                        End Function)
        End Sub
    End Class

    ''' <summary>Asks for a text, on one line or (Memo) several. Valor holds the answer.</summary>
    Public Class tsInputBox
        Inherits DXWindow

        Public Property Valor As String

        Public Sub New(Titulo As String, ValorInicial As String, Optional Modo As InputBoxMultilineMode = InputBoxMultilineMode.Linea)
            Title = Titulo
            Width = 420
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            Dim tb As New TextBox With {.Text = ValorInicial}
            If Modo = InputBoxMultilineMode.Memo Then
                tb.AcceptsReturn = True
                tb.TextWrapping = TextWrapping.Wrap
                tb.Height = 120
                tb.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            End If
            Content = Marco(Me, tb, Function()
                                        Valor = tb.Text
                                        Return True
                                    End Function)
            AddHandler Loaded, Sub(s, e) tb.Focus()
        End Sub
    End Class

    ''' <summary>Asks for an amount not lower than ValorMinimo. Valor holds the answer.</summary>
    Public Class tsInputBoxImporte
        Inherits DXWindow

        Public Property Valor As Decimal

        Public Sub New(Titulo As String, ValorInicial As Decimal?, ValorMinimo As Decimal)
            Title = Titulo
            Width = 300
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            Dim tb As New TextBox With {.Text = If(ValorInicial.HasValue, ValorInicial.Value.ToString("N2", CultureInfo.CurrentCulture), ""), .TextAlignment = TextAlignment.Right}
            Content = Marco(Me, tb, Function()
                                        Dim v As Decimal
                                        If Not Decimal.TryParse(tb.Text, NumberStyles.Number, CultureInfo.CurrentCulture, v) OrElse v < ValorMinimo Then
                                            DXMessageBox.Show("Indique un importe válido, no menor que " & ValorMinimo.ToString("N2", CultureInfo.CurrentCulture), Titulo)
                                            Return False
                                        End If
                                        Valor = v
                                        Return True
                                    End Function)
        End Sub
    End Class

    ''' <summary>Shows a long text (Texto) under a heading (Titulo).</summary>
    Public Class VentanaMensajes
        Inherits DXWindow

        Public ReadOnly Titulo As New Label With {.FontWeight = FontWeights.Bold}
        Public ReadOnly Texto As New TextBox With {.IsReadOnly = True, .TextWrapping = TextWrapping.Wrap, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}

        Public Sub New()
            Width = 700
            Height = 500
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            Dim Panel As New DockPanel With {.Margin = New Thickness(10)}
            Dim Cerrar As New Button With {.Content = "Cerrar", .IsCancel = True, .MinWidth = 80, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            DockPanel.SetDock(Titulo, Dock.Top)
            DockPanel.SetDock(Cerrar, Dock.Bottom)
            Panel.Children.Add(Titulo)
            Panel.Children.Add(Cerrar)
            Panel.Children.Add(Texto)
            Content = Panel
        End Sub
    End Class

    ''' <summary>
    ''' Chooses a stored grid layout (Cargar) or names the layout to store. The answer is in
    ''' _IdDiseño (Nothing: a new layout named _Descripcion), _Descripcion and _TodosLosUsuarios.
    ''' </summary>
    Public Class dxwDiseñoColumnas
        Inherits DXWindow

        Public _IdDiseño As Integer?
        Public _Descripcion As String
        Public _TodosLosUsuarios As Boolean

        Public Sub New(CodigoAplicacion As String, Descripcion As String, TodosLosUsuarios As Boolean, Cargar As Boolean, Diseños As List(Of DiseñoGuardado), Eliminar As Action(Of Integer))
            Title = If(Cargar, "Cargar diseño", "Guardar diseño como") & " - " & CodigoAplicacion
            Width = 420
            Height = 420
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            Dim Lista As New ListBox With {.ItemsSource = Diseños, .DisplayMemberPath = "Descripcion", .Height = 220}
            Dim tbNombre As New TextBox With {.Text = Descripcion, .IsEnabled = Not Cargar}
            Dim cbTodos As New CheckBox With {.Content = "Para todos los usuarios", .IsChecked = TodosLosUsuarios, .IsEnabled = Not Cargar, .Margin = New Thickness(0, 6, 0, 0)}
            Dim btEliminar As New Button With {.Content = "Eliminar diseño", .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 6, 0, 0)}
            AddHandler Lista.SelectionChanged, Sub(s, e)
                                                   Dim d = TryCast(Lista.SelectedItem, DiseñoGuardado)
                                                   If d Is Nothing Then Exit Sub
                                                   tbNombre.Text = d.Descripcion
                                                   cbTodos.IsChecked = d.TodosLosUsuarios
                                               End Sub
            AddHandler btEliminar.Click, Sub(s, e)
                                             Dim d = TryCast(Lista.SelectedItem, DiseñoGuardado)
                                             If d Is Nothing OrElse Not d.idDiseño.HasValue OrElse Eliminar Is Nothing Then Exit Sub
                                             If DXMessageBox.Show("¿Eliminar el diseño " & d.Descripcion & "?", Title, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Exit Sub
                                             Eliminar(d.idDiseño.Value)
                                             Diseños.Remove(d)
                                             Lista.Items.Refresh()
                                         End Sub
            Dim Campos As New StackPanel
            Campos.Children.Add(Lista)
            Campos.Children.Add(btEliminar)
            Campos.Children.Add(New TextBlock With {.Text = "Descripción", .Margin = New Thickness(0, 6, 0, 0)})
            Campos.Children.Add(tbNombre)
            Campos.Children.Add(cbTodos)
            Content = Marco(Me, Campos, Function()
                                            Dim d = TryCast(Lista.SelectedItem, DiseñoGuardado)
                                            If Cargar AndAlso d Is Nothing Then Return False
                                            If Not Cargar AndAlso tbNombre.Text.Trim = "" Then Return False
                                            ' Saving under the name of a stored layout overwrites it.
                                            If Not Cargar AndAlso (d Is Nothing OrElse d.Descripcion <> tbNombre.Text.Trim) Then d = Diseños.FirstOrDefault(Function(x) String.Equals(x.Descripcion, tbNombre.Text.Trim, StringComparison.OrdinalIgnoreCase))
                                            _IdDiseño = If(d Is Nothing, Nothing, d.idDiseño)
                                            _Descripcion = If(d Is Nothing, tbNombre.Text.Trim, d.Descripcion)
                                            _TodosLosUsuarios = If(Cargar AndAlso d IsNot Nothing, d.TodosLosUsuarios, cbTodos.IsChecked.GetValueOrDefault)
                                            Return True
                                        End Function)
        End Sub
    End Class

    ''' <summary>The splash shown while a long task runs; DXSplashScreen.SetState sets the text it shows.</summary>
    Public Class SplashScreenJalberen
        Inherits Window
        Implements ISplashScreen

        Private ReadOnly Barra As New ProgressBar With {.Height = 12, .IsIndeterminate = True, .Margin = New Thickness(0, 10, 0, 0)}

        Public Sub New()
            WindowStyle = WindowStyle.None
            ResizeMode = ResizeMode.NoResize
            ShowInTaskbar = False
            Topmost = True
            Width = 380
            SizeToContent = SizeToContent.Height
            Dim Texto As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontSize = 14}
            Texto.SetBinding(TextBlock.TextProperty, New Binding With {.FallbackValue = "Cargando..."})
            Dim Panel As New StackPanel With {.Margin = New Thickness(20)}
            Panel.Children.Add(Texto)
            Panel.Children.Add(Barra)
            Content = Panel
        End Sub

        Public Sub Progress(value As Double) Implements ISplashScreen.Progress
            Barra.Value = value
        End Sub

        Public Sub Progress(value As Double, maxValue As Double) Implements ISplashScreen.Progress
            Barra.Maximum = maxValue
            Barra.Value = value
        End Sub

        Public Sub CloseSplashScreen() Implements ISplashScreen.CloseSplashScreen
            Close()
        End Sub

        Public Sub SetProgressState(isIndeterminate As Boolean) Implements ISplashScreen.SetProgressState
            Barra.IsIndeterminate = isIndeterminate
        End Sub
    End Class

    ''' <summary>The same splash under the maker's other name.</summary>
    Public Class SplashScreenTecnosis
        Inherits SplashScreenJalberen
    End Class

    ''' <summary>A tab that shows a PDF (from a temporary copy of the stream).</summary>
    Public Class ucPDFViewer
        Inherits UserControl

        Public ReadOnly Property Fichero As String

        Public Sub New(Documento As Stream, Grupo As DevExpress.Xpf.Docking.DocumentGroup, Titulo As String)
            _Fichero = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".pdf")
            Using f = File.Create(Fichero)
                Documento.CopyTo(f)
            End Using
            Dim Navegador As New WebBrowser
            Content = Navegador
            Navegador.Navigate(New Uri(Fichero))
            tsUserControl.AñadePestaña(Grupo, New DevExpress.Xpf.Docking.DocumentPanel With {.Caption = Titulo, .Content = Me})
        End Sub
    End Class

End Namespace
