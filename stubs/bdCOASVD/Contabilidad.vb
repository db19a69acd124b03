' Working replacement of bdCOASVD's accounting rules (cuentas, asientos, seriesfacturas), written from
' their callers in VelreRex: account levels and codes, entry numbering and invoice numbering.
Namespace bdCOASVD

    Partial Public Class cuentas
        ' Digits of a final (postable) account, e.g. 4751090000.
        Public Const LongitudCuentaFinal As Integer = 10
        ' Digits of the group levels above a final account (1 to 4).
        Public Shared ReadOnly LongitudesGrupos As Integer() = {1, 2, 3, 4}

        ' A level offered by the account screens: its number of digits and its name (the screens
        ' bind NivelCuenta/Grupo or Key/Value).
        Public Class GrupoCuentas
            Public Property NivelCuenta As Integer
            Public Property Grupo As String
            Public ReadOnly Property Key As Integer
                Get
                    Return NivelCuenta
                End Get
            End Property
            Public ReadOnly Property Value As String
                Get
                    Return Grupo
                End Get
            End Property
            Public Overrides Function ToString() As String
                Return Grupo
            End Function
        End Class

        ' Levels offered by the account screens: the group lengths and the final length.
        Public Shared Function ListadoGruposCuentas() As List(Of GrupoCuentas)
            Return LongitudesGrupos.Select(Function(n) New GrupoCuentas With {.NivelCuenta = n, .Grupo = "Grupo de " & n & If(n = 1, " dígito", " dígitos")}).
                Concat({New GrupoCuentas With {.NivelCuenta = LongitudCuentaFinal, .Grupo = "Cuentas (" & LongitudCuentaFinal & " dígitos)"}}).ToList()
        End Function

        ' Code of the group of the given level that contains this account ("" when the account is shorter).
        Public Shared Function CodigoGrupo(NumeroCuenta As String, Nivel As Integer) As String
            If NumeroCuenta Is Nothing OrElse NumeroCuenta.Length <= Nivel Then Return ""
            Return NumeroCuenta.Substring(0, Nivel)
        End Function

        <NotMapped> Public ReadOnly Property Grupo1 As String
            Get
                Return CodigoGrupo(NumeroCuenta, 1)
            End Get
        End Property
        <NotMapped> Public ReadOnly Property Grupo2 As String
            Get
                Return CodigoGrupo(NumeroCuenta, 2)
            End Get
        End Property
        <NotMapped> Public ReadOnly Property Grupo3 As String
            Get
                Return CodigoGrupo(NumeroCuenta, 3)
            End Get
        End Property
        <NotMapped> Public ReadOnly Property Grupo4 As String
            Get
                Return CodigoGrupo(NumeroCuenta, 4)
            End Get
        End Property

        ' The account of the same exercise whose code is the group of the given level, or Nothing.
        Public Function CuentaSuperior(Nivel As Integer) As cuentas
            Dim codigo = CodigoGrupo(NumeroCuenta, Nivel)
            If codigo = "" OrElse ejercicioscontables Is Nothing Then Return Nothing
            Return ejercicioscontables.cuentas.FirstOrDefault(Function(x) x.NumeroCuenta = codigo)
        End Function
        <NotMapped> Public ReadOnly Property CuentaSuperior1 As cuentas
            Get
                Return CuentaSuperior(1)
            End Get
        End Property
        <NotMapped> Public ReadOnly Property CuentaSuperior2 As cuentas
            Get
                Return CuentaSuperior(2)
            End Get
        End Property
        <NotMapped> Public ReadOnly Property CuentaSuperior3 As cuentas
            Get
                Return CuentaSuperior(3)
            End Get
        End Property
        <NotMapped> Public ReadOnly Property CuentaSuperior4 As cuentas
            Get
                Return CuentaSuperior(4)
            End Get
        End Property

        ' TotalPresupuestado is the sum of the twelve monthly budgets.
        Public Sub ActualizaTotalPresupuestado()
            TotalPresupuestado = PresupuestoEnero + PresupuestoFebrero + PresupuestoMarzo + PresupuestoAbril + PresupuestoMayo + PresupuestoJunio +
                PresupuestoJulio + PresupuestoAgosto + PresupuestoSeptiembre + PresupuestoOctubre + PresupuestoNoviembre + PresupuestoDiciembre
        End Sub

        ' Returns the account NumeroCuenta of the exercise; when the exercise has none it is created in bd
        ' (without a name, to be completed later) and Creada is set.
        Public Shared Function CreaCuenta(bd As COASVDEntities, NumeroCuenta As String, Ejercicio As ejercicioscontables, ByRef Creada As Boolean) As cuentas
            Creada = False
            Dim cta = Ejercicio.cuentas.FirstOrDefault(Function(x) x.NumeroCuenta = NumeroCuenta)
            If cta Is Nothing Then cta = bd.cuentas.FirstOrDefault(Function(x) x.idEjercicio = Ejercicio.idEjercicio AndAlso x.NumeroCuenta = NumeroCuenta)
            If cta Is Nothing Then
                cta = NuevaCuenta(NumeroCuenta, Ejercicio)
                bd.cuentas.AddObject(cta)
                Creada = True
            End If
            Return cta
        End Function

        ' A new account of the exercise: final when it has the final length, named after its code.
        Public Shared Function NuevaCuenta(NumeroCuenta As String, Ejercicio As ejercicioscontables) As cuentas
            If String.IsNullOrWhiteSpace(NumeroCuenta) OrElse Not NumeroCuenta.All(Function(c) Char.IsDigit(c)) Then
                Throw New ArgumentException("Número de cuenta no válido: '" & NumeroCuenta & "'")
            End If
            Return New cuentas With {.NumeroCuenta = NumeroCuenta, .idEjercicio = Ejercicio.idEjercicio, .ejercicioscontables = Ejercicio,
                                     .EsCuentaFinal = (NumeroCuenta.Length = LongitudCuentaFinal), .Descripcion = "", .Denominacion = ""}
        End Function
    End Class

    Partial Public Class asientos
        ' Gives a new entry the next number of its diary (Tipo) in its exercise, written as the program writes
        ' them: diary, ".", a 7-digit serial and "_" with the year's two digits ("03.2400001_24"); the serials
        ' of a year start at its two digits times 100000 plus one. Entries already numbered keep theirs.
        Public Sub EstableceNumeroAsiento(bd As COASVDEntities)
            If Not String.IsNullOrEmpty(NumeroAsiento) Then Return
            Dim idEj = idEjercicio, diario = Tipo
            Dim guardados = bd.asientos.Where(Function(x) x.idEjercicio = idEj AndAlso x.Tipo = diario).Select(Function(x) x.NumeroAsiento).ToList()
            Dim pendientes = bd.ObjectStateManager.GetObjectStateEntries(EntityState.Added).Select(Function(x) TryCast(x.Entity, asientos)).
                Where(Function(x) x IsNot Nothing AndAlso x IsNot Me AndAlso x.idEjercicio = idEj AndAlso x.Tipo = diario).Select(Function(x) x.NumeroAsiento)
            Dim anno = Fecha.Year Mod 100
            Dim serie = SiguienteNumero(guardados.Concat(pendientes).Select(AddressOf SerieAsiento).Concat({anno * 100000}))
            NumeroAsiento = diario.ToString.PadLeft(2, "0"c) & "." & serie.ToString.PadLeft(7, "0"c) & "_" & anno.ToString
        End Sub

        ' The serial of an entry number ("03.2400001_24" gives 2400001); 0 when it has none.
        Private Shared Function SerieAsiento(Numero As String) As Integer
            Dim n As Integer
            If Numero Is Nothing Then Return 0
            Dim i = Numero.IndexOf("."c), j = Numero.IndexOf("_"c)
            If i < 0 OrElse j <= i OrElse Not Integer.TryParse(Numero.Substring(i + 1, j - i - 1), n) Then Return 0
            Return n
        End Function

        ' One more than the highest number given.
        Public Shared Function SiguienteNumero(Numeros As IEnumerable(Of Integer)) As Integer
            Return Numeros.DefaultIfEmpty(0).Max() + 1
        End Function

        ' Fills the account code and name shown beside each line.
        Public Sub RellenaCuentaTmp()
            For Each a In apuntes
                If a.cuentas IsNot Nothing Then
                    a.NumeroCuentaTmp = a.cuentas.NumeroCuenta
                    a.DescripcionCuentaTmp = a.cuentas.Denominacion
                Else
                    a.NumeroCuentaTmp = ""
                    a.DescripcionCuentaTmp = ""
                End If
            Next
        End Sub
    End Class

    Partial Public Class seriesfacturas
        ' Next invoice number of the series Codigo for the year of Fecha: prefix, separator and the
        ' counter padded to CantidadCifras ("F-15", "A/15"), one above the highest number of that
        ' series and year.
        Public Shared Function ObtieneNumeroFactura(Codigo As String, Fecha As Date) As String
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim serie = bd.seriesfacturas.First(Function(x) x.Codigo = Codigo)
                Dim idSerie = serie.idSerie
                Dim desde = New Date(Fecha.Year, 1, 1), hasta = desde.AddYears(1)
                Dim numeros = bd.facturasemitidas.Where(Function(x) x.idSerieFactura = idSerie AndAlso x.FechaFactura >= desde AndAlso x.FechaFactura < hasta).
                    Select(Function(x) x.NumeroFactura).ToList()
                Return serie.SiguienteNumeroFactura(numeros)
            End Using
        End Function

        ' The number that follows the existing numbers (of this series and year) in this series' format.
        Public Function SiguienteNumeroFactura(NumerosExistentes As IEnumerable(Of String)) As String
            Dim raiz = If(Prefijo, "") & If(Separador, "")
            Dim contadores = NumerosExistentes.Where(Function(n) n IsNot Nothing AndAlso n.StartsWith(raiz) AndAlso n.Length > raiz.Length AndAlso
                                                         n.Substring(raiz.Length).All(Function(c) Char.IsDigit(c))).
                                               Select(Function(n) CInt(n.Substring(raiz.Length))).ToList()
            Dim siguiente = If(contadores.Count = 0, Math.Max(NumeroInicial, 1), Math.Max(contadores.Max() + 1, NumeroInicial))
            Return raiz & siguiente.ToString().PadLeft(CantidadCifras, "0"c)
        End Function
    End Class

End Namespace

Namespace bdCOASVD

    Partial Public Class apuntes
        ' Debit and credit of the lines of this line's account dated before Fecha (the balance brought forward).
        Public Function DebeAnterior(bd As COASVDEntities, Fecha As Date) As Decimal
            Dim id = idCuenta
            Return bd.apuntes.Where(Function(x) x.idCuenta = id AndAlso x.asientos.Fecha < Fecha).Select(Function(x) CType(x.Debe, Decimal?)).Sum().GetValueOrDefault()
        End Function
        Public Function HaberAnterior(bd As COASVDEntities, Fecha As Date) As Decimal
            Dim id = idCuenta
            Return bd.apuntes.Where(Function(x) x.idCuenta = id AndAlso x.asientos.Fecha < Fecha).Select(Function(x) CType(x.Haber, Decimal?)).Sum().GetValueOrDefault()
        End Function
    End Class

    Partial Public Class conciliacionesbancarias
        Private _fechaInicio As Date, _fechaFin As Date
        ' The reconciled month, from its first to its last day, once the year and month are chosen.
        Public Property FechaInicio As Date
            Get
                Return If(Año.HasValue AndAlso Mes.HasValue, New Date(Año.Value, Mes.Value, 1), _fechaInicio)
            End Get
            Set(value As Date)
                _fechaInicio = value
            End Set
        End Property
        Public Property FechaFin As Date
            Get
                Return If(Año.HasValue AndAlso Mes.HasValue, New Date(Año.Value, Mes.Value, Date.DaysInMonth(Año.Value, Mes.Value)), _fechaFin)
            End Get
            Set(value As Date)
                _fechaFin = value
            End Set
        End Property
    End Class

    ' Ticking a line or a bank movement on the reconciliation screen (which sets
    ' ConciliacionActual_TMP on the rows it shows) puts it in that reconciliation; unticking takes it
    ' out of it.
    Partial Public Class apuntes
        Private _conciliado As Boolean
        Public Property Conciliado As Boolean
            Get
                Return _conciliado
            End Get
            Set(value As Boolean)
                _conciliado = value
                If ConciliacionActual_TMP Is Nothing Then Return
                If value Then
                    conciliacionesbancarias = ConciliacionActual_TMP
                ElseIf conciliacionesbancarias Is ConciliacionActual_TMP Then
                    conciliacionesbancarias = Nothing
                    idConciliacion = Nothing
                End If
            End Set
        End Property
    End Class

    Partial Public Class movimientosbancarios
        Private _conciliado As Boolean
        Public Property Conciliado As Boolean
            Get
                Return _conciliado
            End Get
            Set(value As Boolean)
                _conciliado = value
                If ConciliacionActual_TMP Is Nothing Then Return
                If value Then
                    conciliacionesbancarias = ConciliacionActual_TMP
                ElseIf conciliacionesbancarias Is ConciliacionActual_TMP Then
                    conciliacionesbancarias = Nothing
                    idConciliacion = Nothing
                End If
            End Set
        End Property
    End Class

    ' The bank reconciliation at a date of the ledger account of a bank: the book balance, the lines
    ' and bank movements not reconciled yet, and the bank balance they explain.
    Public Class InformeConciliacionBancaria
        Public Property CuentaContable As String
        Public Property Fecha As Date
        Public Property SaldoContable As Decimal
        Public Property ApuntesPendientes As List(Of apuntes)
        Public Property MovimientosPendientes As List(Of movimientosbancarios)
        Public Property TotalApuntesPendientes As Decimal
        Public Property TotalMovimientosPendientes As Decimal
        Public Property SaldoBanco As Decimal

        Public Sub New(bd As COASVDEntities, CuentaContable As String, Fecha As Date)
            Dim hasta = Fecha.Date.AddDays(1)
            Dim apuntes = bd.apuntes.Where(Function(x) x.cuentas.NumeroCuenta = CuentaContable AndAlso x.asientos.Fecha < hasta).ToList()
            Dim movimientos = bd.movimientosbancarios.Where(Function(x) x.extractosbancarios.cajas.CuentaContable = CuentaContable AndAlso x.FechaOperacion < hasta AndAlso Not x.Conciliado).ToList()
            Calcula(CuentaContable, Fecha, apuntes, movimientos)
        End Sub

        Public Sub New(CuentaContable As String, Fecha As Date, Apuntes As IEnumerable(Of apuntes), Movimientos As IEnumerable(Of movimientosbancarios))
            Calcula(CuentaContable, Fecha, Apuntes, Movimientos)
        End Sub

        ' Book balance = debit - credit of every line; the bank balance adds the bank movements not
        ' booked and takes away the lines the bank has not shown yet.
        Private Sub Calcula(Cuenta As String, Dia As Date, Apuntes As IEnumerable(Of apuntes), Movimientos As IEnumerable(Of movimientosbancarios))
            CuentaContable = Cuenta
            Fecha = Dia
            SaldoContable = Apuntes.Sum(Function(x) x.Debe - x.Haber)
            ApuntesPendientes = Apuntes.Where(Function(x) Not x.Conciliado).ToList()
            MovimientosPendientes = Movimientos.Where(Function(x) Not x.Conciliado).ToList()
            TotalApuntesPendientes = ApuntesPendientes.Sum(Function(x) x.Debe - x.Haber)
            TotalMovimientosPendientes = MovimientosPendientes.Sum(Function(x) x.Importe)
            SaldoBanco = SaldoContable - TotalApuntesPendientes + TotalMovimientosPendientes
        End Sub
    End Class

    ' The annual statement of operations with third parties (model 347): the clients and suppliers
    ' whose invoices of the year add up to more than the threshold, with their quarterly amounts,
    ' written in the agency's fixed-width layout: one declarant record (type 1) and one record per
    ' declared party (type 2), 500 characters each.
    Public Class Modelo347
        Public Const Umbral As Decimal = 3005.06D
        Public Const LongitudRegistro As Integer = 500

        Public Class Declarado
            Public Property NIF As String
            Public Property Nombre As String
            ' A: purchases (suppliers), B: sales (clients).
            Public Property Clave As String
            Public Property Importe As Decimal
            Public Property Trimestres As Decimal() = New Decimal(3) {}
            ' The first two digits of the postal code (99 when it has none).
            Public Property Provincia As String
        End Class

        ' The parties of one key above the threshold, from (tax id, name, date, amount, postal code)
        ' of their invoices.
        Public Shared Function Agrupa(Clave As String, Facturas As IEnumerable(Of Tuple(Of String, String, Date, Decimal, String))) As List(Of Declarado)
            Return Facturas.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Item1)).GroupBy(Function(f) f.Item1.Trim().ToUpperInvariant()).Select(Function(g)
                Dim cp = g.Select(Function(f) If(f.Item5, "").Trim()).FirstOrDefault(Function(x) x.Length = 5 AndAlso x.All(AddressOf Char.IsDigit))
                Dim d As New Declarado With {.NIF = g.Key, .Nombre = g.First().Item2, .Clave = Clave, .Importe = g.Sum(Function(f) f.Item4),
                                             .Provincia = If(cp Is Nothing, "99", cp.Substring(0, 2))}
                For Each f In g
                    d.Trimestres((f.Item3.Month - 1) \ 3) += f.Item4
                Next
                Return d
            End Function).Where(Function(d) Math.Abs(d.Importe) > Umbral).OrderBy(Function(d) d.NIF).ToList()
        End Function

        ' Writes the statement of the year to Fichero. The declarant is the association: its NIF and
        ' name are the configuration values CONF.NIF and CONF.RAZONSOCIAL (ValorAlfabetico1).
        Public Shared Sub GeneraFichero347(bd As COASVDEntities, Fichero As String, Año As Integer)
            Dim desde = New Date(Año, 1, 1), hasta = desde.AddYears(1)
            Dim ventas = VentasDelPeriodo(bd.facturasemitidas, desde, hasta)
            Dim compras = bd.FacturasRecibidas.Where(Function(x) x.FechaFactura >= desde AndAlso x.FechaFactura < hasta AndAlso x.proveedores IsNot Nothing).
                Select(Function(x) New With {x.proveedores.CIF, x.proveedores.RazonSocial, x.FechaFactura, x.TotalFactura, x.CodigoPostal}).ToList().
                Select(Function(x) Tuple.Create(x.CIF, x.RazonSocial, x.FechaFactura, x.TotalFactura, x.CodigoPostal))
            Dim conf = bd.Enumeraciones.Where(Function(x) x.Codigo = "CONF.NIF" OrElse x.Codigo = "CONF.RAZONSOCIAL").ToList().ToDictionary(Function(x) x.Codigo, Function(x) x.ValorAlfabetico1)
            Dim nif As String = Nothing, nombre As String = Nothing
            If Not conf.TryGetValue("CONF.NIF", nif) OrElse String.IsNullOrWhiteSpace(nif) Then Throw New Exception("No está configurado el NIF del declarante (CONF.NIF)")
            conf.TryGetValue("CONF.RAZONSOCIAL", nombre)
            IO.File.WriteAllLines(Fichero, Registros(Año, nif, nombre, Agrupa("A", compras).Concat(Agrupa("B", ventas)).ToList()), Text.Encoding.GetEncoding("ISO-8859-1"))
        End Sub

        ' The issued invoices dated from Desde to before Hasta, as Agrupa takes them; pro-formas (of a
        ' series that EsPrefactura) are no sales and stay out, as in the issued-invoice totals.
        Public Shared Function VentasDelPeriodo(Facturas As IQueryable(Of facturasemitidas), Desde As Date, Hasta As Date) As IEnumerable(Of Tuple(Of String, String, Date, Decimal, String))
            Return Facturas.Where(Function(x) x.FechaFactura >= Desde AndAlso x.FechaFactura < Hasta AndAlso x.seriesfacturas.EsPrefactura = False).
                Select(Function(x) New With {x.NIF, x.RazonSocial, x.FechaFactura, x.TotalFactura, x.CodigoPostal}).ToList().
                Select(Function(x) Tuple.Create(x.NIF, x.RazonSocial, x.FechaFactura.Value, x.TotalFactura, x.CodigoPostal))
        End Function

        ' The declarant record followed by the record of each declared party.
        Public Shared Function Registros(Año As Integer, NIF As String, Nombre As String, Declarados As IList(Of Declarado)) As List(Of String)
            Dim l As New List(Of String) From {RegistroDeclarante(Año, NIF, Nombre, Declarados)}
            l.AddRange(Declarados.Select(Function(d) RegistroDeclarado(Año, NIF, d)))
            Return l
        End Function

        ' Type 1: model, year, declarant, "T" (sent online), contact (none), the declaration's number
        ' (347, year, 000001), neither additional nor replacing, number of parties and their total,
        ' no premises.
        Public Shared Function RegistroDeclarante(Año As Integer, NIF As String, Nombre As String, Declarados As IList(Of Declarado)) As String
            Return "1347" & Año.ToString("0000") & NIF9(NIF) & Texto(Nombre, 40) & "T" & Ceros(9) & Texto("", 40) &
                "347" & Año.ToString("0000") & "000001" & "  " & Ceros(13) & Declarados.Count.ToString("000000000") &
                Importe(Declarados.Sum(Function(d) d.Importe)) & Ceros(9) & Importe(0D) & Texto("", 315)
        End Function

        ' Type 2: model, year, declarant, declared party, no representative, name, "D", province,
        ' key, annual amount, no insurance, premises, cash or property, then for each quarter its
        ' amount and no property amount; no intra-community, cash-criterion or reverse-charge data.
        Public Shared Function RegistroDeclarado(Año As Integer, NIFDeclarante As String, d As Declarado) As String
            Dim r = "2347" & Año.ToString("0000") & NIF9(NIFDeclarante) & NIF9(d.NIF) & Texto("", 9) & Texto(d.Nombre, 40) & "D" &
                If(d.Provincia, "99") & Texto("", 3) & d.Clave & Importe(d.Importe) & "  " & Ceros(15) & Importe(0D) & "0000"
            For Each t In d.Trimestres
                r &= Importe(t) & Importe(0D)
            Next
            Return r & Texto("", 20) & Importe(0D) & Texto("", 201)
        End Function

        ' An amount: "N" when negative (blank otherwise), 13 digits of euros and 2 of cents.
        Public Shared Function Importe(d As Decimal) As String
            Return If(d < 0, "N", " ") & Math.Round(Math.Abs(d) * 100D, MidpointRounding.AwayFromZero).ToString("000000000000000", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' A NIF: upper case without blanks or hyphens, right-aligned with zeros to 9 characters.
        Public Shared Function NIF9(NIF As String) As String
            Dim n = New String(If(NIF, "").ToUpperInvariant().Where(AddressOf Char.IsLetterOrDigit).ToArray())
            Return If(n.Length > 9, n.Substring(n.Length - 9), n.PadLeft(9, "0"c))
        End Function

        ' A text: upper case, without accents (Ñ and Ç stay), cut or filled with blanks to Longitud.
        Public Shared Function Texto(s As String, Longitud As Integer) As String
            Dim t = String.Concat(If(s, "").Trim().ToUpperInvariant().Select(Function(c) If(c = "Ñ"c OrElse c = "Ç"c, c, c.ToString().Normalize(Text.NormalizationForm.FormD)(0))))
            Return If(t.Length > Longitud, t.Substring(0, Longitud), t.PadRight(Longitud))
        End Function

        Private Shared Function Ceros(n As Integer) As String
            Return New String("0"c, n)
        End Function
    End Class

End Namespace
