''' <summary>
''' Lists the supported Shopify API versions; both members share one underlying value.
''' </summary>
Public Enum ShopifyApiVersion
    v202210
    v2021_10 = v202210
End Enum
