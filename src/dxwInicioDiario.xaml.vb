' Start-up dialog that collects a search text and a date range and reports the user's choice in
' Respuesta, with DialogResult True for every choice and False for the cancel command. The
' constructor sets titles and decides which option links are visible. It then reads
' ejercicioscontables through a short-lived context to prefill the dates from the periods that are
' still open. Searching checks both dates and turns the trimmed text into ExpresionBusqueda, using
' the three field-name arrays kept from construction. The caller reads Respuesta and
' ExpresionBusqueda once the dialog has closed.
Imports System.Windows
Imports System.Windows.Input
Imports bdCOASVD

Public Class dxwInicioDiario

    ''' <summary>
    ''' Stays at its default when the dialog is cancelled, because only the link and button handlers
    ''' set it.
    ''' </summary>
    Public Respuesta As tsWPF.RespuestaInicioAplicacion

    ''' <summary>
    ''' Set only by BtBuscar_Click; a blank search text gives an empty string.
    ''' </summary>
    Public ExpresionBusqueda As String

    Private _CamposBusquedaAlfabeticos As String()
    Private _CamposBusquedaAlfabeticosPorIgualdad As String()
    Private _CamposBusquedaNumericos As String()
    Private bd As COASVDEntities


    Public Sub New(Titulo As String, TituloCamposBusqueda As String,
                    CamposBusquedaAlfabeticos As String(),
                    CamposBusquedaAlfabeticosPorIgualdad As String(),
                    CamposBusquedaNumericos As String(),
                    TextoABuscar As String, PermitirNuevos As Boolean,
                       PermitirBusquedaAvanzada As Boolean,
                   Optional TextoNuevos As String = "", Optional TextoOtrasOpciones As String = "")

        ' Llamada necesaria al diseñador.
        InitializeComponent()

        ' The context exists only to read the periods below and is disposed right after the read.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)


        Me.Title = Titulo
        _CamposBusquedaAlfabeticos = CamposBusquedaAlfabeticos
        _CamposBusquedaAlfabeticosPorIgualdad = CamposBusquedaAlfabeticosPorIgualdad
        _CamposBusquedaNumericos = CamposBusquedaNumericos

        tbCamposBusqueda.Text = TituloCamposBusqueda

        teBusqueda.Text = TextoABuscar

        If PermitirBusquedaAvanzada = False Then
            tbBusquedaAvanzada.Visibility = Windows.Visibility.Collapsed
        End If

        If PermitirNuevos = False Then
            tbNuevo.Visibility = Windows.Visibility.Collapsed
        End If

        ' The whole group is hidden only when both links are disabled; the extra-options entry is
        ' shown separately below.
        If PermitirBusquedaAvanzada = False And PermitirNuevos = False Then
            lgOtrasOpciones.Visibility = Windows.Visibility.Collapsed
        End If

        ' An empty optional text leaves the label text from the markup unchanged.
        If TextoNuevos <> "" Then
            tbNuevo.Text = TextoNuevos
        End If

        If TextoOtrasOpciones <> "" Then
            tbOtrasOpciones.Text = TextoOtrasOpciones
            tbcOtrasOpciones.Visibility = Windows.Visibility.Visible
        End If


        ' ToList loads the rows before Dispose, so the later filtering runs in memory and not
        ' against the closed context.
        Dim lEj As List(Of ejercicioscontables) = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).ToList
        bd.Dispose()

        ' A period with no FechaCierre counts as open.
        Dim el As IEnumerable(Of ejercicioscontables) = lEj.Where(Function(x) x.FechaCierre Is Nothing)

        ' The range runs from the earliest start to the latest end among the open periods; with
        ' open period A (start S1, end E1) and a later period B (start S2, end E2), the range is
        ' S1 to E2. With no open period, First throws and construction fails.
        deFechaInicio.EditValue = el.OrderBy(Function(x) x.FechaInicio).First.FechaInicio
        deFechaFin.EditValue = el.OrderByDescending(Function(x) x.FechaFin).First.FechaFin

    End Sub

    Private Sub HlBusquedaAvanzada_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Respuesta = tsWPF.RespuestaInicioAplicacion.BusquedaAvanzada
        Me.Close()
    End Sub

    Private Sub HlNuevoRegistro_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Respuesta = tsWPF.RespuestaInicioAplicacion.NuevoRegistro
        Me.Close()
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)


        ' The user can clear either prefilled date, so both are checked again before searching.
        If deFechaFin.EditValue Is Nothing OrElse deFechaInicio.EditValue Is Nothing Then
            DevExpress.Xpf.Core.DXMessageBox.Show("Antes debe seleccionar  una fecha de inicio y una de fin", "Error")
            Exit Sub
        End If

        If teBusqueda.Text.Trim <> "" Then
            ' The three arrays choose which fields are matched numerically, by text, or by exact
            ' equality, and the conditions are joined with "and".
            ExpresionBusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(teBusqueda.Text.Trim, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, _CamposBusquedaAlfabeticosPorIgualdad,
                                                                          Nothing, "and")
        Else
            ExpresionBusqueda = ""
        End If


        Respuesta = tsWPF.RespuestaInicioAplicacion.Buscar
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The cancel command closes the window without setting Respuesta or ExpresionBusqueda.
    ''' </summary>
    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwInicioAplicacion_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.Focus()
    End Sub

    Private Sub HlOtrasOpciones_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Respuesta = tsWPF.RespuestaInicioAplicacion.OtrasOpciones
        Me.Close()
    End Sub
End Class
