Namespace ServicioBrineTor
    
    ''' <summary>
    ''' Hand edits to this generated contract are lost when the service reference is updated.
    ''' ConfigurationName must equal the contract attribute of the client endpoint in the
    ''' configuration file, or the channel factory finds no endpoint for this interface.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServicioBrineTor.IBrineTor")>  _
    Public Interface IBrineTor
        
        ''' <summary>
        ''' The service dispatches on these Action strings, so they must match its contract exactly,
        ''' including the tempuri.org namespace. Nearly every operation takes the byte array a
        ''' first; only ObtieneHora and ObtieneAlertas go without it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneListaCertificadosPersonal", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneListaCertificadosPersonalResponse")>  _
        Function ObtieneListaCertificadosPersonal(ByVal a() As Byte, ByVal NIF As String) As Certificado()
        
        ''' <summary>
        ''' Each Async method repeats the Action and ReplyAction of its synchronous twin, so WCF
        ''' maps both to one operation on the wire. If the two strings differ, the contract fails
        ''' validation when the channel is built.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneListaCertificadosPersonal", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneListaCertificadosPersonalResponse")>  _
        Function ObtieneListaCertificadosPersonalAsync(ByVal a() As Byte, ByVal NIF As String) As System.Threading.Tasks.Task(Of Certificado())
        
        ''' <summary>
        ''' The returned Date crosses the wire as an xs:dateTime, and its Kind decides whether an
        ''' offset or Z is written. A caller comparing it with a local clock should check the Kind
        ''' before treating it as local or universal time.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneHora", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneHoraResponse")>  _
        Function ObtieneHora() As Date
        
        ''' <summary>
        ''' For a method returning a Task, WCF drops the Async suffix to get the operation name.
        ''' ObtieneHoraAsync therefore resolves to the same ObtieneHora operation, and a rename that
        ''' breaks this suffix rule splits the pair into two operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneHora", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneHoraResponse")>  _
        Function ObtieneHoraAsync() As System.Threading.Tasks.Task(Of Date)
        
        ''' <summary>
        ''' Operations declared as Sub are still request-reply because IsOneWay is not set. The
        ''' caller waits for the reply, and a server-side fault comes back as an exception rather
        ''' than being lost.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ArrayBytesAFich", ReplyAction:="http://tempuri.org/IBrineTor/ArrayBytesAFichResponse")>  _
        Sub ArrayBytesAFich(ByVal a() As Byte, ByVal Fichero As String, ByVal Contenido() As Byte, ByVal Sobreescribir As Boolean)
        
        ''' <summary>
        ''' The non-generic Task completes with no value once the reply arrives. A fault from the
        ''' service is raised when the task is awaited or waited on, not when this method returns,
        ''' so code that never awaits it never sees the error.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ArrayBytesAFich", ReplyAction:="http://tempuri.org/IBrineTor/ArrayBytesAFichResponse")>  _
        Function ArrayBytesAFichAsync(ByVal a() As Byte, ByVal Fichero As String, ByVal Contenido() As Byte, ByVal Sobreescribir As Boolean) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' File contents travel as one byte array inside a single message. The binding's maximum
        ''' received message size on the receiving side caps them, and a larger file fails the whole
        ''' call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/FichAArrayBytes", ReplyAction:="http://tempuri.org/IBrineTor/FichAArrayBytesResponse")>  _
        Function FichAArrayBytes(ByVal a() As Byte, ByVal Fichero As String) As Byte()
        
        ''' <summary>
        ''' With a text encoding, a byte array is written as base64, which grows it by about a
        ''' third. For example, a 48 KiB file becomes 64 KiB of text, which alone fills the common
        ''' 65,536-byte default limit before any envelope overhead is added.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/FichAArrayBytes", ReplyAction:="http://tempuri.org/IBrineTor/FichAArrayBytesResponse")>  _
        Function FichAArrayBytesAsync(ByVal a() As Byte, ByVal Fichero As String) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' Unlike the rest, this operation passes its arguments and result inside
        ''' ObtieneCCargoRequest and ObtieneCCargoResponse objects rather than as plain parameters.
        ''' Callers build the request object and unpack the response object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCCargo", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCCargoResponse")>  _
        Function ObtieneCCargo(ByVal request As ObtieneCCargoRequest) As ObtieneCCargoResponse
        
        ''' <summary>
        ''' The Async twin takes and returns the same request and response types. A field added to
        ''' ObtieneCCargoRequest or ObtieneCCargoResponse reaches both call styles at once, but
        ''' changing the types of one method and not the other breaks the pairing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCCargo", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCCargoResponse")>  _
        Function ObtieneCCargoAsync(ByVal request As ObtieneCCargoRequest) As System.Threading.Tasks.Task(Of ObtieneCCargoResponse)
        
        ''' <summary>
        ''' FechaReferencia is nullable here and in ObtieneCRL, so Nothing is an accepted argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneDC", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneDCResponse")>  _
        Function ObtieneDC(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As Global.System.Nullable(Of Date)) As Byte()
        
        ''' <summary>
        ''' Passing Nothing for FechaReferencia sends an explicit nil value, not a date. This stays
        ''' distinct from any real Date, including Date.MinValue, so callers should not substitute a
        ''' sentinel date for "no date".
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneDC", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneDCResponse")>  _
        Function ObtieneDCAsync(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As Global.System.Nullable(Of Date)) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' Parameter names become the XML element names inside the request wrapper. Renaming Codigo
        ''' or FechaReferencia here changes the message even though callers still compile, so the
        ''' names must stay as the service declares them.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCRL", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCRLResponse")>  _
        Function ObtieneCRL(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As Global.System.Nullable(Of Date)) As Byte()
        
        ''' <summary>
        ''' The parameter list and nullable date must stay identical to ObtieneCRL, or the two
        ''' methods no longer describe one operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCRL", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCRLResponse")>  _
        Function ObtieneCRLAsync(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As Global.System.Nullable(Of Date)) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' Cert is sent whole as a byte array in the same message as the two strings. IpExpendedor
        ''' and LoginExpendedor are plain strings, and the contract enforces no format or length on
        ''' either.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GuardaDC", ReplyAction:="http://tempuri.org/IBrineTor/GuardaDCResponse")>  _
        Sub GuardaDC(ByVal a() As Byte, ByVal Codigo As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String)
        
        ''' <summary>
        ''' Awaiting this Task is the only point where the caller learns whether GuardaDC succeeded,
        ''' because the task carries no result value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GuardaDC", ReplyAction:="http://tempuri.org/IBrineTor/GuardaDCResponse")>  _
        Function GuardaDCAsync(ByVal a() As Byte, ByVal Codigo As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' Arguments are positional and six of the eight are strings. Swapping DNI and Nombre, or
        ''' IpExpendedor and LoginExpendedor, at a call site still compiles but sends each value
        ''' under the other element name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GuardaPFX", ReplyAction:="http://tempuri.org/IBrineTor/GuardaPFXResponse")>  _
        Sub GuardaPFX(ByVal a() As Byte, ByVal p As String, ByVal DNI As String, ByVal Nombre As String, ByVal Apellidos As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String)
        
        ''' <summary>
        ''' This twin must keep the same eight parameters in the same order and with the same names
        ''' as GuardaPFX. Any edit to one signature has to be made in both.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GuardaPFX", ReplyAction:="http://tempuri.org/IBrineTor/GuardaPFXResponse")>  _
        Function GuardaPFXAsync(ByVal a() As Byte, ByVal p As String, ByVal DNI As String, ByVal Nombre As String, ByVal Apellidos As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' Only the Fichero string travels in the request, with no file contents. Whatever the
        ''' operation computes is based on that string alone, and the result returns as a single
        ''' String value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/SHA256Fichero", ReplyAction:="http://tempuri.org/IBrineTor/SHA256FicheroResponse")>  _
        Function SHA256Fichero(ByVal a() As Byte, ByVal Fichero As String) As String
        
        ''' <summary>
        ''' The async form returns the same String inside a Task, and faults appear only when the
        ''' task is awaited.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/SHA256Fichero", ReplyAction:="http://tempuri.org/IBrineTor/SHA256FicheroResponse")>  _
        Function SHA256FicheroAsync(ByVal a() As Byte, ByVal Fichero As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The whole result arrives as one byte array in a single reply. It is bound by the same
        ''' received-message size limit as FichAArrayBytes, and TipoCertificado and Email are
        ''' adjacent strings that are easy to pass in the wrong order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeColegiado", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeColegiadoResponse")>  _
        Function ObtieneCertificadoDeColegiado(ByVal a() As Byte, ByVal NumeroColegiado As String, ByVal TipoCertificado As String, ByVal Email As String) As Byte()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeColegiado", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeColegiadoResponse")>  _
        Function ObtieneCertificadoDeColegiadoAsync(ByVal a() As Byte, ByVal NumeroColegiado As String, ByVal TipoCertificado As String, ByVal Email As String) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' Four consecutive string parameters make argument order the main risk here. CIFSociedad
        ''' and NumeroColegiadoSolicitante in particular can be exchanged at a call site without any
        ''' compile error.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeSociedad", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeSociedadResponse")>  _
        Function ObtieneCertificadoDeSociedad(ByVal a() As Byte, ByVal CIFSociedad As String, ByVal NumeroColegiadoSolicitante As String, ByVal TipoCertificado As String, ByVal Email As String) As Byte()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeSociedad", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCertificadoDeSociedadResponse")>  _
        Function ObtieneCertificadoDeSociedadAsync(ByVal a() As Byte, ByVal CIFSociedad As String, ByVal NumeroColegiadoSolicitante As String, ByVal TipoCertificado As String, ByVal Email As String) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' idNota is a 32-bit Integer, so any value from -2,147,483,648 to 2,147,483,647 is
        ''' accepted by the contract, including zero and negatives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtienePDFNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/ObtienePDFNotaVisadoResponse")>  _
        Function ObtienePDFNotaVisado(ByVal a() As Byte, ByVal idNota As Integer) As Byte()
        
        ''' <summary>
        ''' The async twin shares the Action and the Integer parameter, so both call styles reach
        ''' the same PDF operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtienePDFNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/ObtienePDFNotaVisadoResponse")>  _
        Function ObtienePDFNotaVisadoAsync(ByVal a() As Byte, ByVal idNota As Integer) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' This operation has the same signature as ObtienePDFNotaVisado, so only its Action tells
        ''' the two apart. Each Action must stay unique to its own operation, because two distinct
        ''' operations sharing an Action make the contract invalid when the channel is built.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneDOCXNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneDOCXNotaVisadoResponse")>  _
        Function ObtieneDOCXNotaVisado(ByVal a() As Byte, ByVal idNota As Integer) As Byte()
        
        ''' <summary>
        ''' Keep this Action in step with ObtieneDOCXNotaVisado and apart from the PDF pair, for the
        ''' reason given on the synchronous method.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneDOCXNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneDOCXNotaVisadoResponse")>  _
        Function ObtieneDOCXNotaVisadoAsync(ByVal a() As Byte, ByVal idNota As Integer) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' Tipo is a plain Integer on the wire, so nothing in this contract limits which values may
        ''' be sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneFichero", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneFicheroResponse")>  _
        Function ObtieneFichero(ByVal a() As Byte, ByVal Tipo As Integer, ByVal Fichero As String) As Byte()
        
        ''' <summary>
        ''' Tipo and Fichero are both sent with every call, and the file body returns whole in the
        ''' reply. The size limit described for FichAArrayBytes applies equally to this result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneFichero", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneFicheroResponse")>  _
        Function ObtieneFicheroAsync(ByVal a() As Byte, ByVal Tipo As Integer, ByVal Fichero As String) As System.Threading.Tasks.Task(Of Byte())
        
        ''' <summary>
        ''' idDocumento and NumeroNota are both Integers and sit side by side. Exchanging them at a
        ''' call site compiles without warning, and the contract cannot detect the mix-up.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GuardaDOCXNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/GuardaDOCXNotaVisadoResponse")>  _
        Sub GuardaDOCXNotaVisado(ByVal a() As Byte, ByVal idDocumento As Integer, ByVal NumeroNota As Integer, ByVal Fichero() As Byte)
        
        ''' <summary>
        ''' The Fichero array travels in the request here, so the service's received-message limit
        ''' caps the upload, not the client's.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GuardaDOCXNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/GuardaDOCXNotaVisadoResponse")>  _
        Function GuardaDOCXNotaVisadoAsync(ByVal a() As Byte, ByVal idDocumento As Integer, ByVal NumeroNota As Integer, ByVal Fichero() As Byte) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' Because this is request-reply, the synchronous call blocks until the service answers.
        ''' That holds even though no value is returned, and a failure arrives as an exception at
        ''' the call site.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GeneraPeticionRevocacion", ReplyAction:="http://tempuri.org/IBrineTor/GeneraPeticionRevocacionResponse")>  _
        Sub GeneraPeticionRevocacion(ByVal a() As Byte, ByVal DNI As String, ByVal cert_id As String, ByVal Causa As String)
        
        ''' <summary>
        ''' The returned Task completes when the reply arrives, and any fault surfaces only when the
        ''' task is awaited.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GeneraPeticionRevocacion", ReplyAction:="http://tempuri.org/IBrineTor/GeneraPeticionRevocacionResponse")>  _
        Function GeneraPeticionRevocacionAsync(ByVal a() As Byte, ByVal DNI As String, ByVal cert_id As String, ByVal Causa As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' idColegiado is an Integer and NIFAnterior a string, and the contract limits neither.
        ''' Passing Nothing for NIFAnterior is not rejected on the client side.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GeneraDirectorioColegiado", ReplyAction:="http://tempuri.org/IBrineTor/GeneraDirectorioColegiadoResponse")>  _
        Sub GeneraDirectorioColegiado(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NIFAnterior As String)
        
        ''' <summary>
        ''' This twin must keep the same Action and parameters as GeneraDirectorioColegiado.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/GeneraDirectorioColegiado", ReplyAction:="http://tempuri.org/IBrineTor/GeneraDirectorioColegiadoResponse")>  _
        Function GeneraDirectorioColegiadoAsync(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NIFAnterior As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' idPersona is nullable, so Nothing is an accepted argument; ldeps is sent as a whole
        ''' integer array.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneAlertas", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneAlertasResponse")>  _
        Function ObtieneAlertas(ByVal idPersona As Global.System.Nullable(Of Integer), ByVal ldeps() As Integer) As tsl5.DescripcionValor()
        
        ''' <summary>
        ''' An ldeps of Nothing and an empty array are serialized differently, as a nil value versus
        ''' an empty element. The service may therefore treat them differently, and callers should
        ''' not assume the two are interchangeable.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneAlertas", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneAlertasResponse")>  _
        Function ObtieneAlertasAsync(ByVal idPersona As Global.System.Nullable(Of Integer), ByVal ldeps() As Integer) As System.Threading.Tasks.Task(Of tsl5.DescripcionValor())
        
        ''' <summary>
        ''' The three identifiers are all strings and are passed positionally, so their order at
        ''' each call site must match idBD, idUsuarioBD, idServidor. The reply is a single String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneBD", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneBDResponse")>  _
        Function ObtieneBD(ByVal a() As Byte, ByVal idBD As String, ByVal idUsuarioBD As String, ByVal idServidor As String) As String
        
        ''' <summary>
        ''' The Async suffix maps this method to the ObtieneBD operation, and its three string
        ''' parameters must match the synchronous method exactly.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IBrineTor/ObtieneBD", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneBDResponse")>  _
        Function ObtieneBDAsync(ByVal a() As Byte, ByVal idBD As String, ByVal idUsuarioBD As String, ByVal idServidor As String) As System.Threading.Tasks.Task(Of String)
        
    End Interface
    
End Namespace
