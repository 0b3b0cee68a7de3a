''' <summary>
''' Settings enums. Members of a module are reached from the PelneLor namespace, so callers use
''' them unqualified or as PelneLor.Name.
''' </summary>
Public Module AppEnums

    ''' <summary>
    ''' Members are numbered from 0 in declaration order. The Ixrorio fields take 0 to 19 and the
    ''' Sms fields take 20 to 38, so adding a member anywhere except the end shifts the number of
    ''' every member after it.
    ''' </summary>
    Public Enum ProductFilterFieldEnum
        IxrorioProductCode
        IxrorioProductTypeID
        IxrorioProductWeightBased
        IxrorioProductSpeciesCode
        IxrorioProductPackage
        IxrorioProductGrade
        IxrorioProductShelfSize
        IxrorioProductLocationID
        IxrorioProductCategoryID
        IxrorioProductCustom1
        IxrorioProductCustom2
        IxrorioProductCustom3
        IxrorioProductCustom4
        IxrorioProductCustom5
        IxrorioProductCustomText1
        IxrorioProductCustomText2
        IxrorioProductRetailReadyPackage
        IxrorioProductCounter
        IxrorioProductTrigger
        IxrorioProductNonInventory
        SmsProductID
        SmsProductPLU
        SmsProductTypeID
        SmsProductWeightBased
        SmsProductSpeciesCode
        SmsProductLocationID
        SmsProductAreaID
        SmsProductGroupID
        SmsProductBrandName
        SmsProductCipherType
        SmsProductCompanyTypeID
        SmsProductPackSizeID
        SmsProductPackagingID
        SmsProductUnitOfMeasureID
        SmsProductCustomText1
        SmsProductCustomText2
        SmsProductCustomText3
        SmsProductCustomText4
        SmsProductCustomText5
    End Enum

    ''' <summary>
    ''' ExactMatchCaseSensitive is 0 and RegularExpression is 4. A field of this type that was never
    ''' assigned holds 0, so it reads as the case-sensitive exact match.
    ''' </summary>
    Public Enum ProductFilterTypeEnum
        ExactMatchCaseSensitive
        ExactMatchCaseInsensitive
        ContainsCaseSensitive
        ContainsCaseInsensitive
        RegularExpression
    End Enum

    Public Enum ProductCategorySourceEnum
        SmsProductType
        MultipleCategories
    End Enum

    Public Enum ProductNameSourceEnum
        SmsDescription
    End Enum

    Public Enum ProductDescriptionSourceEnum
        XsltGenerator
    End Enum

    Public Enum ProductGroupingFieldEnum
        SmsProductGroup
    End Enum

    Public Enum OrderItemIdentifierEnum
        ProductID
        ProductPLU
    End Enum

    ''' <summary>
    ''' Wholesale is 0, so an unassigned value of this type reads as Wholesale rather than
    ''' RetailReady.
    ''' </summary>
    Public Enum SMSWebSupplierMode
        Wholesale
        RetailReady
    End Enum

    ''' <summary>
    ''' There are eight members, numbered 0 to 7. UseIxrorioProductImage is 0, so that is what a
    ''' field of this type holds before anything is assigned to it.
    ''' </summary>
    Public Enum ShopifyImageSourceEnum
        UseIxrorioProductImage
        UseProductCode
        UseProductType
        UseProductCodeType
        UseDefault
        UseProductCodeDefault
        UseProductTypeDefault
        UseProductCodeTypeDefault
    End Enum

    Public Enum DateSource
        CreatedAt
    End Enum

    Public Enum OrderItemTypeSource
        SMSProduct
        StaticValue
        WeightQuantityStaticValues
    End Enum

    Public Enum WooCommerceOrderCompleteStatus
        Completed
        Processing
    End Enum

    Public Enum WooCommerceUndownloadedOrderMethod
        LastOrderID
        MetaData
        LastOrderIDAndMetaData
    End Enum

    ''' <summary>
    ''' None is 0, so an unassigned value of this type means None rather than All or OnlySpecified.
    ''' </summary>
    Public Enum WooCommerceFeeRemovalMethod
        None
        All
        OnlySpecified
    End Enum

    Public Enum WooCommerceProductPluSource
        RegularPLU
        ProductMetadataField
        VariationProductMetadataField
        LineItemMetadataField
    End Enum

    ''' <summary>
    ''' Gram is 0 and Kilo is 1, so an unassigned value reads as Gram.
    ''' </summary>
    Public Enum WeightUnit
        Gram
        Kilo
    End Enum

    Public Enum WooCommerceDeliveryDateSource
        SMS
        OrderMetaData
    End Enum

    Public Enum DeliveryOrPickupSource
        ShippingLinesMethodID
        OrderMetaDataValue
    End Enum

    Public Enum WooCommerceOrderMode
        PaidInFull
        DepositOnly
    End Enum

End Module
