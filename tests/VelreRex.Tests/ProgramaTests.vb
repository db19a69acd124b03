Imports System.IO
Imports System.Reflection
Imports bdCOASVD
Imports PKICOAS.PKI_SOLDEREL
Imports VelreRex

''' <summary>
''' The program's own non-visual classes: Enlace_PKI (secret codes; certificates and CRLs as stored in
''' the database), ProgresoPKICOAS, Agenda and the trial balance. Comando, Sellador and anything else that
''' touches Comun cannot be loaded here: ParametroComando and Comun hold a field of type dxwInicio (a WPF window).
''' </summary>
<Collection("Localización PKI")>
Public Class ProgramaTests

    ' Friend members of the program, reached by reflection: under Mono a friend assembly can't read the
    ' program's attributes, which name WPF types.
    Private Shared Function Amigo(Tipo As Type, Metodo As String, ParamArray Args As Object()) As Object
        ' Finds a non-public Shared method by name and invokes it with no instance. A misspelt
        ' name makes GetMethod return Nothing, and Invoke then fails with NullReferenceException.
        Return Tipo.GetMethod(Metodo, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    <Fact>
    Public Sub CodigoSecreto_DelColegiado_SuHashNoDependeDeComoSeTeclea()
        Dim c1 = Enlace_PKI.GeneraCodigoSecreto("12345678Z", "AV-0012")
        Dim c2 = Enlace_PKI.GeneraCodigoSecreto("12345678Z", "AV-0012")
        Assert.Matches("^[A-HJ-NP-Z2-9]{4}-[A-HJ-NP-Z2-9]{4}-[A-HJ-NP-Z2-9]{4}$", c1)
        ' Two calls with the same identity and number give different codes, so generation is not a
        ' pure function of its inputs. The pattern allows only three groups of four characters
        ' from an alphabet without I, O, 0 and 1.
        Assert.NotEqual(c1, c2)
        ' The hash ignores leading spaces, letter case, and whether the groups are split by
        ' hyphens or spaces; for example, " abcd efgh jkmn" hashes like "ABCD-EFGH-JKMN".
        Assert.Equal(Enlace_PKI.HashCodigoSecreto(c1), Enlace_PKI.HashCodigoSecreto(" " & c1.ToLower.Replace("-", " ")))
        Assert.NotEqual(Enlace_PKI.HashCodigoSecreto(c1), Enlace_PKI.HashCodigoSecreto(c2))
        ' An empty identity is rejected, and so is a code made only of separators.
        Assert.Throws(Of PKICOAS.TSException)(Function() Enlace_PKI.GeneraCodigoSecreto("", Nothing))
        Assert.Throws(Of PKICOAS.TSException)(Function() Enlace_PKI.HashCodigoSecreto(" - "))
    End Sub

    ' A CRL as the CRL table keeps it.
    Private Shared Function Registro(c As DatosCRL) As CRL
        ' Each DatosCRL field is copied into its CRL table column, so ObtieneDatosCRL reads a
        ' record shaped as the database holds it.
        Return New CRL With {.CERT_ID = c.CertIDemisorHex, .Numero_CRL = c.NumeroCRL, .Contenedor_CRL = c.ContenedorCRLbin, .Fecha_Creacion = c.FechaCreacion,
                             .Fecha_Proxima_Actualizacion = c.ProximaActualizacion, .Tipo_Contenido = c.TipoContenidoEmisor, .Titulo = c.TituloEmisor}
    End Function

    <Fact>
    Public Sub FicherosFirmados_ConCertificadosYCRLGuardadosEnLaBD_YAvance()
        ' As the program does it: the issuer from its server record (ProcesosInformatica), root and CRLs from their
        ' records (Enlace_PKI.dv), progress through ProgresoPKICOAS (Sellador).
        Dim ca = Certificados.NuevaCA()
        ' The CA is rebuilt from a server certificate record through the private
        ' RegistroADatosCertificado, and that rebuilt issuer signs the certificate below.
        Dim emisor = Amigo(GetType(Enlace_PKI), "RegistroADatosCertificado", New BBDDServidor.certificados With {.CERT_ID = ca.CertIDhex,
            .Contenedor_Claves = ca.ContenedorClavesBin, .Tipo_Contenido = ca.TipoContenido, .Titulo = ca.Titulo, .Fecha_Validez = ca.ValidoDesde, .Fecha_Caducidad = ca.ValidoHasta})
        Dim firmante = CrearCertificado(emisor, TipoCertificadoEnum.ArquitectoVisado, Nothing, "Arquitecto de Visado 7", "", "AV-7", Nothing, 0, 1, Nothing)
        Amigo(GetType(Enlace_PKI), "aPKI", True)
        Dim raiz = Amigo(GetType(Enlace_PKI), "ObtieneDC", New CertificadosPublicos With {.CERT_ID = ca.CertIDhex, .ContenedorClaves = ca.ContenedorClavesBin,
            .TipoContenido = ca.TipoContenido, .Titulo = ca.Titulo, .FechaValidez = ca.ValidoDesde, .FechaCaducidad = ca.ValidoHasta})
        Dim crl = Enlace_PKI.ObtieneDatosCRL(Registro(CrearCRL(ca, Nothing, 1, Now.AddDays(1))))
        ' The validation time is two seconds ahead, later than the moment the signer's certificate
        ' was issued. Only the Profesional policy is allowed, which an ArquitectoVisado
        ' certificate satisfies.
        Dim dv As New DatosValidacion(Now.AddSeconds(2), {raiz}, {crl}, Nothing, Nothing, Nothing) With {.FlagsPoliticasCertPermitidas = PoliticasCertEnum.Profesional}

        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(dir)
        File.WriteAllBytes(Path.Combine(dir, "NRL_007.fir"), Certificados.Firma({1, 2, 3}, firmante))
        Dim avance As New List(Of Integer)
        ' The callback records each reported percentage. The expected 0, 33, 67 and 100 are four
        ' reports over three steps: 1/3 rounds to 33 and 2/3 to 67.
        Dim info = LeerFichFirmado(Path.Combine(dir, "NRL_007.fir"), dv, Path.Combine(dir, "NRL_007.zip"), New ProgresoPKICOAS(Sub(p, t) avance.Add(p)), Nothing, False, True)
        Assert.True(info.FirmasValidas)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(dir, "NRL_007.zip")))
        Assert.Equal({0, 33, 67, 100}, avance)

        ' A later CRL record that revokes the signer.
        dv.CRLs = {crl, Enlace_PKI.ObtieneDatosCRL(Registro(CrearCRL(ca, New Dictionary(Of DatosCertificado, Date) From {{firmante, Now.AddMinutes(-1)}}, 2, Now.AddDays(1))))}
        ' With CRL 2 listing the signer next to CRL 1, the result carries a revocation reason.
        ' With False as the last argument the outcome is read from info rather than thrown.
        info = LeerFichFirmado(Path.Combine(dir, "NRL_007.fir"), dv, Path.Combine(dir, "NRL_007.zip"), Nothing, Nothing, False, False)
        Assert.Contains("revocado", info.Firmantes.Single.Motivo)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ProgresoPKICOAS_ValorAntesDeMaximo_NoSeInforma()
        Dim avance As New List(Of Integer)
        Dim p As New ProgresoPKICOAS(Sub(v, t) avance.Add(v))
        p.Valor = 1
        p.Maximo = 4
        p.Valor = 2
        ' The Valor set while Maximo is still unset produces no report. Once Maximo is 4, a Valor
        ' of 2 reports 2/4 = 50 percent.
        Assert.Equal({50}, avance)
    End Sub

    <Fact>
    Public Sub CreaEvento_LlevaLosDatosDeLaCitaSinMarcarlaModificada()
        ' The event comes back as Object, so its properties below are read late-bound, which VB
        ' allows only with Option Strict Off.
        Dim ev As Object = Amigo(GetType(Agenda), "CreaEvento", "Cita", "Revisión", "Secretaría", "Ana Pérez", 1, Estados.TipoAgenda.Persona,
                                 #3/4/2024 9:00:00 AM#, #3/4/2024 9:30:00 AM#, #3/1/2024#, 12, True, True, "2024/0015")
        Assert.Equal({"Cita", "Revisión", "Secretaría", "Ana Pérez", "2024/0015", "Persona"}, {ev.Subject, ev.Description, ev.Location, ev.Persona, ev.NumeroExpediente, ev.Tipo})
        Assert.Equal({#3/4/2024 9:00:00 AM#, #3/4/2024 9:30:00 AM#}, {ev.StartTime, ev.EndTime})
        Assert.Equal(#3/1/2024#, ev.CancelTime)
        Assert.Equal({1, CInt(Estados.TipoAgenda.Persona), 12}, {ev.Status, ev.idTipo, ev.id})
        Assert.True(ev.Modificable AndAlso ev.CitaTelefonica)
        ' Creating the event does not mark it as modified, and it is not an all-day event.
        Assert.False(ev.Modificado OrElse ev.AllDay)
    End Sub

    <Fact>
    Public Sub BalanceSumasYSaldos_SaldoDeudorRedondeadoACentimos()
        Dim c As New CuentaBalanceSumasYSaldos With {.Debe = 100, .Haber = 99.875, .DebeAcumulado = 10, .HaberAcumulado = 10.125}
        ' Saldo is Debe minus Haber: 100 - 99.875 = 0.125, which rounds to 0.13, so a cent
        ' midpoint rounds away from zero rather than to even (0.12).
        Assert.Equal(0.13, c.Saldo)
        ' SaldoAcumulado uses only the accumulated columns: 10 - 10.125 = -0.125, which rounds to
        ' -0.13.
        Assert.Equal(-0.13, c.SaldoAcumulado)
    End Sub

End Class
