' Working replacement of ProcesosServidor's Enlace_PKI (the PKI server's CRL processes), written from its callers in
' VelreRex: FuerzaActualizacionCRL publishes a new CRL of each CA in the server's database (servidorve, on this
' machine) and COPIACRLASQLS copies the CRLs published there into the COASVD database (SQL Server).
Imports BBDDServidor
Imports PKICOAS

Namespace ProcesosServidor
    Public NotInheritable Class Enlace_PKI
        ''' <summary>The CAs of the PKI (codes of their rows in certificados).</summary>
        Public Shared ReadOnly CodigosCA As String() = {"RAIZ", "CA-COLEGIO", "CA-COLEGIADOS", "CA-EXTERNOS",
                                                         "RAIZ-G2", "CA-COLEGIO-G2", "CA-COLEGIADOS-G2", "CA-EXTERNOS-G2"}
        ''' <summary>Hours until the next update announced by a new CRL.</summary>
        Public Shared Property HorasValidezCRL As Integer = 48

        ''' <summary>
        ''' A new CRL for each CA (its latest certificate), numbered after its last one and listing the revoked
        ''' certificates it issued; pending revocations are then marked as published. Needs A(..., Servidor).
        ''' </summary>
        Public Shared Sub FuerzaActualizacionCRL()
            Using bd = BBDDServidor.Utilidades.NuevaConexion(BBDDServidor.Utilidades.ObtieneCBD(False, "localhost"), "localhost")
                Dim revocaciones = bd.revocaciones.ToList()
                Dim ids = revocaciones.Select(Function(r) r.CERT_ID).Distinct().ToList()
                Dim revocados As New Dictionary(Of PKI_SOLDEREL.DatosCertificado, Date)
                For Each c In bd.certificados.Where(Function(x) ids.Contains(x.CERT_ID)).ToList()
                    Dim id = c.CERT_ID
                    revocados(PKI_SOLDEREL.ContenedorClavesBinAdatosCertificado(c.Contenedor_Claves)) =
                        revocaciones.Where(Function(r) r.CERT_ID = id).Min(Function(r) r.Fecha_Revocacion)
                Next
                Dim ahora = Now
                For Each codigo In CodigosCA
                    Dim cod = codigo
                    Dim ca = bd.certificados.Where(Function(x) x.Codigo = cod).OrderByDescending(Function(x) x.Fecha_Validez).FirstOrDefault()
                    If ca Is Nothing Then Continue For
                    Dim idCA = ca.CERT_ID
                    Dim ultimo = bd.crls.Where(Function(x) x.CERT_ID = idCA).Select(Function(x) CType(x.Numero_CRL, Long?)).Max()
                    Dim d = PKI_SOLDEREL.CrearCRL(PKI_SOLDEREL.ContenedorClavesBinAdatosCertificado(ca.Contenedor_Claves), revocados,
                                                  If(ultimo, 0) + 1, ahora.AddHours(HorasValidezCRL))
                    bd.crls.AddObject(New crls With {.Codigo = codigo, .CERT_ID = d.CertIDemisorHex, .Numero_CRL = d.NumeroCRL, .Titulo = d.TituloEmisor,
                        .Tipo_Contenido = d.TipoContenidoEmisor, .Fecha_Creacion = d.FechaCreacion, .Fecha_Proxima_Actualizacion = d.ProximaActualizacion,
                        .Contenedor_CRL = d.ContenedorCRLbin})
                Next
                Dim conocidos = revocados.Keys.Select(Function(k) k.CertIDhex).ToList()
                For Each r In revocaciones.Where(Function(x) x.Fecha_Publicacion_CRL Is Nothing AndAlso conocidos.Contains(x.CERT_ID))
                    r.Fecha_Publicacion_CRL = ahora
                Next
                bd.SaveChanges()
            End Using
        End Sub

        ''' <summary>Copies into COASVD's CRL table every CRL of the server that it doesn't hold yet (same CA id and number).</summary>
        Public Shared Sub COPIACRLASQLS()
            Using srv = BBDDServidor.Utilidades.NuevaConexion(BBDDServidor.Utilidades.ObtieneCBD(False, "localhost"), "localhost"),
                  bd = bdCOASVD.Utilidades.NuevoContextoCOASVD()
                Dim existentes = New HashSet(Of String)(bd.CRL.Select(Function(x) New With {x.CERT_ID, x.Numero_CRL}).ToList().Select(Function(x) x.CERT_ID & "|" & x.Numero_CRL.ToString))
                For Each c In srv.crls.ToList()
                    If existentes.Contains(c.CERT_ID & "|" & c.Numero_CRL.ToString) Then Continue For
                    bd.CRL.AddObject(New bdCOASVD.CRL With {.CERT_ID = c.CERT_ID, .Numero_CRL = c.Numero_CRL, .Codigo = c.Codigo, .Titulo = c.Titulo,
                        .Tipo_Contenido = c.Tipo_Contenido, .Fecha_Creacion = c.Fecha_Creacion, .Fecha_Proxima_Actualizacion = c.Fecha_Proxima_Actualizacion,
                        .Contenedor_CRL = c.Contenedor_CRL})
                Next
                bd.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
