' Modal picker for templates: the constructor stores the list, the Loaded handler binds it to the
' grid gc and focuses its search box, and the caller reads Plantilla once the dialog returns True.
' Accepting by button or double-click takes the grid's current row, while cancelling returns False
' without touching Plantilla.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports bdCOASVD
Imports tsWPF
Public Class dxwPlantillasAT
    Inherits DXWindow

    Public Plantilla As plantillastiposactuacionestramites
    Dim _Registros As List(Of plantillastiposactuacionestramites)
    ''' <summary>
    ''' Errors while binding are shown in a message box, the splash screen is closed either way, and
    ''' a failure while closing it is ignored.
    ''' </summary>
    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Registros
            gc.View.SearchControl.Focus()

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                DXSplashScreen.Close()
            Catch

            End Try
        End Try
    End Sub

    Sub New(Registros As List(Of plantillastiposactuacionestramites))
        ' esta llamada es exigida por el diseñador.
        InitializeComponent()
        _Registros = Registros
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Plantilla = gc.CurrentItem
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
