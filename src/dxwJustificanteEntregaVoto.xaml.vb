' Modal dialog that lists the given colegiados in the grid and asks for the name of the person
' handing in the votes. Accepting stores the typed name in PersonaQueEntrega and sets DialogResult
' to True, so the caller reads the name after the dialog closes.
Imports System.Windows
Imports System.Windows.Input
Imports bdCOASVD
Imports DevExpress.Xpf.Core

Public Class dxwJustificanteEntregaVoto
    Private _ListaColegiados As List(Of Colegiados)
    Friend PersonaQueEntrega As String
    Friend _bd As COASVDEntities

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        PersonaQueEntrega = tePersona.EditText
        Me.DialogResult = True
        Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Close()
    End Sub

    Private Sub dxwMunicipios_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _ListaColegiados
            tePersona.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Sub New(ListadoColegiados As List(Of Colegiados))
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        _ListaColegiados = ListadoColegiados
    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Return Then
            e.Handled = True
            ' Enter acts as Accept from any control. Marking the key handled first stops the
            ' focused editor from also processing it.
            btAceptar_Click(Nothing, Nothing)
        End If

    End Sub

End Class
