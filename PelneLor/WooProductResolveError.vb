Imports Valtatia.WooCommerce

''' <summary>
''' One WooCommerce product or variation whose PLU does not resolve to an active product in the
''' IXRORIO and SMS databases; the properties below are the columns of the resolve test screen.
''' </summary>
Public Class WooProductResolveError

    ''' <summary>
    ''' Only the message, PLU and WooCommerce product are required. The variation and both database
    ''' matches default to Nothing, and the read-only properties below expose them as given.
    ''' </summary>
    Public Sub New(strMessage As String, strWooPlu As String, wcpProduct As WooCommerceProduct, Optional wcpvVariation As WooCommerceProductVariation = Nothing, Optional dipIxrorio As DbIxrorioProduct = Nothing, Optional dspSms As DbSmsProduct = Nothing)
        Message = strMessage
        WooPLU = strWooPlu
        WooProduct = wcpProduct
        WooVariation = wcpvVariation
        IxrorioProduct = dipIxrorio
        SmsProduct = dspSms
    End Sub

    Public ReadOnly Property Message As String
    Public ReadOnly Property WooPLU As String

    ''' <summary>
    ''' Unlike the variation and database columns, this reads WooProduct without a null check, so
    ''' the constructor's product must not be Nothing whenever this or WooProdName is read.
    ''' </summary>
    Public ReadOnly Property WooProdID As Integer
        Get
            Return WooProduct.ID
        End Get
    End Property

    Public ReadOnly Property WooProdName As String
        Get
            Return WooProduct.Name
        End Get
    End Property

    ''' <summary>
    ''' A Nothing variation makes this column Nothing rather than throwing, so one row type serves
    ''' both plain products and variations. The IXRORIO and SMS columns below follow the same
    ''' pattern.
    ''' </summary>
    Public ReadOnly Property WooVarID As Integer?
        Get
            Return WooVariation?.ID
        End Get
    End Property

    Public ReadOnly Property WooVarName As String
        Get
            Return WooVariation?.Description
        End Get
    End Property

    Public ReadOnly Property IxrorioProdCode As String
        Get
            Return IxrorioProduct?.ProductCode
        End Get
    End Property

    Public ReadOnly Property IxrorioProdName As String
        Get
            Return IxrorioProduct?.ProductDescription
        End Get
    End Property

    Public ReadOnly Property SmsProdID As Integer?
        Get
            Return SmsProduct?.ProductID
        End Get
    End Property

    Public ReadOnly Property SmsProdName As String
        Get
            Return SmsProduct?.ProductDescription
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property WooProduct As WooCommerceProduct
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property WooVariation As WooCommerceProductVariation
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property IxrorioProduct As DbIxrorioProduct
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property SmsProduct As DbSmsProduct

End Class
