''' <summary>A refusal or error the service answers with: its message and HTTP status go back to the caller.</summary>
Public Class AOOServiceException
    Inherits Exception

    Public ReadOnly Property StatusCode As Net.HttpStatusCode

    Public Sub New(ByVal pMessage As String, Optional ByVal pStatusCode As Net.HttpStatusCode = Net.HttpStatusCode.BadRequest)
        MyBase.New(pMessage)
        StatusCode = pStatusCode
    End Sub
End Class

''' <summary>
''' Creates the service's host (AOOService.svc names it as its Factory): the host of the
''' web.config's endpoint, with AOOServiceErrors added and no help page. Mono takes no service behaviour from an
''' attribute of the service class, nor a behaviour extension type from web.config.
''' </summary>
Public Class AOOServiceHostFactory
    Inherits Activation.ServiceHostFactory

    Public Overrides Function CreateServiceHost(constructorString As String, baseAddresses() As Uri) As ServiceHostBase
        Return CreateServiceHost(GetType(AOOService), baseAddresses)
    End Function

    Protected Overrides Function CreateServiceHost(serviceType As Type, baseAddresses() As Uri) As ServiceHost
        Dim lo_Host As New ServiceHost(serviceType, baseAddresses)
        lo_Host.Description.Behaviors.Add(New AOOServiceErrors)
        ' No help page, as WebServiceHost turns it off: Mono's help page listener (WSHttpBinding) leaves an
        ' uncommitted transaction as the ambient one of the thread that opens the host, and the service's
        ' saves on that thread would join it.
        lo_Host.Description.Behaviors.Find(Of ServiceDebugBehavior)().HttpHelpPageEnabled = False
        Return lo_Host
    End Function
End Class

''' <summary>
''' Every error of an operation or of its query values (such as text for an Integer) is answered
''' as a JSON ReturnStatus (Status false, Message the error) with status 400, or the
''' AOOServiceException's status, instead of a SOAP fault that Mono fails to write (which ends
''' the host). A body that is not JSON at all fails in Mono's channel, before any handler: an
''' empty reply, the host keeps running.
''' </summary>
Public Class AOOServiceErrors
    Implements IServiceBehavior, IErrorHandler

    Public Sub ApplyDispatchBehavior(serviceDescription As Description.ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
        For Each lo_Dispatcher As ChannelDispatcher In serviceHostBase.ChannelDispatchers
            lo_Dispatcher.ErrorHandlers.Clear()
            lo_Dispatcher.ErrorHandlers.Add(Me)
        Next
    End Sub

    Public Sub AddBindingParameters(serviceDescription As Description.ServiceDescription, serviceHostBase As ServiceHostBase, endpoints As ObjectModel.Collection(Of Description.ServiceEndpoint), bindingParameters As Channels.BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
    End Sub

    Public Sub Validate(serviceDescription As Description.ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate
    End Sub

    ''' <summary>False: Mono sends no reply at all once a handler says it has handled the error.</summary>
    Public Function HandleError([error] As Exception) As Boolean Implements IErrorHandler.HandleError
        Return False
    End Function

    Public Sub ProvideFault([error] As Exception, version As Channels.MessageVersion, ByRef fault As Channels.Message) Implements IErrorHandler.ProvideFault
        Dim lo_Status As New ReturnStatus With {.Status = False, .Message = [error].Message}
        fault = Channels.Message.CreateMessage(version, "", lo_Status, New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(ReturnStatus)))
        fault.Properties.Add(Channels.WebBodyFormatMessageProperty.Name, New Channels.WebBodyFormatMessageProperty(Channels.WebContentFormat.Json))
        Dim lo_Http As New Channels.HttpResponseMessageProperty
        lo_Http.StatusCode = If(TypeOf [error] Is AOOServiceException, DirectCast([error], AOOServiceException).StatusCode, Net.HttpStatusCode.BadRequest)
        lo_Http.Headers(Net.HttpResponseHeader.ContentType) = "application/json; charset=utf-8"
        fault.Properties.Add(Channels.HttpResponseMessageProperty.Name, lo_Http)
    End Sub

End Class
