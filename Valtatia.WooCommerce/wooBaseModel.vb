''' <summary>
''' Values shared by the WooCommerce models.
''' </summary>
Public Module wooBaseModel

    ''' <summary>The status of a published product.</summary>
    Public Const PRODUCT_STATUS_ACTIVE As String = "publish"

End Module
