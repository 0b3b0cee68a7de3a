Partial Public Class DbSmsCaterCarePurchaseOrderResponse

    ''' <summary>
    ''' Values stored in PurchaseOrderResponseStatus.
    ''' </summary>
    Public Enum eResponseStatus As Integer
        Accepted = 1
    End Enum

End Class
