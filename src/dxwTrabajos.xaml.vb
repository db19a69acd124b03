' Dialog for picking a work record: the caller passes an entity context, a list of members for the
' combo and an optional preselected member. The user searches by text, date range, a pending flag
' and member, and results fill the grid as TrabajosExtendidos rows. On accept, the chosen row's id
' is looked up again in the context and exposed through RegistrosSeleccionado with DialogResult
' True.
Imports System.Data.Entity
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports bdCOASVD
Imports System.Windows.Input
Imports DevExpress.Xpf.Core
Imports tsWPF
Imports DevExpress.Xpf.Editors

Public Class dxwTrabajos

    Dim _bd As COASVDEntities
    Dim _idColegiado As Integer?
    Dim _lColegiados As List(Of ColegiadoReducido)
    ''' <summary>
    ''' Set only on accept; the caller reads it after ShowDialog returns True.
    ''' </summary>
    Friend RegistrosSeleccionado As Trabajos

    ''' <summary>
    ''' Runs after the constructor, so the combo is filled from the list and the preselection passed
    ''' to it.
    ''' </summary>
    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        teBusqueda.Focus()
        cbColegiado.ItemsSource = _lColegiados
        cbColegiado.EditValue = _idColegiado
    End Sub

    ''' <summary>
    ''' Stores the arguments for Loaded and later searches; the start date defaults to 90 days
    ''' before today and no end date is set.
    ''' </summary>
    Public Sub New(bd As COASVDEntities, lColegiados As List(Of ColegiadoReducido), idColegiado As Integer?)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        _bd = bd
        _idColegiado = idColegiado
        _lColegiados = lColegiados

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        teFechaInicio.EditValue = Today.AddDays(-90)
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Either condition means nothing is picked yet: no search has run, or the grid has no
        ' current row.
        If gcTrabajos.ItemsSource Is Nothing Or gcTrabajos.CurrentItem Is Nothing Then
            DXMessageBox.Show("Seleccione primero el trabajo", "Atención")
            Return
        End If
        Dim axc As TrabajosExtendidos = CType(gcTrabajos.CurrentItem, TrabajosExtendidos)
        ' Gives the caller the Trabajos entity from the shared context rather than the grid's
        ' TrabajosExtendidos row; First expects the id to exist.
        RegistrosSeleccionado = (From x In _bd.Trabajos Where x.idTrabajo = axc.idTrabajo).First()
        DialogResult = True
        Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Double-clicking a row takes the same path as Accept, including the selection check.
        btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            ' Empty input is reported by the Catch block below; no splash is open yet at that
            ' point.
            If TextoBusqueda.Trim = "" Then Throw New Exception("Introduzca datos en el campo de búsqueda")
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(startupLocation:=WindowStartupLocation.CenterScreen)
            End If
            DXSplashScreen.SetState("Buscando Trabajos ...")

            Dim lTrabajos As List(Of TrabajosExtendidos) = New List(Of TrabajosExtendidos)
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            Dim SoloPendientes As Boolean
            Dim idColegiado As Integer?

            ' The two negations cancel, so the query receives the checkbox state itself.
            SoloPendientes = Not cbSoloPendientes.IsChecked
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue
            idColegiado = cbColegiado.EditValue

            lTrabajos = TrabajosExtendidos.ObtieneTrabajosExtendidos(_bd, FechaInicio, FechaFin, Not SoloPendientes, idColegiado, TextoBusqueda)

            ' The same list backs both the grid and the window's bindings.
            gcTrabajos.ItemsSource = lTrabajos
            DataContext = lTrabajos
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub biBuscarColegiado_Click(sender As Object, e As RoutedEventArgs)
        ' The picker shares this window's context; its member replaces the combo value only when
        ' it returns True.
        Dim ventana As New dxwColegiados(_bd)
        If ventana.ShowDialog Then
            cbColegiado.EditValue = ventana.idColegiado
        End If
    End Sub

    Private Sub btCancelarcol_Click(sender As Object, e As RoutedEventArgs)
        cbColegiado.EditValue = Nothing
    End Sub
End Class
