' Working replacement of bdCOASVD's accounting rules (cuentas, asientos, seriesfacturas), written from
' their callers in VelreRex: account levels and codes, entry numbering and invoice numbering.
Namespace bdCOASVD

    Partial Public Class cuentas
        ' Digits of a final (postable) account, e.g. 4751090000.
        Public Const LongitudCuentaFinal As Integer = 10
        ' Digits of the group levels above a final account (1 to 4).
        Public Shared ReadOnly LongitudesGrupos As Integer() = {1, 2, 3, 4}

        ' Levels offered by the account screens: the group lengths and the final length.
        Public Shared Function ListadoGruposCuentas() As List(Of Integer)
            Return LongitudesGrupos.Concat({LongitudCuentaFinal}).ToList()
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
        ' Gives a new entry the next number of its exercise (entries already numbered keep theirs).
        Public Sub EstableceNumeroAsiento(bd As COASVDEntities)
            If NumeroAsiento > 0 Then Return
            Dim idEj = idEjercicio
            Dim guardados = bd.asientos.Where(Function(x) x.idEjercicio = idEj).Select(Function(x) x.NumeroAsiento).DefaultIfEmpty(0).Max()
            Dim pendientes = bd.ObjectStateManager.GetObjectStateEntries(EntityState.Added).Select(Function(x) TryCast(x.Entity, asientos)).
                Where(Function(x) x IsNot Nothing AndAlso x IsNot Me AndAlso x.idEjercicio = idEj).Select(Function(x) x.NumeroAsiento)
            NumeroAsiento = SiguienteNumero(pendientes.Concat({guardados}))
        End Sub

        ' One more than the highest number given.
        Public Shared Function SiguienteNumero(Numeros As IEnumerable(Of Integer)) As Integer
            Return Numeros.DefaultIfEmpty(0).Max() + 1
        End Function

        ' Fills the account code and name shown beside each line.
        Public Sub RellenaCuentaTmp()
            For Each a In apuntes
                If a.cuentas IsNot Nothing Then
                    a.NumeroCuentaTmp = a.cuentas.NumeroCuenta
                    a.DescripcionCuentaTmp = a.cuentas.Descripcion
                Else
                    a.NumeroCuentaTmp = ""
                    a.DescripcionCuentaTmp = ""
                End If
            Next
        End Sub
    End Class

    Partial Public Class seriesfacturas
        ' Next invoice number of the series Codigo for the year of Fecha: prefix, year, separator and the
        ' counter padded to CantidadCifras, one above the highest number of that series and year.
        Public Shared Function ObtieneNumeroFactura(Codigo As String, Fecha As Date) As String
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim serie = bd.seriesfacturas.First(Function(x) x.Codigo = Codigo)
                Dim idSerie = serie.idSerie
                Dim desde = New Date(Fecha.Year, 1, 1), hasta = desde.AddYears(1)
                Dim numeros = bd.facturasemitidas.Where(Function(x) x.idSerieFactura = idSerie AndAlso x.FechaFactura >= desde AndAlso x.FechaFactura < hasta).
                    Select(Function(x) x.NumeroFactura).ToList()
                Return serie.SiguienteNumeroFactura(Fecha, numeros)
            End Using
        End Function

        ' The number that follows the existing numbers (of this series and year) in this series' format.
        Public Function SiguienteNumeroFactura(Fecha As Date, NumerosExistentes As IEnumerable(Of String)) As String
            Dim raiz = If(Prefijo, "") & Fecha.Year.ToString() & If(Separador, "")
            Dim contadores = NumerosExistentes.Where(Function(n) n IsNot Nothing AndAlso n.StartsWith(raiz) AndAlso n.Length > raiz.Length AndAlso
                                                         n.Substring(raiz.Length).All(Function(c) Char.IsDigit(c))).
                                               Select(Function(n) CInt(n.Substring(raiz.Length))).ToList()
            Dim siguiente = If(contadores.Count = 0, Math.Max(NumeroInicial, 1), Math.Max(contadores.Max() + 1, NumeroInicial))
            Return raiz & siguiente.ToString().PadLeft(CantidadCifras, "0"c)
        End Function
    End Class

End Namespace
