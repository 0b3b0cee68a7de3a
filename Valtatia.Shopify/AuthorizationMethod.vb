''' <summary>
''' How ShopifyRequestor authenticates: Basic key:password, the X-Shopify-Access-Token header, or a
''' client-credentials token fetched through ShopifyAuth. API is the older settings name for Basic.
''' </summary>
Public Enum AuthorizationMethod
    HttpBasicAuth = 0
    ShopifyAccessToken = 1
    OAuth2ClientCredentials = 2
    API = HttpBasicAuth
End Enum
