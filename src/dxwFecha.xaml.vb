Imports System.Windows
Imports DevExpress.Xpf.Core

''' <summary>
''' Asks for one date (ucColegiados' "Fecha referencia"). The caller reads Fecha after
''' DialogResult True.
''' </summary>
Public Class dxwFecha

    ''' <summary>
    ''' Set on Aceptar. An empty editor gives Date.MinValue, which only happens when the date is
    ''' not required.
    ''' </summary>
    Public Fecha As Date
    Private _Obligatoria As Boolean

    Public Sub New(ByVal FechaDefecto As Date, ByVal Titulo As String, ByVal Obligatoria As Boolean)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        Me.Title = Titulo
        deFecha.EditValue = FechaDefecto
        _Obligatoria = Obligatoria

    End Sub

    Private Sub dxwFecha_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        deFecha.Focus()
    End Sub

    Private Sub BtAceptar_Click(sender As Object, e As RoutedEventArgs)

        ' A required date cannot be left empty.
        If _Obligatoria AndAlso deFecha.EditValue Is Nothing Then
            DXMessageBox.Show("La fecha es obligatoria", "Atención")
            Exit Sub
        End If
        Fecha = CDate(deFecha.EditValue)
        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub BtCancelar_Click(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

End Class
