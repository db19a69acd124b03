' Password prompt dialog whose first button closes it with DialogResult True and whose second
' closes it with False.
Imports System.Windows
Imports DevExpress.Xpf.Core

''' <summary>
''' Lógica de interacción para dxwContrasenna.xaml
''' </summary>
Partial Public Class dxwContrasenna
    Inherits DXWindow

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        DialogResult = True
        Close()
    End Sub
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        DialogResult = False
        Close()
    End Sub
    Private Sub dxwContrasenna_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Focus goes straight to the password box so typing can start at once.
        pbeContrasenna.Focus()
    End Sub
End Class
