' Holds the saved configuration for one WooCommerce store link: feature switches, SMS and IXRORIO
' database settings, Woo API credentials and paging limits, metadata key names, text templates,
' delivery rules and report email lists. Each setting is an auto-property with an initializer, so
' a new instance already carries every default, and XmlSerializer overwrites only the properties
' whose elements appear in the saved XML. The Category, Description, Editor, TypeConverter and
' Browsable attributes control how a PropertyGrid groups, explains and edits the settings. The
' Xml* attributes fix the element names in the saved file. ApiTimeout is kept out of the XML and
' is carried instead by the integer ApiTimeout_Proxy property, in milliseconds.
Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Marks the type for formatter-based serialization, which works on fields rather than properties
''' and so is separate from the XmlSerializer path; it includes ApiTimeout's backing field even
''' though XmlIgnore drops it from XML. Formatter serialization also needs the SupplierEntry base to
''' be serializable.
''' </summary>
<System.Serializable()>
Public Class WooCommerceSupplier
    Inherits SupplierEntry

    ''' <summary>
    ''' Every Enable* switch starts False, so a new or sparse configuration performs none of these
    ''' store actions until each one is turned on. The explicit False matches the Boolean default,
    ''' so removing an initializer changes nothing.
    ''' </summary>
    <Category("Features")>
    <Description("When True, orders are downloaded from the Woo store")>
    Public Property EnableOrderDownload As Boolean = False

    <Category("Features")>
    <Description("When true, order line items will be price adjusted to match the price in SMS.")>
    Public Property EnableOrderReprice As Boolean = False

    <Category("Features")>
    <Description("When true, order repricing will also adjust the order quantity. Be careful of decimal quantities.")>
    Public Property EnableOrderRepriceAdjustQuantity As Boolean = False

    <Category("Features")>
    <Description("When True, orders will be marked as complete on the Woo store when the order is complete in SMS")>
    Public Property EnableOrderCompletion As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will create new products on the Woo store")>
    Public Property EnableProductCreate As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will create new product descriptions on the Woo store")>
    Public Property EnableProductCreateHtml As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will update existing products on the Woo store")>
    Public Property EnableProductUpdate As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will update existing product descriptions on the Woo store")>
    Public Property EnableProductUpdateHtml As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will delete inactive products on the Woo store")>
    Public Property EnableProductDelete As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will add product images to new products on the Woo store")>
    Public Property EnableProductImageCreate As Boolean = False

    <Category("Features")>
    <Description("When True, the product sync will delete images from Woo that are no longer used for the product")>
    Public Property EnableProductImageDelete As Boolean = False

    ''' <summary>
    ''' Unlike the Enable* switches, this property and ActivateImportedOrders start True.
    ''' XmlSerializer leaves a property at its initializer when its element is missing, so a file
    ''' saved before these settings existed loads with both of them on.
    ''' </summary>
    <Category("Features")>
    <Description("When True, orders are automatically approved and available for production")>
    Public Property ApproveImportedOrders As Boolean = True

    <Category("Features")>
    <Description("When True, orders are marked as active when imported. If False, orders are flagged as inactive")>
    Public Property ActivateImportedOrders As Boolean = True

    ''' <summary>
    ''' The Editor attribute makes the PropertyGrid offer a button that opens
    ''' ConnectionStringEditor. The value is still stored as a plain string, empty by default.
    ''' </summary>
    <Category("Connection Strings")>
    <Description("The connection string for connecting to the relevant SMS database")>
    <Editor(GetType(ConnectionStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SMSConnectionString As String = String.Empty

    <Category("Connection Strings")>
    <Description("The connection string for connecting to the relevant IXRORIO database")>
    <Editor(GetType(ConnectionStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property IXRORIOConnectionString As String = String.Empty

    <Category("SMS Settings")>
    <Description("The EmployeeID to use when importing orders")>
    Public Property EmployeeID As Integer = 0

    <Category("SMS Settings")>
    <Description("The LocationID to use when importing orders")>
    Public Property SMSLocationID As Integer = 0

    ''' <summary>
    ''' This is the fallback for the two per-order-type company IDs below. For example, with
    ''' CompanyID = 12, CompanyIDDelivery = -1 and CompanyIDLocalPickup = 30, delivery orders are
    ''' saved to company 12 and pickup orders to company 30.
    ''' </summary>
    <Category("SMS Settings")>
    <Description("The CompanyID to save downloaded orders to. This company's price level is used for product pricing.")>
    Public Property CompanyID As Integer = -1

    <Category("SMS Settings")>
    <Description("The CompanyID to save downloaded local pickup orders to. A value of -1 will use the CompanyID config value.")>
    Public Property CompanyIDLocalPickup As Integer = -1

    <Category("SMS Settings")>
    <Description("The CompanyID to save downloaded delivery orders to. A value of -1 will use the CompanyID config value.")>
    Public Property CompanyIDDelivery As Integer = -1

    ''' <summary>
    ''' The D suffix keeps the rate an exact Decimal instead of a binary Double fraction. With the
    ''' default rate, a price of 25.00 gives 25.00 × 0.1 = 2.50 tax.
    ''' </summary>
    <Category("SMS Settings")>
    <Description("The tax multiplier to use when calculating tax. Tax = Price * TaxRate")>
    Public Property TaxRate As Decimal = 0.1D

    <Category("SMS Settings")>
    <Description("When set, this value overrides the UOM (Item Type) of all line items downloaded from Woo.")>
    Public Property ItemTypeOverride As String = String.Empty

    ''' <summary>
    ''' The -1 here is a sentinel, not a product ID. Any other value takes precedence over
    ''' SMSFreightProductPLU, so setting both means the PLU is ignored.
    ''' </summary>
    <Category("SMS Settings")>
    <Description("The SMS product ID to use for freight charges. If -1, uses SMSFreightProductCode.")>
    Public Property SMSFreightProductID As Integer = -1

    <Category("SMS Settings")>
    <Description("The SMS Product PLU to use for freight charges. SMSFreightProductID overrides this.")>
    Public Property SMSFreightProductPLU As String = String.Empty

    <Category("SMS Settings")>
    <Description("The SMS product code to use for deposits.")>
    Public Property SMSDepositProductPLU As String = String.Empty

    <Category("SMS Settings")>
    <Description("Where to get the product category information from.")>
    Public Property ProductCategorySource As ProductCategorySourceEnum = ProductCategorySourceEnum.SmsProductType

    <Category("SMS Settings")>
    <Description("Where to get the product name information from.")>
    Public Property ProductNameSource As ProductNameSourceEnum = ProductNameSourceEnum.SmsDescription

    <Category("SMS Settings")>
    <Description("Where to get the product name information from.")>
    Public Property ProductDescriptionSource As ProductDescriptionSourceEnum = ProductDescriptionSourceEnum.XsltGenerator

    ''' <summary>
    ''' This is read-only and created empty per instance. On load, XmlSerializer adds the saved
    ''' ProductFilter items to this list instead of replacing it, so no setter is needed. With no
    ''' Category attribute, the PropertyGrid lists it under its default Misc group, and
    ''' ProductFilterListTypeConverter controls how the list is displayed there.
    ''' </summary>
    <XmlArray("ProductFilters")>
    <XmlArrayItem("ProductFilter")>
    <Description("List of fields and values to filter products by. The product is included in the sync, unless one of these filters fail to match.")>
    <TypeConverter(GetType(ProductFilterListTypeConverter))>
    Public ReadOnly Property ProductFilters As New List(Of ProductFilter)

    <Category("SMS Settings")>
    <Description("When True, the customer's phone number will be appended to their LastName, if available.")>
    Public Property AppendPhoneToCustomerName As Boolean = False

    ''' <summary>
    ''' Placeholders are field names in braces. The default inserts only MetaNotes. The vbCrLf in
    ''' the description splits the PropertyGrid help text across two lines.
    ''' </summary>
    <Category("SMS Settings")>
    <Description("Specifies the template to use when generating the SMS order line note field." & vbCrLf & "Available fields: Supplier.*, WooOrder.*, WooLine.*, WooProduct.*, MetaNotes, WooLineWeightKg, WooLineUnitEx, WooLineUnitInc, WooLineQty")>
    Public Property SmsOrderLineNoteTemplate As String = "{MetaNotes}"

    <Category("SMS Settings")>
    <Description("When true, the original order quantity and pack size will be included in the order line notes, if available. Format is ""1x0.5Kg"".")>
    Public Property SmsOrderLineNoteIncludeOriginalOrderAmounts As Boolean = False

    ''' <summary>
    ''' With the default template, a billing name of Smith, Ann yields text that starts "Smith, Ann
    ''' (" and is followed by the phone, email, suffix and order notes.
    ''' </summary>
    <Category("SMS Settings")>
    <Description("Specifies the template to use when generating the SMS order note field." & vbCrLf & "Available fields: Supplier.*, WooOrder.*")>
    Public Property SmsOrderNoteTemplate As String = "{WooOrder.BillingAddress.LastName}, {WooOrder.BillingAddress.FirstName} ({WooOrder.BillingAddress.Phone} - {WooOrder.BillingAddress.Email}){Supplier.OrderNoteSuffix} -- {WooOrder.Notes}"

    <Category("WooCommerce API")>
    <Description("The base URL for the Wordpress site that is hosting Woo.")>
    Public Property SiteUrl As String = String.Empty

    <Category("WooCommerce API")>
    <Description("The Woo API key to use for downloading orders and uploading products.")>
    Public Property ApiKey As String = String.Empty

    <Category("WooCommerce API")>
    <Description("The Woo API secret/password to use for downloading orders and uploading products.")>
    Public Property ApiSecret As String = String.Empty

    <Category("WooCommerce API")>
    <Description("The Wordpress username to use for uploading/deleting product photos (WP media).")>
    Public Property ApiWpUser As String = String.Empty

    <Category("WooCommerce API")>
    <Description("The Wordpress password to use for uploading/deleting product photos (WP media).")>
    Public Property ApiWpPass As String = String.Empty

    ''' <summary>
    ''' The default is whichever WooCommerceAccessMethod member has the underlying value zero.
    ''' Renumbering that enum silently changes the access method of every file that lacks this
    ''' element.
    ''' </summary>
    <Category("WooCommerce API")>
    <Description("Defines the authentication method to use when accessing the Woo API.")>
    Public Property ApiAccessMethod As Valtatia.WooCommerce.WooCommerceAccessMethod = CType(0, Valtatia.WooCommerce.WooCommerceAccessMethod)

    ''' <summary>
    ''' This property has no Description attribute, so the PropertyGrid help pane shows only its
    ''' name.
    ''' </summary>
    <Category("WooCommerce API")>
    Public Property OrderCompleteStatus As WooCommerceOrderCompleteStatus = WooCommerceOrderCompleteStatus.Completed

    <Category("WooCommerce API")>
    <Description("Defines the method for determining which orders have been downloaded and which orders have not downloaded.")>
    Public Property UndownloadedOrderMethod As WooCommerceUndownloadedOrderMethod = WooCommerceUndownloadedOrderMethod.LastOrderID

    <Category("WooCommerce API")>
    <Description("Overrides the User-Agent header when making requests to the Woo API.")>
    Public Property UserAgentOverride As String = String.Empty

    <Category("WooCommerce API")>
    <Description("Specifies the query parameter to use for cache busting when making requests to the Woo API.")>
    Public Property CacheBustingParam As String = "_t"

    ''' <summary>
    ''' The value is in milliseconds. For example, 250 limits the calls to about four per second
    ''' from the waiting alone, while the default of 0 adds no pause.
    ''' </summary>
    <Category("WooCommerce API Limits")>
    <Description("How many milliseconds the WP API functions should wait between requests. Used to avoid hitting any rate limits on the site.")>
    Public Property ApiRateLimit As Integer = 0

    ''' <summary>
    ''' Each chunk size is the page size for one download request. For example, 250 orders at the
    ''' default of 100 take three requests: 100, 100 and 50.
    ''' </summary>
    <Category("WooCommerce API Limits")>
    <Description("Sets how many orders to download in a single paged download request. Some sites require lower numbers for speed/usage reasons.")>
    Public Property ApiChunkSizeOrders As Integer = 100

    <Category("WooCommerce API Limits")>
    <Description("Sets how many products to download in a single paged download request. Some sites require lower numbers for speed/usage reasons.")>
    Public Property ApiChunkSizeProducts As Integer = 100

    <Category("WooCommerce API Limits")>
    <Description("Sets how many categories to download in a single paged download request. Some sites require lower numbers for speed/usage reasons.")>
    Public Property ApiChunkSizeCategories As Integer = 100

    <Category("WooCommerce API Limits")>
    <Description("Sets how many attributes to download in a single paged download request. Some sites require lower numbers for speed/usage reasons.")>
    Public Property ApiChunkSizeAttributes As Integer = 100

    <Category("WooCommerce Fees")>
    <Description("When True, extra fee entries will be removed from the WooCommerce order.")>
    Public Property OrderCompleteFeeRemovalMethod As WooCommerceFeeRemovalMethod = WooCommerceFeeRemovalMethod.All

    ''' <summary>
    ''' This is a read-only list that XmlSerializer fills on load as
    ''' &lt;OrderCompleteFeesToRemove&gt;&lt;FeeName&gt;…&lt;/FeeName&gt;&lt;/OrderCompleteFeesToRemove&gt;.
    ''' StringListEditor gives the PropertyGrid a list editor for it.
    ''' </summary>
    <Category("WooCommerce Fees")>
    <Description("List of fee names to remove when completing an order. Only works when OrderCompleteFeeRemovalMethod is set to OnlySpecified.")>
    <XmlArray("OrderCompleteFeesToRemove")>
    <XmlArrayItem("FeeName")>
    <Editor(GetType(StringListEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public ReadOnly Property OrderCompleteFeesToRemove As New List(Of String)

    ''' <summary>
    ''' When this switch is on, ProductMetaUomField names the metadata key. The value written to
    ''' that key is ProductMetaUomValueKilo for weight-based products or ProductMetaUomValueEach
    ''' otherwise.
    ''' </summary>
    <Category("WooCommerce Metadata")>
    <Description("When true, product UOM metadata will be uploaded to Woo products in the specified metadata field.")>
    Public Property ProductMetaUomEnable As Boolean = False

    <Category("WooCommerce Metadata")>
    <Description("The Woo WooCommerce Metadata field to upload UOM values to.")>
    Public Property ProductMetaUomField As String = "_woo_uom_input"

    <Category("WooCommerce Metadata")>
    <Description("String to upload in WooCommerce Metadata for weight-based products.")>
    Public Property ProductMetaUomValueKilo As String = "kg"

    <Category("WooCommerce Metadata")>
    <Description("String to upload in WooCommerce Metadata for non-weight-based products.")>
    Public Property ProductMetaUomValueEach As String = "ea"

    <Category("WooCommerce Metadata")>
    <Description("Tag to add/remove from weight-based products. Can be used to allow a surcharges plugin to charge a variance fee.")>
    Public Property ProductTagWeightBased As String = String.Empty

    <Category("WooCommerce Metadata")>
    <Description("Tag to add/remove from count-based products.")>
    Public Property ProductTagCountBased As String = String.Empty

    ''' <summary>
    ''' This holds the name of the metadata key, not its value. For example, a product whose
    ''' sync_product_description metadata is "0" keeps its description, while one without that key,
    ''' or with "1", is updated.
    ''' </summary>
    <Category("WooCommerce Metadata")>
    <Description("Metadata value to check when updating product descriptions. If value is missing or is '1', description is updated. If value is present and is NOT '1', description will NOT be updated.")>
    Public Property ProductMetaSyncDescription As String = "sync_product_description"

    <Category("WooCommerce Metadata")>
    <Description("Metadata value to check when updating product ordering quantity min/max/step. If value is missing or is '1', values will be updated. If value is present and is NOT '1', values will NOT be updated.")>
    Public Property ProductMetaSyncMinMaxStep As String = "min_max_step_sync"

    <Category("WooCommerce Metadata")>
    <Description("Metadata field to use for setting line item notes in imported SMS orders.")>
    Public Property OrderLineItemMetaNotesField As String = "extra_product_field"

    <Category("WooCommerce Metadata")>
    <Description("Metadata field of an order to use for retrieving a deposit paid amount.")>
    Public Property OrderMetaDepositPaid As String = "_awcdp_deposits_deposit_amount"

    ''' <summary>
    ''' Statuses are split on the pipe character. The default names one status, whereas
    ''' "on-hold|processing" would download orders in either of two statuses.
    ''' </summary>
    <Category("WooCommerce Settings")>
    <Description("Only download orders of this status. Specify multiple status with the pipe (""|"") character.")>
    Public Property OrderStatusFilter As String = "on-hold"

    <Category("WooCommerce Settings")>
    <Description("When true, new products created on the Woo site will be published when created.")>
    Public Property NewProductsAutomaticallyPublish As Boolean = True

    <Category("WooCommerce Settings")>
    <Description("The path to an XSLT file for generating product descriptions.")>
    Public Property ProductHtmlBodyXsltPath As String = String.Empty

    ''' <summary>
    ''' XmlSerializer does not write a TimeSpan's value, so this property is excluded from XML and
    ''' persisted through ApiTimeout_Proxy. Code and the PropertyGrid use this TimeSpan form, which
    ''' defaults to 15 seconds.
    ''' </summary>
    <Category("WooCommerce Settings")>
    <Description("How long to wait for an API call to complete before failing.")>
    <XmlIgnore()>
    Public Property ApiTimeout As TimeSpan = TimeSpan.FromSeconds(15)

    <Category("WooCommerce Settings")>
    <Description("When true, the line total price contains any variance fee and the sync will remove that variance fee when calculating the unit price.")>
    Public Property LinePriceIncludesVariance As Boolean = True

    <Category("WooCommerce Settings")>
    <Description("When set, the product UOM (OrderType) will be stored in this product attribute. This is the name of the global attribute.")>
    Public Property WooProductUomAttribute As String = String.Empty

    <Category("WooCommerce Settings")>
    <Description("Defines the PLU source for resolving products in SMS.")>
    Public Property WooProductPluSource As WooCommerceProductPluSource = WooCommerceProductPluSource.RegularPLU

    ''' <summary>
    ''' Order matters here: lookup walks the list from first to last and stops at the first PLU it
    ''' finds. The list is empty by default and is saved as
    ''' &lt;WooProductPluMetadataFields&gt;&lt;Field&gt;…&lt;/Field&gt;&lt;/WooProductPluMetadataFields&gt;.
    ''' </summary>
    <Category("WooCommerce Settings")>
    <Description("Defines a list of metadata field names to search to find the product PLU when WooProductPluSource is set to one of the metadata options. Searching will happen from the first name in the list to the last, stopping as soona s a PLU is found.")>
    <Editor(GetType(StringListEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <XmlArray("WooProductPluMetadataFields")>
    <XmlArrayItem("Field")>
    Public ReadOnly Property WooProductPluMetadataFields As New List(Of String)

    <Category("WooCommerce Settings")>
    <Description("When true, the product weight from Woo will be multiplied by the product quantity to get the final order weight of the line item.")>
    Public Property WooFreightWeightUseAsQuantity As Boolean = False

    <Category("WooCommerce Settings")>
    <Description("Specifies the unit that describes weight values on WooCommerce.")>
    Public Property WooFreightWeightUnit As WeightUnit = WeightUnit.Gram

    <Category("WPC Product Quantity")>
    <Description("When True, integration with the WPC Product Quantity plugin is enabled.")>
    Public Property WpcProductQuantityEnable As Boolean = False

    ''' <summary>
    ''' A Decimal step of 0.01 lets weight-based quantities move in hundredths, for example 0.25 to
    ''' 0.26, without binary rounding drift.
    ''' </summary>
    <Category("WPC Product Quantity")>
    <Description("The product quantity step size for weight-based products.")>
    Public Property WpcProductQuantityWeightStep As Decimal = 0.01D

    <Category("WPC Product Quantity")>
    <Description("When True, the IXRORIO FixWeight value for a product will be used as the step size for weight-based products. If the FixWeight value is zero, the WpcProductQuantityWeightStep value is used.")>
    Public Property WpcProductQuantityUseFixWeightAsStep As Boolean = True

    ''' <summary>
    ''' Each of these four key settings may name several metadata keys separated by the pipe
    ''' character. For example, "_woopq_min|other_min" names two keys that receive the same minimum
    ''' value.
    ''' </summary>
    <Category("WPC Product Quantity")>
    <Description("The metadata values to set when settings a producut's minimum quantity value. Separate multiple keys with pipe (|).")>
    Public Property WpcProductQuantityMetaDataMinKey As String = "_woopq_min"

    <Category("WPC Product Quantity")>
    <Description("The metadata values to set when settings a producut's maximum quantity value. Separate multiple keys with pipe (|).")>
    Public Property WpcProductQuantityMetaDataMaxKey As String = "_woopq_max"

    <Category("WPC Product Quantity")>
    <Description("The metadata values to set when settings a producut's step quantity value. Separate multiple keys with pipe (|).")>
    Public Property WpcProductQuantityMetaDataStepKey As String = "_woopq_step"

    <Category("WPC Product Quantity")>
    <Description("The metadata values to set when settings a producut's default quantity value. Separate multiple keys with pipe (|).")>
    Public Property WpcProductQuantityMetaDataValueKey As String = "_woopq_value"

    <Category("Product Weight Variants")>
    <Description("When True, product variants will be created for weight-based products according to the configured weight list. Customers will only be able to order in these weight units.")>
    Public Property ProductWeightVariantsEnable As Boolean = False

    ''' <summary>
    ''' This list is empty by default and saved as
    ''' &lt;ProductWeightVariantsWeights&gt;&lt;Variant&gt;…&lt;/Variant&gt;&lt;/ProductWeightVariantsWeights&gt;.
    ''' Like the other read-only lists, it is filled by adding items during deserialization.
    ''' </summary>
    <Category("Product Weight Variants")>
    <Description("The list of weight variants to apply for weight-based products.")>
    <XmlArray("ProductWeightVariantsWeights")>
    <XmlArrayItem("Variant")>
    Public ReadOnly Property ProductWeightVariantsWeights As New List(Of WooProductVariantWeight)

    <Category("Product Variant Grouping")>
    <Description("When True, products will be grouped as variants under a single product, specified by one of the custom text fields.")>
    Public Property ProductVariantGroupingEnable As Boolean = False

    <Category("Product Variant Grouping")>
    <Description("The custom text field to use for grouping products into variants.")>
    Public Property ProductVariantGroupingField As ProductGroupingFieldEnum = ProductGroupingFieldEnum.SmsProductGroup

    <Category("Visual")>
    <Description("The string to use as an order number prefix when importing orders into SMS.")>
    Public Property OrderNoPrefix As String = "#"

    <Category("Visual")>
    <Description("When True, product images will be resized if they are larger than the configured maximum resolution.")>
    Public Property ProductImageEnableResize As Boolean = False

    <Category("Visual")>
    <Description("When ProductImageEnableResize is True, this is the maximum allowable width for product images. Images wider than this will be resized to this width.")>
    Public Property ProductImageMaxWidth As Integer = 1200

    <Category("Visual")>
    <Description("When ProductImageEnableResize is True, this is the maximum allowable height for product images. Images taller than this will be resized to this height.")>
    Public Property ProductImageMaxHeight As Integer = 1200

    ''' <summary>
    ''' With a Woo order number of 1234, the default template yields "Woo Order #1234". The "#" is
    ''' literal text here and does not come from OrderNoPrefix.
    ''' </summary>
    <Category("Visual")>
    <Description("Specifies the template to use when generating the SMS delivery instructions field.")>
    Public Property SmsDeliveryInstructionsTemplate As String = "Woo Order #{WooOrder.OrderNumber}"

    ''' <summary>
    ''' This has no XmlIgnore and no Browsable(False), so it is saved with the other settings and
    ''' can also be edited in the PropertyGrid under Internal. It starts at 0.
    ''' </summary>
    <Category("Internal")>
    Public Property LastOrderID As Integer = 0

    <Category("Deliveries")>
    <Description("Defines where order delivery/pickup dates should be taken from. SMS = Calculated from SMS delivery days config, OrderMetaData = Woo order metadata.")>
    Public Property DeliveryDateSource As WooCommerceDeliveryDateSource = WooCommerceDeliveryDateSource.SMS

    <Category("Deliveries")>
    <Description("When true, and the delivery date is sourced from the Woo order, and the delivery date cannot be resolved, the order will not be downloaded. When false, a fallback delivery date (order date + 1 day) will be used if delivery date is not found.")>
    Public Property DeliveryDateNotSetIgnoreOrder As Boolean = False

    <Category("Deliveries")>
    <Description("The metadata field to use for reading the order delivery date.")>
    Public Property DeliveryDateMetaFieldDelivery As String = String.Empty

    <Category("Deliveries")>
    <Description("The metadata field to use for reading the order pickup date.")>
    Public Property DeliveryDateMetaFieldPickup As String = String.Empty

    <Category("Deliveries")>
    <Description("The metadata field to use for determining which pick-up location was chosen.")>
    Public Property PickupLocationMetaField As String = String.Empty

    ''' <summary>
    ''' No Xml* attributes are applied here, so XmlSerializer uses the property name as the wrapper
    ''' element and FulfillmentSiteMapping as each item element. Renaming either one changes the
    ''' saved format, and existing files then load with an empty mapping.
    ''' </summary>
    <Category("Deliveries")>
    <Description("This data maps the value returned in ""PickupLocationMetaField"" to an actual site name as configured in SMS, in the Sites table. If not found or not configured, the local site is used.")>
    Public ReadOnly Property PickupLocationSiteMapping As New List(Of FulfillmentSiteMapping)

    ''' <summary>
    ''' This array has a setter, so on load XmlSerializer assigns a new array built from the saved
    ''' items. A file listing its own method IDs replaces the two defaults rather than adding to
    ''' them.
    ''' </summary>
    <Category("Deliveries")>
    <Description("List of values to check against the WooCommerce Order.ShippingLine.MethodID to determine if order is local pickup or not. Only valid if DeliveryOrPickupSource is set to ShippingLinesMethodID.")>
    <XmlArray("ApiLocalPickupMethodIDs")>
    <XmlArrayItem("MethodID")>
    Public Property ApiLocalPickupMethodIDs() As String() = New String() {"local_pickup", "local_pickup_plus"}

    ''' <summary>
    ''' The Global.PelneLor qualification is needed because the property has the same name as its
    ''' enum type. Unqualified, the name inside the class would bind to the property itself.
    ''' </summary>
    <Category("Deliveries")>
    <Description("Method to use to determine if an order is for delivery or local pickup.")>
    Public Property DeliveryOrPickupSource As Global.PelneLor.DeliveryOrPickupSource = Global.PelneLor.DeliveryOrPickupSource.ShippingLinesMethodID

    <Category("Deliveries")>
    <Description("The metadata field to look for when determining if an order is for local pickup. Only valid when DeliveryOrPickupSource is set to OrderMetaDataValue.")>
    Public Property ApiLocalPickupMetaDataField As String = String.Empty

    ''' <summary>
    ''' This starts as an empty array rather than Nothing, so callers can enumerate it without a
    ''' null check when nothing has been configured.
    ''' </summary>
    <Category("Deliveries")>
    <Description("The metadata values to compare the order's metadata against when determining if an order is for local pickup. Only valid when DeliveryOrPickupSource is set to OrderMetaDataValue.")>
    <XmlArray("ApiLocalPickupMetaDataValuesPartial")>
    <XmlArrayItem("Value")>
    Public Property ApiLocalPickupMetaDataValuesPartial() As String() = New String() {}

    <Category("General")>
    <Description("Determines what mode the sync runs in. PaidInFull means a regular old online store. Deposit means the customer only pays a deposit online, and will settle the final charge later.")>
    Public Property OrderMode As WooCommerceOrderMode = WooCommerceOrderMode.PaidInFull

    <Category("General")>
    <Description("When true, orders will be downloaded and products resolved, but orders will not be saved. No changes will be made.")>
    Public Property DryRun As Boolean = False

    <Category("Email")>
    <Description("The email list to send successful order downloads to. Specify multiple email addresses by separating with a semicolon. Leave blank to disable this report.")>
    Public Property EmailAddressesOrderImportSuccess As String = String.Empty

    <Category("Email")>
    <Description("The email list to send failed order downloads to. Specify multiple email addresses by separating with a semicolon. Leave blank to disable this report.")>
    Public Property EmailAddressesOrderImportFailure As String = String.Empty

    ' For XML serialization
    <XmlElement("ApiTimeout")>
    <Browsable(False)>
    Public Property ApiTimeout_Proxy As Integer
        Get
            ' CInt rounds TotalMilliseconds to the nearest integer, with halves going to even, so
            ' the default 15 seconds is written as 15000. A timeout above Integer.MaxValue
            ' milliseconds (about 24.8 days) throws OverflowException when saved.
            Return CInt(ApiTimeout.TotalMilliseconds)
        End Get
        Set(value As Integer)
            ' Deserialization rebuilds the TimeSpan from the saved milliseconds, so
            ' <ApiTimeout>30000</ApiTimeout> loads as 30 seconds. Both properties share the one
            ' ApiTimeout value, and Browsable(False) keeps this integer form out of the
            ' PropertyGrid.
            ApiTimeout = TimeSpan.FromMilliseconds(value)
        End Set
    End Property
End Class
