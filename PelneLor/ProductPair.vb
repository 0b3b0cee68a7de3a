''' <summary>
''' An SMS product with its IXRORIO product, as the product filters read them.
''' </summary>
Partial Public Class ProductPair
    Public Property IxrorioProduct As DbIxrorioProduct
    Public Property SmsProduct As DbSmsProduct
End Class
