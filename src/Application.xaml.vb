''' <summary>
''' Catches exceptions left unhandled on the UI dispatcher, closing any active splash screen, then
''' logging the exception and showing its message to the user.
''' </summary>
Public Class Application

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
    End Sub

    Private Sub App_DispatcherUnhandledException(sender As Object,
 e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) _
 Handles Me.DispatcherUnhandledException

        If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
            DevExpress.Xpf.Core.DXSplashScreen.Close()
        End If
        ' Logging comes before the message box, so the error is recorded even while the dialog
        ' waits.
        Comun.ErrorNoControladoAp("App_DispatcherUnhandledException", e.Exception)
        DevExpress.Xpf.Core.DXMessageBox.Show(e.Exception.Message, "Error")
    End Sub

End Class
