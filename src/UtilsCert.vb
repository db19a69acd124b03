Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Ocsp
Imports X509Certificate = Org.BouncyCastle.X509.X509Certificate

''' <summary>
''' Holds shared helpers only; the private constructor below prevents instances.
''' </summary>
Public Class UtilsCert

    Private Sub New()
    End Sub


#Region "MÉTODOS FUNCIONALES PÚBLICOS"

    #Region "INFORMACIÓN DE REVOCACIÓN"

    ' Estados de revocación de un certificado.
    Public Enum EstadoRevocEnum As Integer
        ''' <summary>
        ''' The numeric values matter: InfoRevoc refers to 0 and 2, and LeerCamposRespuestaOCSP may
        ''' store -1, which EstadoRevocToString reports as an unknown value.
        ''' </summary>
        NoRevocado = 0
        Revocado = 1
        Indeterminado = 2
    End Enum

    ' Clase 'InfoRevoc' que contendrá la información de revocación de un certificado.
    Public Class InfoRevoc

        ' Certificado (Binario DER).
        Public CertBin As Byte()

        ' Estado de revocación del certificado.
        Public EstadoRevoc As EstadoRevocEnum

        ' Mensaje adicional sobre el estado de revocación del certificado o información que refleje alguna incidencia.
        Public MsjEstadoRevoc As String

        ' Fecha-Hora de revocación UTC.
        ' System.DateTime.MinValue si EstadoRevoc = 0 o 2.
        Public FechaRevocUTC As Date

        ' Fecha-Hora 'ThisUpdateUTC' UTC del campo 'thisUpdate' de 'SingleResponse'.
        Public ThisUpdateUTC As Date

        ' Fecha-Hora 'NextUpdateUTC' UTC del campo 'nextUpdate' de 'SingleResponse'.
        ' System.DateTime.MinValue si ese campo no está presente.
        Public NextUpdateUTC As Date

        ' Respuesta OCSP (Binario DER) obtenida tratando de acceder al OCSP especificado en 'UrlResponder'
        ' o Nothing.
        Public RespuestaOCSPBin As Byte()

        ' Indica si la respuesta OCSP 'RespuestaOCSPBin' vale como información de revocación.
        Public RespuestaEfectiva As Boolean

        ' URL del Responder OCSP empleado para obtener 'RespuestaOCSPBin'.
        Public UrlResponder As String

        ' Certificado binario del Responder de la respuesta OCSP o Nothing.
        Public ResponderBin As Byte()

        ' Genera y devuelve la información de revocación en un String.
        Public Overrides Function ToString() As String

            ' Salida.
            Dim s As String

            ' Any failure, such as CertBin or ResponderBin that cannot be parsed, is rethrown
            ' wrapped; no partial text is returned.
            Try

                ' Control de error.
                If CertBin Is Nothing Then Throw New Exception("'CertBin' es Nothing.")

                ' Leemos el certificado.
                Dim cert As New X509Certificate2(CertBin)

                ' Metemos los datos del certificado.
                s = "INFORMACIÓN DEL CERTIFICADO:" + vbCrLf + _
                    "    Titular: " + cert.Subject + vbCrLf + _
                    "    Emisor: " + cert.Issuer + vbCrLf + _
                    "    Certificado válido desde: " + DateToString(cert.NotBefore) + vbCrLf + _
                    "    Certificado válido hasta: " + DateToString(cert.NotAfter) + vbCrLf + _
                    "INFORMACIÓN DE REVOCACIÓN:" + vbCrLf + _
                    "    Estado: " + EstadoRevocToString(EstadoRevoc) + vbCrLf

                ' Añadimos, en su caso, información adicional (causa de revocación, excepción, etc.)
                If EstadoRevoc <> EstadoRevocEnum.NoRevocado Then
                    ' Any value other than NoRevocado and Revocado, including out-of-range ones,
                    ' takes the message branch.
                    If EstadoRevoc = EstadoRevocEnum.Revocado Then
                        ' FechaRevocUTC is kept in UTC and converted to local time only for
                        ' display.
                        s += "    Causa de revocación: " + MsjEstadoRevoc + vbCrLf + _
                             "    Fecha de revocación: " + DateToString(FechaRevocUTC.ToLocalTime) + vbCrLf
                    Else
                        ' VB treats Nothing as equal to "", so a missing message shows
                        ' <NoPresente>. Otherwise the message goes on the following lines indented
                        ' 8 spaces, which keeps multi-line exception texts aligned.
                        s += "    Mensaje:" + If(MsjEstadoRevoc = "", " <NoPresente>", vbCrLf + Indent(MsjEstadoRevoc, 8)) + vbCrLf
                    End If
                End If

                ' Añadimos más datos de revocación.
                s += "    Información de revocación válida desde: " + If(ThisUpdateUTC = Date.MinValue, "<NoPresente>", DateToString(ThisUpdateUTC.ToLocalTime)) + vbCrLf + _
                     "    Información de revocación válida hasta: " + If(NextUpdateUTC = Date.MinValue, "<NoPresente>", DateToString(NextUpdateUTC.ToLocalTime)) + vbCrLf + _
                     "    Respuesta OCSP efectiva: " + If(RespuestaEfectiva, "Sí", "No") + vbCrLf + _
                     "    URL del servidor OCSP: " + UrlResponder + vbCrLf

                ' Obtenemos y añadimos los datos del certificado Responder de la respuesta OCSP (si disponible).
                If ResponderBin Is Nothing Then
                    s += "    Certificado 'Responder': <NoPresente>"
                Else
                    Dim responderCert As New X509Certificate2(ResponderBin)
                    s += "    Certificado 'Responder': " + responderCert.Subject
                End If

            Catch ex As Exception
                Throw New Exception("Error ejecutando ToString de InfoRevoc." + vbCrLf + ex.Message, ex)
            End Try

            ' Salida.
            Return s

        End Function

    End Class

    ' Consulta OCSP devolviendo información de revocación.
    ' Este método admite sólo un Servidor OCSP, especificado en 'UrlResponder', como alternativa a la URL almacenada en el
    ' certificado en el campo AIA, dentro de la extensión 'Authority Information Access', si es que existe la extensión y el campo.
    ' El booleano 'UsarUrlResponderDeCert' debe ser True (valor por defecto) si se prefiere la URL del certificado
    ' y se usa 'UrlResponder' como alternativa.
    ' Si se quiere usar únicamente un servidor OCSP fijado, sin tener en cuenta la URL contenida en la extensión AIA del certificado,
    ' 'UsarUrlResponderDeCert' debe ser False y 'UrlResponder' debe contener la URL del Servidor OCSP fijado.
    Public Shared Function ConsultarInfoRevoc(certBin As Byte(), certPadreBin As Byte(), _
                                              Optional usarUrlResponderDeCert As Boolean = True, Optional urlResponder As String = Nothing, _
                                              Optional arrayPadresResponderAutBin As Byte()() = Nothing, _
                                              Optional usarResponderDeRespuestaOCSP As Boolean = True, Optional arrayRespondersBin As Byte()() = Nothing, _
                                              Optional timeoutIntentoSegundos As Integer = 15, Optional numIntentosMax As Integer = 4, _
                                              Optional esperaEntreIntentosMiliseg As Integer = 3000, _
                                              Optional requestorBin As Byte() = Nothing, Optional chainRequestorBin As Byte()() = Nothing, _
                                              Optional privadaRequestor As RSAParameters = Nothing) As InfoRevoc
        ' Declaramos los datos de información de revocación.
        Dim infoRev As InfoRevoc
        ' Declaramos el booleano que indica si el resultado puede ser reintentable.
        Dim reintentable As Boolean

        ' Each attempt builds a fresh InfoRevoc, and the one returned is the last attempt's,
        ' whatever its state. An exception from ConsultarOCSP ends the loop at once, so invalid
        ' arguments are never retried. With the defaults there are at most 4 attempts separated by
        ' 3 pauses of 3000 ms, so the pauses alone add 9 seconds on top of each attempt's own
        ' 15-second timeout. Allowed range for numIntentosMax is 1 to 10. timeoutIntentoSegundos
        ' is only checked inside ConsultarOCSP, on the first attempt.
        Try

            ' Control de error.
            If numIntentosMax < 1 Then Throw New Exception("'numIntentosMax' es menor que 1: " & numIntentosMax)
            ' Control de error.
            If numIntentosMax > 10 Then Throw New Exception("'numIntentosMax' es mayor que 10: " & numIntentosMax)
            ' Control de error.
            If esperaEntreIntentosMiliseg < 0 Then Throw New Exception("'esperaEntreIntentosMiliseg' es menor que 0: " & esperaEntreIntentosMiliseg)

            ' Consultamos y reintentamos hasta un máximo si hay resultados no definitivos.
            ' Contador de intentos.
            Dim i As Integer

            ' Recorremos los intentos.
            For i = 1 To numIntentosMax

                ' Consultamos con tratamiento de error.
                ' Se obtienen: infoRev, reintentable
                ConsultarOCSP(certBin, certPadreBin, _
                              usarUrlResponderDeCert, urlResponder, arrayPadresResponderAutBin, _
                              usarResponderDeRespuestaOCSP, arrayRespondersBin, _
                              timeoutIntentoSegundos, requestorBin, chainRequestorBin, privadaRequestor, _
                              reintentable, infoRev)

                ' Si el resultado de la consulta es reintentable y no es el último intento ...
                If reintentable AndAlso i < numIntentosMax Then
                    ' Hacemos una pausa.
                    System.Threading.Thread.Sleep(esperaEntreIntentosMiliseg)
                Else
                    ' Salimos del bucle.
                    Exit For
                End If

            Next i

        Catch ex As Exception
            Throw New Exception("Error ejecutando ConsultarInfoRevoc." + vbCrLf + ex.Message, ex)
        End Try

        ' Salida.
        Return infoRev

    End Function

    ' Consulta OCSP devolviendo información de revocación.
    ' Esta sobrecarga admite que para cada certificado 'padre' haya opciones OCSP específicas (URL del Servidor OCSP, ...).
    'arrayCertsPadresBin: Array de los posibles certificados emisores del certificado (nivel inmediatamente superior) codificados en formato DER.
    'arrayUsarUrlResponderDeCert: Array de booleanos que indica si se ha de tener en cuenta la URL contenida
    '    en el certificado en el campo AIA, dentro de la extensión 'Authority Information Access' (Si Nothing, asume True para todos).
    '    Si no es Nothing, debe tener la misma longitud que 'arrayCertsPadresBin', en donde cada elemento indica la opción para ese certificado.
    '    Si False, sólo será posible usar la URL especificada en el array 'arrayUrlsResponders'.
    'arrayUrlsResponders: Array de las URLs alternativas, o forzadas, al campo AIA de la extensión de autoridad (situada entre las extensiones del certificado).
    '    Si no se dispone de ninguna URL fijada para un certificado, como alternativa al campo AIA,
    '    la cadena de ese elemento debe ser una cadena vacía ( = "").
    'arrayArraysPadresResponderAutBin: Array de arrays de los posibles certificados emisores del Responder en cada elemento del array 'arrayCertsPadresBin'.
    '    Si alguno de los elementos es Nothing, se usará el certificado Emisor del cert para el que se realiza la consulta.
    'arrayUsarResponderDeRespuestaOCSP: Array de booleanos que indica para cada certificado si se ha de usar el certificado Responder de su respuesta OCSP.
    '    En caso de que ese booleano sea True, el Responder de la respuesta OCSP debe ser validado con algún certificado de 'arrayPadresResponderAutBin'.
    'arrayArraysRespondersBin: Array de arrays de los posibles certificados Responder con los que verificar la respuesta OCSP cuando:
    '    - No se usa el certificado aportado en el campo 'certs' del Asn.1 de la respuesta OCSP.
    '        Sólo es considerado como 'Responder Autorizado' el primer certificado de 'BasicOCSPRespose.certs' que disponga
    '        de la extensión 'ExtendedKeyUsage' con el OID 'OCSPSigning'.
    '    - O la respuesta no contiene ese 'Responder Autorizado'.
    Public Shared Function ConsultarInfoRevoc(certBin As Byte(), arrayCertsPadresBin As Byte()(), _
                                              Optional arrayUsarUrlResponderDeCert As Boolean() = Nothing, _
                                              Optional arrayUrlsResponders As String() = Nothing, _
                                              Optional arrayArraysPadresResponderAutBin As Byte()()() = Nothing, _
                                              Optional arrayUsarResponderDeRespuestaOCSP As Boolean() = Nothing, _
                                              Optional arrayArraysRespondersBin As Byte()()() = Nothing, _
                                              Optional timeoutIntentoSegundos As Integer = 15, Optional numIntentosMax As Integer = 4, _
                                              Optional esperaEntreIntentosMiliseg As Integer = 3000, _
                                              Optional arrayRequestorsBin As Byte()() = Nothing, _
                                              Optional arrayChainsRequestorsBin As Byte()()() = Nothing, _
                                              Optional arrayPrivadasRequestors As RSAParameters() = Nothing) As InfoRevoc

        ' Parámetros de la consulta para el certificado emisor encontrado.
        Dim certPadreBin As Byte()
        ' These defaults match the optional defaults of the single-issuer overload, so omitting a
        ' per-issuer array behaves like omitting that option there.
        Dim usarUrlResponderDeCert As Boolean = True
        Dim urlResponder As String = Nothing
        Dim arrayPadresResponderAutBin As Byte()() = Nothing
        Dim usarResponderDeRespuestaOCSP As Boolean = True
        Dim arrayRespondersBin As Byte()() = Nothing
        Dim requestorBin As Byte() = Nothing
        Dim chainRequestorBin As Byte()() = Nothing
        Dim privadaRequestor As RSAParameters = Nothing

        ' All per-issuer arrays run parallel to arrayCertsPadresBin. The index of the issuer found
        ' selects the option from each one, and a Nothing array keeps the default. For example,
        ' with the issuer found at index 2, arrayUrlsResponders(2) is the URL used.
        Try

            ' Control de error.
            If certBin Is Nothing Then Throw New Exception("'certBin' es Nothing.")
            ' Control de error.
            If arrayCertsPadresBin Is Nothing OrElse arrayCertsPadresBin.Length = 0 Then Throw New Exception("'arrayCertsPadresBin' es Nothing o vacío.")
            ' Control de error.
            If arrayUsarUrlResponderDeCert IsNot Nothing AndAlso arrayUsarUrlResponderDeCert.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayUsarUrlResponderDeCert' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayUrlsResponders IsNot Nothing AndAlso arrayUrlsResponders.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayUrlsResponders' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayArraysPadresResponderAutBin IsNot Nothing AndAlso arrayArraysPadresResponderAutBin.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayArraysPadresResponderAutBin' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayUsarResponderDeRespuestaOCSP IsNot Nothing AndAlso arrayUsarResponderDeRespuestaOCSP.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayUsarResponderDeRespuestaOCSP' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayArraysRespondersBin IsNot Nothing AndAlso arrayArraysRespondersBin.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayArraysRespondersBin' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayRequestorsBin IsNot Nothing AndAlso arrayRequestorsBin.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayRequestorsBin' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayChainsRequestorsBin IsNot Nothing AndAlso arrayChainsRequestorsBin.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayChainsRequestorsBin' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayPrivadasRequestors IsNot Nothing AndAlso arrayPrivadasRequestors.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayPrivadasRequestors' NO tiene la misma longitud que 'arrayCertsPadresBin'.")

            ' Buscamos el certificado emisor del mismo en 'arrayCertsPadresBin'.
            Dim i As Integer = BuscarCertPadre(certBin, arrayCertsPadresBin)

            ' Control de error si no se ha encontrado el certificado emisor.
            If i = -1 Then
                ' Leemos el contenido de certBin.
                Dim cert As New X509Certificate2(certBin)
                ' A candidate is accepted only when its subject matches the issuer name and its
                ' key verifies the signature, so a candidate with the right name but another key
                ' does not count.
                Throw New Exception("No se ha encontrado certificado emisor para el certificado de:" + vbCrLf + _
                                    "    " + cert.Subject)
            End If

            ' Obtenemos certPadreBin.
            certPadreBin = arrayCertsPadresBin(i)

            ' Obtenemos usarUrlResponderDeCert.
            If arrayUsarUrlResponderDeCert IsNot Nothing Then usarUrlResponderDeCert = arrayUsarUrlResponderDeCert(i)
            ' Obtenemos urlResponder.
            If arrayUrlsResponders IsNot Nothing Then urlResponder = arrayUrlsResponders(i)
            ' Obtenemos arrayPadresResponderAutBin.
            If arrayArraysPadresResponderAutBin IsNot Nothing Then arrayPadresResponderAutBin = arrayArraysPadresResponderAutBin(i)
            ' Obtenemos usarResponderDeRespuestaOCSP.
            If arrayUsarResponderDeRespuestaOCSP IsNot Nothing Then usarResponderDeRespuestaOCSP = arrayUsarResponderDeRespuestaOCSP(i)
            ' Obtenemos arrayRespondersBin.
            If arrayArraysRespondersBin IsNot Nothing Then arrayRespondersBin = arrayArraysRespondersBin(i)
            ' Obtenemos requestorBin.
            If arrayRequestorsBin IsNot Nothing Then requestorBin = arrayRequestorsBin(i)
            ' Obtenemos chainRequestorBin.
            If arrayChainsRequestorsBin IsNot Nothing Then chainRequestorBin = arrayChainsRequestorsBin(i)
            ' Obtenemos privadaRequestor.
            If arrayPrivadasRequestors IsNot Nothing Then privadaRequestor = arrayPrivadasRequestors(i)

        Catch ex As Exception
            ' The final call is made outside this Try, so its errors carry the single-issuer
            ' wrapper message instead of this one.
            Throw New Exception("Error ejecutando ConsultarInfoRevoc (sobrecarga para múltiples servidores OCSP)." + vbCrLf + ex.Message, ex)
        End Try

        ' Salida.
        Return ConsultarInfoRevoc(certBin, certPadreBin, usarUrlResponderDeCert, urlResponder, arrayPadresResponderAutBin, usarResponderDeRespuestaOCSP, arrayRespondersBin, _
                                  timeoutIntentoSegundos, numIntentosMax, esperaEntreIntentosMiliseg, requestorBin, chainRequestorBin, privadaRequestor)

    End Function

    ' Devuelve True o False indicando si es válida o no la firma de la respuesta OCSP en la fecha-hora UTC 'fechaUTC'.
    '-----------------------------------------------------------------------------------------------------------------------------
    ' arrayPadresResponderAutBin: Array de los posibles certificados emisores del Responder codificados en formato DER.
    '     Requerido si 'usarResponderDeRespuestaOCSP' es True.
    '     Sólo son considerados como certificados del Responder los que disponen de la extensión
    '     'ExtendedKeyUsage' con el OID 'ID_kp_OCSPSigning'.
    '-----------------------------------------------------------------------------------------------------------------------------
    'FirmaValidaRespuestaOCSP = True SII:
    ' - Se ha verificado la firma con algún certificado Responder autorizado.
    ' OTRAMENTE: FirmaValidaRespuestaOCSP = False
    '-----------------------------------------------------------------------------------------------------------------------------
    ' responderBinUsado: referencia a un byte() al que se le asigna el binario del certificado Responder usado para verificar la firma.
    '     Nothing si se ha producido una excepción.
    '-----------------------------------------------------------------------------------------------------------------------------
    'msjInvalidez: referencia a un String que, en caso de un resultado False de FirmaValidaRespuestaOCSP,
    '    indica la causa de la invalidez (es decir, porqué no se ha verificado la firma).
    '-----------------------------------------------------------------------------------------------------------------------
    ' Estructura de llamada:
    ' - FirmaValidaRespuestaOCSP: Método actual, que maneja bytes() y bytes()() y realiza el manejo de errores.
    ' - FirmaValidaRespuestaOCSP: Sobrecarga privada del método actual, orientada a objetos de BC.
    Public Shared Function FirmaValidaRespuestaOCSP(respuestaOCSPBin As Byte(), fechaUTC As Date, _
                                     arrayPadresResponderAutBin As Byte()(), _
                                     Optional usarResponderDeRespuestaOCSP As Boolean = True, Optional arrayRespondersBin As Byte()() = Nothing, _
                                     Optional ByRef responderBinUsado As Byte() = Nothing, _
                                     Optional ByRef msjInvalidez As String = Nothing) As Boolean
        ' A response status other than successful throws rather than returning False. Unlike
        ' ConsultarOCSP and IntegrosCertYRespuestaOCSP, nothing here substitutes the certificate's
        ' issuer. With usarResponderDeRespuestaOCSP True and arrayRespondersBin Nothing, a
        ' response that carries no OCSPSigning certificate ends in an exception, because there is
        ' no responder left to try.
        Try

            ' Control de error.
            If respuestaOCSPBin Is Nothing Then Throw New Exception("'respuestaOCSPBin' es Nothing.")

            If usarResponderDeRespuestaOCSP Then
                ' Control de error.
                If arrayPadresResponderAutBin Is Nothing OrElse arrayPadresResponderAutBin.Length = 0 Then Throw New Exception("'usarResponderDeRespuestaOCSP' es True y " + _
                                                                         "'arrayPadresResponderAutBin' es Nothing o vacío.")
            Else
                ' Control de error.
                If arrayRespondersBin Is Nothing OrElse arrayRespondersBin.Length = 0 Then Throw New Exception("'usarResponderDeRespuestaOCSP' es False y 'arrayRespondersBin' es Nothing o vacío.")
            End If

            ' Leemos los datos de la respuesta OCSP.
            Dim ocspResp As New OcspResp(respuestaOCSPBin)

            ' Control de error si la respuesta OCSP no tiene estado 'successful' (El valor debe ser 0).
            If ocspResp.Status <> OcspRespGenerator.Successful Then Throw New Exception("Respuesta OCSP NO firmada.")

            ' Obtenemos el objeto 'BasicOCSPResponse' de la respuesta OCSP.
            Dim basicResp As BasicOcspResp = CType(ocspResp.GetResponseObject, BasicOcspResp)

            Dim arrayPadresResponderAut As X509Certificate() = LeerArrayCerts(arrayPadresResponderAutBin, "arrayPadresResponderAutBin")
            Dim arrayResponders As X509Certificate() = LeerArrayCerts(arrayRespondersBin, "arrayRespondersBin")
            Dim responderUsado As X509Certificate = Nothing

            Dim firmaValida As Boolean = FirmaValidaRespuestaOCSP(basicResp, fechaUTC, _
                                                                  arrayPadresResponderAut, usarResponderDeRespuestaOCSP, arrayResponders, _
                                                                  responderUsado, msjInvalidez)

            ' The private overload assigns responderUsado on every normal return, including a
            ' False result, so here it always holds the responder that was checked or tried last.
            responderBinUsado = responderUsado.GetEncoded()

            Return firmaValida

        Catch ex As Exception
            responderBinUsado = Nothing
            msjInvalidez = Nothing
            Throw New Exception("Error ejecutando FirmaValidaRespuestaOCSP." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve True o False indicando si el certificado 'certBin' corresponde a la respuesta OCSP 'respuestaOCSPBin'
    ' cuando su emisor es uno de los certificados de 'arrayCertsPadresBin'.
    Public Shared Function CertCorrespondeARespuestaOCSP(certBin As Byte(), arrayCertsPadresBin As Byte()(), respuestaOCSPBin As Byte()) As Boolean
        ' The comparison call is kept outside the Try, so its exceptions carry the private
        ' overload's message. That overload throws when the response has other than one
        ' SingleResponse or no issuer is found, and returns False only when the CertIDs differ.
        Dim cert As X509Certificate
        Dim arrayCertsPadres As X509Certificate()
        Dim basicResp As BasicOcspResp
        Try

            ' Control de error.
            If certBin Is Nothing Then Throw New Exception("'certBin' es Nothing.")
            ' Control de error.
            If arrayCertsPadresBin Is Nothing OrElse arrayCertsPadresBin.Length = 0 Then Throw New Exception("'arrayCertsPadresBin' es Nothing o vacío.")
            ' Control de error.
            If respuestaOCSPBin Is Nothing Then Throw New Exception("'respuestaOCSPBin' es Nothing.")

            ' Leemos los certificados.
            cert = LeerCert(certBin, "certBin")
            arrayCertsPadres = LeerArrayCerts(arrayCertsPadresBin, "arrayCertsPadresBin")

            ' Leemos los datos de la respuesta OCSP.
            Dim ocspResp As New OcspResp(respuestaOCSPBin)

            ' Control de error si la respuesta OCSP no tiene estado 'successful' (El valor debe ser 0).
            If ocspResp.Status <> OcspRespGenerator.Successful Then Throw New Exception("Respuesta OCSP NO firmada.")

            ' Obtenemos el objeto 'BasicOCSPResponse' de la respuesta OCSP.
            basicResp = CType(ocspResp.GetResponseObject, BasicOcspResp)

        Catch ex As Exception
            Throw New Exception("Comprobando correspondencia del certificado con la respuesta OCSP." + vbCrLf + ex.Message, ex)
        End Try

        ' Salimos.
        Return CertCorrespondeARespuestaOCSP(cert, arrayCertsPadres, basicResp)
    End Function

    ' Devuelve True o False indicando si el certificado 'certBin' y la respuesta OCSP 'respuestaOCSPBin' superan las siguientes comprobaciones:
    ' 1) El certificado ha sido emitido por algún certificado de 'arrayCertsPadresBin' (que contiene sólo candidatos emisores).
    ' 2) Existe y es válida la firma de 'respuestaOCSPBin'.
    ' 3) El 'basicOCSPResponse' de la respuesta OCSP corresponde al certificado 'certBin' y su emisor encontrado en 'arrayCertsPadresBin'.
    'arrayArraysPadresResponderAutBin: Array de arrays de los posibles certificados emisores del Responder.
    '    Los elementos que contengan Nothing indican que se usará el certificado Emisor del cert, en
    '    la validación de la firma de la respuesta OCSP, con el mismo índice.
    'arrayUsarResponderDeRespuestaOCSP: Array de booleanos que indica para cada certificado si se ha de usar el certificado Responder de su respuesta OCSP.
    '    En caso de que ese booleano sea True, el Responder de la respuesta OCSP debe ser validado con algún certificado de 'arrayPadresResponderAutBin'.
    'arrayArraysRespondersBin: Array de arrays de los posibles certificados Responder con los que verificar la respuesta OCSP cuando:
    '    - No se usa el certificado aportado en el campo 'certs' del Asn.1 de la respuesta OCSP.
    '        Sólo es considerado como 'Responder Autorizado' el primer certificado de 'BasicOCSPRespose.certs' que disponga
    '        de la extensión 'ExtendedKeyUsage' con el OID 'OCSPSigning'.
    '    - O la respuesta no contiene ese 'Responder Autorizado'.
    '    Los elementos que contengan Nothing indican que se usará el certificado Emisor del cert.
    'responderBinUsado es la referencia a un byte() al que se le asigna el binario del certificado Responder usado para verificar la firma o Nothing.
    Public Shared Function IntegrosCertYRespuestaOCSP(certBin As Byte(), arrayCertsPadresBin As Byte()(), respuestaOCSPBin As Byte(), fechaUTC As Date, _
                                                      Optional arrayArraysPadresResponderAutBin As Byte()()() = Nothing, _
                                                      Optional arrayUsarResponderDeRespuestaOCSP As Boolean() = Nothing, _
                                                      Optional arrayArraysRespondersBin As Byte()()() = Nothing, _
                                                      Optional ByRef responderBinUsado As Byte() = Nothing, _
                                                      Optional ByRef msjIntegridad As String = Nothing) As Boolean

        ' The steps run in a fixed order: issuer lookup, response status, response signature, then
        ' CertID correspondence. A missing issuer, a bad signature or a CertID mismatch returns
        ' False with the reason in msjIntegridad. A status other than successful, a responses
        ' count other than 1, or a bad argument throws.
        Try

            ' Control de error.
            If certBin Is Nothing Then Throw New Exception("'certBin' es Nothing.")
            ' Control de error.
            If arrayCertsPadresBin Is Nothing OrElse arrayCertsPadresBin.Length = 0 Then Throw New Exception("'arrayCertsPadresBin' es Nothing o vacío.")
            ' Control de error.
            If respuestaOCSPBin Is Nothing Then Throw New Exception("'respuestaOCSPBin' es Nothing.")
            ' Control de error.
            If arrayArraysPadresResponderAutBin IsNot Nothing AndAlso arrayArraysPadresResponderAutBin.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayArraysPadresResponderAutBin' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayUsarResponderDeRespuestaOCSP IsNot Nothing AndAlso arrayUsarResponderDeRespuestaOCSP.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayUsarResponderDeRespuestaOCSP' NO tiene la misma longitud que 'arrayCertsPadresBin'.")
            ' Control de error.
            If arrayArraysRespondersBin IsNot Nothing AndAlso arrayArraysRespondersBin.Length <> arrayCertsPadresBin.Length Then Throw New Exception("'arrayArraysRespondersBin' NO tiene la misma longitud que 'arrayCertsPadresBin'.")

            ' Inicializamos el mensaje que indicará las comprobaciones que se han realizado y el resultado.
            Dim msj As String = "Comprobando integridad del certificado y de la respuesta OCSP." + vbCrLf

            ' Leemos el certificado.
            Dim cert As X509Certificate = LeerCert(certBin, "certBin")
            ' Leemos el array de certificados especificados.
            Dim arrayCertsPadres As X509Certificate() = LeerArrayCerts(arrayCertsPadresBin, "arrayCertsPadresBin")

            ' Buscamos el certificado emisor de cert en arrayCertsPadres.
            Dim indicePadre As Integer = BuscarCertPadre(cert, arrayCertsPadres)

            ' Si no se ha encontrado el certificado emisor, salimos con error.
            If indicePadre = -1 Then
                ' Returned as False rather than thrown, so the caller gets a readable reason.
                responderBinUsado = Nothing
                msjIntegridad = msj + "No se ha encontrado certificado emisor para el certificado de:" + vbCrLf + _
                                      "    " + cert.SubjectDN.ToString()
                Return False
            End If

            Dim certPadre As X509Certificate = arrayCertsPadres(indicePadre)

            ' Leemos los datos de la respuesta OCSP.
            Dim ocspResp As New OcspResp(respuestaOCSPBin)

            ' Control de error si la respuesta OCSP no tiene estado 'successful' (El valor debe ser 0).
            If ocspResp.Status <> OcspRespGenerator.Successful Then Throw New Exception("Respuesta OCSP NO firmada.")

            ' Obtenemos el objeto 'BasicOCSPResponse' de la respuesta OCSP.
            Dim basicResp As BasicOcspResp = CType(ocspResp.GetResponseObject, BasicOcspResp)

            Dim padresResponder As Byte()() = Nothing
            Dim usarResponder As Boolean = True
            Dim responders As Byte()() = Nothing

            ' The options are taken at the index of the issuer found, so every array must keep the
            ' order of arrayCertsPadresBin.
            If arrayArraysPadresResponderAutBin IsNot Nothing Then padresResponder = arrayArraysPadresResponderAutBin(indicePadre)
            If arrayUsarResponderDeRespuestaOCSP IsNot Nothing Then usarResponder = arrayUsarResponderDeRespuestaOCSP(indicePadre)
            If arrayArraysRespondersBin IsNot Nothing Then responders = arrayArraysRespondersBin(indicePadre)

            ' A Nothing entry for this issuer makes the issuer of cert the only accepted parent of
            ' an embedded responder. An empty entry becomes an empty array and, with usarResponder
            ' True, makes the signature check throw.
            Dim arrayPadresResponderAut As X509Certificate() = If(padresResponder Is Nothing, _
                                                       New X509Certificate() {certPadre}, _
                                                       LeerArrayCerts(padresResponder, "arrayPadresResponderAutBin"))

            ' A Nothing entry makes the issuer of cert the only fallback responder, which accepts
            ' a response signed directly by the CA.
            Dim arrayResponders As X509Certificate() = If(responders Is Nothing, _
                                                   New X509Certificate() {certPadre}, _
                                                   LeerArrayCerts(responders, "arrayRespondersBin"))

            Dim responderUsado As X509Certificate = Nothing

            Dim bRet As Boolean
            Dim msjInvalidez As String = Nothing

            ' Comprobamos que hay integridad en la respuesta OCSP.
            bRet = FirmaValidaRespuestaOCSP(basicResp, fechaUTC, _
                                            arrayPadresResponderAut, usarResponder, arrayResponders, _
                                            responderUsado, msjInvalidez)

            ' Asignamos el binario del certificado Responder.
            responderBinUsado = responderUsado.GetEncoded()

            ' The signature is checked before the correspondence, and responderBinUsado is already
            ' set, so a False caused by the CertID still reports the responder that verified the
            ' response.
            If Not bRet Then
                ' Si no se ha verificado la firma de la respuesta OCSP, salimos con error.
                msjIntegridad = msj + msjInvalidez
                Return False
            End If

            ' Comprobamos que el certificado se corresponde con la respuesta OCSP.
            If Not CertCorrespondeARespuestaOCSP(cert, New X509Certificate() {certPadre}, basicResp) Then
                ' CertCorrespondeARespuestaOCSP repeats the issuer search with the single issuer
                ' found and compares SHA-1 CertIDs.
                msjIntegridad = msj + "El certificado de: " + cert.SubjectDN.ToString() + vbCrLf + _
                                "NO corresponde a la respuesta OCSP."
                Return False
            End If

            ' Salimos con éxito.
            msjIntegridad = Nothing
            ' msjIntegridad is Nothing only on success or after an exception.
            Return True

        Catch ex As Exception
            responderBinUsado = Nothing
            msjIntegridad = Nothing
            Throw New Exception("Comprobando integridad del certificado y de la respuesta OCSP." + vbCrLf + ex.Message, ex)
        End Try

    End Function

    ' Retorna un String con el contenido de una respuesta OCSP 'respuestaOCSPBin' leyendo de la misma los campos siguientes (Si presentes):
    '    responseStatus, signatureAlgorithmOID, signatureAlgorithmName, numCertsResponder, authorizedResponder, producedAtUTC, numResponseExtensions, numResponses
    '    certSerialNumber, certStatus, revocationTimeUTC, revocationReason, thisUpdateUTC, nextUpdateUTC, numSingleExtensions.
    ' Los nombres de los campos son los usados en las especificaciones del estándar OCSP.
    ' 'separador' es un string que se insertará entre los diversos campos devueltos.
    Public Shared Function RespuestaOCSPToString(respuestaOCSPBin As Byte(), Optional separador As String = vbCrLf) As String

        ' Estructura de resultados.
        Dim estructura As String

        Try

            ' Control de error.
            If respuestaOCSPBin Is Nothing Then Throw New Exception("'respuestaOCSPBin' es Nothing.")

            ' Leemos el código de estado.
            Dim ocspResp As New OcspResp(respuestaOCSPBin)
            ' The numeric status comes first and is the only field when it is not successful.
            estructura = "responseStatus: " & ocspResp.Status

            ' Si se ha leido el estado de la respuesta OCSP con éxito ...
            If ocspResp.Status = OcspRespGenerator.Successful Then

                ' Obtenemos el objeto 'BasicOCSPResponse' de la respuesta OCSP.
                Dim basicResp As BasicOcspResp = CType(ocspResp.GetResponseObject, BasicOcspResp)

                ' Obtenemos los diversos campos del 'BasicOCSPResponse'.
                estructura += separador + "signatureAlgorithmOID: " + basicResp.SignatureAlgOid
                estructura += separador + "signatureAlgorithmName: " + basicResp.SignatureAlgName
                ' Obtenemos los certificados aportados en el Objeto 'BasicOCSPResponse'.
                Dim certs As X509Certificate() = basicResp.GetCerts
                Dim numCerts As Integer = If(certs Is Nothing, 0, certs.Length)
                estructura += separador + "numCertsResponder: " & numCerts
                ' Buscamos el primer certificado que tenga la extensión 'ExtendedKeyUsage' con el OID 'OCSPSigning'.
                Dim responderCert As X509Certificate
                ' A failure while reading a certificate's ExtendedKeyUsage is shown as an absent
                ' responder instead of aborting the whole dump.
                Try
                    responderCert = BuscarResponderAutorizado(certs)
                Catch ex As Exception
                    responderCert = Nothing
                End Try
                estructura += separador + "authorizedResponder: " + If(responderCert Is Nothing, "<NoPresente>", responderCert.SubjectDN.ToString())
                ' Dates in this dump are printed without ToLocalTime, matching the UTC in the
                ' field names.
                estructura += separador + "producedAtUTC: " + DateToString(basicResp.ProducedAt)
                estructura += separador + "numResponseExtensions: " & If(basicResp.ResponseExtensions Is Nothing, 0, basicResp.ResponseExtensions.GetExtensionOids.Length)

                ' Obtenemos el array de elementos del campo 'responses' (SingleResponse[]).
                Dim singleResponses As SingleResp() = basicResp.Responses
                Dim numResponses As Integer = If(singleResponses Is Nothing, 0, singleResponses.Length)
                estructura += separador + "numResponses: " & numResponses

                ' Si hay, al menos, un 'SingleResponse' en el Array ...
                If numResponses >= 1 Then

                    ' Obtenemos el 'SingleResponse' con índice 0 (El primero de los que pueda haber en el Array).
                    Dim singleResp As SingleResp = singleResponses(0)
                    ' BouncyCastle's BigInteger.ToByteArray gives the signed two's-complement
                    ' form. A serial whose top bit is set gets a leading zero byte: serial 128
                    ' prints as "00 80".
                    estructura += separador + "certSerialNumber: " + Array2Hex(singleResp.GetCertID.SerialNumber.ToByteArray(), " ")

                    ' Añadimos el Status del certificado.
                    Dim certStatus As Object = singleResp.GetCertStatus()
                    If certStatus Is CertificateStatus.Good Then
                        ' Certificado válido (no revocado).
                        estructura += separador + "certStatus: 0 (good)"
                    ElseIf TypeOf certStatus Is RevokedStatus Then
                        ' Certificado revocado.
                        estructura += separador + "certStatus: 1 (revoked)"
                        Dim revokedStatus As RevokedStatus = CType(certStatus, RevokedStatus)
                        estructura += separador + "revocationTimeUTC: " + DateToString(revokedStatus.RevocationTime)
                        ' -1 stands for an absent reason, the value RevocationReasonToString
                        ' reports as not available.
                        estructura += separador + "revocationReason: " & (If(revokedStatus.HasRevocationReason, revokedStatus.RevocationReason, (-1)))
                    ElseIf TypeOf certStatus Is UnknownStatus Then
                        ' Estado de revocación DESCONOCIDO.
                        estructura += separador + "certStatus: 2 (unknown)"
                    Else
                        ' ESTADO ERRÓNEO.
                        estructura += separador + "certStatus: -1"
                    End If

                    ' Añadimos campos adicionales.
                    estructura += separador + "thisUpdateUTC: " + DateToString(singleResp.ThisUpdate)
                    estructura += separador + "nextUpdateUTC: " + If(singleResp.NextUpdate Is Nothing, "<NoPresente>", DateToString(singleResp.NextUpdate.Value))
                    estructura += separador + "numSingleExtensions: " & If(singleResp.SingleExtensions Is Nothing, 0, singleResp.SingleExtensions.GetExtensionOids.Length)

                End If

            End If

        Catch ex As Exception
            Throw New Exception("Error ejecutando RespuestaOCSPToString." + vbCrLf + ex.Message, ex)
        End Try

        ' Salida.
        Return estructura

    End Function

    ' Clase que almacena los elementos de la respuesta OCSP.
    Public Class CamposRespuestaOCSP

        ''' <summary>
        ''' These defaults remain for every field after responseStatus when the status is not
        ''' successful or there is no SingleResponse. responseStatus itself is always overwritten
        ''' before the structure is returned, and a Date set to Nothing is Date.MinValue.
        ''' </summary>
        Public responseStatus As Integer = (-1)
        Public signatureAlgorithmOID As String = Nothing
        Public signatureAlgorithmName As String = Nothing
        Public numCertsResponder As Integer = 0
        Public authorizedResponderBin As Byte() = Nothing
        Public producedAtUTC As Date = Nothing
        Public numResponseExtensions As Integer = 0
        Public numResponses As Integer = 0
        Public certSerialNumber As Byte() = Nothing
        ''' <summary>
        ''' The default Indeterminado is also what a response without SingleResponse leaves, so it
        ''' does not by itself mean the responder answered unknown; check numResponses.
        ''' </summary>
        Public certStatus As EstadoRevocEnum = EstadoRevocEnum.Indeterminado
        Public revocationTimeUTC As Date = Nothing
        Public revocationReason As Integer = (-1)
        Public thisUpdateUTC As Date = Nothing
        Public nextUpdateUTC As Date = Nothing
        Public numSingleExtensions As Integer = 0

    End Class

    ' Devuelve un objeto 'CamposRespuestaOCSP' con el contenido de una respuesta OCSP 'respuestaOCSPBin' leyendo de la misma los campos siguientes:
    '    responseStatus, signatureAlgorithmOID, signatureAlgorithmName, numCertsResponder, authorizedResponder, producedAtUTC, numResponseExtensions, numResponses
    '    certSerialNumber, certStatus, revocationTimeUTC, revocationReason, thisUpdateUTC, nextUpdateUTC y numSingleExtensions.
    Public Shared Function LeerCamposRespuestaOCSP(respuestaOCSPBin As Byte()) As CamposRespuestaOCSP

        ' Estructura de resultados.
        Dim estructura As CamposRespuestaOCSP

        Try

            ' Control de error.
            If respuestaOCSPBin Is Nothing Then Throw New Exception("'respuestaOCSPBin' es Nothing.")

            ' Creamos estructura de resultados.
            estructura = New CamposRespuestaOCSP

            ' Leemos el código de estado.
            Dim ocspResp As New OcspResp(respuestaOCSPBin)
            ' Stored before the success check, so error responses still report their status code.
            estructura.responseStatus = ocspResp.Status

            ' Si se ha leido el estado de la respuesta OCSP con éxito ...
            If ocspResp.Status = OcspRespGenerator.Successful Then

                ' Obtenemos el objeto 'BasicOCSPResponse' de la respuesta OCSP.
                Dim basicResp As BasicOcspResp = CType(ocspResp.GetResponseObject, BasicOcspResp)

                ' Obtenemos los diversos campos del 'BasicOCSPResponse'.
                estructura.signatureAlgorithmOID = basicResp.SignatureAlgOid
                estructura.signatureAlgorithmName = basicResp.SignatureAlgName
                ' Obtenemos los certificados aportados en el Objeto 'BasicOCSPResponse'.
                Dim certs As X509Certificate() = basicResp.GetCerts
                estructura.numCertsResponder = If(certs Is Nothing, 0, certs.Length)
                ' Buscamos el primer certificado que tenga la extensión 'ExtendedKeyUsage' con el OID 'OCSPSigning'.
                Dim responderCert As X509Certificate
                Try
                    ' As in RespuestaOCSPToString, a failure here leaves authorizedResponderBin as
                    ' Nothing instead of failing the read.
                    responderCert = BuscarResponderAutorizado(certs)
                Catch ex As Exception
                    responderCert = Nothing
                End Try
                estructura.authorizedResponderBin = If(responderCert Is Nothing, Nothing, responderCert.GetEncoded())
                estructura.producedAtUTC = basicResp.ProducedAt
                estructura.numResponseExtensions = If(basicResp.ResponseExtensions Is Nothing, 0, basicResp.ResponseExtensions.GetExtensionOids().Length)

                ' Obtenemos el array de elementos del campo 'responses' (SingleResponse[]).
                Dim singleResponses As SingleResp() = basicResp.Responses
                estructura.numResponses = If(singleResponses Is Nothing, 0, singleResponses.Length)

                ' Si hay, al menos, un 'SingleResponse' en el Array ...
                If estructura.numResponses >= 1 Then

                    ' Obtenemos el 'SingleResponse' con índice 0 (El primero de los que pueda haber en el Array).
                    Dim singleResp As SingleResp = singleResponses(0)

                    ' Same signed byte form as RespuestaOCSPToString prints: serial 128 gives
                    ' {&H00, &H80}.
                    estructura.certSerialNumber = singleResp.GetCertID.SerialNumber.ToByteArray()

                    ' Obtenemos el Status del certificado.
                    Dim certStatus As Object = singleResp.GetCertStatus()
                    If certStatus Is CertificateStatus.Good Then
                        ' Certificado válido (no revocado).
                        estructura.certStatus = EstadoRevocEnum.NoRevocado
                    ElseIf TypeOf certStatus Is RevokedStatus Then
                        ' Certificado revocado.
                        estructura.certStatus = EstadoRevocEnum.Revocado
                        Dim revokedStatus As RevokedStatus = CType(certStatus, RevokedStatus)
                        estructura.revocationTimeUTC = revokedStatus.RevocationTime
                        estructura.revocationReason = (If(revokedStatus.HasRevocationReason, revokedStatus.RevocationReason, (-1)))
                    ElseIf TypeOf certStatus Is UnknownStatus Then
                        ' Estado de revocación DESCONOCIDO.
                        estructura.certStatus = EstadoRevocEnum.Indeterminado
                    Else
                        ' ESTADO ERRÓNEO.
                        estructura.certStatus = CType(-1, EstadoRevocEnum)
                    End If

                    ' Se obtienen los campos restantes.
                    estructura.thisUpdateUTC = singleResp.ThisUpdate
                    ' An absent nextUpdate is stored as Nothing, that is Date.MinValue.
                    estructura.nextUpdateUTC = If(singleResp.NextUpdate Is Nothing, Nothing, singleResp.NextUpdate.Value)
                    estructura.numSingleExtensions = If(singleResp.SingleExtensions Is Nothing, 0, singleResp.SingleExtensions.GetExtensionOids().Length)

                End If

            End If

        Catch ex As Exception
            Throw New Exception("Leyendo campos de la respuesta OCSP." + vbCrLf + ex.Message, ex)
        End Try

        ' Salida.
        Return estructura

    End Function

    ' Devuelve True o False indicando si es válido o no el certificado 'certBin' (emitido por 'certPadreBin') en la fecha-hora UTC 'fechaUTC'.
    ' Se asume que el certificado 'certBin' NO está revocado o su estado de revocación es indeterminado, y que 'certPadreBin' es su emisor.
    Public Shared Function ValidoCertSinRevoc(certBin As Byte(), certPadreBin As Byte(), fechaUTC As Date, _
                                              Optional ByRef msjInvalidez As String = Nothing) As Boolean
        ' Only issuer name, issuer signature and the validity period are checked; revocation is
        ' left to the caller. Wrapping the single issuer in a one-element array selects the strict
        ' mode of the private overload, where that certificate must be the issuer.
        Dim cert As X509Certificate
        Dim certPadre As X509Certificate
        Try
            ' Leemos el certificado.
            cert = LeerCert(certBin, "certBin")
            ' Leemos el certificado emisor.
            certPadre = LeerCert(certPadreBin, "certPadreBin")
        Catch ex As Exception
            msjInvalidez = Nothing
            Throw New Exception("Validando certificado." + vbCrLf + ex.Message, ex)
        End Try
        Return ValidoCertSinRevoc(cert, New X509Certificate() {certPadre}, fechaUTC, msjInvalidez)
    End Function

    ' Devuelve True o False indicando si es válido o no el certificado 'certBin' en la fecha-hora UTC 'fechaUTC'.
    ' Se asume que el certificado 'certBin' NO está revocado o su estado de revocación es indeterminado, y que 'arrayCertsPadresBin' es el array de los posibles emisores de 'certBin'.
    ' Si 'arrayCertsPadresBin' tiene un sólo elemento (un único certificado padre), es requisito que ese certificado sea el que ha firmado 'certBin'.
    Public Shared Function ValidoCertSinRevoc(certBin As Byte(), arrayCertsPadresBin As Byte()(), fechaUTC As Date, _
                                              Optional ByRef msjInvalidez As String = Nothing) As Boolean
        ' With one element that certificate must be the issuer; with several the issuer is
        ' searched for among them.
        Dim cert As X509Certificate
        Dim arrayCertsPadres As X509Certificate()
        Try
            ' Leemos el certificado.
            cert = LeerCert(certBin, "certBin")
            ' Leemos los certificados emisores.
            arrayCertsPadres = LeerArrayCerts(arrayCertsPadresBin, "arrayCertsPadresBin")
        Catch ex As Exception
            msjInvalidez = Nothing
            Throw New Exception("Validando certificado." + vbCrLf + ex.Message, ex)
        End Try
        Return ValidoCertSinRevoc(cert, arrayCertsPadres, fechaUTC, msjInvalidez)
    End Function

    ' Devuelve el índice del elemento de 'arrayCertsPadresBin' que ha emitido y firmado el certificado 'certBin'.
    ' Si ninguno es su emisor o la firma no lo ha sido, devuelve (-1)
    Public Shared Function BuscarCertPadre(certBin As Byte(), arrayCertsPadresBin As Byte()()) As Integer
        ' The first candidate that matches both name and signature wins. When several candidates
        ' share a subject name, the signature check picks the one whose key actually signed cert.
        Dim cert As X509Certificate
        Dim arrayCertsPadres As X509Certificate()
        Try
            ' Leemos el certificado.
            cert = LeerCert(certBin, "certBin")
            ' Leemos los certificados emisores.
            arrayCertsPadres = LeerArrayCerts(arrayCertsPadresBin, "arrayCertsPadresBin")
        Catch ex As Exception
            Throw New Exception("Buscando certificado emisor." + vbCrLf + ex.Message, ex)
        End Try
        Return BuscarCertPadre(cert, arrayCertsPadres)
    End Function

    ' Obtiene el valor en 'certBin.Subject' ('delSubject' = True) o en 'certBin.Issuer' ('delSubject' = False) del atributo con OID 'oidStr'.
    Public Shared Function ObtenerValorAtributoDN(certBin As Byte(), Optional oidStr As String = "2.5.4.3", Optional delSubject As Boolean = True) As String
        Dim dn As X509Name, attrList As IList
        Try
            Dim certParser As New X509CertificateParser()
            Dim cert As X509Certificate = certParser.ReadCertificate(certBin)
            If delSubject Then dn = cert.SubjectDN Else dn = cert.IssuerDN
            attrList = dn.GetValueList(New DerObjectIdentifier(oidStr))
            If attrList Is Nothing OrElse attrList.Count = 0 Then Return Nothing
            If attrList.Count > 1 Then Throw New Exception("Se ha encontrado más de 1 atributo: Count = " & attrList.Count)
            Return If(attrList(0) Is Nothing, "", CStr(attrList(0)))
        Catch ex As Exception
            Throw New Exception _
                ("Obteniendo valor de un atributo del " + If(delSubject, "Subject", "Issuer") + _
                 ": OID = " + oidStr + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve un Collection de certificados cargados en los Almacenes de Certificados indicados en 'nombresAlmacenes' de Windows,
    ' vigentes en la Fecha/Hora 'fechaReferencia' (Se considera cualquier vigencia para el caso en que 'fechaReferencia' = System.DateTime.MinValue).
    ' El Collection puede ser una selección a partir del filtrado por el Issuer (filtroIssuer) y/o Subject (filtroSubject), en caso de 
    ' filtroIssuer  y/o filtroSubject <> Nothing.
    ' Aquellos que no tengan clave privada son descartados en el caso de 'soloConPrivada' = True (valor por defecto).
    ' Si 'seleccionInteractiva' es True, se muestra un cuadro de diálogo para elegir entre los certificados del Collection.
    ' Si 'exigirResultadoUnico' es True, se exige que el resultado tenga exactamente un certificado.
    ' 'incluirLocalMachine' a True indica que la búsqueda se ha de realizar también en el repositorio del sistema Windows para todos los usuarios
    ' (A diferencia de los del usuario conectado).
    Public Shared Function ObtenerCertsDesdeAlmacenesWindows(Optional mensajeInteractivo As String = Nothing, _
                                                             Optional fechaReferencia As Date = Nothing, _
                                                             Optional filtroIssuer As String = Nothing, _
                                                             Optional filtroSubject As String = Nothing, _
                                                             Optional soloConPrivada As Boolean = True, _
                                                             Optional nombresAlmacenes As StoreName() = Nothing, _
                                                             Optional seleccionInteractiva As Boolean = True, _
                                                             Optional exigirResultadoUnico As Boolean = True, _
                                                             Optional incluirLocalMachine As Boolean = False) As X509Certificate2Collection
        ' The stores are searched for the current user and, if asked, the local machine. Find is
        ' called with validOnly False, so it only filters by date, issuer or subject and builds no
        ' chain. FindByIssuerName and FindBySubjectName match a substring of the name.
        Try

            ' Si no los especifican, asignamos como Almacenes los más habituales:
            ' El Almacén Personal del usuario (My) y el Almacén de 'Otras personas' del usuario (AddressBook).
            If nombresAlmacenes Is Nothing Then
                nombresAlmacenes = New StoreName() {StoreName.My, StoreName.AddressBook}
            Else
                If nombresAlmacenes.Length = 0 Then Throw New Exception("'nombresAlmacenes' tiene 0 elementos.")
            End If

            ' Variable Integer para recorrer el Array de 'nombresAlmacenes'.
            Dim i As Integer
            ' Para abrir el Acceso a cada Almacén.
            Dim store As X509Store
            ' Collection de ámbito local.
            Dim col As New X509Certificate2Collection()

            For i = 0 To nombresAlmacenes.Length - 1

                ' Abrimos el almacén asociado al nombre de Almacén del Usuario en curso. Sólo Lectura.
                store = New X509Store(nombresAlmacenes(i), StoreLocation.CurrentUser)
                ' OpenFlags.ReadOnly is 0, so IncludeArchived alone opens the store read-only;
                ' archived certificates are included too.
                store.Open(OpenFlags.IncludeArchived)

                ' Añadimos los Certificados del Almacén.
                col.AddRange(store.Certificates)

                ' Cerramos el Almacén.
                store.Close()

                ' Si se incluyen los Almacenes de Windows de toda la Máquina ...
                If incluirLocalMachine Then

                    ' Abrimos el almacén asociado al nombre de Almacén de la Máquina. Sólo Lectura.
                    store = New X509Store(nombresAlmacenes(i), StoreLocation.LocalMachine)
                    store.Open(OpenFlags.IncludeArchived)

                    ' Añadimos los Certificados del Almacén.
                    col.AddRange(store.Certificates)

                    ' Cerramos el Almacén.
                    store.Close()

                End If

            Next

            ' Filtramos el Collection a partir de la 'fechaReferencia' si es válida.
            If fechaReferencia <> System.DateTime.MinValue Then col = col.Find(X509FindType.FindByTimeValid, fechaReferencia, False)

            ' Filtramos el Collection por el Parámetro de IssuerName si es válido.
            If filtroIssuer IsNot Nothing Then col = col.Find(X509FindType.FindByIssuerName, filtroIssuer, False)

            ' Filtramos el Collection por el Parámetro de SubjectName si es válido.
            If filtroSubject IsNot Nothing Then col = col.Find(X509FindType.FindBySubjectName, filtroSubject, False)

            ' Si sólo se quieren retornar certificados con clave privada ...
            If soloConPrivada Then
                ' Walked from the end so RemoveAt does not shift elements not yet visited.
                For i = col.Count - 1 To 0 Step -1                                          ' Recorremos desde el último al primero el Collection.
                    If Not col(i).HasPrivateKey Then col.RemoveAt(i)                        ' Si NO tiene clave privada, lo eliminamos.
                Next
            End If

            ' Si se quiere selección interactiva ...
            If seleccionInteractiva Then

                ' Si no se indica mensaje, usamos el predeterminado.
                If mensajeInteractivo Is Nothing Then mensajeInteractivo = _
                    "Se muestran los siguientes certificados:" + vbCrLf + _
                    "        Almacenes: " + StoreNameArrayToString(nombresAlmacenes) + vbCrLf + _
                    "        Vigencia: " + If(fechaReferencia = System.DateTime.MinValue, "Cualquiera", "En " + DateToString(fechaReferencia)) + vbCrLf + _
                    "        Sólo con clave privada: " + If(soloConPrivada, "Sí", "No") + vbCrLf + _
                    "        Filtro de Titular: " + If(filtroSubject Is Nothing, "Todos", filtroSubject) + vbCrLf + _
                    "        Filtro de Emisor: " + If(filtroIssuer Is Nothing, "Todos", filtroIssuer)

                ' Abrimos el Cuadro de Diálogo de Selección de Certificado.
                col = X509Certificate2UI.SelectFromCollection(col, _
                                                              If(exigirResultadoUnico, _
                                                                 "SELECCIONE UN CERTIFICADO", _
                                                                 "SELECCIONE CERTIFICADO(S)"), _
                                                              mensajeInteractivo, _
                                                              CType(If(exigirResultadoUnico, _
                                                                       X509SelectionFlag.SingleSelection, _
                                                                       X509SelectionFlag.MultiSelection), _
                                                                    X509SelectionFlag))

            End If

            ' Control de error.
            If exigirResultadoUnico Then
                ' A cancelled interactive selection returns an empty collection, so with
                ' exigirResultadoUnico it ends here as an error.
                If col.Count <> 1 Then Throw New Exception("Se exige UN certificado.")
            End If

            ' Salida.
            Return col

        Catch ex As Exception
            ' nombresAlmacenes may already hold the default stores here, so the message names the
            ' stores actually searched.
            Throw New Exception( _
                "Importando certificado(s) desde Almacenes de Certificados de Windows: " + _
                StoreNameArrayToString(nombresAlmacenes) + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve el texto correspondiente a un valor de 'EstadoRevocEnum'.
    Public Shared Function EstadoRevocToString(estadoRevoc As EstadoRevocEnum) As String
        ' Case Else also covers the -1 that LeerCamposRespuestaOCSP stores for an uncatalogued
        ' status.
        Select Case estadoRevoc
            Case EstadoRevocEnum.NoRevocado
                Return "Correcto (no revocado)"
            Case EstadoRevocEnum.Revocado
                Return "Revocado"
            Case EstadoRevocEnum.Indeterminado
                Return "Indeterminado"
            Case Else
                Return "Valor desconocido de estado de revocación: " & CInt(estadoRevoc)
        End Select
    End Function

    ' Devuelve el texto de la causa de revocación correspondiente al valor 'reason'.
    Public Shared Function RevocationReasonToString(reason As Integer) As String
        ' Values outside the listed reasons give "Código no catalogado", except -1, which this
        ' class uses for an absent reason. The numeric code is always appended: reason 1 gives
        ' "Clave comprometida (CodRev=1)".
        Dim s As String
        Select Case reason
            Case CrlReason.Unspecified : s = "Causa no especificada"
            Case CrlReason.KeyCompromise : s = "Clave comprometida"
            Case CrlReason.CACompromise : s = "Autoridad Certificadora comprometida"
            Case CrlReason.AffiliationChanged : s = "Cambio de afiliación"
            Case CrlReason.Superseded : s = "Sustitución del certificado"
            Case CrlReason.CessationOfOperation : s = "Cese de operación del Emisor"
            Case CrlReason.CertificateHold : s = "Suspensión del certificado"
            Case CrlReason.RemoveFromCrl : s = "Acción: Eliminar de CRL tras suspensión"
            Case CrlReason.PrivilegeWithdrawn : s = "Retirada de privilegios"
            Case CrlReason.AACompromise : s = "Autoridad de Autorización comprometida"
            Case Else
                If reason = (-1) Then
                    s = "Causa no disponible"
                Else
                    s = "Código no catalogado"
                End If
        End Select

        ' Añadimos el valor numérico.
        s += " (CodRev=" & reason & ")"

        Return s

    End Function

    ' Devuelve una cadena que describe un valor del Enumerado System.Security.Cryptography.X509Certificates.StoreName .
    Public Shared Function StoreNameToString(sn As StoreName) As String
        Select Case sn
            Case StoreName.AddressBook
                Return "Otras personas"
            Case StoreName.AuthRoot
                Return "Otras CAs"
            Case StoreName.CertificateAuthority
                Return "CAs intermedias"
            Case StoreName.Disallowed
                Return "Certificados revocados"
            Case StoreName.My
                Return "Personal"
            Case StoreName.Root
                Return "Raíces de confianza"
            Case StoreName.TrustedPeople
                Return "Personas de confianza directa"
            Case StoreName.TrustedPublisher
                Return "Emisores de confianza directa"
            Case Else
                Return "<Desconocido:" + CStr(sn) + ">"
        End Select
    End Function

    ' Devuelve un String obtenido al concatenar las descripciones de las entradas del array 'snArray'
    ' ('snArray' puede ser Nothing o un array vacío (sin elementos)).
    Public Shared Function StoreNameArrayToString(snArray As StoreName()) As String
        ' Nothing gives "<LISTA NULA>". An empty array goes through ArrayToString, which gives
        ' "<LISTA VACÍA>". Names are joined on one line with ", ".
        If snArray Is Nothing Then
            Return "<LISTA NULA>"
        Else
            Dim i As Integer, arrayStr(snArray.Length - 1) As String
            For i = 0 To snArray.Length - 1
                arrayStr(i) = StoreNameToString(snArray(i))
            Next
            ' Salida.
            Return ArrayToString(arrayStr, , , ", ")
        End If
    End Function

    ' Devuelve un String con una representación de 'd' con el formato: "DD/MM/YYYY HH:MM:SS".
    Public Shared Function DateToString(d As Date) As String
        ' Slashes and colons are escaped so the culture's own separators are not substituted. The
        ' value is printed as given, with no UTC or local conversion.
        Return d.ToString("dd\/MM\/yyyy HH\:mm\:ss")
    End Function

    ' Devuelve un String con la representación Hexadecimal de la secuencia 'a' de Bytes, añadiendo, en su caso,
    ' el carácter(es) separador(es) 'separador' entre cada 2 cifras hexadecimales.
    Public Shared Function Array2Hex(a As Byte(), Optional separador As String = "") As String

        ' Salida.
        Dim hex As String = ""

        ' No separator follows the last byte: {&H0A, &HFF} with " " gives "0A FF"; Nothing or an
        ' empty array gives "".
        If a IsNot Nothing AndAlso a.Length > 0 Then
            Dim i As Integer
            For i = 0 To a.Length - 2
                hex += String.Format("{0:X2}", a(i)) + separador
            Next
            hex += String.Format("{0:X2}", a(a.Length - 1))
        End If

        ' Salida.
        Return hex

    End Function

    ' Devuelve una descripción de los elementos del Array 'a' a base de realizar 'ToString' a cada uno de ellos.
    ' En la descripción, se añade al principio de cada línea 'globalIndent' y, en su caso, un número de línea.
    ' 'lineNumberDigits' es el número de dígitos para la numeración de líneas (Si menor o igual que (0), no se añade la numeración).
    ' 'globalIndent' es el String de sangrado global de todas las líneas.
    ' 'separator' es un String que se añade al final de la descripción de cada elemento, excepto 
    '    para el último elemento.
    ' 'baseLineNumber' es el número de línea que se asigna al primer elemento del Array.
    ' Las líneas siguientes de la descripción de un elemento se sangran el mismo espacio que ocupa la numeración de línea.
    Public Shared Function ArrayToString(a As Array, Optional lineNumberDigits As Integer = 0, Optional globalIndent As String = "", _
                                         Optional separator As String = vbCrLf, Optional baseLineNumber As Integer = 1) As String

        ' Descripción del elemento actual, número de línea y sangrado equivalente a la numeración.
        Dim sIdx As String
        Dim sNumLin As String
        Dim sNumLinVacía As String

        If a Is Nothing Then
            Return globalIndent + "<LISTA NULA>"
        ElseIf a.Rank <> 1 Then
            ' Indexing with a(i) needs a one-dimensional array.
            Throw New Exception("ArrayToString: Array NO unidimensional.")
        ElseIf a.Length = 0 Then
            Return globalIndent + "<LISTA VACÍA>"
        Else
            Dim sbd As New Text.StringBuilder
            ' The separator parameter is cleared before the last element, so it only appears
            ' between elements.
            For i As Integer = 0 To a.Length - 1
                ' Eliminamos el separador de entradas para el último elemento del Array.
                If i = a.Length - 1 Then separator = ""
                ' Almacenamos un String de un elemento de 'a'.
                If a(i) Is Nothing Then
                    sIdx = "<Elemento Nulo>"
                Else
                    sIdx = a(i).ToString()
                End If
                ' Si procede ...
                If lineNumberDigits > 0 Then
                    ' Composición del Número de línea del elemento actual del Array.
                    sNumLin = (i + baseLineNumber).ToString().PadLeft(lineNumberDigits) + ". "
                    ' Composición del String de sangrado que se añade a las líneas siguientes del elemento.
                    sNumLinVacía = New String(" "c, sNumLin.Length)
                    ' Only vbCrLf breaks inside an element are re-indented. With lineNumberDigits
                    ' = 3 and baseLineNumber = 1, the first element starts with "  1. " and its
                    ' following lines with 5 spaces.
                    sbd.Append(globalIndent + sNumLin + sIdx.Replace(vbCrLf, vbCrLf + globalIndent + sNumLinVacía) + separator)
                Else
                    sbd.Append(globalIndent + sIdx.Replace(vbCrLf, vbCrLf + globalIndent) + separator)
                End If
            Next
            Return sbd.ToString
        End If

    End Function

    ' Devuelve un String en el que se ha provocado el desplazamiento a la derecha de todas las líneas
    ' que lo conforman añadiendo 'numberOfSpaces' blancos al principio de cada línea.
    ' Una línea nueva comienza tras cada salto de línea vbCrLf.
    ' Si 'indentFirstLine' es True (por defecto), la primera línea también es desplazada 'numberOfSpaces' blancos.
    ' Si se aporta texto en 'indentPrefix', este mismo texto será añadido antes de los blancos de desplazamiento.
    Public Shared Function Indent(text As String, Optional numberOfSpaces As Integer = 4, _
                                  Optional indentPrefix As String = "", _
                                  Optional indentFirstLine As Boolean = True) As String
        If text Is Nothing Then text = ""
        If numberOfSpaces < 0 Then Throw New Exception("Indent: 'numberOfSpaces' < 0")
        Dim prefix As String = indentPrefix + New String(" "c, numberOfSpaces)
        Dim prefixFirstLine As String = If(indentFirstLine, prefix, "")
        ' Indent("a" & vbCrLf & "b", 2) gives "  a" & vbCrLf & "  b". A text ending in vbCrLf gets
        ' a trailing prefix after its last break.
        Return prefixFirstLine + text.Replace(vbCrLf, vbCrLf + prefix)
    End Function

    ' Devuelve en un array de Bytes el contenido de un fichero binario o de texto 'nombreFich'.
    ' 'nombreFich' no debe estar vacío (""), y el fichero indicado debe existir (o se devolverá una excepción controlada).
    ' 'mensajeError' es un mensaje personalizado a concatenar al principio en el mensaje de excepción.
    Public Shared Function Fichero2Array(nombreFich As String, Optional mensajeError As String = Nothing, _
                                         Optional limiteMaxBytes As Int64 = Int64.MaxValue, Optional limiteMinBytes As Int64 = 0) As Byte()
        Dim fs As FileStream = Nothing             ' 'FileStream' para abrir el fichero.
        Dim br As BinaryReader                    ' 'BinaryReader' para leer en modo binario.
        Dim resultado As Byte()                   ' El array de Bytes leído del fichero.
        Dim fileLen As Int64                    ' Longitud real del fichero en Bytes.
        Try
            fs = New FileStream(nombreFich, FileMode.Open, FileAccess.Read)
            fileLen = fs.Length
            ' Control de error para ficheros mayores que el límite máximo establecido.
            If fileLen > limiteMaxBytes Then Throw New Exception("Fichero demasiado grande: " + CStr(fileLen) + " Bytes")
            ' Error para el caso en que el tamaño del fichero esté por debajo del límite mínimo establecido.
            If fileLen < limiteMinBytes Then Throw New Exception("Fichero demasiado pequeño: " + CStr(fileLen) + " Bytes")
            br = New BinaryReader(fs)
            ' ReadBytes may return fewer bytes than requested at end of stream, so the length is
            ' checked again below. Both size limits are inclusive.
            resultado = br.ReadBytes(CInt(fileLen))
            ' Control de coherencia en la lectura del fichero.
            If fs.Length <> fileLen OrElse resultado.Length <> fileLen Then _
                Throw New Exception("ERROR GRAVE: Longitudes de fichero y de información leída incoherentes.")
        Catch ex As Exception
            ' A Nothing mensajeError compares equal to "" in VB, so no empty line is added.
            Throw New Exception( _
                (If(mensajeError = "", "", mensajeError + vbCrLf)) + _
                "Leyendo array de bytes de fichero: " + nombreFich + vbCrLf + ex.Message, ex)
        Finally
            ' Closing the FileStream here also releases the file when a size check throws.
            If fs IsNot Nothing Then fs.Close()
        End Try
        Return resultado
    End Function

    ' Calcula y devuelve en un String hexadecimal el hash del array de bytes 'a'.
    ' El algoritmo empleado es el SHA-1.
    Public Shared Function CalcularSHA1Str(a As Byte()) As String
        ' SHA-1 gives 20 bytes, so the result is 40 uppercase hex digits without separators.
        Try

            ' Control de error.
            If a Is Nothing Then Throw New Exception("El array 'a' es Nothing.")

            '1 - Inicialización: cargar el SHA1.
            Dim sha1 As New SHA1CryptoServiceProvider
            Dim digest As Byte()
            '2 - Cálculo del Digest = Hash en Bytes de 'a'.
            digest = sha1.ComputeHash(a)
            '3 - Conversión a Hexadecimal del Array de Bytes 'digest'.
            Return Array2Hex(digest)

        Catch ex As Exception
            Throw New Exception("Calculando hash SHA-1 (String)." + vbCrLf + ex.Message, ex)
        End Try
    End Function

#End Region

#End Region


#Region "MÉTODOS FUNCIONALES PRIVADOS"

    ' Realiza una consulta OCSP del certificado 'certBin' emitido por 'certPadreBin'.
    ' Devuelve en 'infoRev' la información de revocación obtenida a partir de la consulta, y en 'reintentable' si
    ' el resultado de la consulta es reintentable (Error de acceso al servidor, estado de respuesta de indisponibilidad, ...)
    ' Si 'arrayPadresResponderAutBin' o 'arrayRespondersBin' son Nothing, se usa en su lugar el emisor del certificado.
    ' Si 'usarUrlResponderDeCert' es True, la URL del Responder OCSP se consultará primero en el campo AIA de la extensión 'Authority Information Access' y,
    '    si no existe, se usará la URL almacenada en 'urlResponder'.
    ' Si 'usarUrlResponderDeCert' es False, se ha de utilizar una URL fija de Servidor OCSP contenida en 'urlResponder'.
    Private Shared Sub ConsultarOCSP(certBin As Byte(), certPadreBin As Byte(), _
                                     usarUrlResponderDeCert As Boolean, urlResponder As String, _
                                     arrayPadresResponderAutBin As Byte()(), _
                                     usarResponderDeRespuestaOCSP As Boolean, arrayRespondersBin As Byte()(), _
                                     timeoutSegundos As Integer, _
                                     requestorBin As Byte(), chainRequestorBin As Byte()(), privadaRequestor As RSAParameters, _
                                     ByRef reintentable As Boolean, ByRef infoRev As InfoRevoc)
        ' There are two levels of error handling. Failures in the arguments, in reading the
        ' certificates, in the issuer check or in building the request reach the outer catch,
        ' which sets infoRev to Nothing and reintentable to False, then throws. Everything from
        ' the HTTP exchange onward is caught by the inner catch, which returns normally with
        ' EstadoRevoc = Indeterminado. So the retry loop only sees a result, never an exception,
        ' for server-side problems.
        Try

            ' Control de error.
            If certBin Is Nothing Then Throw New Exception("'certBin' es Nothing.")
            ' Control de error.
            If certPadreBin Is Nothing Then Throw New Exception("'certPadreBin' es Nothing.")
            ' Control de error.
            If usarUrlResponderDeCert = False AndAlso urlResponder = "" Then Throw New Exception("'usarUrlResponderDeCert' es False y 'urlResponder' está vacía.")

            ' Nothing is allowed in either list because the issuer of cert is used instead; only
            ' an empty array is rejected.
            If usarResponderDeRespuestaOCSP Then
                ' Control de error.
                If arrayPadresResponderAutBin IsNot Nothing AndAlso arrayPadresResponderAutBin.Length = 0 Then Throw New Exception("'usarResponderDeRespuestaOCSP' es True y " + _
                                                                                                   "'arrayPadresResponderAutBin' es vacío.")
            Else
                ' Control de error.
                If arrayRespondersBin IsNot Nothing AndAlso arrayRespondersBin.Length = 0 Then Throw New Exception("'usarResponderDeRespuestaOCSP' es False y " + _
                                                                                               "'arrayRespondersBin' es vacío.")
            End If
            ' Control de error.
            If timeoutSegundos < 1 Then Throw New Exception("'timeoutSegundos' es menor que 1.")

            ' Inicializamos la información de revocación a su estado inicial por defecto.
            infoRev = New InfoRevoc()
            ' Created before any network step so the inner catch always has an object to mark as
            ' Indeterminado.
            infoRev.CertBin = certBin
            infoRev.EstadoRevoc = EstadoRevocEnum.Indeterminado
            infoRev.MsjEstadoRevoc = Nothing
            infoRev.FechaRevocUTC = Nothing
            infoRev.ThisUpdateUTC = Nothing
            infoRev.NextUpdateUTC = Nothing
            infoRev.RespuestaOCSPBin = Nothing
            infoRev.RespuestaEfectiva = False
            infoRev.UrlResponder = Nothing
            infoRev.ResponderBin = Nothing

            ' Leemos el certificado y su emisor.
            Dim cert As X509Certificate = LeerCert(certBin, "certBin")
            ' The name and signature checks below run before any network access. A mismatch throws
            ' at the outer level, so it is not turned into an Indeterminado result and is not
            ' retried.
            Dim certPadre As X509Certificate = LeerCert(certPadreBin, "certPadreBin")

            ' Comprobamos que son emisor-cert.

            ' Control de error.
            If Not cert.IssuerDN.Equivalent(certPadre.SubjectDN, True) Then Throw New Exception("'certPadre' NO es el emisor de 'cert'.")
            ' Control de error si la firma del certificado es inválida.
            If Not FirmaValidaCert(cert, certPadre.GetPublicKey()) Then Throw New Exception("NO es válida la firma del certificado de:" + vbCrLf + _
                                                                                            cert.SubjectDN.ToString())

            ' Obtenemos la URL del Responder de 'cert' (Nothing si no está presente).
            If usarUrlResponderDeCert Then infoRev.UrlResponder = ExtraerUrlResponder(cert)

            ' Si no se dispone de URL del Servidor OCSP en el certificado, usamos 'urlResponder'.
            If infoRev.UrlResponder = "" Then
                ' VB compares Nothing equal to "". So a certificate without the AIA URL, or
                ' usarUrlResponderDeCert False, falls back to urlResponder here; the URL from the
                ' certificate wins when both exist.
                If urlResponder = "" Then Throw New Exception("No se dispone de la URL del Responder OCSP.")
                infoRev.UrlResponder = urlResponder
            End If

            Dim arrayPadresResponderAut As X509Certificate()
            Dim arrayResponders As X509Certificate()

            ' With no explicit lists, the issuer of cert is both the only accepted parent of an
            ' embedded responder and the only fallback responder. That accepts responses signed
            ' directly by the issuing CA.
            If arrayPadresResponderAutBin Is Nothing Then
                ' Si no se especifica una lista de certificados 'padre' del 'Responder', se usa el emisor del certificado 'cert'.
                arrayPadresResponderAut = New X509Certificate() {certPadre}
            Else
                ' Leemos los potenciales certificados 'padre' del Certificado 'Responder'.
                arrayPadresResponderAut = LeerArrayCerts(arrayPadresResponderAutBin, "arrayPadresResponderAutBin")
            End If

            If arrayRespondersBin Is Nothing Then
                ' Si no se especifica una lista de certificados 'Responder', se usa el emisor del certificado 'cert'.
                arrayResponders = New X509Certificate() {certPadre}
            Else
                ' Leemos los potenciales certificados 'Responder' admisibles de la respuesta OCSP.
                arrayResponders = LeerArrayCerts(arrayRespondersBin, "arrayRespondersBin")
            End If

            ' Indica si se ha de firmar la petición OCSP.
            Dim usarFirmaRequest As Boolean

            Dim requestor As X509Certificate = Nothing
            Dim requestorChain As X509Certificate() = Nothing
            Dim requestorPrivate As RsaKeyParameters = Nothing

            ' Si se usa requestor para firmar la petición OCSP ...
            usarFirmaRequest = (requestorBin IsNot Nothing)
            ' Signing depends only on requestorBin; chainRequestorBin is optional and an empty
            ' array is sent as no chain.
            If usarFirmaRequest Then
                requestor = LeerCert(requestorBin, "requestorBin")
                If chainRequestorBin Is Nothing OrElse chainRequestorBin.Length = 0 Then
                    requestorChain = Nothing
                Else
                    requestorChain = LeerArrayCerts(chainRequestorBin, "chainRequestorBin")
                End If
                ' RSAParameters is a structure, so the default argument leaves Modulus and D as
                ' Nothing; both are required once requestorBin is given.
                If privadaRequestor.Modulus Is Nothing OrElse privadaRequestor.Modulus.Length = 0 Then
                    Throw New Exception("'privadaRequestor' no contiene Modulus RSA.")
                End If
                If privadaRequestor.D Is Nothing OrElse privadaRequestor.D.Length = 0 Then
                    Throw New Exception("'privadaRequestor' no contiene clave privada RSA.")
                End If
                ' Leemos la clave privada del requestor.
                Dim modulus As New BigInteger(1, privadaRequestor.Modulus)
                ' BigInteger(1, bytes) reads the bytes as an unsigned big-endian number, the
                ' layout RSAParameters uses. Only the modulus and the private exponent are used;
                ' the CRT parameters are ignored.
                Dim privExp As New BigInteger(1, privadaRequestor.D)
                requestorPrivate = New RsaKeyParameters(True, modulus, privExp)
            End If

            ' Creamos la petición OCSP.
            Dim requestGen As New OcspReqGenerator()
            ' 1.3.14.3.2.26 is the SHA-1 OID, the same algorithm as CertificateID.HashSha1 used in
            ' CertCorrespondeARespuestaOCSP. Both places therefore build comparable CertIDs from
            ' the issuer's name and key hashes plus the serial. A response whose CertID uses
            ' another hash algorithm fails the Equals comparison below, even for the right
            ' certificate.
            Dim certIDDL As New CertificateID("1.3.14.3.2.26", certPadre, cert.SerialNumber)
            requestGen.AddRequest(certIDDL)

            ' Si se usa requestor para firmar la petición ...
            Dim ocspReq As OcspReq
            If usarFirmaRequest Then
                requestGen.SetRequestorName(requestor.SubjectDN)
                ' The request is signed with SHA256withRSA whatever the signature algorithm of the
                ' requestor certificate itself.
                ocspReq = requestGen.Generate("SHA256WITHRSA", requestorPrivate, requestorChain)
            Else
                ' Si no hay que especificar un Requestor.
                ocspReq = requestGen.Generate()
            End If

            ' Obtenemos la Codificación DER de la Petición OCSP.
            Dim ocspReqBin As Byte() = ocspReq.GetEncoded()

            '----------------------------------------------------------------------------------------------------------------------

            Try

                ' Set to True before the first network step. A failure while connecting, sending,
                ' receiving or parsing the reply therefore reaches the inner catch still marked as
                ' retryable. Once the status is successful it is switched to False before the
                ' signature and CertID checks. A bad signature, a CertID mismatch or a stale
                ' nextUpdate is then reported as Indeterminado but never retried.
                reintentable = True             ' Si ocurre alguna excepción, se puede reintentar la consulta.

                ' Preparando el request HTTP.
                Dim req As HttpWebRequest = CType(WebRequest.Create(infoRev.UrlResponder), HttpWebRequest)
                ' Seconds to milliseconds: the default of 15 gives 15000.
                req.Timeout = (timeoutSegundos * 1000)
                req.Method = "POST"
                req.ContentType = "application/ocsp-request"
                req.ContentLength = System.Convert.ToInt64(ocspReqBin.Length)

                ' Enviando el request.
                Dim st As Stream = req.GetRequestStream()
                Try
                    st.Write(ocspReqBin, 0, ocspReqBin.Length)
                Finally
                    st.Close()
                End Try

                ' Recibiendo la respuesta.
                Dim resp As HttpWebResponse
                Try
                    resp = CType(req.GetResponse(), HttpWebResponse)
                Catch wex As WebException
                    If wex.Response IsNot Nothing Then wex.Response.Close()
                    Throw
                End Try
                Dim respStm As Stream
                Dim ocspResp As OcspResp
                Try
                    ' Verificaciones acerca de la respuesta.
                    If resp.StatusCode <> HttpStatusCode.OK Then
                        Throw New Exception("Error HTTP (Código=" & CInt(resp.StatusCode) & "): " + resp.StatusDescription)
                    End If
                    ' Obtenemos la estructura de respuesta.
                    respStm = resp.GetResponseStream()
                    ' The OcspResp is built inside this Try so the whole body is read from the
                    ' stream before the Finally closes the response, which also closes its stream.
                    ocspResp = New OcspResp(respStm)
                Finally
                    resp.Close()
                End Try

                ' Obtenemos la respuesta de la consulta OCSP.
                infoRev.RespuestaOCSPBin = ocspResp.GetEncoded()

                ' Si es estado 'successful' (El valor debe ser 0).
                If ocspResp.Status = OcspRespGenerator.Successful Then

                    ' No se debe reintentar porque, además, la respuesta OCSP es efectiva para validar la revocación del certificado.
                    reintentable = False
                    infoRev.RespuestaEfectiva = True

                    ' Obtenemos el objeto 'BasicOCSPResponse' de la respuesta OCSP.
                    Dim ocspBasicResp As BasicOcspResp = CType(ocspResp.GetResponseObject(), BasicOcspResp)

                    ' Obtenemos la fecha-hora actual.
                    Dim fechaActualUTC As Date = System.DateTime.UtcNow

                    Dim respCorrecta As X509Certificate = Nothing
                    Dim msjRespInvalida As String = Nothing
                    ' Comprobación de la firma de la respuesta OCSP.
                    Dim bRet As Boolean
                    bRet = FirmaValidaRespuestaOCSP(ocspBasicResp, fechaActualUTC, _
                                                    arrayPadresResponderAut, usarResponderDeRespuestaOCSP, arrayResponders, respCorrecta, msjRespInvalida)

                    ' Asignamos el binario del certificado Responder.
                    infoRev.ResponderBin = respCorrecta.GetEncoded()

                    ' Si la firma de la respuesta OCSP no es válida, lanzamos excepción.
                    If Not bRet Then Throw New Exception(msjRespInvalida)

                    ' Controles adicionales en la Comprobación de la Respuesta OCSP:
                    ' 1 - Chequeamos que haya sólo 1 único elemento del campo 'responses' del 'BasicOCSPResponse'.
                    ' 2 - Verificamos que el CertID del 'SingleResp' coincide con el de la petición.
                    ' 3 - Leemos el estado de revocación del Certificado y, si es 'GOOD', comprobamos que 'nextUpdate' no sea anterior
                    '     a la fecha-hora actual.

                    ' Chequeamos que haya sólo 1 único elemento en el campo 'responses' del 'BasicOCSPResponse'.
                    If ocspBasicResp.Responses Is Nothing OrElse ocspBasicResp.Responses.Length <> 1 Then
                        ' Exactly one SingleResponse is accepted because exactly one CertID was
                        ' requested.
                        Throw New Exception("El número de elementos del campo 'responses' del BasicOCSPResponse es distinto de 1.")
                    End If

                    ' Obtenemos ese único 'SingleResp' del 'basicOCSPResponse'.
                    Dim singleResp As SingleResp = ocspBasicResp.Responses(0)

                    ' Verificamos que el CertificateID de la respuesta OCSP 'singleResp' coincide con el CertificateID enviado 'certIDDL'.
                    If Not singleResp.GetCertID.Equals(certIDDL) Then
                        Throw New Exception("El 'CertificateID' de la respuesta OCSP no coincide con el de la petición.")
                    End If

                    ' Obtenemos 'ThisUpdate' y 'nextUpdate' del 'SingleResp'.
                    infoRev.ThisUpdateUTC = singleResp.ThisUpdate
                    ' An absent nextUpdate is stored as Nothing, which for a Date is
                    ' Date.MinValue; InfoRevoc.ToString prints that as <NoPresente>.
                    If singleResp.NextUpdate Is Nothing Then
                        infoRev.NextUpdateUTC = Nothing
                    Else
                        infoRev.NextUpdateUTC = singleResp.NextUpdate.Value
                    End If

                    ' Obtenemos el estado de revocación del certificado.
                    Dim certStatus As Object = singleResp.GetCertStatus()
                    ' Only a good status is checked against nextUpdate; a revoked or unknown
                    ' status is kept whatever its nextUpdate. A stale good status throws into the
                    ' inner catch. The result becomes Indeterminado with the
                    ' [ERROR_NEXTUPDATE_ANTIGUO] text after the [ERROR_COMUNICACION_OCSP] prefix,
                    ' and since reintentable is already False it is not retried.
                    If certStatus Is CertificateStatus.Good Then
                        ' Certificado válido (no revocado).
                        infoRev.EstadoRevoc = EstadoRevocEnum.NoRevocado
                        infoRev.MsjEstadoRevoc = Nothing
                        ' The staleness test below compares NextUpdateUTC against Nothing, that is
                        ' Date.MinValue, the value stored when nextUpdate is absent. A response
                        ' without nextUpdate is therefore never treated as stale.
                        infoRev.FechaRevocUTC = Nothing
                        ' Si 'nextUpdate' está presente y es anterior a la fecha-hora actual, la información está obsoleta.
                        If infoRev.NextUpdateUTC <> Nothing AndAlso infoRev.NextUpdateUTC < fechaActualUTC Then
                            ' La información de revocación es obsoleta.
                            Throw New Exception("[ERROR_NEXTUPDATE_ANTIGUO] Información de revocación obsoleta porque " + _
                                                "'NextUpdateUTC' (" + DateToString(infoRev.NextUpdateUTC) + ") es " + _
                                                "anterior a 'FechaActualUTC' (" + DateToString(fechaActualUTC) + ").")

                        End If
                    ElseIf TypeOf certStatus Is RevokedStatus Then
                        ' Certificado revocado.
                        infoRev.EstadoRevoc = EstadoRevocEnum.Revocado
                        Dim revokedStatus As RevokedStatus = CType(certStatus, RevokedStatus)
                        ' A missing reason is passed as -1, which RevocationReasonToString reports
                        ' as not available.
                        infoRev.MsjEstadoRevoc = If(revokedStatus.HasRevocationReason, _
                                                    RevocationReasonToString(revokedStatus.RevocationReason), _
                                                    RevocationReasonToString((-1)))
                        infoRev.FechaRevocUTC = revokedStatus.RevocationTime
                    ElseIf TypeOf certStatus Is UnknownStatus Then
                        ' Estado de revocación DESCONOCIDO.
                        infoRev.EstadoRevoc = EstadoRevocEnum.Indeterminado
                        ' The bracketed tag lets callers tell an unknown status from other
                        ' Indeterminado results by searching the message.
                        infoRev.MsjEstadoRevoc = "[CERT_STATUS_UNKNOWN] Estado de revocación del certificado: DESCONOCIDO"
                        infoRev.FechaRevocUTC = Nothing
                    Else
                        ' ESTADO ERRÓNEO.
                        Throw New Exception("'certStatus' NO CATALOGADO.")
                    End If

                Else
                    ' Si el estado de respuesta OCSP no es 'successful', la respuesta no es efectiva.
                    infoRev.RespuestaEfectiva = False

                    ' Only InternalError and TryLater are marked retryable. The other statuses
                    ' concern the request itself or its authorization, and the same request would
                    ' get the same answer.
                    Dim MsjError As String
                    Select Case ocspResp.Status
                        Case OcspRespGenerator.MalformedRequest
                            reintentable = False
                            MsjError = "Petición OCSP mal formada"
                        Case OcspRespGenerator.InternalError
                            reintentable = True             ' Reintentable.
                            MsjError = "Error interno del servidor OCSP"
                        Case OcspRespGenerator.TryLater
                            reintentable = True             ' Reintentable.
                            MsjError = "Servidor OCSP indica que se reintente más tarde"
                        Case OcspRespGenerator.SigRequired
                            reintentable = False
                            MsjError = "Servidor OCSP exige petición firmada"
                        Case OcspRespGenerator.Unauthorized
                            reintentable = False
                            MsjError = "Petición OCSP sin autorización"
                        Case Else
                            reintentable = False
                            MsjError = "Código de status OCSP no catalogado"
                    End Select

                    ' Lanzamos la excepción con el código de estado de la respuesta OCSP y 'MsjError'.
                    Throw New Exception( _
                        "Código de status de la respuesta OCSP: " & ocspResp.Status & " (" + MsjError + ")")
                End If

            Catch ex As Exception
                ' Dejamos Indeterminado el estado de revocación del certificado, ya que hubo alguna anomalía en las comunicaciones.
                infoRev.EstadoRevoc = EstadoRevocEnum.Indeterminado
                ' This prefix is applied to every failure after the request was built, not only to
                ' network errors. That includes an invalid signature, a CertID mismatch and an
                ' uncatalogued status. ThisUpdateUTC, NextUpdateUTC, RespuestaOCSPBin and
                ' ResponderBin keep whatever had been filled in before the failure.
                infoRev.MsjEstadoRevoc = "[ERROR_COMUNICACION_OCSP] Error de comunicación con Servidor OCSP." + vbCrLf + ex.Message
                infoRev.FechaRevocUTC = Nothing
            End Try

        Catch ex As Exception
            ' Errors at this level mean the query could not even be set up, so they are never
            ' retryable.
            reintentable = False
            infoRev = Nothing
            Throw New Exception("Error ejecutando ConsultarOCSP." + vbCrLf + ex.Message, ex)
        End Try

    End Sub

    ' Lee el objeto certificado X.509 codificado en formato DER en bytes() de 'certBin'.
    ' 'msjExcepcion' se añade entre paréntesis al mensaje de la excepción a devolver.
    Private Shared Function LeerCert(certBin As Byte(), msjExcepcion As String) As X509Certificate
        Try
            If certBin Is Nothing Then Throw New Exception("El certificado es Nothing.")
            Dim certParser As New X509CertificateParser()
            Return certParser.ReadCertificate(certBin)
        Catch ex As Exception
            Throw New Exception("Leyendo certificado (" + msjExcepcion + ")." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Lee el array de Objetos X.509 Certificates a partir de 'arrayCertsBin' en formato DER en bytes()().
    ' 'msjExcepcion' se añade entre paréntesis al mensaje de la excepción a devolver.
    Private Shared Function LeerArrayCerts(arrayCertsBin As Byte()(), msjExcepcion As String) As X509Certificate()
        Try
            ' Nothing passes through as Nothing and an empty array as an empty array, so callers
            ' can tell "not given" from "given empty"; a Nothing element throws.
            If arrayCertsBin Is Nothing Then Return Nothing
            If arrayCertsBin.Length = 0 Then Return (New X509Certificate() {})
            Dim certParser As New X509CertificateParser()
            Dim arrayCerts(arrayCertsBin.Length - 1) As X509Certificate
            For i As Integer = 0 To arrayCertsBin.Length - 1
                If arrayCertsBin(i) Is Nothing Then Throw New Exception("El array contiene un elemento Nothing.")
                arrayCerts(i) = certParser.ReadCertificate(arrayCertsBin(i))
            Next
            Return arrayCerts
        Catch ex As Exception
            Throw New Exception("Leyendo array de certificados (" + msjExcepcion + ")." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve el índice del elemento de 'arrayCertsPadres' que ha emitido y firmado el certificado 'cert'.
    ' Si ninguno es su emisor o la firma no lo ha sido, devuelve (-1)
    Private Shared Function BuscarCertPadre(cert As X509Certificate, arrayCertsPadres As X509Certificate()) As Integer
        ' A Nothing or empty list returns -1, while a Nothing element inside the list throws.
        Try

            ' Control de error.
            If cert Is Nothing Then Throw New Exception("'cert' es Nothing.")
            If arrayCertsPadres Is Nothing OrElse arrayCertsPadres.Length = 0 Then Return (-1)

            Dim i As Integer
            For i = 0 To arrayCertsPadres.Length - 1
                ' Control de error.
                If arrayCertsPadres(i) Is Nothing Then Throw New Exception("'arrayCertsPadres' contiene un elemento Nothing.")
                ' Si se encuentra el emisor del certificado y la firma del mismo es correcta con la clave pública del emisor, salimos con éxito devolviendo el índice.
                If cert.IssuerDN.Equivalent(arrayCertsPadres(i).SubjectDN, True) AndAlso FirmaValidaCert(cert, arrayCertsPadres(i).GetPublicKey()) Then Return i
            Next

            ' Si no se ha encontrado, devolvemos (-1).
            Return (-1)

        Catch ex As Exception
            Throw New Exception("Buscando certificado emisor." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve la URL del Responder OCSP almacenada en la extensión 'AuthorityInfoAccess' del certificado 'cert', o Nothing si no está presente.
    Private Shared Function ExtraerUrlResponder(cert As X509Certificate) As String
        ' Content that cannot be decoded returns Nothing instead of throwing, so ConsultarOCSP
        ' falls back to urlResponder. Only the first OCSP access description holding an IA5String
        ' URI is used; later ones are ignored.
        Try

            ' Control de error.
            If cert Is Nothing Then Throw New Exception("El certificado es Nothing.")

            ' Definimos el OID del tipo de extensión 'AuthorityInfoAccess' (AIA) de un certificado.
            Dim authorityInfoAccessOID As String = "1.3.6.1.5.5.7.1.1"

            ' Obtenemos los datos de la extensión del certificado X.509.
            Dim oct As Asn1OctetString = cert.GetExtensionValue(New DerObjectIdentifier(authorityInfoAccessOID))

            ' Si no existe la extensión, devolvemos Nothing.
            If oct Is Nothing Then Return Nothing

            ' Decodificamos el contenido de la extensión.
            Dim obj As Asn1Object
            Try
                obj = Asn1Object.FromByteArray(oct.GetOctets())
            Catch ex As Exception
                Return Nothing
            End Try

            ' Control de error.
            If TypeOf obj IsNot Asn1Sequence Then Return Nothing

            Dim sequence As Asn1Sequence = CType(obj, Asn1Sequence)

            Dim ocspResponder As String = "1.3.6.1.5.5.7.48.1"
            Dim i As Integer, seqAd As Asn1Sequence, oidAd As String, gnAd As GeneralName
            For i = 0 To sequence.Count - 1

                ' Saltamos el elemento si no es una secuencia (Es lo que se espera de la extensión).
                If TypeOf sequence(i) IsNot Asn1Sequence Then Continue For

                ' Saltamos el elemento si no contiene 2 elementos (AccessMethod + GeneralName).
                seqAd = CType(sequence(i), Asn1Sequence)
                If seqAd.Count <> 2 Then Continue For

                ' Saltamos el elemento si el primer elemento (AccessMethod) no es un OID.
                If TypeOf seqAd(0) IsNot DerObjectIdentifier Then Continue For

                ' El valor del primer elemento (AccessMethod) de la extensión.
                oidAd = CType(seqAd(0), DerObjectIdentifier).Id

                ' Saltamos el elemento si el primer elemento (AccessMethod) no corresponde al OID de Responder OCSP.
                If oidAd <> ocspResponder Then Continue For

                ' Obtenemos la estructura del segundo elemento (GeneralName).
                Try
                    ' A GeneralName that cannot be parsed skips this entry instead of failing the
                    ' whole extension.
                    gnAd = GeneralName.GetInstance(seqAd(1))
                Catch ex As Exception
                    Continue For
                End Try

                ' Saltamos el elemento si no se dispone de datos del segundo elemento (GeneralName).
                If gnAd Is Nothing Then Continue For

                ' Saltamos el elemento si el GeneralName no tiene el tag '6' (uniformResourceIdentifier).
                If gnAd.TagNo <> 6 Then Continue For

                ' Saltamos el elemento si el GeneralName no está codificado mediante un IA5String.
                If TypeOf gnAd.Name IsNot DerIA5String Then Continue For

                ' Se ha encontrado la URL del Responder OCSP en el certificado.
                Return CType(gnAd.Name, DerIA5String).GetString

            Next

            ' No existe URL del Responder OCSP.
            Return Nothing

        Catch ex As Exception
            Throw New Exception("Extrayendo URL del Responder OCSP." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve True o False indicando si la extensión 'ExtendedKeyUsage' del certificado 'cert' contiene el OID 'ID_kp_OCSPSigning'.
    Private Shared Function TieneOCSPSigning(cert As X509Certificate) As Boolean
        Try

            ' Control de error.
            If cert Is Nothing Then Throw New Exception("El certificado es Nothing.")

            ' Obtenemos información de la extensión 'ExtendedKeyUsage' del certificado 'cert'.
            Dim extKeyUsage As IList = cert.GetExtendedKeyUsage()

            ' Si la extensión ExtendedKeyUsage no está presente, no hay 'OCSPSigning'.
            If extKeyUsage Is Nothing Then Return False

            ' OID de 'OCSPSigning'.
            Dim ocspSigningOID As String = "1.3.6.1.5.5.7.3.9"

            ' Buscamos el valor de OCSPSigning.
            Dim i As Integer
            For i = 0 To extKeyUsage.Count - 1
                If CStr(extKeyUsage(i)) = ocspSigningOID Then Return True
            Next

            ' No se ha encontrado el valor OCSPSigning.
            Return False

        Catch ex As Exception
            Throw New Exception( _
                "Comprobando presencia de OCSPSigning en la extensión ExtendedKeyUsage." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Busca y devuelve el primer certificado 'Responder' autorizado del array de certificados 'certs'.
    ' Si no existe, devuelve Nothing.
    Private Shared Function BuscarResponderAutorizado(certs As X509Certificate()) As X509Certificate
        ' Nothing entries are skipped and the first OCSPSigning certificate wins, so the order of
        ' the certificates in the response decides which one is used.
        Try
            ' Salimos si no hay certificados.
            If certs Is Nothing Then Return Nothing
            ' Buscamos el primer certificado que tenga la extensión 'ExtendedKeyUsage' con el OID 'OCSPSigning'.
            Dim i As Integer
            For i = 0 To certs.Length - 1
                If certs(i) IsNot Nothing AndAlso TieneOCSPSigning(certs(i)) Then Return certs(i)
            Next
            Return Nothing
        Catch ex As Exception
            Throw New Exception("Buscando Responder Autorizado." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Comprueba si es correcta la firma del certificado 'cert' con la clave pública 'clavePublica' y devuelve
    ' True o False (sin disparar excepción) en función del resultado.
    Private Shared Function FirmaValidaCert(cert As X509Certificate, clavePublica As AsymmetricKeyParameter) As Boolean
        ' Any failure of Verify, whether a wrong key, a bad signature or an unsupported algorithm,
        ' gives False; only Nothing arguments throw.
        Try

            ' Control de error.
            If cert Is Nothing Then Throw New Exception("'cert' es Nothing.")
            ' Control de error.
            If clavePublica Is Nothing Then Throw New Exception("'clavePublica' es Nothing.")

            Try
                ' Verificamos la firma del certificado.
                cert.Verify(clavePublica)
            Catch ex As Exception
                Return False
            End Try

            ' Salimos con éxito.
            Return True

        Catch ex As Exception
            Throw New Exception("Validando firma de un certificado." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve True o False indicando si es válido o no el certificado 'cert' en la fecha-hora UTC 'fechaUTC'.
    ' Se asume que el certificado 'cert' NO está revocado o su estado de revocación es indeterminado, y que los elementos contenidos en 'arrayCertsPadres'
    ' son los posibles certificados emisores de 'cert'.
    ' Si 'arrayCertsPadres' tiene un sólo elemento, es requisito que ese certificado sea el que ha emitido y firmado 'cert'.
    ' Si tiene varios, se busca entre ellos el emisor y firmante de 'cert'.
    ' 'msjInvalidez' será un String que, tras la ejecución del método, indicará el motivo de invalidez del certificado 'cert'
    ' o Nothing si 'cert' es válido.
    ' Si durante el proceso se ha disparado una excepción, 'msjInvalidez' será Nothing.
    Private Shared Function ValidoCertSinRevoc(cert As X509Certificate, _
                                               arrayCertsPadres As X509Certificate(), _
                                               fechaUTC As Date, _
                                               Optional ByRef msjInvalidez As String = Nothing) As Boolean
        ' fechaUTC is compared directly with NotBefore and NotAfter, so it must be UTC. Both
        ' limits are inclusive, since only strictly earlier or later dates fail. Any False result
        ' leaves the reason in msjInvalidez, headed by the subject and the issuer used.
        Try
            ' Control de error.
            If cert Is Nothing Then Throw New Exception("'cert' es Nothing.")
            ' Control de error.
            If arrayCertsPadres Is Nothing OrElse arrayCertsPadres.Length = 0 Then Throw New Exception("'arrayCertsPadres' es Nothing o vacío.")

            ' Si sólo se tiene 1 posible padre ...
            If arrayCertsPadres.Length = 1 Then

                ' Control de error.
                If arrayCertsPadres(0) Is Nothing Then Throw New Exception("El único elemento de 'arrayCertsPadres' es Nothing.")

                ' Obtenemos el único elemento posible.
                Dim certPadre As X509Certificate = arrayCertsPadres(0)

                ' Inicializamos el mensaje.
                msjInvalidez = "Validando certificado de: " + cert.SubjectDN.ToString() + vbCrLf + _
                               "              respecto a: " + certPadre.SubjectDN.ToString() + vbCrLf

                ' El segundo certificado tiene que ser el emisor del primero.
                If Not cert.IssuerDN.Equivalent(certPadre.SubjectDN, True) Then
                    msjInvalidez += "El segundo certificado no es el emisor del primero."
                    Return False
                End If

                If Not FirmaValidaCert(cert, certPadre.GetPublicKey()) Then
                    msjInvalidez += "Firma NO válida."
                    Return False
                End If

            Else

                ' Buscamos el padre de 'cert' en 'arrayCertsPadres'.
                Dim i As Integer = BuscarCertPadre(cert, arrayCertsPadres)

                ' Si no se ha encontrado el emisor ...
                If i = -1 Then
                    ' In this branch the message is complete; in the others it is only a header
                    ' that the date checks append to.
                    msjInvalidez = "Validando certificado de: " + cert.SubjectDN.ToString() + vbCrLf + _
                                   "respecto a " + CStr(arrayCertsPadres.Length) + " certificados emisores posibles." + vbCrLf + _
                                   "No se ha encontrado certificado emisor."
                    Return False
                End If

                msjInvalidez = "Validando certificado de: " + cert.SubjectDN.ToString() + vbCrLf + _
                               "              respecto a: " + arrayCertsPadres(i).SubjectDN.ToString() + vbCrLf

            End If

            ' Comprobamos si 'fechaUTC' está dentro del periodo de validez de 'cert'.
            If fechaUTC < cert.NotBefore Then
                ' Dates are converted to local time only for the message.
                msjInvalidez += "Certificado aún no válido en " + DateToString(fechaUTC.ToLocalTime) + _
                                " (válido desde " + DateToString(cert.NotBefore.ToLocalTime) + ")."
                Return False
            End If

            If fechaUTC > cert.NotAfter Then
                msjInvalidez += "Certificado caducado en " + DateToString(fechaUTC.ToLocalTime) + _
                                " (válido hasta " + DateToString(cert.NotAfter.ToLocalTime) + ")."
                Return False
            End If

            ' Certificado Válido.
            msjInvalidez = Nothing
            Return True

        Catch ex As Exception
            msjInvalidez = Nothing
            Throw New Exception("Validando certificado." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve True o False indicando si es válida o no la firma de la respuesta OCSP 'basicResp' en la fecha-hora UTC 'fechaUTC'.
    ' arrayPadresResponderAut: Array de los posibles certificados emisores del Responder.
    '     Requerido si 'usarResponderDeRespuestaOCSP' es True.
    'Si 'usarResponderDeRespuestaOCSP' es True, se busca en el campo 'certs' del 'BasicOCSPResponse' el primer certificado con
    '     la extensión 'ExtendedKeyUsage' con el OID 'ID_kp_OCSPSigning'. Si se encuentra, se valida con 'arrayPadresResponderAut'
    '     y es el único usado para verificar la firma de la respuesta.
    'Si 'usarResponderDeRespuestaOCSP' es False, o la respuesta no contiene ese certificado, se verifica la firma con
    '     los certificados de 'arrayResponders'.
    'Como resultado se obtienen:
    'FirmaValidaRespuestaOCSP = True SII:
    ' - Se ha verificado la firma con algún certificado Responder autorizado.
    ' OTRAMENTE: FirmaValidaRespuestaOCSP = False
    '-----------------------------------------------------------------------------------------------------------------------------
    ' responderUsado: referencia a un X509Certificate al que se le asigna el certificado Responder usado para verificar
    '     la respuesta OCSP, o Nothing si se ha producido una excepción.
    '-----------------------------------------------------------------------------------------------------------------------------
    'msjInvalidez: referencia a un String que, en caso de un resultado False de FirmaValidaRespuestaOCSP,
    '    indica la causa de la invalidez (es decir, porqué no se ha verificado la firma).
    '-----------------------------------------------------------------------------------------------------------------------------
    Private Shared Function FirmaValidaRespuestaOCSP(basicResp As BasicOcspResp, fechaUTC As Date, _
                        arrayPadresResponderAut As X509Certificate(), usarResponderDeRespuestaOCSP As Boolean, arrayResponders As X509Certificate(), _
                        Optional ByRef responderUsado As X509Certificate = Nothing, Optional ByRef msjInvalidez As String = Nothing) As Boolean

        ' Mensaje de invalidez del Responder contenido en la respuesta OCSP.
        Dim msjResponder As String = Nothing

        ' If usarResponderDeRespuestaOCSP is True and the response carries a certificate with
        ' OCSPSigning, that certificate alone decides. It must be issued and signed by a
        ' certificate in arrayPadresResponderAut and be within its validity at fechaUTC. If it
        ' fails, False is returned without trying arrayResponders; if it passes, it replaces
        ' arrayResponders. The caller's arrayResponders are tried only when no such certificate is
        ' present or the flag is False. A one-element arrayPadresResponderAut must be the
        ' responder's issuer, and the responder's own revocation is not checked here.
        Try

            ' Control de error.
            If basicResp Is Nothing Then Throw New Exception("'basicResp' es Nothing.")
            ' Control de error.
            If usarResponderDeRespuestaOCSP Then
                If arrayPadresResponderAut Is Nothing OrElse arrayPadresResponderAut.Length = 0 Then Throw New Exception _
                  ("'usarResponderDeRespuestaOCSP' es True y 'arrayPadresResponderAut' es Nothing o vacío.")
            End If

            ' Declaramos el certificado Responder de la respuesta.
            Dim certIntermedioResp As X509Certificate

            ' Inicializamos el mensaje de invalidez.
            msjInvalidez = "Validando firma de la respuesta OCSP." + vbCrLf

            ' Si procede, obtenemos el 'Responder' de la respuesta OCSP.
            If usarResponderDeRespuestaOCSP Then

                ' Obtenemos el Responder de la respuesta OCSP.
                certIntermedioResp = BuscarResponderAutorizado(basicResp.GetCerts())

                ' Si se ha encontrado el certificado de 'Responder' ...
                If certIntermedioResp IsNot Nothing Then

                    ' Validamos el certificado 'certIntermedioResp'.
                    If Not ValidoCertSinRevoc(certIntermedioResp, arrayPadresResponderAut, fechaUTC, msjResponder) Then
                        ' Asignamos 'certIntermedioResp' como Responder usado.
                        responderUsado = certIntermedioResp
                        ' Salimos con error indicando que es inválido el certificado 'certIntermedioResp' obtenido de la respuesta OCSP.
                        msjInvalidez = msjInvalidez + "Validando Responder contenido en la respuesta OCSP." + vbCrLf + msjResponder
                        ' responderUsado is set to the rejected embedded certificate, so callers
                        ' can see which responder failed.
                        Return False
                    End If

                    ' El certificado 'Responder' embebido en la respuesta OCSP es válido.
                    ' Sustituimos el contenido de 'arrayResponders' por 'certIntermedioResp' ya validado.
                    arrayResponders = New X509Certificate() {certIntermedioResp}

                End If

            End If

            ' Verificamos que se dispone de algún certificado 'Responder'.
            If arrayResponders Is Nothing OrElse arrayResponders.Length = 0 Then Throw New Exception("No se dispone de certificado Responder.")

            ' Comprobamos la firma de la Respuesta OCSP.

            ' Recorremos cada certificado 'Responder' almacenado en 'arrayResponders'.
            Dim i As Integer
            ' The first responder whose public key verifies the signature wins, so order only
            ' affects which certificate is reported. When none verifies, responderUsado is left on
            ' the last element tried, so it is never Nothing on a normal return.
            For i = 0 To arrayResponders.Length - 1

                ' Control de error.
                If arrayResponders(i) Is Nothing Then Throw New Exception("'arrayResponders' contiene un elemento Nothing.")

                ' Asignamos el correspondiente certificado Responder.
                responderUsado = arrayResponders(i)

                ' Si la firma de la respuesta OCSP es válida, salimos con éxito.
                If basicResp.Verify(responderUsado.GetPublicKey()) Then
                    msjInvalidez = Nothing
                    Return True
                End If

            Next

            ' Si se ha llegado hasta aquí, la firma no es válida con ningún Responder.
            msjInvalidez = msjInvalidez + "Firma NO válida."
            Return False

        Catch ex As Exception
            ' On an exception both outputs are reset, so a responder left over from a partial loop
            ' is never returned.
            responderUsado = Nothing
            msjInvalidez = Nothing
            Throw New Exception _
      ("Validando firma de la respuesta OCSP." + vbCrLf + ex.Message, ex)
        End Try
    End Function

    ' Devuelve True o False indicando si el certificado 'cert' corresponde a la respuesta OCSP 'basicResp' cuando su
    ' emisor es uno de los certificados indicados en 'arrayCertsPadres'.
    Private Shared Function CertCorrespondeARespuestaOCSP(cert As X509Certificate, arrayCertsPadres As X509Certificate(), _
                                                          basicResp As BasicOcspResp) As Boolean
        ' Throws, rather than returning False, when the response has other than one SingleResponse
        ' or no candidate in arrayCertsPadres verifies cert. The CertID is rebuilt with SHA-1, so
        ' a response whose CertID uses another hash compares unequal even for the same
        ' certificate.
        Try
            ' Control de error.
            If cert Is Nothing Then Throw New Exception("'cert' es Nothing.")
            ' Control de error.
            If arrayCertsPadres Is Nothing OrElse arrayCertsPadres.Length = 0 Then Throw New Exception("'arrayCertsPadres' es Nothing o vacío.")
            ' Control de error.
            If basicResp Is Nothing Then Throw New Exception("'basicResp' es Nothing.")

            ' Chequeamos que haya sólo 1 único elemento en el campo 'responses' del 'BasicOCSPResponse'.
            If basicResp.Responses Is Nothing OrElse basicResp.Responses.Length <> 1 _
            Then Throw New Exception("El número de elementos del campo 'responses' del BasicOCSPResponse es distinto de 1.")

            ' Obtenemos el CertificateID de ese único 'SingleResp' del 'basicOCSPResponse'.
            Dim certIDResp As CertificateID = basicResp.Responses(0).GetCertID()

            ' Buscamos el certificado emisor de 'cert' en 'arrayCertsPadres'.
            Dim i As Integer = BuscarCertPadre(cert, arrayCertsPadres)

            ' Control de error.
            If i = (-1) Then Throw New Exception("No se ha encontrado certificado emisor.")

            ' Obtenemos el certificado emisor.
            Dim certIntermedio As X509Certificate = arrayCertsPadres(i)

            ' Obtenemos el 'CertificateID' a partir del Emisor ('certIntermedio')
            ' y el N/S del Certificado a comprobar, el 'cert'.
            Dim certIDCert As New CertificateID(CertificateID.HashSha1, certIntermedio, cert.SerialNumber)

            ' Comparamos los 'CertificateID' de la Respuesta 'certIDResp' y de 'cert' ('certIDCert').
            Return certIDCert.Equals(certIDResp)

        Catch ex As Exception
            Throw New Exception("Comprobando correspondencia del certificado con la respuesta OCSP." + vbCrLf + ex.Message, ex)
        End Try
    End Function

#End Region


End Class
