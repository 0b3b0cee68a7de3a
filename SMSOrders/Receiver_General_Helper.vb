' Defines the exceptions raised when importing an SMSOrder fails, plus the SOAP contract and error
' enum used to talk to the receive service. Each exception keeps the failing order in its Order
' property, so a handler can catch the SMSImportException base type and still reach the order. The
' subclasses differ only in how they build the message: a fixed text, the customer ID, or a list
' of product identifiers. The ReceiveSoap interface declares three request/response operations,
' and UploadErrorEnum gives error categories fixed integer values.
Imports SMSOrders.Data

Public Class SMSImportException
    Inherits Exception

    ''' <summary>
    ''' Assigned only by the constructors and never changed afterwards.
    ''' </summary>
    Private _Order As SMSOrder
    Public ReadOnly Property Order() As SMSOrder
        Get
            Return _Order
        End Get
    End Property

    Public Sub New(ByVal strMessage As String, ByVal soOrder As SMSOrder)
        MyBase.New(strMessage)
        _Order = soOrder
    End Sub
    Public Sub New(ByVal strMessage As String, ByVal soOrder As SMSOrder, ByVal innerException As Exception)
        MyBase.New(strMessage, innerException)
        _Order = soOrder
    End Sub

End Class

Public Class SMSImportPayloadAlreadyProcessedException
    Inherits SMSImportException

    Public Sub New(ByVal soOrder As SMSOrder)
        MyBase.New("Payload already processed.", soOrder)
    End Sub

End Class

Public Class SMSImportProductsNotFoundException
    Inherits SMSImportException

    ''' <summary>
    ''' Only one of OrderItems and FailedItems is assigned, depending on which constructor ran; the
    ''' other stays Nothing.
    ''' </summary>
    Public Sub New(ByVal soOrder As SMSOrder, ByVal lstItems As List(Of SMSOrderItem))
        MyBase.New(CompileErrorString(lstItems), soOrder)
        m_lstItems = lstItems
    End Sub

    Public Sub New(ByVal soOrder As SMSOrder, ByVal lstFailedItems As List(Of SMSOrderFailedItem))
        MyBase.New(CompileErrorString(lstFailedItems), soOrder)
        m_lstFailedItems = lstFailedItems
    End Sub

    Private m_lstItems As List(Of SMSOrderItem)
    Public ReadOnly Property OrderItems() As List(Of SMSOrderItem)
        Get
            Return m_lstItems
        End Get
    End Property

    Private m_lstFailedItems As List(Of SMSOrderFailedItem)
    Public ReadOnly Property FailedItems() As List(Of SMSOrderFailedItem)
        Get
            Return m_lstFailedItems
        End Get
    End Property

    ''' <summary>
    ''' Uses the code when present and falls back to the ID, e.g. items (Code "", ID 5) and (Code
    ''' "AB") give "Products not found: ID:5, AB". A single item or an empty list uses the singular
    ''' "Product not found: ", and a Nothing list throws NullReferenceException in the loop.
    ''' </summary>
    Private Shared Function CompileErrorString(ByVal lstItems As List(Of SMSOrderItem)) As String
        Dim strNotFound As New List(Of String)
        For Each itm As SMSOrderItem In lstItems
            If String.IsNullOrEmpty(itm.ProductCode) Then
                strNotFound.Add("ID:" & itm.ProductID)
            Else
                strNotFound.Add(itm.ProductCode)
            End If
        Next

        If strNotFound.Count > 1 Then
            Return "Products not found: " + String.Join(", ", strNotFound.ToArray())
        Else
            Return "Product not found: " + String.Join(", ", strNotFound.ToArray())
        End If
    End Function

    ''' <summary>
    ''' Writes one line per failed item as "(ID:x,Code:y): reason". An ID of zero or less, or an
    ''' empty code, becomes N/A, e.g. ID 0 and Code "AB" with reason "Discontinued" give
    ''' "(ID:N/A,Code:AB): Discontinued". The header is singular unless there is more than one item.
    ''' </summary>
    Private Shared Function CompileErrorString(ByVal lstItems As List(Of SMSOrderFailedItem)) As String
        Dim strNotFound As New List(Of String)
        For Each itm As SMSOrderFailedItem In lstItems
            Dim strID As String = "(ID:" + If(itm.OrderLine.ProductID > 0, itm.OrderLine.ProductID.ToString(), "N/A") + ",Code:" + If(Not String.IsNullOrEmpty(itm.OrderLine.ProductCode), itm.OrderLine.ProductCode, "N/A") + ")"
            strNotFound.Add(strID + ": " + itm.FailureReason)
        Next

        If strNotFound.Count > 1 Then
            Return "Products not found:" & vbNewLine + String.Join(vbNewLine, strNotFound.ToArray())
        Else
            Return "Product not found:" & vbNewLine + String.Join(vbNewLine, strNotFound.ToArray())
        End If
    End Function

End Class

Public Class SMSImportCustomerNotFoundException
    Inherits SMSImportException

    Public Sub New(ByVal soOrder As SMSOrder)
        ' soOrder must not be Nothing, because CustomerID is read while the message is built,
        ' before the base constructor stores the order.
        MyBase.New("Customer ID not found: " & soOrder.CustomerID, soOrder)
    End Sub

End Class

Namespace Receiver_General

''' <summary>
''' Each operation is dispatched by its SOAP Action value, and ReplyAction "*" accepts any reply
''' action.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="Receiver_General.ReceiveSoap")> _
Friend Interface ReceiveSoap

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetChallenge", ReplyAction:="*")> _
    Function GetChallenge(ByVal request As GetChallengeRequest) As GetChallengeResponse

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Receive", ReplyAction:="*")> _
    Function Receive(ByVal request As ReceiveRequest) As ReceiveResponse

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ReceiveIgnoreMissing", ReplyAction:="*")> _
    Function ReceiveIgnoreMissing(ByVal request As ReceiveIgnoreMissingRequest) As ReceiveIgnoreMissingResponse

End Interface

''' <summary>
''' Explicit member values keep the integer codes stable across serialization, and GeneralFailure is
''' 0, the default value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.Runtime.Serialization.DataContractAttribute(Name:="UploadErrorEnum", [Namespace]:="http://tempuri.org/")> _
Friend Enum UploadErrorEnum As Integer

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
