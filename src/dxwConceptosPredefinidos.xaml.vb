' Dialog for picking a predefined concept from the database context the caller passes in. On
' Loaded it shows a splash screen and loads every conceptosapuntes row, sorted by Descripcion,
' into the grid. The splash screen is closed whether or not the load fails. Accepting the current
' row by button, Enter or double-click stores its idConcepto and closes with DialogResult True.
' Cancel closes with False.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core

Public Class dxwConceptosPredefinidos
    Friend _bd As bdCOASVD.COASVDEntities
    Public idConcepto As Integer

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' With no current row, accept does nothing and the dialog stays open.
        If gc.CurrentItem IsNot Nothing Then
            With CType(gc.CurrentItem, bdCOASVD.conceptosapuntes)
                idConcepto = .idConcepto
            End With
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub dxwEntidades_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' An already active splash screen is reused rather than shown twice.
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            DXSplashScreen.SetState("Cargando Datos ...")

            ' ToList runs the query here, so database errors are reported by the Catch below.
            gc.ItemsSource = (From c In _bd.conceptosapuntes
                              Order By c.Descripcion).ToList
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Sub New(bd As bdCOASVD.COASVDEntities)
        InitializeComponent()

        _bd = bd
    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Enter is not marked as handled here, so after accept runs the key still goes on to the
        ' focused control.
        If e.Key = Input.Key.Enter Then btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
