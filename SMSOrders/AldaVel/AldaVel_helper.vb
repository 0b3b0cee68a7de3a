Namespace AldaVel

''' <summary>
''' This contract has no ReceiveIgnoreMissing operation.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="AldaVel.ElriRex")> _
Friend Interface ElriRex

    ''' <summary>
    ''' The SOAP Action URI must match the service's operation exactly, and ReplyAction "*" lets the
    ''' client accept a reply with any action header.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetChallenge", ReplyAction:="*")> _
    Function GetChallenge(ByVal request As GetChallengeRequest) As GetChallengeResponse

    ''' <summary>
    ''' The Receive call is matched to the service by this Action URI, so changing it would route
    ''' requests to no operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Receive", ReplyAction:="*")> _
    Function Receive(ByVal request As ReceiveRequest) As ReceiveResponse

End Interface

''' <summary>
''' Same names as Receiver_General.UploadErrorEnum, but a separate type; values must be converted
''' between the two.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.Runtime.Serialization.DataContractAttribute(Name:="UploadErrorEnum", [Namespace]:="http://tempuri.org/")> _
Friend Enum UploadErrorEnum As Integer

    ''' <summary>
    ''' EnumMember without a Value sends the member name on the wire, so renaming any member breaks
    ''' the exchange. GeneralFailure is 0, so an unset field reads as GeneralFailure.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()> _
    GeneralFailure = 0

    <System.Runtime.Serialization.EnumMemberAttribute()> _
    AuthenticationFailure = 1

    <System.Runtime.Serialization.EnumMemberAttribute()> _
    PayloadAlreadyProcessed = 2

    <System.Runtime.Serialization.EnumMemberAttribute()> _
    CustomerNotFound = 3

    <System.Runtime.Serialization.EnumMemberAttribute()> _
    ProductNotFound = 4
End Enum

End Namespace
