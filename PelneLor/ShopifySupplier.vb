' Holds the settings for one Shopify supplier: store API credentials, feature switches,
' order-import mapping, product-image sources and delivery rules. It is saved as XML and edited in
' a property grid, where the Category, Description and Editor attributes group and describe each
' value. The per-state location overrides live in a dictionary, which XmlSerializer cannot write,
' so the dictionary is ignored for XML and copied through an array of key/value entries instead.
' LastOrderID is also written to the XML, while ShopifyAuthData is held in memory only.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Xml.Serialization
Imports Valtatia.Shopify

''' <summary>
''' Inherits the shared supplier fields from SupplierEntry; the Xml* attributes below decide the
''' element names and which members are written.
''' </summary>
<Serializable()>
Public Class ShopifySupplier
    Inherits SupplierEntry

#Region "Editable Fields"
    ''' <summary>
    ''' One dictionary pair in XML form, so each override is written as an Override element with the
    ''' state as an attribute and the location ID as its text.
    ''' </summary>
    Public Class SMSStateLocationIDOverrideEntry
        ''' <summary>
        ''' The dictionary key; matching against it is case-sensitive because the proxy builds the
        ''' dictionary with the default string comparer.
        ''' </summary>
        <XmlAttribute()>
        Public Property State As String
        ''' <summary>
        ''' Written as the element's inner text, so a non-integer text fails deserialization.
        ''' </summary>
        <XmlText()>
        Public Property OrdersLocationID As Integer
    End Class

    ''' <summary>
    ''' A skipped order is not retried, so turning this on drops the order for good.
    ''' </summary>
    <CategoryAttribute("General"),
    DescriptionAttribute("When True, orders that fail to download will be skipped. NOTE: Order will not download in the future.")>
    Public Property SkipFailedOrders As Boolean = False

    <CategoryAttribute("E-mail"),
   DescriptionAttribute("When True, an e-mail is sent for any orders that fail to download.")>
    Public Property SendEmailOnFailedImports As Boolean = False

    ''' <summary>
    ''' The e-mail lists are single strings with semicolons between addresses, not collections, so
    ''' they serialize as plain text.
    ''' </summary>
    <CategoryAttribute("E-mail"),
   DescriptionAttribute("A semi-colon separated list of e-mail addresses to send failed order download notifications to.")>
    Public Property EmailAddressesFailedImports As String = String.Empty

    <CategoryAttribute("E-mail"),
   DescriptionAttribute("When True, an e-mail is sent for and orders that download successfully.")>
    Public Property SendEmailOnSuccessfulImports As Boolean = False

    <CategoryAttribute("E-mail"),
   DescriptionAttribute("A semi-colon separated list of e-mail addresses to send successful order download notifications to.")>
    Public Property EmailAddressesSuccessfulImports As String = String.Empty

    <CategoryAttribute("SMS Settings"),
    DescriptionAttribute("The EmployeeID to use when importing orders.")>
    Public Property EmployeeID As Integer = 0

    ''' <summary>
    ''' The fallback location ID when neither the pickup setting nor a state override applies.
    ''' </summary>
    <CategoryAttribute("SMS Settings"),
    DescriptionAttribute("The OrdersLocationID to use when importing delivery orders. This is the default value to use if no other overrides are configured.")>
    Public Property SMSLocationID As Integer = 0

    ''' <summary>
    ''' -1 is a marker value meaning "use SMSLocationID", and it only matters when
    ''' SMSUseLocalPickupLocation is True.
    ''' </summary>
    <CategoryAttribute("SMS Settings"),
    DescriptionAttribute("The OrdersLocationID to use when importing local pick-up orders. Set to -1 to use SMSLocationID setting (default). Only valid if SMSUseLocalPickupLocation is True.")>
    Public Property SMSLocalPickupLocationID As Integer = -1

    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("When True, the SMSLocalPickupLocationID setting will be used for local pick-up orders.")>
    Public Property SMSUseLocalPickupLocation As Boolean = False

    ''' <summary>
    ''' A plain multiplier, not a percentage: with the default 0.1, a price of 20.00 gives a tax of
    ''' 2.00.
    ''' </summary>
    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("The tax multiplier to use when calculating tax. Tax = Price * TaxRate.")>
    Public Property TaxRate As Decimal = 0.1D

    ''' <summary>
    ''' XmlIgnore is needed because XmlSerializer cannot handle Dictionary; the values are saved
    ''' through SMSStateLocationIDOverrides_Proxy, and the custom editor lets the grid edit the
    ''' pairs directly.
    ''' </summary>
    <XmlIgnore(),
    CategoryAttribute("SMS Settings"),
    DescriptionAttribute("Overrides for SMS OrdersLocationID per state. If a state abbreviation is found, orders for customers in that state will have a different OrderLocationID."),
    EditorAttribute(GetType(DictionaryEditor(Of String, Integer)), GetType(UITypeEditor))>
    Public Property SMSStateLocationIDOverrides As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Tags in braces are filled from the order data; the default gives a note in the form last
    ''' name, first name, then phone and e-mail in brackets.
    ''' </summary>
    <CategoryAttribute("SMS Settings"),
    DescriptionAttribute("The order note template to use when importing orders. Available tags: {Order.*}, {Customer.*}, {ShippingAddress.*}, {BillingAddress.*}, {FirstName}, {LastName}, {Phone}, {Email}.")>
    Public Property OrderNoteTemplate As String = "{LastName}, {FirstName} ({Phone} - {Email})"

    <CategoryAttribute("SMS Settings"),
    DescriptionAttribute("The delivery instructions template to use when importing orders. Available tags: {Order.*}, {Customer.*}, {ShippingAddress.*}, {BillingAddress.*}, {FirstName}, {LastName}, {Phone}, {Email}.")>
    Public Property DeliveryInstructionsTemplate As String = "Shopify Order #{Order.OrderNumber}"

    <CategoryAttribute("Shopify API"),
    DescriptionAttribute("The Shopify API URL to use.")>
    Public Property ApiUrl As String = String.Empty

    <CategoryAttribute("Shopify API"),
   DescriptionAttribute("The Shopify API key to use.")>
    Public Property ApiKey As String = String.Empty

    <CategoryAttribute("Shopify API"),
   DescriptionAttribute("The Shopify API password to use.")>
    Public Property ApiPassword As String = String.Empty

    <CategoryAttribute("Shopify API"),
   DescriptionAttribute("The Shopify API access token to use.")>
    Public Property ApiAccessToken As String = String.Empty


    ''' <summary>
    ''' Defaults to whichever AuthorizationMethod member has the value 0, which decides whether the
    ''' key and password or the access token are used.
    ''' </summary>
    <CategoryAttribute("Shopify API"),
   DescriptionAttribute("The Shopify API authorization method to use.")>
    Public Property ApiAuthMethod As AuthorizationMethod = CType(0, AuthorizationMethod)

    <CategoryAttribute("Shopify API"),
  DescriptionAttribute("The Shopify vendor name to use when uploading products.")>
    Public Property Vendor As String = String.Empty

    ''' <summary>
    ''' Both connection strings are stored as plain text in the XML and edited through the
    ''' connection-string dialog.
    ''' </summary>
    <CategoryAttribute("Connection"),
    EditorAttribute(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property SMSConnectionString As String = String.Empty

    <CategoryAttribute("Connection"),
    EditorAttribute(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property IXRORIOConnectionString As String = String.Empty

    <CategoryAttribute("Shopify Settings"),
    DescriptionAttribute("Prefix to use for specifying SMS order number in imported orders.")>
    Public Property OrderNoPrefix As String = "#"

    ''' <summary>
    ''' One variant code holds both the product code and the weight, with this string between them,
    ''' so it must not appear inside product codes.
    ''' </summary>
    <CategoryAttribute("Shopify Settings"),
   DescriptionAttribute("Delimiter to use for splitting variant code into product code and weight.")>
    Public Property VariantDelimiter As String = "|"

    ''' <summary>
    ''' Compared with the Shopify shipping line title to decide whether an order counts as local
    ''' pickup.
    ''' </summary>
    <CategoryAttribute("Shopify Settings"),
   DescriptionAttribute("Shopify shipping line description for local pickup shipping type.")>
    Public Property LocalPickupTitle As String = "Pick Up"

    ''' <summary>
    ''' Read-only is enough for XML: XmlSerializer fills an existing collection by adding items to
    ''' it, so the list is never replaced and always exists.
    ''' </summary>
    <CategoryAttribute("Shopify Settings"),
     XmlArrayAttribute("WeightVariants"),
     XmlArrayItemAttribute("WeightVariant"),
     DescriptionAttribute("List of variants to upload of different weights.")>
    Public ReadOnly Property WeightVariants As New List(Of ShopifySupplierWeightVariant)

    <CategoryAttribute("Shopify Settings"),
   DescriptionAttribute("When True, Shopify will notify the customer the the order has been fulfilled.")>
    Public Property FulfillmentNotifyCustomer As Boolean

    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("Where to get product images from.")>
    Public Property ImageSource As ShopifyImageSourceEnum = ShopifyImageSourceEnum.UseIxrorioProductImage

    <CategoryAttribute("SMS Settings"),
     DescriptionAttribute("The folder where product images are stored, when not using the UseIxrorioProductImage source.")>
    Public Property ImageSourceFolder As String = String.Empty

    ''' <summary>
    ''' Extensions are separated by "|" and written without dots.
    ''' </summary>
    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("The file extensions to search for when looking for non-IXRORIO product images.")>
    Public Property ImageSourceExtensionList As String = "jpg|jpeg|png|gif"

    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("Where to obtain the delivery date on the order.")>
    Public Property DeliveryDateSource As DateSource = DateSource.CreatedAt

    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("When True, same-day delivery is not possible. The next day after the order date is used for the start of the search.")>
    Public Property DeliveryStartNextDay As Boolean = True

    <CategoryAttribute("SMS Settings"),
   DescriptionAttribute("When True, delivery days in SMS are respected.")>
    Public Property DeliveryIgnoreDeliveryDays As Boolean = False

    <CategoryAttribute("Features"),
    DescriptionAttribute("When True, orders are automatically approved and available for production.")>
    Public Property ApproveImportedOrders As Boolean = True

    <CategoryAttribute("Features"),
    DescriptionAttribute("When True, orders are marked as active when imported. If False, orders are flagged as inactive.")>
    Public Property ActivateImportedOrders As Boolean = True

    <CategoryAttribute("Features"),
    DescriptionAttribute("When True, products are synced to the Shopify store.")>
    Public Property EnableProductSync As Boolean = False

    <CategoryAttribute("Features"),
    DescriptionAttribute("When True, orders are downloaded from the Shopify store.")>
    Public Property EnableOrderDownload As Boolean = False

    <CategoryAttribute("Features"),
    DescriptionAttribute("When True, orders will be automatically marked as fulfilled as part of the order completion process.")>
    Public Property EnableOrderFulfillment As Boolean = False

    <CategoryAttribute("Features"),
    DescriptionAttribute("When True, payment will be captured as part of the order completion process.")>
    Public Property EnablePaymentCapture As Boolean = False

    <CategoryAttribute("Features"),
   DescriptionAttribute("When True, orders will be closed on the Shopify store when they are completed.")>
    Public Property EnableOrderClose As Boolean = True

    ''' <summary>
    ''' The weight and quantity settings below work together: OrderItemTypeSource picks the rule,
    ''' and the static values apply only to the matching source.
    ''' </summary>
    <CategoryAttribute("Logic"),
   DescriptionAttribute("When True, for weight-based products, configured weight of product on Shopify will be used to calculate ordered quantity. Defaults to True.")>
    Public Property UseShopifyProductWeight As Boolean = True

    <CategoryAttribute("Logic"),
   DescriptionAttribute("Specifies the source for determining the SMS OrderItemType field. Defaults to SMSProduct.")>
    Public Property OrderItemTypeSource As OrderItemTypeSource = OrderItemTypeSource.SMSProduct

    <CategoryAttribute("Logic"),
   DescriptionAttribute("Static value to use for the SMS OrderItemType field when OrderItemTypeSource is set to StaticValue. Defaults to an empty string.")>
    Public Property OrderItemTypeStaticValue As String = String.Empty

    <CategoryAttribute("Logic"),
   DescriptionAttribute("Value to use for SMS OrderItemType field for weight-based items when OrderItemTypeSource is set to WeightQuantityStaticValues. Defaults to ""KILO""..")>
    Public Property OrderItemTypeWeightValue As String = "KILO"

    <CategoryAttribute("Logic"),
   DescriptionAttribute("Value to use for SMS OrderItemType field for quantity-based items when OrderItemTypeSource is set to WeightQuantityStaticValues. Defaults to ""EACH""")>
    Public Property OrderItemTypeQuantityValue As String = "EACH"

    ''' <summary>
    ''' With tagging on, orders already carrying DownloadedOrderTag are skipped, which replaces the
    ''' LastOrderID checkpoint.
    ''' </summary>
    <CategoryAttribute("Logic"),
   DescriptionAttribute("When True, orders will be checked for a pre-existing tag. If the tag is found, the order is not downloaded. When an order is imported, the order will have the tag added to it. LastOrderID will NOT be updated when this is enabled.")>
    Public Property DownloadedOrderTagEnable As Boolean = False

    <CategoryAttribute("Logic"),
   DescriptionAttribute("The tag to add to orders to indicate they have been downloaded.")>
    Public Property DownloadedOrderTag As String = "SMS Downloaded"

#End Region

#Region "Auto-Populated Settings"
    ''' <summary>
    ''' The last order number to be inserted. Auto-generated. It shouldn't be edited in the config file.
    ''' </summary>
    <CategoryAttribute("Internal")>
    Public Property LastOrderID As Long = 0


    ''' <summary>
    ''' Kept out of both the grid and the XML, so it is present only while the program runs and
    ''' starts as Nothing after loading.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore()>
    Public Property ShopifyAuthData As ShopifyAuthData

    ''' <summary>
    ''' Hidden from the grid, since the dictionary property is edited there instead; it exists only
    ''' to carry the overrides in and out of XML.
    ''' </summary>
    <Browsable(False)>
    <XmlArray("SMSStateLocationIDOverrides")>
    <XmlArrayItem("Override")>
    Public Property SMSStateLocationIDOverrides_Proxy() As SMSStateLocationIDOverrideEntry()
        Get
            ' Builds a new array on each read, so changing the returned entries does not change
            ' the dictionary.
            Return SMSStateLocationIDOverrides.Select(Function(x) New SMSStateLocationIDOverrideEntry With {.State = x.Key, .OrdersLocationID = x.Value}).ToArray()
        End Get
        Set(value As SMSStateLocationIDOverrideEntry())
            ' XmlSerializer calls this once the whole array is read, replacing the dictionary
            ' outright; two entries with the same State make ToDictionary throw, and a missing
            ' array sets the dictionary to Nothing.
            SMSStateLocationIDOverrides = If(value Is Nothing, Nothing, value.ToDictionary(Function(x) x.State, Function(x) x.OrdersLocationID))
        End Set
    End Property

#End Region
End Class
