' Working replacement of bdCOASVD's visado cost calculation (CalculoCostesVisado, desgloseusos), written
' from its callers in VelreRex (the calculation tab of ucDocumento, dxwAgregarTdoUso, dxwCopiaUsos): a
' calculation of a document has breakdown lines (document type, reference price, surface, degrees of
' complexity and reform), a line may be split into uses with their own price and surface, and the
' amounts already paid for the documents the document refers to are deducted.
Namespace bdCOASVD

    Partial Public Class CalculoCostesVisado

        ' Factor of each degree of complexity.
        Public Shared ReadOnly FactoresComplejidad As New Dictionary(Of GradoComplejidadEnum, Decimal) From {
            {GradoComplejidadEnum.Baja, 1D}, {GradoComplejidadEnum.Media, 1.2D}, {GradoComplejidadEnum.Alta, 1.4D}}
        ' Factor of each degree of reform (new work is Ninguno).
        Public Shared ReadOnly FactoresReforma As New Dictionary(Of GradoReformaEnum, Decimal) From {
            {GradoReformaEnum.Ninguno, 1D}, {GradoReformaEnum.Bajo, 0.4D}, {GradoReformaEnum.Medio, 0.6D}, {GradoReformaEnum.Alto, 0.8D}}

        Public Shared Function FactorComplejidad(Grado As Integer?) As Decimal
            Dim f As Decimal
            Return If(Grado.HasValue AndAlso FactoresComplejidad.TryGetValue(CType(Grado.Value, GradoComplejidadEnum), f), f, 1D)
        End Function

        Public Shared Function FactorReforma(Grado As Integer?) As Decimal
            Dim f As Decimal
            Return If(Grado.HasValue AndAlso FactoresReforma.TryGetValue(CType(Grado.Value, GradoReformaEnum), f), f, 1D)
        End Function

        ' Adds a breakdown line to the calculation.
        Public Shared Function AgregaTipoDocumentoUso(cc As calculoscostesvisado, idTipoDocumento As Integer, idPrecio As Integer?, Metros As Double,
                                                      GradoComplejidad As Integer, GradoReforma As Integer) As desglosedocumentos
            Dim d As New desglosedocumentos With {.idTipoDocumento = idTipoDocumento, .idPrecioReferencia = idPrecio, .Metros = CDec(Metros),
                                                  .GradoComplejidad = GradoComplejidad, .GradoReforma = GradoReforma}
            cc.desglosedocumentos.Add(d)
            Return d
        End Function

        ' Copies a breakdown line (with its uses) of another calculation into cc.
        Public Shared Function CopiaDesglose(Origen As desglosedocumentos, cc As calculoscostesvisado) As desglosedocumentos
            Dim d As New desglosedocumentos With {.idTipoDocumento = Origen.idTipoDocumento, .idPrecioReferencia = Origen.idPrecioReferencia,
                .preciosreferencia = Origen.preciosreferencia, .TiposDocumentos = Origen.TiposDocumentos, .Metros = Origen.Metros,
                .GradoComplejidad = Origen.GradoComplejidad, .GradoReforma = Origen.GradoReforma, .Descripcion = Origen.Descripcion,
                .idTipoDocumentoSOLDEREL = Origen.idTipoDocumentoSOLDEREL, .GradoReformado = Origen.GradoReformado, .GradoReformaDSU = Origen.GradoReformaDSU}
            For Each u In Origen.usosdesglosedocumentos
                d.usosdesglosedocumentos.Add(New usosdesglosedocumentos With {.idPrecioReferencia = u.idPrecioReferencia, .preciosreferencia = u.preciosreferencia,
                                                                            .Metros = u.Metros, .TipoVivienda = u.TipoVivienda})
            Next
            cc.desglosedocumentos.Add(d)
            Return d
        End Function

        ' Cost of a line: its uses (surface by price) when it has any, else its own surface by its
        ' price, times the factors of its degrees.
        Public Shared Function CosteLinea(d As desglosedocumentos) As Decimal
            Dim base As Decimal
            If d.usosdesglosedocumentos.Count > 0 Then
                For Each u In d.usosdesglosedocumentos
                    u.Coste = Math.Round(u.Metros * Precio(u.preciosreferencia, u.idPrecioReferencia), 2)
                    base += u.Coste
                Next
            Else
                base = d.Metros * Precio(d.preciosreferencia, d.idPrecioReferencia)
            End If
            Return Math.Round(base * FactorComplejidad(d.GradoComplejidad) * FactorReforma(d.GradoReforma), 2)
        End Function

        ' The price of a line or use: its reference price, read by its id when the line has only the
        ' id or a new one (new or edited lines get the navigation when the context detects changes).
        Public Shared Function Precio(Referencia As preciosreferencia, idPrecio As Integer?) As Decimal
            If Not idPrecio.HasValue OrElse (Referencia IsNot Nothing AndAlso Referencia.idPrecio = idPrecio.Value) Then Return If(Referencia?.Precio, 0D)
            Dim id = idPrecio.Value
            Using bd = Utilidades.NuevoContextoCOASVD()
                Return bd.preciosreferencia.Where(Function(x) x.idPrecio = id).Select(Function(x) CType(x.Precio, Decimal?)).FirstOrDefault().GetValueOrDefault()
            End Using
        End Function

        ' Works the calculation out: each line's cost, their sum less the reform reduction (a
        ' percentage), less what was paid for the documents the document refers to; never below 0.
        Public Shared Sub Calcula(cc As calculoscostesvisado)
            Dim bruto As Decimal
            For Each d In cc.desglosedocumentos
                d.CReal = CosteLinea(d)
                bruto += d.CReal
            Next
            cc.CosteBruto = Math.Round(bruto * (1D - cc.DtoReduccionReforma / 100D), 2)
            cc.Deduccion = 0D
            Dim doc = cc.Documentos
            If doc IsNot Nothing AndAlso doc.Trabajos IsNot Nothing Then
                Dim refs = {doc.idDocumentoRef1, doc.idDocumentoRef2}.Where(Function(x) x.HasValue).Select(Function(x) x.Value).ToList()
                cc.Deduccion = doc.Trabajos.Documentos.Where(Function(x) refs.Contains(x.idDocumento)).Sum(Function(x) If(x.ImportePagado, 0D))
            End If
            cc.Coste = Math.Max(0D, cc.CosteBruto - cc.Deduccion)
        End Sub
    End Class

    ' The degree lists offered when adding a line.
    Public Class desgloseusos
        Public Shared Function ListadoGradosReforma() As List(Of tsl5.DescripcionValor)
            Return tsl5.DescripcionValor.EnumADescripcionValor(GetType(CalculoCostesVisado.GradoReformaEnum))
        End Function
        Public Shared Function ListadoGradosComplejidad() As List(Of tsl5.DescripcionValor)
            Return tsl5.DescripcionValor.EnumADescripcionValor(GetType(CalculoCostesVisado.GradoComplejidadEnum))
        End Function
        ' Annexes are never of high complexity.
        Public Shared Function ListadoGradosComplejidadAnexos() As List(Of tsl5.DescripcionValor)
            Return tsl5.DescripcionValor.EnumADescripcionValor(GetType(CalculoCostesVisado.GradoComplejidadEnum),
                                                               {CInt(CalculoCostesVisado.GradoComplejidadEnum.Baja), CInt(CalculoCostesVisado.GradoComplejidadEnum.Media), CInt(CalculoCostesVisado.GradoComplejidadEnum.Otros)})
        End Function
    End Class

    Partial Public Class preciosreferencia
        ' The year of the reference prices in force (set by EstableceAñoPrecioActual).
        Public Shared Property AñoPrecioActual As Integer = Date.Today.Year

        ' The latest year whose prices have started (the current year when none has).
        Public Shared Sub EstableceAñoPrecioActual()
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim hoy = Utilidades.AhoraSqlServer(bd).Date
                AñoPrecioActual = AñoEnVigor(bd.preciosreferencia.Select(Function(x) New With {x.AnnoPrecio, x.FechaInicio}).ToList().
                                             Select(Function(x) New KeyValuePair(Of Integer, Date?)(x.AnnoPrecio, x.FechaInicio)), hoy)
            End Using
        End Sub

        Public Shared Function AñoEnVigor(Años As IEnumerable(Of KeyValuePair(Of Integer, Date?)), Hoy As Date) As Integer
            Dim vigentes = Años.Where(Function(x) Not x.Value.HasValue OrElse x.Value.Value <= Hoy).Select(Function(x) x.Key).ToList()
            Return If(vigentes.Count = 0, Hoy.Year, vigentes.Max())
        End Function
    End Class

End Namespace
