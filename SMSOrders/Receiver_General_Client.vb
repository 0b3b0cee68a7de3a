Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Receiver_General

    ''' <summary>
    ''' Client of the remote ReceiveSoap service (SOAP 1.1, http://tempuri.org/).
    ''' </summary>
    Friend Class ReceiveSoapClient
        Inherits ClientBase(Of ReceiveSoap)

        ''' <summary>
        ''' Binding and address come only from the caller; this class has no constructor that reads
        ''' them from configuration.
        ''' </summary>
        Public Sub New(bBinding As Channels.Binding, eaRemoteAddress As EndpointAddress)
            MyBase.New(bBinding, eaRemoteAddress)
        End Sub

        ''' <summary>
        ''' Wraps an empty request body, sends it on the ReceiveSoap channel and unwraps the result.
        ''' A response without a GetChallengeResult element gives Nothing, and a fault or transport
        ''' error throws from the channel call.
        ''' </summary>
        Public Function GetChallenge() As Challenge
            Return Channel.GetChallenge(New GetChallengeRequest With {.Body = New GetChallengeRequestBody}).Body.GetChallengeResult
        End Function

        ''' <summary>
        ''' Sends nonce, auth and order as given; nothing in this client links them to a Challenge,
        ''' so the caller supplies both strings, and any of the three left as Nothing is omitted
        ''' from the message.
        ''' </summary>
        Public Function Receive(nonce As String, auth As String, order As SMSOrder) As UploadResult
            Return Channel.Receive(New ReceiveRequest With {.Body = New ReceiveRequestBody With {.nonce = nonce, .auth = auth, .order = order}}).Body.ReceiveResult
        End Function

    End Class

    ''' <summary>
    ''' With IsWrapped False the body member itself is the only child of the SOAP body, so its Name
    ''' and Namespace form the GetChallenge operation element; the other message contracts here
    ''' follow the same pattern.
    ''' </summary>
    <MessageContract(IsWrapped:=False)>
    Friend Class GetChallengeRequest
        <MessageBodyMember(Name:="GetChallenge", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As GetChallengeRequestBody
    End Class

    ''' <summary>
    ''' Has no members, so the GetChallenge element goes out empty.
    ''' </summary>
    <DataContract>
    Friend Class GetChallengeRequestBody
    End Class

    <MessageContract(IsWrapped:=False)>
    Friend Class GetChallengeResponse
        <MessageBodyMember(Name:="GetChallengeResponse", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As GetChallengeResponseBody
    End Class

    <DataContract([Namespace]:="http://tempuri.org/")>
    Friend Class GetChallengeResponseBody
        ''' <summary>
        ''' When the response omits this element it deserializes as Nothing rather than failing.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False, Order:=0)>
        Public GetChallengeResult As Challenge
    End Class

    <MessageContract(IsWrapped:=False)>
    Friend Class ReceiveRequest
        <MessageBodyMember(Name:="Receive", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As ReceiveRequestBody
    End Class

    <DataContract([Namespace]:="http://tempuri.org/")>
    Friend Class ReceiveRequestBody
        ''' <summary>
        ''' Order fixes the sequence nonce, auth, order; without it the serializer would write the
        ''' members alphabetically, with auth first. EmitDefaultValue False leaves out any member
        ''' that is Nothing.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False, Order:=0)>
        Public nonce As String
        <DataMember(EmitDefaultValue:=False, Order:=1)>
        Public auth As String
        <DataMember(EmitDefaultValue:=False, Order:=2)>
        Public order As SMSOrder
    End Class

    <MessageContract(IsWrapped:=False)>
    Friend Class ReceiveResponse
        <MessageBodyMember(Name:="ReceiveResponse", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As ReceiveResponseBody
    End Class

    <DataContract([Namespace]:="http://tempuri.org/")>
    Friend Class ReceiveResponseBody
        <DataMember(EmitDefaultValue:=False, Order:=0)>
        Public ReceiveResult As UploadResult
    End Class

    <MessageContract(IsWrapped:=False)>
    Friend Class ReceiveIgnoreMissingRequest
        ''' <summary>
        ''' Reuses the Receive body, so this operation takes the same nonce, auth and order, sent
        ''' under the ReceiveIgnoreMissing element.
        ''' </summary>
        <MessageBodyMember(Name:="ReceiveIgnoreMissing", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As ReceiveRequestBody
    End Class

    <MessageContract(IsWrapped:=False)>
    Friend Class ReceiveIgnoreMissingResponse
        <MessageBodyMember(Name:="ReceiveIgnoreMissingResponse", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As ReceiveIgnoreMissingResponseBody
    End Class

    <DataContract([Namespace]:="http://tempuri.org/")>
    Friend Class ReceiveIgnoreMissingResponseBody
        <DataMember(EmitDefaultValue:=False, Order:=0)>
        Public ReceiveIgnoreMissingResult As UploadResult
    End Class

    <DataContract(Name:="Challenge", [Namespace]:="http://tempuri.org/")>
    Friend Class Challenge
        ''' <summary>
        ''' Name maps ChallengeMember to an element called Challenge, the same name as the contract
        ''' itself.
        ''' </summary>
        <DataMember(Name:="Challenge", EmitDefaultValue:=False, Order:=0)>
        Public Property ChallengeMember As String
        <DataMember(EmitDefaultValue:=False, Order:=1)>
        Public Property Nonce As String
    End Class

    <DataContract(Name:="UploadResult", [Namespace]:="http://tempuri.org/")>
    Friend Class UploadResult
        ''' <summary>
        ''' IsRequired members are always written, even as False or 0, and deserialization fails if
        ''' a response lacks them.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        Public Property Successful As Boolean
        <DataMember(IsRequired:=True, Order:=1)>
        Public Property ErrorType As UploadErrorEnum
        <DataMember(EmitDefaultValue:=False, Order:=2)>
        Public Property ErrorMessage As String
        ''' <summary>
        ''' An absent list deserializes as Nothing, not as an empty list.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False, Order:=3)>
        Public Property FailedProducts As List(Of String)
        <DataMember(IsRequired:=True, Order:=4)>
        Public Property OrderID As Integer
    End Class

    <DataContract(Name:="SMSOrder", [Namespace]:="http://tempuri.org/")>
    Friend Class SMSOrder
        <DataMember(IsRequired:=True, Order:=0)>
        Public Property EmployeeID As Integer
        <DataMember(IsRequired:=True, Order:=1)>
        Public Property CustomerID As Integer
        ''' <summary>
        ''' Date values go out as xs:dateTime: a Utc Kind is written with Z, a Local one with its
        ''' offset and an Unspecified one with none, so the Kind decides which instant the service
        ''' sees.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)>
        Public Property OrderDate As Date
        <DataMember(EmitDefaultValue:=False, Order:=3)>
        Public Property OrderNumber As String
        <DataMember(EmitDefaultValue:=False, Order:=4)>
        Public Property OrderNote As String
        <DataMember(IsRequired:=True, Order:=5)>
        Public Property DespatchDate As Date
        <DataMember(EmitDefaultValue:=False, Order:=6)>
        Public Property DeliveryInstructions As String
        <DataMember(EmitDefaultValue:=False, Order:=7)>
        Public Property OrderItems As List(Of SMSOrderItem)
        <DataMember(EmitDefaultValue:=False, Order:=8)>
        Public Property OrderSource As String
        <DataMember(EmitDefaultValue:=False, Order:=9)>
        Public Property OrderCreationSource As String
        ''' <summary>
        ''' Required like Active below, so both are always written, False included.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=10)>
        Public Property UseSpecifiedPrice As Boolean
        <DataMember(IsRequired:=True, Order:=11)>
        Public Property Active As Boolean
        <DataMember(EmitDefaultValue:=False, Order:=12)>
        Public Property InvoiceNumber As String
        <DataMember(EmitDefaultValue:=False, Order:=13)>
        Public Property DeliveryDetails As SMSOrderDelivery
    End Class

    <DataContract(Name:="SMSOrderItem", [Namespace]:="http://tempuri.org/")>
    Friend Class SMSOrderItem
        <DataMember(IsRequired:=True, Order:=0)>
        Public Property ProductID As Integer
        <DataMember(EmitDefaultValue:=False, Order:=1)>
        Public Property ProductCode As String
        <DataMember(EmitDefaultValue:=False, Order:=2)>
        Public Property ItemType As String
        ''' <summary>
        ''' Required, so a zero quantity or price is still sent as 0.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=3)>
        Public Property Qty As Decimal
        <DataMember(IsRequired:=True, Order:=4)>
        Public Property Price As Decimal
        <DataMember(EmitDefaultValue:=False, Order:=5)>
        Public Property ItemNotes As String
    End Class

    <DataContract(Name:="SMSOrderDelivery", [Namespace]:="http://tempuri.org/")>
    Friend Class SMSOrderDelivery
        ''' <summary>
        ''' IsRequired on a nullable member writes it even when it is Nothing, as an element marked
        ''' nil, instead of leaving it out; Completed, Paid and PaymentAmount behave the same way.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        Public Property OnlineOrderID As Long?
        <DataMember(EmitDefaultValue:=False, Order:=1)>
        Public Property Email As String
        <DataMember(EmitDefaultValue:=False, Order:=2)>
        Public Property CompanyName As String
        <DataMember(EmitDefaultValue:=False, Order:=3)>
        Public Property FirstName As String
        <DataMember(EmitDefaultValue:=False, Order:=4)>
        Public Property LastName As String
        <DataMember(EmitDefaultValue:=False, Order:=5)>
        Public Property Address1 As String
        <DataMember(EmitDefaultValue:=False, Order:=6)>
        Public Property Address2 As String
        <DataMember(EmitDefaultValue:=False, Order:=7)>
        Public Property City As String
        <DataMember(EmitDefaultValue:=False, Order:=8)>
        Public Property State As String
        <DataMember(EmitDefaultValue:=False, Order:=9)>
        Public Property Country As String
        <DataMember(EmitDefaultValue:=False, Order:=10)>
        Public Property Postcode As String
        <DataMember(EmitDefaultValue:=False, Order:=11)>
        Public Property Phone As String
        ''' <summary>
        ''' Required, so False is sent explicitly rather than omitted.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=12)>
        Public Property AllowMarketing As Boolean
        <DataMember(IsRequired:=True, Order:=13)>
        Public Property Completed As Boolean?
        <DataMember(IsRequired:=True, Order:=14)>
        Public Property Paid As Boolean?
        <DataMember(EmitDefaultValue:=False, Order:=15)>
        Public Property PaymentReference As String
        <DataMember(IsRequired:=True, Order:=16)>
        Public Property PaymentAmount As Decimal?
    End Class

End Namespace
