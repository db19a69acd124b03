' Working replacement of InformesSOLDEREL's Factura, written from its callers in VelreRex: the data of an issued
' invoice as its print template reads it.
Namespace InformesSOLDEREL
    ''' <summary>An issued invoice as its template reads it: header, lines, one row per VAT rate and totals.</summary>
    Public Class Factura
        Public Property NumeroFactura As String
        Public Property Serie As String
        Public Property FechaFactura As Date
        Public Property FechaPago As Date?
        ''' <summary>Number of the invoice that this one rectifies, if any.</summary>
        Public Property FacturaRectificada As String
        Public Property RazonSocial As String
        Public Property NIF As String
        Public Property Domicilio As String
        Public Property CodigoPostal As String
        Public Property Poblacion As String
        Public Property Provincia As String
        Public Property Nacion As String
        Public Property Observaciones As String
        Public Property Lineas As New List(Of LineaFactura)
        Public Property Impuestos As New List(Of ImpuestoFactura)
        Public Property BaseImponible As Decimal
        Public Property TotalIVA As Decimal
        Public Property PorcentajeIRPF As Decimal
        Public Property CuotaIRPF As Decimal
        Public Property TotalFactura As Decimal
        Public Property ImportePagado As Decimal
        Public Property ImportePendiente As Decimal

        ''' <summary>The print data of each invoice, in the same order.</summary>
        Public Shared Function RellenaFactura(Facturas As IEnumerable(Of bdCOASVD.facturasemitidas)) As List(Of Factura)
            Dim r As New List(Of Factura)
            For Each f In Facturas
                Dim d As New Factura With {
                    .NumeroFactura = f.NumeroFactura, .Serie = If(f.seriesfacturas Is Nothing, "", f.seriesfacturas.Descripcion),
                    .FechaFactura = If(f.FechaFactura, f.FechaEmision), .FechaPago = f.FechaPago,
                    .FacturaRectificada = If(f.facturasemitidas2 Is Nothing, "", f.facturasemitidas2.NumeroFactura),
                    .RazonSocial = f.RazonSocial, .NIF = f.NIF, .Domicilio = f.Domicilio, .CodigoPostal = f.CodigoPostal, .Poblacion = f.Poblacion,
                    .Provincia = f.Provincia, .Nacion = f.Nacion, .Observaciones = f.Observaciones,
                    .BaseImponible = f.BaseImponible, .TotalIVA = f.TotalIVA, .PorcentajeIRPF = f.PorcentajeIRPF, .CuotaIRPF = f.CuotaIRPF,
                    .TotalFactura = f.TotalFactura, .ImportePagado = f.ImportePagado, .ImportePendiente = f.TotalFactura - f.ImportePagado}
                For Each l In f.detallesfacturasemitidas.OrderBy(Function(x) x.idDetalle)
                    d.Lineas.Add(New LineaFactura With {.Descripcion = l.Descripcion, .Cantidad = l.Cantidad, .Importe = l.Importe, .PorcentajeIVA = l.PorcentajeIVA,
                        .PrecioUnitario = If(l.Cantidad = 0, l.Importe, Math.Round(l.Importe / l.Cantidad, 2))})
                Next
                For Each i In {New ImpuestoFactura With {.PorcentajeIVA = f.PorcentajeIVA1, .BaseImponible = f.BaseImponible1, .CuotaIVA = f.ImporteIVA1},
                               New ImpuestoFactura With {.PorcentajeIVA = f.PorcentajeIVA2, .BaseImponible = f.BaseImponible2, .CuotaIVA = f.ImporteIVA2},
                               New ImpuestoFactura With {.PorcentajeIVA = f.PorcentajeIVA3, .BaseImponible = f.BaseImponible3, .CuotaIVA = f.ImporteIVA3}}
                    If i.BaseImponible <> 0 OrElse i.CuotaIVA <> 0 Then d.Impuestos.Add(i)
                Next
                r.Add(d)
            Next
            Return r
        End Function
    End Class

    Public Class LineaFactura
        Public Property Descripcion As String
        Public Property Cantidad As Decimal
        Public Property PrecioUnitario As Decimal
        Public Property Importe As Decimal
        Public Property PorcentajeIVA As Decimal
    End Class

    Public Class ImpuestoFactura
        Public Property PorcentajeIVA As Decimal
        Public Property BaseImponible As Decimal
        Public Property CuotaIVA As Decimal
    End Class
End Namespace
