' Asks for a posting date in a dialog, prefilled with a default and accepted only when it falls
' between two limits given to the constructor. The caller should read Fecha only after the dialog
' reports a True DialogResult. A date outside the limits shows an error and leaves the dialog
' open.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors


Public Class dxwFechaContabilizacion

    ''' <summary>
    ''' Set only when Aceptar is pressed, so it keeps its previous value after a cancel.
    ''' </summary>
    Public Fecha As Date
    Private _FechaLimiteInicio As Date
    Private _FechaLimiteFin As Date

    Public Sub New(ByVal Titulo As String, ByVal FechaDefecto As Date, ByVal FechaLimiteInicio As Date, ByVal FechaLimiteFin As Date)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        Me.Title = Titulo
        deFecha.EditValue = FechaDefecto
        _FechaLimiteInicio = FechaLimiteInicio
        _FechaLimiteFin = FechaLimiteFin

    End Sub

    Private Sub dxwInicioAplicacion_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        deFecha.Focus()
    End Sub

    Private Sub BtAceptar_Click(sender As Object, e As RoutedEventArgs)

        Fecha = CDate(deFecha.EditValue)
        ' Both limits are inclusive, and the comparison includes the time of day. A limit stored
        ' at midnight therefore rejects a later time on that same day.
        If Fecha >= _FechaLimiteInicio And Fecha <= _FechaLimiteFin Then
            Me.DialogResult = True
            Me.Close()
        Else
            ' DialogResult is not set here, so the user can correct the date and try again.
            DXMessageBox.Show("La fecha de contabilización debe estar entre " + _FechaLimiteInicio.ToString("dd-MM-yyyy") + " - " + _FechaLimiteFin.ToString("dd-MM-yyyy"), "Error")
        End If

    End Sub

    Private Sub BtCancelar_Click(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

End Class
