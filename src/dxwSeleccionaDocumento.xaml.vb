' Dialog for picking one document in the embedded ucDoc control. If a document is passed in, the
' search is filled with its case number and a search starts. Accepting stores the chosen row's
' idDocumento in _idDocumento for the caller.
Imports System.Windows
Imports bd = BdSolderelVD
Partial Public Class dxwSeleccionaDocumento

    Dim _bd As bdCOASVD.COASVDEntities
    Dim _Doc As bdCOASVD.Documentos
    Friend _idDocumento As Int32

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ucDoc.teBusqueda.Focus()

    End Sub

    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities, ByVal doc As bdCOASVD.Documentos)

        ' Llamada necesaria para diseñador.
        InitializeComponent()

        _bd = bd
        _Doc = doc

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        ucDoc.ObtieneBD()
        ucDoc.EstableceDCPrincipal(False, False, False)
        ucDoc.Cargado()
        ' Clears the cell template of the gcNED column in this dialog.
        ucDoc.gcNED.CellTemplate = Nothing

        If doc IsNot Nothing Then
            ucDoc.teBusqueda.Text = doc.Trabajos.NumeroExpediente
            ' The search runs asynchronously, so the grid may still be empty when the window first
            ' shows.
            ucDoc.ObtieneDocumentosAsync(False)

        End If

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)

        If ucDoc.gc.ItemsSource Is Nothing OrElse ucDoc.gc.CurrentItem Is Nothing Then
            DevExpress.Xpf.Core.DXMessageBox.Show("Seleccione primero los el documento", "Atención")
            Exit Sub
        End If

        ' The cast throws unless the current grid row is a DocumentosExtendidos.
        _idDocumento = CType(ucDoc.gc.CurrentItem, bdCOASVD.DocumentosExtendidos).idDocumento

        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

End Class
