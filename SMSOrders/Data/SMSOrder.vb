Namespace Global.Valtatia.SMSOrders.Data

    ''' <summary>
    ''' An order as it is imported into, or read back from, the SMS database. OrderID stays -1 until
    ''' the order has been saved; InvoiceNumber Nothing means the import generates one.
    ''' </summary>
    Public Class SMSOrder
        Public Property OrderID As Integer = -1
        Public Property EmployeeID As Integer
        Public Property CustomerID As Integer
        Public Property SalesRepID As Integer?
        Public Property OrderLocationID As Integer?
        Public Property OrderDate As Date = Date.Now
        Public Property DespatchDate As Date = Date.Today
        Public Property OrderNumber As String
        Public Property OrderNote As String
        Public Property DeliveryInstructions As String
        Public Property OrderSource As String
        Public Property OrderCreationSource As String
        Public Property InvoiceNumber As String
        Public Property UseSpecifiedPrice As Boolean
        Public Property Active As Boolean = True
        Public Property IsPickup As Boolean
        Public Property DeliveryDetails As SMSOrderDelivery
        Public Property OrderItems As New List(Of SMSOrderItem)
        Public Property ExtraFields As New List(Of SMSExtraField)

        ''' <summary>
        ''' Copies the header; the copy shares the items list and delivery details until they are
        ''' replaced.
        ''' </summary>
        Public Function Clone() As SMSOrder
            Return DirectCast(MemberwiseClone(), SMSOrder)
        End Function
    End Class

    ''' <summary>
    ''' One order line. Price and PriceExTax are the same value: a line's unit price before tax.
    ''' </summary>
    Public Class SMSOrderItem
        Public Property ProductID As Integer
        Public Property ProductCode As String
        Public Property ProductDescription As String
        Public Property ItemType As String
        Public Property Qty As Decimal
        Public Property Price As Decimal
        Public Property ItemNotes As String
        Public Property WeightBased As Boolean
        Public Property Taxable As Boolean
        Public Property PickedWeight As Decimal?
        Public Property PickedCount As Decimal?
        Public Property HasBeenPicked As Boolean
        Public Property SpotlessLineNum As Integer

        Public Property PriceExTax As Decimal
            Get
                Return Price
            End Get
            Set(value As Decimal)
                Price = value
            End Set
        End Property
    End Class

    Public Class SMSOrderDelivery
        Public Property OnlineOrderID As Long?
        Public Property Email As String
        Public Property CompanyName As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Country As String
        Public Property Postcode As String
        Public Property Phone As String
        Public Property AllowMarketing As Boolean
        Public Property Completed As Boolean?
        Public Property Paid As Boolean?
        Public Property PaymentReference As String
        Public Property PaymentAmount As Decimal?
    End Class

    Public Class SMSExtraField
        Public Property FieldName As String
        Public Property FieldValue As String
    End Class

    ''' <summary>
    ''' A line whose product could not be resolved, with the reason.
    ''' </summary>
    Public Class SMSOrderFailedItem
        Public ReadOnly Property OrderLine As SMSOrderItem
        Public ReadOnly Property FailureReason As String

        Public Sub New(oiOrderLine As SMSOrderItem, strFailureReason As String)
            OrderLine = oiOrderLine
            FailureReason = strFailureReason
        End Sub
    End Class

    ''' <summary>
    ''' Orders is Nothing when the order was not split.
    ''' </summary>
    Public Class SMSCompanyOrderSplitterResult
        Public ReadOnly Property FailedItems As List(Of SMSOrderFailedItem)
        Public ReadOnly Property Orders As List(Of SMSOrder)

        Public Sub New(lstFailedItems As List(Of SMSOrderFailedItem), lstOrders As List(Of SMSOrder))
            FailedItems = lstFailedItems
            Orders = lstOrders
        End Sub
    End Class

End Namespace
