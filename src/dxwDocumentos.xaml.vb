' A modal dialog for picking documents. On load it focuses the search box and fills the colegiado
' combo from the list given to the constructor, preselecting the given id. The search button
' queries DocumentosExtendidos with the typed text and the optional colegiado, behind a splash
' screen, and binds the result to the grid. Accepting, by button or grid double-click, needs at
' least one selected row and copies the selection into RegistrosSeleccionados before closing with
' DialogResult True.
Imports System.Windows
Imports System.Linq.Dynamic
Imports DevExpress.Xpf.Core
Imports bdCOASVD
Imports DevExpress.Xpf.Editors
Imports DevExpress.XtraScheduler.Native

Public Class dxwDocumentos

    Private _bd As COASVDEntities
    Private _idColegiado As Integer?
    Private _lColegiados As List(Of ColegiadoReducido)
    ''' <summary>
    ''' Assigned only in btAceptar_Click, just before DialogResult becomes True, so it is meaningful
    ''' only after a True result.
    ''' </summary>
    Friend RegistrosSeleccionados As List(Of DocumentosExtendidos)



    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.Focus()
        cbColegiado.ItemsSource = _lColegiados

        ' Runs after ItemsSource is set so the preselected id can be matched; a Nothing id leaves
        ' the combo empty.
        cbColegiado.EditValue = _idColegiado
    End Sub

    Sub New(bd As COASVDEntities, lColegiados As List(Of ColegiadoReducido), idColegiado As Integer?)
        InitializeComponent()
        _bd = bd
        _idColegiado = idColegiado
        _lColegiados = lColegiados
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' ItemsSource stays Nothing until the first search, so this also blocks accepting before
        ' any search has run.
        If gc.ItemsSource Is Nothing OrElse gc.ElementosSeleccionados.Count = 0 Then
            DXMessageBox.Show("Seleccione primero los registros a añadir", "Atención")
            Exit Sub
        End If
        ' Sorting by idDocumento makes the output order independent of the order in which rows
        ' were clicked.
        RegistrosSeleccionados = (From L As DocumentosExtendidos In gc.ElementosSeleccionados Order By L.idDocumento).ToList
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        ' Passing Nothing is harmless because btAceptar_Click never reads its arguments, and the
        ' same selection check still applies.
        btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Shown only when not already active, to avoid a second splash over an open one.
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
            End If
            DXSplashScreen.SetState("Buscando Documentos ...")

            ' Kept as an empty string rather than Nothing when the box is blank.
            Dim TextoBusquedaRapida As String = ""
            If teBusqueda.EditValue IsNot Nothing Then
                TextoBusquedaRapida = CStr(teBusqueda.EditValue)
            End If

            Dim idColegiado As Integer?

            ' With an empty combo, idColegiado stays Nothing and is passed on as such.
            If Me.cbColegiado.EditValue IsNot Nothing Then
                idColegiado = CType(cbColegiado.EditValue, Integer?)
            End If

            Dim lDocumentos = DocumentosExtendidos.ObtieneDocumentosExtendidos(_bd, Nothing, False, Nothing, Nothing, True, idColegiado, Nothing, Nothing, TextoBusquedaRapida, False)
            gc.ItemsSource = lDocumentos
            DXSplashScreen.Close()
        Catch ex As Exception
            Comun.ErrorNoControlado("dxwDocumentos", ex)
            ' The error may come before or after the splash closed, so it is closed only if still
            ' active.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub biBuscarColegiado_Click(sender As Object, e As RoutedEventArgs)
        ' Abro la ventana de selección.

        Dim dxW As New dxwColegiados(_bd)
        ' ShowDialog returns a nullable Boolean; only a True result changes the combo.
        If dxW.ShowDialog Then
            cbColegiado.EditValue = dxW.idColegiado
        End If
    End Sub

    Private Sub btCancelarcol_Click(sender As Object, e As RoutedEventArgs)
        cbColegiado.EditValue = Nothing
    End Sub
End Class
