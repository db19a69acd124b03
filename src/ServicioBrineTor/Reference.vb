' Provides the client side of the IBrineTor WCF service contract: a data contract for certificate
' records, a wrapped request and response pair for ObtieneCCargo, and a client class whose members
' forward each call to the channel that ClientBase opens. A caller builds BrineTorClient, which
' takes its endpoint from configuration or from a binding and address given in code. The caller
' then calls the blocking or the Task-returning form of an operation, and each form passes its
' arguments unchanged to MyBase.Channel and returns what the channel yields. Certificado instances
' come back from ObtieneListaCertificadosPersonal and raise PropertyChanged when a setter stores a
' different value, so bound views can follow edits.
Namespace ServicioBrineTor
    
    ''' <summary>
    ''' The contract Name and Namespace must match what the service serializes, or
    ''' DataContractSerializer will not map the incoming elements and every member keeps its
    ''' default. Serializable, together with the OptionalField marks below, also lets
    ''' formatter-based serialization copy instances.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Certificado", [Namespace]:="http://schemas.datacontract.org/2004/07/IBrineTor"),  _
     System.SerializableAttribute()>  _
    Public Class Certificado
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements the service sent that this class has no member for, so they travel back
        ''' if the object is returned to the service. NonSerialized keeps this field out of
        ''' formatter serialization, so a formatter copy drops that extra data.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a formatter read a stream that lacks this field, leaving it Nothing
        ''' instead of failing. The same applies to every field marked this way below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CERT_IDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CausaRevocacionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetalleCertPublicoField As String
        
        ''' <summary>
        ''' This is a plain Date, not Nullable, so an absent value cannot be told apart from one
        ''' sent as the earliest date: both leave 01/01/0001 00:00:00.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaCaducidadField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaInicioValidezField As Date
        
        ''' <summary>
        ''' Nullable, so Nothing means the record carries no value, unlike the non-nullable dates
        ''' above where absence shows up as Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaPeticionRevocacionField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaPublicacionCRLField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private idField As String
        
        ''' <summary>
        ''' Browsable(False) hides this member from property grids. Unlike the data members, its
        ''' setter raises no PropertyChanged.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' DataMember with no Name uses the property name as the wire element, so renaming CERT_ID,
        ''' or any other data member below, breaks the mapping to the service's field.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CERT_ID() As String
            Get
                Return Me.CERT_IDField
            End Get
            Set
                ' ReferenceEquals checks identity, not text. A different String instance with the
                ' same characters still counts as a change and raises the event. Setting Nothing
                ' when the field is already Nothing raises nothing. The other String properties
                ' use the same test.
                If (Object.ReferenceEquals(Me.CERT_IDField, value) <> true) Then
                    Me.CERT_IDField = value
                    Me.RaisePropertyChanged("CERT_ID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CausaRevocacion() As String
            Get
                Return Me.CausaRevocacionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CausaRevocacionField, value) <> true) Then
                    Me.CausaRevocacionField = value
                    Me.RaisePropertyChanged("CausaRevocacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DetalleCertPublico() As String
            Get
                Return Me.DetalleCertPublicoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DetalleCertPublicoField, value) <> true) Then
                    Me.DetalleCertPublicoField = value
                    Me.RaisePropertyChanged("DetalleCertPublico")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaCaducidad() As Date
            Get
                Return Me.FechaCaducidadField
            End Get
            Set
                ' Date.Equals compares by value, so storing the same instant again raises no
                ' event. This makes repeated bindings of an unchanged date quiet.
                If (Me.FechaCaducidadField.Equals(value) <> true) Then
                    Me.FechaCaducidadField = value
                    Me.RaisePropertyChanged("FechaCaducidad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaInicioValidez() As Date
            Get
                Return Me.FechaInicioValidezField
            End Get
            Set
                If (Me.FechaInicioValidezField.Equals(value) <> true) Then
                    Me.FechaInicioValidezField = value
                    Me.RaisePropertyChanged("FechaInicioValidez")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaPeticionRevocacion() As System.Nullable(Of Date)
            Get
                Return Me.FechaPeticionRevocacionField
            End Get
            Set
                ' Nullable(Of Date).Equals treats two Nothing values as equal, so clearing an
                ' already empty value raises nothing. Going from Nothing to a date, or the
                ' reverse, counts as a change.
                If (Me.FechaPeticionRevocacionField.Equals(value) <> true) Then
                    Me.FechaPeticionRevocacionField = value
                    Me.RaisePropertyChanged("FechaPeticionRevocacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaPublicacionCRL() As System.Nullable(Of Date)
            Get
                Return Me.FechaPublicacionCRLField
            End Get
            Set
                If (Me.FechaPublicacionCRLField.Equals(value) <> true) Then
                    Me.FechaPublicacionCRLField = value
                    Me.RaisePropertyChanged("FechaPublicacionCRL")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo() As String
            Get
                Return Me.TipoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoField, value) <> true) Then
                    Me.TipoField = value
                    Me.RaisePropertyChanged("Tipo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Lowercase id and CERT_ID are separate members and separate wire elements. Setting one
        ''' never touches the other.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set
                If (Object.ReferenceEquals(Me.idField, value) <> true) Then
                    Me.idField = value
                    Me.RaisePropertyChanged("id")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously inside the setter that raised the event, on the caller's
        ''' thread.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so that a subclass can signal its own properties through the same event.
        ''' RaiseEvent does nothing when no handler is attached, so setters work on objects nobody
        ''' listens to.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' IsWrapped puts the three body members inside one element named ObtieneCCargo in the service
    ''' namespace. Order fixes their sequence as a, Codigo, p, which must match what the service
    ''' expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneCCargo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class ObtieneCCargoRequest
        
        ''' <summary>
        ''' Order 0 places this element first in the wrapper. Changing any Order value reorders the
        ''' XML sent to the service.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public Codigo As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public p As String
        
        ''' <summary>
        ''' The empty constructor lets the request be created first and filled field by field, as
        ''' the ObtieneCCargo overload with separate parameters does.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the three arguments into the public fields. Arrays are stored by reference, so
        ''' later changes to the caller's array show up in the request until it is sent.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal Codigo As String, ByVal p As String)
            MyBase.New
            Me.a = a
            Me.Codigo = Codigo
            Me.p = p
        End Sub
    End Class
    
    ''' <summary>
    ''' Wrapped reply for ObtieneCCargo. It carries the result bytes and a returned p, and the
    ''' overload with separate parameters copies that p back into the caller's ByRef argument.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneCCargoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class ObtieneCCargoResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public ObtieneCCargoResult() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public p As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ObtieneCCargoResult() As Byte, ByVal p As String)
            MyBase.New
            Me.ObtieneCCargoResult = ObtieneCCargoResult
            Me.p = p
        End Sub
    End Class
    
    ''' <summary>
    ''' ClientBase(Of IBrineTor) owns the channel as state shared by all calls on one instance, so
    ''' an instance can serve many calls until it is closed or aborted. After a communication fault
    ''' the channel is faulted and later calls on the same instance throw.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class BrineTorClient
        Inherits System.ServiceModel.ClientBase(Of IBrineTor)
        Implements IBrineTor
        
        ''' <summary>
        ''' Reads the endpoint for IBrineTor from configuration. This fails if the configuration
        ''' holds no endpoint for the contract, or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the endpoint element with this name from configuration, which settles the choice
        ''' when configuration holds several endpoints for the contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviour from the named configuration entry but overrides its address
        ''' with the given string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Reads no configuration: the binding and address given here fully define the endpoint.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Returns the array of Certificado records the service sends for the NIF. Elements are
        ''' deserialized through the Certificado data contract above.
        ''' </summary>
        Public Function ObtieneListaCertificadosPersonal(ByVal a() As Byte, ByVal NIF As String) As Certificado() Implements IBrineTor.ObtieneListaCertificadosPersonal
            Return MyBase.Channel.ObtieneListaCertificadosPersonal(a, NIF)
        End Function
        
        ''' <summary>
        ''' The Task completes when the reply arrives. Any communication or service fault shows up
        ''' when the Task is awaited, not at this call.
        ''' </summary>
        Public Function ObtieneListaCertificadosPersonalAsync(ByVal a() As Byte, ByVal NIF As String) As System.Threading.Tasks.Task(Of Certificado()) Implements IBrineTor.ObtieneListaCertificadosPersonalAsync
            Return MyBase.Channel.ObtieneListaCertificadosPersonalAsync(a, NIF)
        End Function
        
        ''' <summary>
        ''' ObtieneHora and ObtieneAlertas are the only operations here without the leading byte
        ''' array argument. This one returns the Date the service reports.
        ''' </summary>
        Public Function ObtieneHora() As Date Implements IBrineTor.ObtieneHora
            Return MyBase.Channel.ObtieneHora
        End Function
        
        Public Function ObtieneHoraAsync() As System.Threading.Tasks.Task(Of Date) Implements IBrineTor.ObtieneHoraAsync
            Return MyBase.Channel.ObtieneHoraAsync
        End Function
        
        ''' <summary>
        ''' Returns nothing. The channel reports any failure as an exception. Sobreescribir is
        ''' passed to the service as given.
        ''' </summary>
        Public Sub ArrayBytesAFich(ByVal a() As Byte, ByVal Fichero As String, ByVal Contenido() As Byte, ByVal Sobreescribir As Boolean) Implements IBrineTor.ArrayBytesAFich
            MyBase.Channel.ArrayBytesAFich(a, Fichero, Contenido, Sobreescribir)
        End Sub
        
        Public Function ArrayBytesAFichAsync(ByVal a() As Byte, ByVal Fichero As String, ByVal Contenido() As Byte, ByVal Sobreescribir As Boolean) As System.Threading.Tasks.Task Implements IBrineTor.ArrayBytesAFichAsync
            Return MyBase.Channel.ArrayBytesAFichAsync(a, Fichero, Contenido, Sobreescribir)
        End Function
        
        Public Function FichAArrayBytes(ByVal a() As Byte, ByVal Fichero As String) As Byte() Implements IBrineTor.FichAArrayBytes
            Return MyBase.Channel.FichAArrayBytes(a, Fichero)
        End Function
        
        Public Function FichAArrayBytesAsync(ByVal a() As Byte, ByVal Fichero As String) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.FichAArrayBytesAsync
            Return MyBase.Channel.FichAArrayBytesAsync(a, Fichero)
        End Function
        
        ''' <summary>
        ''' EditorBrowsable Advanced hides this overload from default IntelliSense lists, so callers
        ''' usually see the one taking separate parameters.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ObtieneCCargo(ByVal request As ObtieneCCargoRequest) As ObtieneCCargoResponse Implements IBrineTor.ObtieneCCargo
            Return MyBase.Channel.ObtieneCCargo(request)
        End Function
        
        ''' <summary>
        ''' This overload has no Implements clause, so it exists only on the class, not on
        ''' IBrineTor. Example: the caller passes p holding "x"; the request carries "x"; if the
        ''' response p holds "y", the caller's variable holds "y" when this returns.
        ''' </summary>
        Public Function ObtieneCCargo(ByVal a() As Byte, ByVal Codigo As String, ByRef p As String) As Byte()
            Dim inValue As ObtieneCCargoRequest = New ObtieneCCargoRequest()
            inValue.a = a
            inValue.Codigo = Codigo
            inValue.p = p
            ' Routed through the IBrineTor implementation that takes the request object, so both
            ' overloads send the same wrapped message.
            Dim retVal As ObtieneCCargoResponse = CType(Me,IBrineTor).ObtieneCCargo(inValue)
            ' The copy back is unconditional, so a response whose p is Nothing also sets the
            ' caller's variable to Nothing.
            p = retVal.p
            Return retVal.ObtieneCCargoResult
        End Function
        
        ''' <summary>
        ''' The Task form has no overload with separate parameters, so the caller builds the request
        ''' and reads both result and p from the response when the Task completes.
        ''' </summary>
        Public Function ObtieneCCargoAsync(ByVal request As ObtieneCCargoRequest) As System.Threading.Tasks.Task(Of ObtieneCCargoResponse) Implements IBrineTor.ObtieneCCargoAsync
            Return MyBase.Channel.ObtieneCCargoAsync(request)
        End Function
        
        ''' <summary>
        ''' FechaReferencia is forwarded as is, including Nothing, so the service decides what a
        ''' missing reference date means. ObtieneCRL below takes the same arguments.
        ''' </summary>
        Public Function ObtieneDC(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As System.Nullable(Of Date)) As Byte() Implements IBrineTor.ObtieneDC
            Return MyBase.Channel.ObtieneDC(a, Codigo, FechaReferencia)
        End Function
        
        Public Function ObtieneDCAsync(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As System.Nullable(Of Date)) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtieneDCAsync
            Return MyBase.Channel.ObtieneDCAsync(a, Codigo, FechaReferencia)
        End Function
        
        Public Function ObtieneCRL(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As System.Nullable(Of Date)) As Byte() Implements IBrineTor.ObtieneCRL
            Return MyBase.Channel.ObtieneCRL(a, Codigo, FechaReferencia)
        End Function
        
        Public Function ObtieneCRLAsync(ByVal a() As Byte, ByVal Codigo As String, ByVal FechaReferencia As System.Nullable(Of Date)) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtieneCRLAsync
            Return MyBase.Channel.ObtieneCRLAsync(a, Codigo, FechaReferencia)
        End Function
        
        ''' <summary>
        ''' IpExpendedor and LoginExpendedor come from the caller. The client fills in nothing
        ''' itself and sends the Cert bytes unchanged.
        ''' </summary>
        Public Sub GuardaDC(ByVal a() As Byte, ByVal Codigo As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String) Implements IBrineTor.GuardaDC
            MyBase.Channel.GuardaDC(a, Codigo, Cert, IpExpendedor, LoginExpendedor)
        End Sub
        
        Public Function GuardaDCAsync(ByVal a() As Byte, ByVal Codigo As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String) As System.Threading.Tasks.Task Implements IBrineTor.GuardaDCAsync
            Return MyBase.Channel.GuardaDCAsync(a, Codigo, Cert, IpExpendedor, LoginExpendedor)
        End Function
        
        ''' <summary>
        ''' All eight arguments are positional and forwarded in the order IBrineTor declares, so
        ''' swapping two String parameters such as DNI and Nombre would still compile but send the
        ''' wrong values.
        ''' </summary>
        Public Sub GuardaPFX(ByVal a() As Byte, ByVal p As String, ByVal DNI As String, ByVal Nombre As String, ByVal Apellidos As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String) Implements IBrineTor.GuardaPFX
            MyBase.Channel.GuardaPFX(a, p, DNI, Nombre, Apellidos, Cert, IpExpendedor, LoginExpendedor)
        End Sub
        
        Public Function GuardaPFXAsync(ByVal a() As Byte, ByVal p As String, ByVal DNI As String, ByVal Nombre As String, ByVal Apellidos As String, ByVal Cert() As Byte, ByVal IpExpendedor As String, ByVal LoginExpendedor As String) As System.Threading.Tasks.Task Implements IBrineTor.GuardaPFXAsync
            Return MyBase.Channel.GuardaPFXAsync(a, p, DNI, Nombre, Apellidos, Cert, IpExpendedor, LoginExpendedor)
        End Function
        
        ''' <summary>
        ''' Returns the digest as a String whose format is set by the service. The file named by
        ''' Fichero is read on the service side, not locally.
        ''' </summary>
        Public Function SHA256Fichero(ByVal a() As Byte, ByVal Fichero As String) As String Implements IBrineTor.SHA256Fichero
            Return MyBase.Channel.SHA256Fichero(a, Fichero)
        End Function
        
        Public Function SHA256FicheroAsync(ByVal a() As Byte, ByVal Fichero As String) As System.Threading.Tasks.Task(Of String) Implements IBrineTor.SHA256FicheroAsync
            Return MyBase.Channel.SHA256FicheroAsync(a, Fichero)
        End Function
        
        ''' <summary>
        ''' Returns the certificate as bytes. The three String arguments go to the service in
        ''' declaration order.
        ''' </summary>
        Public Function ObtieneCertificadoDeColegiado(ByVal a() As Byte, ByVal NumeroColegiado As String, ByVal TipoCertificado As String, ByVal Email As String) As Byte() Implements IBrineTor.ObtieneCertificadoDeColegiado
            Return MyBase.Channel.ObtieneCertificadoDeColegiado(a, NumeroColegiado, TipoCertificado, Email)
        End Function
        
        Public Function ObtieneCertificadoDeColegiadoAsync(ByVal a() As Byte, ByVal NumeroColegiado As String, ByVal TipoCertificado As String, ByVal Email As String) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtieneCertificadoDeColegiadoAsync
            Return MyBase.Channel.ObtieneCertificadoDeColegiadoAsync(a, NumeroColegiado, TipoCertificado, Email)
        End Function
        
        ''' <summary>
        ''' Like ObtieneCertificadoDeColegiado but keyed by the company's CIF plus the requesting
        ''' member's number.
        ''' </summary>
        Public Function ObtieneCertificadoDeSociedad(ByVal a() As Byte, ByVal CIFSociedad As String, ByVal NumeroColegiadoSolicitante As String, ByVal TipoCertificado As String, ByVal Email As String) As Byte() Implements IBrineTor.ObtieneCertificadoDeSociedad
            Return MyBase.Channel.ObtieneCertificadoDeSociedad(a, CIFSociedad, NumeroColegiadoSolicitante, TipoCertificado, Email)
        End Function
        
        Public Function ObtieneCertificadoDeSociedadAsync(ByVal a() As Byte, ByVal CIFSociedad As String, ByVal NumeroColegiadoSolicitante As String, ByVal TipoCertificado As String, ByVal Email As String) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtieneCertificadoDeSociedadAsync
            Return MyBase.Channel.ObtieneCertificadoDeSociedadAsync(a, CIFSociedad, NumeroColegiadoSolicitante, TipoCertificado, Email)
        End Function
        
        ''' <summary>
        ''' idNota is an Integer, so the key sent here is numeric, unlike the String codes used by
        ''' most other operations.
        ''' </summary>
        Public Function ObtienePDFNotaVisado(ByVal a() As Byte, ByVal idNota As Integer) As Byte() Implements IBrineTor.ObtienePDFNotaVisado
            Return MyBase.Channel.ObtienePDFNotaVisado(a, idNota)
        End Function
        
        Public Function ObtienePDFNotaVisadoAsync(ByVal a() As Byte, ByVal idNota As Integer) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtienePDFNotaVisadoAsync
            Return MyBase.Channel.ObtienePDFNotaVisadoAsync(a, idNota)
        End Function
        
        Public Function ObtieneDOCXNotaVisado(ByVal a() As Byte, ByVal idNota As Integer) As Byte() Implements IBrineTor.ObtieneDOCXNotaVisado
            Return MyBase.Channel.ObtieneDOCXNotaVisado(a, idNota)
        End Function
        
        Public Function ObtieneDOCXNotaVisadoAsync(ByVal a() As Byte, ByVal idNota As Integer) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtieneDOCXNotaVisadoAsync
            Return MyBase.Channel.ObtieneDOCXNotaVisadoAsync(a, idNota)
        End Function
        
        ''' <summary>
        ''' Tipo is an Integer here, while Certificado.Tipo is a String. The two are unrelated
        ''' members of different types.
        ''' </summary>
        Public Function ObtieneFichero(ByVal a() As Byte, ByVal Tipo As Integer, ByVal Fichero As String) As Byte() Implements IBrineTor.ObtieneFichero
            Return MyBase.Channel.ObtieneFichero(a, Tipo, Fichero)
        End Function
        
        Public Function ObtieneFicheroAsync(ByVal a() As Byte, ByVal Tipo As Integer, ByVal Fichero As String) As System.Threading.Tasks.Task(Of Byte()) Implements IBrineTor.ObtieneFicheroAsync
            Return MyBase.Channel.ObtieneFicheroAsync(a, Tipo, Fichero)
        End Function
        
        ''' <summary>
        ''' Sends the DOCX bytes for the given document and note numbers and returns once the reply
        ''' arrives.
        ''' </summary>
        Public Sub GuardaDOCXNotaVisado(ByVal a() As Byte, ByVal idDocumento As Integer, ByVal NumeroNota As Integer, ByVal Fichero() As Byte) Implements IBrineTor.GuardaDOCXNotaVisado
            MyBase.Channel.GuardaDOCXNotaVisado(a, idDocumento, NumeroNota, Fichero)
        End Sub
        
        Public Function GuardaDOCXNotaVisadoAsync(ByVal a() As Byte, ByVal idDocumento As Integer, ByVal NumeroNota As Integer, ByVal Fichero() As Byte) As System.Threading.Tasks.Task Implements IBrineTor.GuardaDOCXNotaVisadoAsync
            Return MyBase.Channel.GuardaDOCXNotaVisadoAsync(a, idDocumento, NumeroNota, Fichero)
        End Function
        
        ''' <summary>
        ''' The cert_id argument is a String, matching Certificado.CERT_ID, so a record from
        ''' ObtieneListaCertificadosPersonal can supply it directly.
        ''' </summary>
        Public Sub GeneraPeticionRevocacion(ByVal a() As Byte, ByVal DNI As String, ByVal cert_id As String, ByVal Causa As String) Implements IBrineTor.GeneraPeticionRevocacion
            MyBase.Channel.GeneraPeticionRevocacion(a, DNI, cert_id, Causa)
        End Sub
        
        Public Function GeneraPeticionRevocacionAsync(ByVal a() As Byte, ByVal DNI As String, ByVal cert_id As String, ByVal Causa As String) As System.Threading.Tasks.Task Implements IBrineTor.GeneraPeticionRevocacionAsync
            Return MyBase.Channel.GeneraPeticionRevocacionAsync(a, DNI, cert_id, Causa)
        End Function
        
        ''' <summary>
        ''' NIFAnterior is forwarded as given, Nothing included.
        ''' </summary>
        Public Sub GeneraDirectorioColegiado(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NIFAnterior As String) Implements IBrineTor.GeneraDirectorioColegiado
            MyBase.Channel.GeneraDirectorioColegiado(a, idColegiado, NIFAnterior)
        End Sub
        
        Public Function GeneraDirectorioColegiadoAsync(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NIFAnterior As String) As System.Threading.Tasks.Task Implements IBrineTor.GeneraDirectorioColegiadoAsync
            Return MyBase.Channel.GeneraDirectorioColegiadoAsync(a, idColegiado, NIFAnterior)
        End Function
        
        ''' <summary>
        ''' Takes a Nullable Integer and an Integer array with no leading byte array, and returns
        ''' tsl5.DescripcionValor records as the service sends them.
        ''' </summary>
        Public Function ObtieneAlertas(ByVal idPersona As System.Nullable(Of Integer), ByVal ldeps() As Integer) As tsl5.DescripcionValor() Implements IBrineTor.ObtieneAlertas
            Return MyBase.Channel.ObtieneAlertas(idPersona, ldeps)
        End Function
        
        Public Function ObtieneAlertasAsync(ByVal idPersona As System.Nullable(Of Integer), ByVal ldeps() As Integer) As System.Threading.Tasks.Task(Of tsl5.DescripcionValor()) Implements IBrineTor.ObtieneAlertasAsync
            Return MyBase.Channel.ObtieneAlertasAsync(idPersona, ldeps)
        End Function
        
        ''' <summary>
        ''' Returns a String built by the service from the three identifiers. The client neither
        ''' parses nor checks it.
        ''' </summary>
        Public Function ObtieneBD(ByVal a() As Byte, ByVal idBD As String, ByVal idUsuarioBD As String, ByVal idServidor As String) As String Implements IBrineTor.ObtieneBD
            Return MyBase.Channel.ObtieneBD(a, idBD, idUsuarioBD, idServidor)
        End Function
        
        Public Function ObtieneBDAsync(ByVal a() As Byte, ByVal idBD As String, ByVal idUsuarioBD As String, ByVal idServidor As String) As System.Threading.Tasks.Task(Of String) Implements IBrineTor.ObtieneBDAsync
            Return MyBase.Channel.ObtieneBDAsync(a, idBD, idUsuarioBD, idServidor)
        End Function
    End Class
End Namespace
