' Working replacement of ComunSolderel's ServicioWCFInterno: its client of the association's internal WCF service
' (BrineTor), written from its callers in VelreRex. Contract, data contracts and client for the operations that
' are called; the endpoint comes from the App.config client endpoint (contract "ServicioWCFInterno.IBrineTor"),
' never from code. The service itself is not part of this repository.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace ComunSolderel.ServicioWCFInterno

    <ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="ServicioWCFInterno.IBrineTor")>
    Public Interface IBrineTor
        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtieneListaCertificadosPersonal", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneListaCertificadosPersonalResponse")>
        Function ObtieneListaCertificadosPersonal(a As Byte(), NIF As String) As Certificado()

        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtieneHora", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneHoraResponse")>
        Function ObtieneHora() As Date

        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtieneCCargo", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneCCargoResponse")>
        Function ObtieneCCargo(request As ObtieneCCargoRequest) As ObtieneCCargoResponse

        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtieneDC", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneDCResponse")>
        Function ObtieneDC(a As Byte(), Codigo As String, FechaReferencia As Date?) As Byte()

        <OperationContract(Action:="http://tempuri.org/IBrineTor/GuardaPFX", ReplyAction:="http://tempuri.org/IBrineTor/GuardaPFXResponse")>
        Sub GuardaPFX(a As Byte(), p As String, DNI As String, Nombre As String, Apellidos As String, Cert As Byte(), IpExpendedor As String, LoginExpendedor As String)

        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtienePDFNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/ObtienePDFNotaVisadoResponse")>
        Function ObtienePDFNotaVisado(a As Byte(), idNota As Integer) As Byte()

        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtieneDOCXNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneDOCXNotaVisadoResponse")>
        Function ObtieneDOCXNotaVisado(a As Byte(), idNota As Integer) As Byte()

        <OperationContract(Action:="http://tempuri.org/IBrineTor/GuardaDOCXNotaVisado", ReplyAction:="http://tempuri.org/IBrineTor/GuardaDOCXNotaVisadoResponse")>
        Sub GuardaDOCXNotaVisado(a As Byte(), idDocumento As Integer, NumeroNota As Integer, Fichero As Byte())

        <OperationContract(Action:="http://tempuri.org/IBrineTor/GeneraPeticionRevocacion", ReplyAction:="http://tempuri.org/IBrineTor/GeneraPeticionRevocacionResponse")>
        Sub GeneraPeticionRevocacion(a As Byte(), DNI As String, cert_id As String, Causa As String)

        <OperationContract(Action:="http://tempuri.org/IBrineTor/GeneraDirectorioColegiado", ReplyAction:="http://tempuri.org/IBrineTor/GeneraDirectorioColegiadoResponse")>
        Sub GeneraDirectorioColegiado(a As Byte(), idColegiado As Integer, NIFAnterior As String)

        <OperationContract(Action:="http://tempuri.org/IBrineTor/ObtieneEstadoProcesos", ReplyAction:="http://tempuri.org/IBrineTor/ObtieneEstadoProcesosResponse")>
        Function ObtieneEstadoProcesos() As EstadoProcesos()
    End Interface

    ''' <summary>A certificate of a person as the PKI server lists it.</summary>
    <DataContract(Name:="Certificado", [Namespace]:="http://schemas.datacontract.org/2004/07/IBrineTor")>
    Public Class Certificado
        Implements IExtensibleDataObject, INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub RaisePropertyChanged(Propiedad As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Propiedad))
        End Sub

        Private _CERT_ID, _CausaRevocacion, _DetalleCertPublico, _Tipo, _id As String
        Private _FechaCaducidad, _FechaInicioValidez As Date
        Private _FechaPeticionRevocacion, _FechaPublicacionCRL As Date?

        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData

        <DataMember> Public Property CERT_ID As String
            Get
                Return _CERT_ID
            End Get
            Set(value As String)
                _CERT_ID = value : RaisePropertyChanged(NameOf(CERT_ID))
            End Set
        End Property
        <DataMember> Public Property CausaRevocacion As String
            Get
                Return _CausaRevocacion
            End Get
            Set(value As String)
                _CausaRevocacion = value : RaisePropertyChanged(NameOf(CausaRevocacion))
            End Set
        End Property
        <DataMember> Public Property DetalleCertPublico As String
            Get
                Return _DetalleCertPublico
            End Get
            Set(value As String)
                _DetalleCertPublico = value : RaisePropertyChanged(NameOf(DetalleCertPublico))
            End Set
        End Property
        <DataMember> Public Property FechaCaducidad As Date
            Get
                Return _FechaCaducidad
            End Get
            Set(value As Date)
                _FechaCaducidad = value : RaisePropertyChanged(NameOf(FechaCaducidad))
            End Set
        End Property
        <DataMember> Public Property FechaInicioValidez As Date
            Get
                Return _FechaInicioValidez
            End Get
            Set(value As Date)
                _FechaInicioValidez = value : RaisePropertyChanged(NameOf(FechaInicioValidez))
            End Set
        End Property
        <DataMember> Public Property FechaPeticionRevocacion As Date?
            Get
                Return _FechaPeticionRevocacion
            End Get
            Set(value As Date?)
                _FechaPeticionRevocacion = value : RaisePropertyChanged(NameOf(FechaPeticionRevocacion))
            End Set
        End Property
        <DataMember> Public Property FechaPublicacionCRL As Date?
            Get
                Return _FechaPublicacionCRL
            End Get
            Set(value As Date?)
                _FechaPublicacionCRL = value : RaisePropertyChanged(NameOf(FechaPublicacionCRL))
            End Set
        End Property
        ''' <summary>CERTIFICADO, PFX, ...</summary>
        <DataMember> Public Property Tipo As String
            Get
                Return _Tipo
            End Get
            Set(value As String)
                _Tipo = value : RaisePropertyChanged(NameOf(Tipo))
            End Set
        End Property
        <DataMember> Public Property id As String
            Get
                Return _id
            End Get
            Set(value As String)
                _id = value : RaisePropertyChanged(NameOf(id))
            End Set
        End Property
    End Class

    ''' <summary>The state of one of the server's processes.</summary>
    <DataContract(Name:="EstadoProcesos", [Namespace]:="http://schemas.datacontract.org/2004/07/IBrineTor")>
    Public Class EstadoProcesos
        Implements IExtensibleDataObject
        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        <DataMember> Public Property NombreProceso As String
        <DataMember> Public Property Ejecutando As Boolean
        <DataMember> Public Property FechaUltimaEjecucion As Date?
        <DataMember> Public Property TipoEstadoString As String
        <DataMember> Public Property Detalle As String
    End Class

    <MessageContract(WrapperName:="ObtieneCCargo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class ObtieneCCargoRequest
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public a As Byte()
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=1)> Public Codigo As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=2)> Public p As String
    End Class

    <MessageContract(WrapperName:="ObtieneCCargoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class ObtieneCCargoResponse
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public ObtieneCCargoResult As Byte()
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=1)> Public p As String
    End Class

    Public Class BrineTorClient
        Inherits ClientBase(Of IBrineTor)
        Implements IBrineTor

        ''' <summary>The endpoint of App.config with this name.</summary>
        Public Sub New(endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        Public Function ObtieneListaCertificadosPersonal(a As Byte(), NIF As String) As Certificado() Implements IBrineTor.ObtieneListaCertificadosPersonal
            Return Channel.ObtieneListaCertificadosPersonal(a, NIF)
        End Function
        Public Function ObtieneHora() As Date Implements IBrineTor.ObtieneHora
            Return Channel.ObtieneHora()
        End Function
        Public Function ObtieneCCargo(request As ObtieneCCargoRequest) As ObtieneCCargoResponse Implements IBrineTor.ObtieneCCargo
            Return Channel.ObtieneCCargo(request)
        End Function
        ''' <summary>The certificate (PFX) of a post (SECRETARIO, ...); p comes back with its password.</summary>
        Public Function ObtieneCCargo(a As Byte(), Codigo As String, ByRef p As String) As Byte()
            Dim r = Channel.ObtieneCCargo(New ObtieneCCargoRequest With {.a = a, .Codigo = Codigo, .p = p})
            p = r.p
            Return r.ObtieneCCargoResult
        End Function
        Public Function ObtieneDC(a As Byte(), Codigo As String, FechaReferencia As Date?) As Byte() Implements IBrineTor.ObtieneDC
            Return Channel.ObtieneDC(a, Codigo, FechaReferencia)
        End Function
        Public Sub GuardaPFX(a As Byte(), p As String, DNI As String, Nombre As String, Apellidos As String, Cert As Byte(), IpExpendedor As String, LoginExpendedor As String) Implements IBrineTor.GuardaPFX
            Channel.GuardaPFX(a, p, DNI, Nombre, Apellidos, Cert, IpExpendedor, LoginExpendedor)
        End Sub
        Public Function ObtienePDFNotaVisado(a As Byte(), idNota As Integer) As Byte() Implements IBrineTor.ObtienePDFNotaVisado
            Return Channel.ObtienePDFNotaVisado(a, idNota)
        End Function
        Public Function ObtieneDOCXNotaVisado(a As Byte(), idNota As Integer) As Byte() Implements IBrineTor.ObtieneDOCXNotaVisado
            Return Channel.ObtieneDOCXNotaVisado(a, idNota)
        End Function
        Public Sub GuardaDOCXNotaVisado(a As Byte(), idDocumento As Integer, NumeroNota As Integer, Fichero As Byte()) Implements IBrineTor.GuardaDOCXNotaVisado
            Channel.GuardaDOCXNotaVisado(a, idDocumento, NumeroNota, Fichero)
        End Sub
        Public Sub GeneraPeticionRevocacion(a As Byte(), DNI As String, cert_id As String, Causa As String) Implements IBrineTor.GeneraPeticionRevocacion
            Channel.GeneraPeticionRevocacion(a, DNI, cert_id, Causa)
        End Sub
        Public Sub GeneraDirectorioColegiado(a As Byte(), idColegiado As Integer, NIFAnterior As String) Implements IBrineTor.GeneraDirectorioColegiado
            Channel.GeneraDirectorioColegiado(a, idColegiado, NIFAnterior)
        End Sub
        Public Function ObtieneEstadoProcesos() As EstadoProcesos() Implements IBrineTor.ObtieneEstadoProcesos
            Return Channel.ObtieneEstadoProcesos()
        End Function
    End Class
End Namespace
