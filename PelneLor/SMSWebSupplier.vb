' Holds the configuration of a store-sync supplier entry as settable properties, and each
' property's initializer gives it a default so a new instance needs no further setup. The Category
' and Description attributes group and label the properties for a property grid, where the
' connection strings open a connection-string editor and the filter list uses its own type
' converter. For XML, the category-source enum is left out and written instead as text through a
' hidden proxy property under the enum's element name. The two lists are written under their own
' array and item names. A small serializable class at the end carries a titled weight variant in
' kilograms with an identifier.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports Newtonsoft.Json.Converters
Imports System.Xml
Imports System.Xml.Serialization
Imports Valtatia.Shopify
Imports Valtatia.Shopify.ProductVariant
Imports PelneLor.ShopifyShop
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Valtatia.WooCommerce
Imports SMSOrders
<System.Serializable()>
Public Class SMSWebSupplier
    Inherits SupplierEntry

    ''' <summary>
    ''' Every default comes from the property initializers, which run after this base call, so
    ''' nothing else is set here.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    <Category("General")>
    <Description("Describes the type of store that is being synced.")>
    Public Property Mode As SMSWebSupplierMode = SMSWebSupplierMode.Wholesale

    ''' <summary>
    ''' Kept as a fraction, not a percentage, so entering 10 here would mean a rate of 1000%.
    ''' </summary>
    <Category("General")>
    <Description("The tax rate multipler to use when calculating tax. 0.1 = 10%")>
    Public Property TaxRate As Decimal = 0.1D

    ''' <summary>
    ''' Starts as String.Empty rather than Nothing, so an unconfigured entry yields an empty string,
    ''' not a null reference.
    ''' </summary>
    <Category("Connection Strings")>
    <Description("Connection string for connecting to the SMS database.")>
    <EditorAttribute(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property SMSConnectionString As String = String.Empty

    <Category("Connection Strings")>
    <Description("Connection string for connecting to the IXRORIO database.")>
    <EditorAttribute(GetType(ConnectionStringEditor), GetType(UITypeEditor))>
    Public Property IXRORIOConnectionString As String = String.Empty

    <Category("API Settings")>
    <Description("Store API url.")>
    Public Property ApiUrl As String = "https://orders-api.example/API/"

    ''' <summary>
    ''' ApiUrl has a built-in default, but the key and password start empty and must be supplied.
    ''' </summary>
    <Category("API Settings")>
    <Description("API key for accessing the store API.")>
    Public Property ApiKey As String = String.Empty

    <Category("API Settings")>
    <Description("API password for accessing the store API.")>
    Public Property ApiPassword As String = String.Empty

    ''' <summary>
    ''' Every Features flag starts False except ActivateImportedOrders, so a new entry neither
    ''' downloads orders nor uploads templates or specials until switched on.
    ''' </summary>
    <Category("Features")>
    <Description("When true, orders will be downloaded from the store.")>
    Public Property EnableOrders As Boolean = False

    <Category("Features")>
    <Description("When true, the sync will try and match the user who submitted the online order.")>
    Public Property EnableUserMatching As Boolean = False

    <Category("Features")>
    <Description("When true, order templates will be uploaded to the store.")>
    Public Property EnableOrderTemplates As Boolean = False

    <Category("Features")>
    <Description("When true, product specials will be uploaded to the store.")>
    Public Property EnableSpecials As Boolean = False

    <Category("Features")>
    <Description("When true, orders will marked as active, rather than inactive. This is NOT order approval.")>
    Public Property ActivateImportedOrders As Boolean = True

    ''' <summary>
    ''' This flag is separate from ActivateImportedOrders above, so an order can be activated
    ''' without being approved, which is the default combination.
    ''' </summary>
    <Category("Features")>
    <Description("When true, imported orders will be automatically approved.")>
    Public Property ApproveImportedOrders As Boolean = False

    <Category("Features")>
    <Description("When true, all units of measure will be available for all products. Product UOM matrix is ignored.")>
    Public Property IgnoreProductUomAssignments As Boolean = False

    <Category("Features")>
    <Description("When true, orders will be split according to the online order splitting configured in IXRORIO Manager.")>
    Public Property EnableOrderSplitting As Boolean = False

    <Category("Features")>
    <Description("When true, if the company has a default freight company assigned it will be set on order import.")>
    Public Property EnableDefaultFreightCompanyAssignment As Boolean = False

    <Category("Features")>
    <Description("When true, if the current company status will be synced.")>
    Public Property EnableCompanyStatusSync As Boolean = False

    <Category("SMS Settings")>
    <Description("EmployeeID to use when importing orders.")>
    Public Property EmployeeID As Integer = 0

    ''' <summary>
    ''' Local and remote imports default to different identifiers: ProductID here, ProductPLU for
    ''' remote sites.
    ''' </summary>
    <Category("SMS Settings")>
    <Description("What product identifier to use when importing orders to the local site.")>
    Public Property OrderItemIdentifierLocalSite As OrderItemIdentifierEnum = OrderItemIdentifierEnum.ProductID

    <Category("SMS Settings")>
    <Description("What product identifier to use when importing orders to a remote site.")>
    Public Property OrderItemIdentifierRemoteSite As OrderItemIdentifierEnum = OrderItemIdentifierEnum.ProductPLU

    <Category("Options")>
    <Description("When true, fldProductPrice will be included in Retail Ready listings, in addition to the fldProductRetailPrice[n] entries.")>
    Public Property IncludeBasePriceInRetailReady As Boolean = False

    ''' <summary>
    ''' Excluded from direct XML output; ProductCategorySource_Proxy reads and writes it as text
    ''' under this same element name.
    ''' </summary>
    <Category("Options")>
    <Description("Where to get the product category information from.")>
    <XmlIgnore>
    Public Property ProductCategorySource As ProductCategorySourceEnum = ProductCategorySourceEnum.SmsProductType

    <Category("Options")>
    <Description("Where to get the product name from.")>
    Public Property ProductNameSource As ProductNameSourceEnum = ProductNameSourceEnum.SmsDescription

    <Category("Options")>
    <Description("The PLU to use for adding freight charges to an order.")>
    Public Property FreightProduct As String = String.Empty

    <Category("Options")>
    <Description("The UOM name to use as a default for quantity-based products.")>
    Public Property ProductMeasureEach As String = String.Empty

    <Category("Options")>
    <Description("The UOM name to use as a default for weight-based products.")>
    Public Property ProductMeasureKilo As String = String.Empty

    <Category("Options")>
    <Description("When true, product UOMs will be based on DefaultUomOverride/ProductMeasureEach/ProductMeasureKilo. When false, UOMs will be taken from SMS.Product.ProductTypeOrder.")>
    Public Property ForceDefaultUom As Boolean = False

    <Category("Options")>
    <Description("When specified, this value will be used for the default UOM for all products.")>
    Public Property DefaultUomOverride As String = String.Empty

    ''' <summary>
    ''' Both image path values start empty, so no path is rewritten until ProductImagePathFind is
    ''' filled in, as the descriptions state.
    ''' </summary>
    <Category("Product Images")>
    <Description("When specified, any product image paths that start with this value will have that part of the path replaced with the value in ProductImagePathReplace.")>
    Public Property ProductImagePathFind As String = String.Empty

    <Category("Product Images")>
    <Description("When specified, any product image paths that start with the value from ProductImagePathFind will have that part of the path replaced with this value.")>
    Public Property ProductImagePathReplace As String = String.Empty

    ''' <summary>
    ''' Serialized as a CategoryIDs element holding CategoryID items, so the XML names differ from
    ''' the property name and must stay as they are for saved settings to load back.
    ''' </summary>
    <Category("Filters")>
    <XmlArray("CategoryIDs")>
    <XmlArrayItem("CategoryID")>
    <Description("Contains a list of ProductTypeIDs that will filter the products uploaded. A blank list disables the filter, and all valid products will be uploaded.")>
    Public Property EnabledProductTypes As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' Get-only, so the list instance is fixed: grid edits and XML deserialization fill its
    ''' contents rather than replacing it.
    ''' </summary>
    <Category("Filters")>
    <XmlArray("ProductFilters")>
    <XmlArrayItem("ProductFilter")>
    <Description("List of fields and values to filter products by. The product is included in the sync, unless one of these filters fail to match.")>
    <TypeConverter(GetType(ProductFilterListTypeConverter))>
    Public ReadOnly Property ProductFilters As List(Of ProductFilter)
        Get
            Return _ProductFilters
        End Get
    End Property
    ''' <summary>
    ''' Created with the instance and never reassigned here, so ProductFilters never returns
    ''' Nothing.
    ''' </summary>
    Private _ProductFilters As New List(Of ProductFilter)

    ''' <summary>
    ''' Both report lists are plain strings holding semicolon-separated addresses, and both start
    ''' empty.
    ''' </summary>
    <Category("Reports")>
    <Description("A semicolon-delimited list of e-mail address to send successful import reports to.")>
    Public Property ReportSuccessfulOrderEmailAddresses As String = String.Empty
    <Category("Reports")>
    <Description("A semicolon-delimited list of e-mail address to send failed import reports to.")>
    Public Property ReportFailedOrderEmailAddresses As String = String.Empty

    <Category("Logging")>
    <Description("When True, local specials being synced to website are logged out as Info level messages to the service log.")>
    Public Property LogLocalSpecials As Boolean = False

    ''' <summary>
    ''' Hidden from the property grid and debugger, it carries ProductCategorySource through XML as
    ''' the enum member name under the element ProductCategorySource.
    ''' </summary>
    <Browsable(False)>
    <DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)>
    <XmlElement("ProductCategorySource")>
    Public Property ProductCategorySource_Proxy As String
        Get
            Return ProductCategorySource.ToString()
        End Get
        Set(value As String)
            ' Matching ignores case, so "smsproducttype" parses to SmsProductType, and a numeric
            ' string parses as the member with that value. The property is passed ByRef, so VB
            ' copies the result back into it after the call.
            If Not [Enum].TryParse(value, True, ProductCategorySource) Then
                ' Any text that is not a member name lands here, and every branch sets
                ' SmsProductType, the same value the property has by default.
                Select Case value
                    Case "ProductType"
                        ProductCategorySource = ProductCategorySourceEnum.SmsProductType
                    Case Else
                        ProductCategorySource = ProductCategorySourceEnum.SmsProductType
                End Select
            End If
        End Set
    End Property

End Class

''' <summary>
''' A plain data holder. WeightKg is a Decimal, so a weight such as 0.25 kg is kept exactly rather
''' than as a binary fraction.
''' </summary>
<System.Serializable()>
Public Class ShopifySupplierWeightVariant
    Public Property Title As String
    Public Property WeightKg As Decimal
    Public Property Identifier As String
End Class
