' Plain stand-in for System.ServiceModel.Discovery on Mono. Mono's AddServiceEndpoint refuses its
' own UdpDiscoveryEndpoint ("Contract 'TargetService' is not implemented in this service") and its
' ServiceDiscoveryBehavior does nothing. This UdpDiscoveryEndpoint carries Mono's own discovery
' endpoint (contract, UDP binding, address) with the binding namespace that AddServiceEndpoint
' accepts, so the host opens it; ServiceDiscoveryBehavior stays a behaviour that adds nothing.
Option Strict On
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description

Namespace System.ServiceModel.Discovery

    Public Class UdpDiscoveryEndpoint
        Inherits ServiceEndpoint

        Private Const MonoDiscoveryEndpoint As String = "System.ServiceModel.Discovery.UdpDiscoveryEndpoint, System.ServiceModel.Discovery, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35"

        Public Sub New()
            Me.New(CType(Activator.CreateInstance(Type.GetType(MonoDiscoveryEndpoint, True)), ServiceEndpoint))
        End Sub

        Private Sub New(monoEndpoint As ServiceEndpoint)
            MyBase.New(monoEndpoint.Contract, monoEndpoint.Binding, monoEndpoint.Address)
            Binding.Namespace = "http://schemas.microsoft.com/ws/2005/02/mex/bindings"
        End Sub
    End Class

    Public Class ServiceDiscoveryBehavior
        Implements IServiceBehavior

        Public Sub AddBindingParameters(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase, endpoints As Collection(Of ServiceEndpoint), bindingParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyDispatchBehavior(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
        End Sub

        Public Sub Validate(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate
        End Sub
    End Class

End Namespace
