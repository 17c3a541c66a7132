Imports System.ServiceModel
Imports System.Text
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

''' <summary>Comportamiento WCF que pone la cabecera User-Agent en cada petición del cliente.</summary>
Public Class HttpUserAgentEndpointBehavior
    Implements IEndpointBehavior, IClientMessageInspector

    Private ReadOnly userAgent As String

    ''' <summary>La cabecera solo admite ASCII: "Gestión" se envía como "Gestion".</summary>
    Public Sub New(userAgent As String)
        ' FormD splits accented letters into a base letter and combining marks, and the filter
        ' keeps only ASCII, so 'Año' becomes 'Ano' and a character with no ASCII base, such as
        ' '€', is dropped.
        Me.userAgent = New String(userAgent.Normalize(NormalizationForm.FormD).Where(Function(c) AscW(c) < 128).ToArray())
    End Sub

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
        ' Registering itself as inspector makes BeforeSendRequest run for every outgoing message;
        ' the behavior has to be among the endpoint's behaviors before the client opens.
        clientRuntime.ClientMessageInspectors.Add(Me)
    End Sub

    Public Function BeforeSendRequest(ByRef request As Message, channel As IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest
        Dim propiedad As HttpRequestMessageProperty = Nothing
        ' An existing HTTP property is reused so headers set earlier survive.
        If request.Properties.ContainsKey(HttpRequestMessageProperty.Name) Then
            propiedad = request.Properties(HttpRequestMessageProperty.Name)
        Else
            propiedad = New HttpRequestMessageProperty
            request.Properties.Add(HttpRequestMessageProperty.Name, propiedad)
        End If
        ' The indexer replaces any User-Agent already present.
        propiedad.Headers("User-Agent") = userAgent
        ' No correlation state is needed since AfterReceiveReply does nothing.
        Return Nothing
    End Function

    Public Sub AfterReceiveReply(ByRef reply As Message, correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply
    End Sub

    ''' <summary>
    ''' The remaining members are empty because only the client side is used.
    ''' </summary>
    Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
    End Sub

    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
    End Sub

End Class
