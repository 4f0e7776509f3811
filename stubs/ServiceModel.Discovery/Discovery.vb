' Stand-in for WS-Discovery (System.ServiceModel.Discovery), which Mono's ServiceHost refuses: a loopback TCP endpoint answering probes.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

Namespace System.ServiceModel.Discovery

    ''' <summary>The probe a client sends: the listen addresses of the service's own endpoints.</summary>
    <ServiceContract(Name:="TargetService", Namespace:=UdpDiscoveryEndpoint.DISCOVERY_NAMESPACE)>
    Public Interface ITargetService
        ''' <summary>Addresses of the endpoints whose contract has that name; every endpoint for "" or Nothing.</summary>
        <OperationContract>
        Function Probe(ContractName As String) As String()
    End Interface

    ''' <summary>
    ''' The discovery endpoint: instead of UDP multicast it listens over plain TCP on loopback only
    ''' (net.tcp://127.0.0.1:3702/discovery, 3702 being WS-Discovery's port). Its binding carries the
    ''' metadata-exchange binding namespace, which Mono's ServiceHost accepts for a contract the
    ''' service does not implement itself. Unlike the real one it is not a system endpoint: Mono's
    ''' Open wants one application endpoint, and a service implementing no contract of its own
    ''' (MainActivity) has no other.
    ''' </summary>
    Public Class UdpDiscoveryEndpoint : Inherits ServiceEndpoint
        Public Const DISCOVERY_NAMESPACE As String = "http://docs.oasis-open.org/ws-dd/ns/discovery/2009/01"
        Public Const DEFAULT_ADDRESS As String = "net.tcp://127.0.0.1:3702/discovery"
        Private Const MEX_BINDING_NAMESPACE As String = "http://schemas.microsoft.com/ws/2005/02/mex/bindings"

        Public Sub New()
            MyBase.New(ContractDescription.GetContract(GetType(ITargetService)),
                       New NetTcpBinding(SecurityMode.None) With {.Namespace = MEX_BINDING_NAMESPACE},
                       New EndpointAddress(DEFAULT_ADDRESS))
        End Sub
    End Class

    ''' <summary>Makes the host's discovery endpoints answer probes with the host's own endpoints.</summary>
    Public Class ServiceDiscoveryBehavior : Implements IServiceBehavior

        Public Sub ApplyDispatchBehavior(description As ServiceDescription, host As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
            Dim responder As New ProbeResponder(description)
            For Each cd As ChannelDispatcher In host.ChannelDispatchers
                For Each ed In cd.Endpoints
                    If ed.ContractName = "TargetService" AndAlso ed.ContractNamespace = UdpDiscoveryEndpoint.DISCOVERY_NAMESPACE Then
                        ed.DispatchRuntime.InstanceProvider = responder
                    End If
                Next
            Next
        End Sub

        Public Sub AddBindingParameters(description As ServiceDescription, host As ServiceHostBase, endpoints As ObjectModel.Collection(Of ServiceEndpoint), parameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub Validate(description As ServiceDescription, host As ServiceHostBase) Implements IServiceBehavior.Validate
        End Sub

        ''' <summary>The one object that answers every probe, handed to the dispatcher as the endpoint's instance.</summary>
        Private Class ProbeResponder : Implements ITargetService, IInstanceProvider
            Private ReadOnly mDescription As ServiceDescription

            Public Sub New(description As ServiceDescription)
                mDescription = description
            End Sub

            Public Function Probe(ContractName As String) As String() Implements ITargetService.Probe
                Return mDescription.Endpoints.
                    Where(Function(e) TypeOf e IsNot UdpDiscoveryEndpoint AndAlso (String.IsNullOrEmpty(ContractName) OrElse e.Contract.Name = ContractName)).
                    Select(Function(e) e.Address.Uri.ToString()).ToArray()
            End Function

            Public Function GetInstance(instanceContext As InstanceContext) As Object Implements IInstanceProvider.GetInstance
                Return Me
            End Function

            Public Function GetInstance(instanceContext As InstanceContext, message As Message) As Object Implements IInstanceProvider.GetInstance
                Return Me
            End Function

            Public Sub ReleaseInstance(instanceContext As InstanceContext, instance As Object) Implements IInstanceProvider.ReleaseInstance
            End Sub
        End Class
    End Class

End Namespace
