' A dialog for picking cost breakdown rows from another document. It reuses the document browser
' `ucDoc` and limits it to documents with uses. When a document is given, the browser is prefilled
' with that document's case number and searched. Moving to a document row loads that document's
' `desglosedocumentos` into the lower grid. Accepting needs at least one selected row; the
' selection is copied into `ld` before the dialog closes with a true result.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdCOASVD

Public Class dxwCopiaUsos

    Dim _bd As COASVDEntities
    Dim _Doc As Documentos
    ''' <summary>
    ''' Stays Nothing unless the user accepts, so callers should read it only after `ShowDialog`
    ''' returns True.
    ''' </summary>
    Friend ld As List(Of desglosedocumentos)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ucDoc.teBusqueda.Focus()
    End Sub


    Public Sub New(bd As COASVDEntities, doc As Documentos)

        ' Llamada necesaria para diseñador.
        InitializeComponent()
        _bd = bd
        _Doc = doc
        ucDoc.lgCamposBusqueda.Visibility = Windows.Visibility.Collapsed
        ucDoc.tvDocumentos.ShowGroupPanel = False
        ucDoc.tvDocumentos.ShowTotalSummary = False
        ucDoc.SoloConUsos = True
        ' The handler is attached before the browser loads, so every later change of the current
        ' document refreshes the breakdown grid.
        AddHandler ucDoc.gc.CurrentItemChanged, AddressOf gcCambiado
        ' The browser needs its context first, then its main data context, then its loaded step,
        ' before any search runs.
        ucDoc.ObtieneBD()
        ucDoc.EstableceDCPrincipal()
        ucDoc.Cargado()
        ucDoc.gcNED.CellTemplate = Nothing
        If doc IsNot Nothing Then
            ucDoc.teBusqueda.Text = doc.Trabajos.NumeroExpediente
            ' The search runs only when a source document was given; otherwise the browser opens
            ' empty for manual search.
            ucDoc.ObtieneDocumentosAsync(False)
        End If
    End Sub

    Private Sub gcCambiado(sender As Object, e As CurrentItemChangedEventArgs)
        Dim docs As DocumentosExtendidos = ucDoc.gc.CurrentItem
        If docs IsNot Nothing Then
            ' A deferred query on `_bd`, run when the grid enumerates it. If the current row
            ' becomes Nothing, the previous breakdowns stay shown.
            gcDesgloseDocumentos.ItemsSource = From x In _bd.desglosedocumentos Where x.calculoscostesvisado.idDocumento = docs.idDocumento
        End If
    End Sub


    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        If gcDesgloseDocumentos.ElementosSeleccionados Is Nothing OrElse gcDesgloseDocumentos.ElementosSeleccionados.Count = 0 Then
            DXMessageBox.Show("Seleccione primero los desgloses a importar", "Atención")
            Return
        End If
        ' The grid's selected items are copied into a new list, so `ld` keeps its rows after the
        ' window closes.
        ld = gcDesgloseDocumentos.ElementosSeleccionados.Cast(Of desglosedocumentos).ToList
        DialogResult = True
        Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
End Class
