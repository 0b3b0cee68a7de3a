Namespace ApiVersion2023_10

    ''' <summary>
    ''' Enum fields of the 2023-10 models. Members read and write as their JsonEnumValue text, else
    ''' their lower-case name (see EnumConverter).
    ''' </summary>
    Public Enum ShopifyOrderFinancialStatusEnum
        ''' <summary>
        ''' As the first member it has value 0, so a field of this type that was never set holds
        ''' Pending.
        ''' </summary>
        Pending
        Authorized
        ''' <summary>
        ''' The attribute is what gives partially_paid; the lower-case name alone would give
        ''' partiallypaid.
        ''' </summary>
        <JsonEnumValue("partially_paid")> PartiallyPaid
        Paid
        <JsonEnumValue("partially_refunded")> PartiallyRefunded
        Refunded
        Voided
        Unpaid
        Cancelled
    End Enum

    Public Enum ShopifyOrderFulfillmentStatusEnum
        ''' <summary>
        ''' This member has value 0, so a fulfillment status that was never set reads as None rather
        ''' than as a real state.
        ''' </summary>
        None
        Fulfilled
        ''' <summary>
        ''' The brackets only escape the keyword; the member name stays Partial, so it is written as
        ''' partial.
        ''' </summary>
        [Partial]
        Restocked
    End Enum

    Public Enum ShopifyOrderLineItemFulfillmentStatusEnum
        None
        Fulfilled
        [Partial]
        <JsonEnumValue("not_eligible")> NotEligible
    End Enum

    Public Enum ShopifyFulfillmentStatusEnum
        Pending
        Open
        Success
        Cancelled
        [Error]
        Failure
    End Enum

    ''' <summary>
    ''' Read by Json.NET itself (no converter), which matches the member names ignoring case.
    ''' </summary>
    Public Enum ShopifyFulfillmentOrderStatusEnum
        Open
        ''' <summary>
        ''' The underscore lets text such as in_progress match this member by name.
        ''' </summary>
        In_Progress
        Cancelled
        Incomplete
        Closed
        Scheduled
        On_Hold
    End Enum

    Public Enum ShopifyFulfillmentOrderDeliveryMethodTypeEnum
        ''' <summary>
        ''' This gives none, the same text the lower-case name would give; PickUp below needs its
        ''' attribute to get pick_up.
        ''' </summary>
        <JsonEnumValue("none")> None
        Local
        <JsonEnumValue("pick_up")> PickUp
        Retail
        Shipping
    End Enum

    Public Enum ShopifyOrderTransactionKindEnum
        Authorization
        Capture
        Sale
        Void
        Refund
    End Enum

    Public Enum ShopifyOrderTransactionStatusEnum
        Pending
        Failure
        Success
        [Error]
    End Enum

    Public Enum ShopifyOrderTransactionErrorCodeEnum
        None
        <JsonEnumValue("incorrect_number")> IncorrectNumber
        <JsonEnumValue("invalid_number")> InvalidNumber
        <JsonEnumValue("incorrect_cvc")> IncorrectCvc
        <JsonEnumValue("invalid_cvc")> InvalidCvc
        <JsonEnumValue("invalid_expiry_date")> InvalidExpiryDate
        <JsonEnumValue("incorrect_zip")> IncorrectZip
        <JsonEnumValue("incorrect_address")> IncorrectAddress
        <JsonEnumValue("expired_card")> ExpiredCard
        <JsonEnumValue("card_declined")> CardDeclined
        <JsonEnumValue("processing_error")> ProcessingError
        <JsonEnumValue("call_issuer")> CallIssuer
        <JsonEnumValue("pick_up_card")> PickUpCard
        ''' <summary>
        ''' With no attribute, this member is written as unknownerror, without an underscore.
        ''' </summary>
        UnknownError
    End Enum

    Public Enum ShopifyProductStatusEnum
        ''' <summary>
        ''' These three members carry no attributes, so they are written as active, archived and
        ''' draft.
        ''' </summary>
        Active
        Archived
        Draft
    End Enum

End Namespace
