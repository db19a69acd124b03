' Dialog that shows an amount plus VAT and asks for a payment type and date. The caller builds it
' with the net amount, shows it, and reads the public FechaPago and TipoPago fields only when
' DialogResult is True. The VAT rate is read once in the constructor, and the connection is closed
' right away.
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports tsl5
Imports bd = bdCOASVD

Partial Public Class dxwPagoTL

    Dim bd As COASVDEntities
    Public FechaPago As Date
    Public TipoPago As Int32

    Private Sub dxwNuevaLiqAgObj_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The combo's items come from the payment type enum, so its EditValue is expected to be
        ' the enum's integer value.
        cbTipoPago.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.pagostelematicos.TipoPagoEnum)).ToList

        cbTipoPago.Focus()

    End Sub

    Public Sub New(ByVal Importe As Double)

        InitializeComponent()

        bd = Utilidades.NuevaConexion

        ' First throws if no invoice concept has code "CAU".
        Dim iva = bd.conceptosfacturas.First(Function(x) x.Codigo = "CAU").PorcentajeIva
        ' The connection is disposed here, so the bd field cannot be used by later handlers.
        bd.Dispose()

        ' Insert code required on object creation below this point.
        Dim Total = Math.Round(Importe + Importe * iva / 100, 2, MidpointRounding.AwayFromZero)

        tbTotalFactura.EditValue = Total

        deFechaPago.EditValue = Today

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)

        ' The payment type and the payment date are both required.
        If cbTipoPago.EditValue Is Nothing Then
            DXMessageBox.Show("El tipo de pago es obligatorio", "Atención")
            Exit Sub
        End If
        If deFechaPago.EditValue Is Nothing Then
            DXMessageBox.Show("La fecha de pago es obligatoria", "Atención")
            Exit Sub
        End If

        ' DirectCast only works if EditValue holds a boxed Integer.
        TipoPago = DirectCast(cbTipoPago.EditValue, Integer)
        FechaPago = DirectCast(deFechaPago.EditValue, Date)
        Me.DialogResult = True
        Me.Close()

    End Sub

End Class
