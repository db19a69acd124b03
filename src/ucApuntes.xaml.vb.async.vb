' Loads the statement rows, reading search text and dates from the controls on the UI thread. It
' runs ObtieneApuntes either on a worker thread or inline behind a splash screen, then binds the
' result to the grid.
Partial Public Class ucApuntes

    Public Async Sub ObtieneApuntesAsync(ByVal bd As bdCOASVD.COASVDEntities, Background As Boolean)
        Try
            Dim Apuntes As New List(Of ApunteExtracto)
            Dim Textobusqueda As String = teBusqueda.Text.Trim
            ' A null date makes .Value throw, and the catch below shows it in a message box.
            Dim FechaInicio As Date? = deFechaInicio.EditValue
            Dim FechaFin As Date? = deFechaFin.EditValue

            If Background Then
                ' Only this path disables the container. Finally re-enables it on both paths.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   Apuntes = ObtieneApuntes(bd, Background, Textobusqueda, FechaInicio.Value, FechaFin.Value)
                               End Sub)


            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Apuntes ...")

                Apuntes = ObtieneApuntes(bd, Background, Textobusqueda, FechaInicio.Value, FechaFin.Value)
            End If

            ' After Await execution is back on the UI thread, so the grid can be bound here.
            gc.ItemsSource = Apuntes
            DataContext = Apuntes

            Me.gc.ExpandAllGroups()

        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")

        Finally
            Me.ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try

    End Sub
End Class
