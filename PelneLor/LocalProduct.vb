' Builds read-only product snapshots for online ordering by merging the IXRORIO and SMS records of
' a ProductPair with lookup rows, a computed price set, a chosen name, category and unit of
' measure, and an optional image hash. The shared loaders walk a product list, price each product
' through GetSmsWebOrdersPrice or GetPriceLevelPrice and then CreatePriceSet, drop products that
' end up without a usable price, and pass the rest to one of the two private constructors. The
' constructors copy source fields and resolve lookup rows to descriptions. They also find the
' product image by PLU code and hash it with GetFileMD5, which caches the hash with a timestamp in
' a named alternate stream on the image file. LoadImage later reads that image, shrinking it to
' JPEG when it is over 1 MB, and BuildProductHtml uses DataToXml to turn both records into XML for
' an XmlTranslator.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' This is one product as published online. It merges a IXRORIO record and an SMS record with prices,
''' names and an image hash that are all fixed at construction.
''' </summary>
<DebuggerDisplay("{ProductID}: {ProductDescription} @ {ProductPriceExTax} ({DefaultUom})")>
Partial Public Class LocalProduct

    ''' <summary>
    ''' Name of the alternate stream where GetFileMD5 caches a hash: eight bytes of UTC ticks
    ''' followed by the 16-byte MD5. If this name changes, caches written under the old name are no
    ''' longer found, so each image is hashed again once.
    ''' </summary>
    Private Const ALTERNATE_MD5_STREAM_NAME As String = "ValtatiaOnlineOrdersMD5"

    ''' <summary>
    ''' Both source records are held by reference exactly as the pair supplied them. Each
    ''' constructor reads members of both, so neither record may be Nothing.
    ''' </summary>
    Private _IxrorioProduct As DbIxrorioProduct
    Private _SmsProduct As DbSmsProduct
    ''' <summary>
    ''' Created together with the instance because the loaders call AddRange on it after
    ''' construction. The read-only property hands out this same list, so its contents can still
    ''' change after the object is built.
    ''' </summary>
    Private _ProductUnitsOfMeasure As List(Of LocalProductUnitOfMeasure) = New List(Of LocalProductUnitOfMeasure)
    ''' <summary>
    ''' Set only through the WooCommerce path, and only when variant grouping is enabled. The SMS
    ''' Web Orders path passes Nothing.
    ''' </summary>
    Private _WooGrouping As String
    ''' <summary>
    ''' Taken from the SMS record. It is also the key of the dictionary that LoadForSmsWebOrders
    ''' returns, so two pairs with the same SMS ProductID cannot both be loaded.
    ''' </summary>
    Private _ProductID As Integer
    Private _ProductPLUCode As String
    Private _ProductName As String
    Private _WebsiteCategory As String
    ''' <summary>
    ''' The multi-category constructor sets either this list or _WebsiteCategory, never both. The
    ''' single-category constructor sets only _WebsiteCategory, so this list stays Nothing on the
    ''' WooCommerce path.
    ''' </summary>
    Private _MultipleCategories As List(Of String)
    ''' <summary>
    ''' On the WooCommerce path this holds the SMS ProductTypeOrder, or an empty string when that is
    ''' Nothing. On the SMS Web Orders path it holds the result of GetSmsWebOrdersDefaultUom.
    ''' </summary>
    Private _DefaultUom As String
    Private _ProductCustomText1 As String
    Private _ProductCustomText2 As String
    Private _ProductCustomText3 As String
    Private _ProductCustomText4 As String
    Private _ProductCustomText5 As String
    Private _ProductWeight As Decimal
    ''' <summary>
    ''' These three price fields come from one PriceSet built by CreatePriceSet, so the inc-tax
    ''' price equals the ex-tax price plus the tax.
    ''' </summary>
    Private _ProductPriceExTax As Decimal
    Private _ProductPriceTax As Decimal
    Private _ProductPriceIncTax As Decimal
    Private _ProductWeightBased As Boolean
    Private _ProductTax As Boolean

    ''' <summary>
    ''' Every weight and minimum-price limit is read with GetValueOrDefault, so a Nothing in the
    ''' source becomes 0 and cannot be told apart from a real zero.
    ''' </summary>
    Private _ProductMinPrice As Decimal
    Private _ProductMinWeight As Decimal
    Private _ProductFixWeight As Decimal
    Private _ProductMaxWeight As Decimal
    Private _ProductEANBarcode As Long
    ''' <summary>
    ''' The numeric nutrition values follow the same rule: a Nothing source value is stored as 0.
    ''' </summary>
    Private _NutritionServes As Decimal
    Private _NutritionSize As Decimal
    Private _NutritionEnergy As Decimal
    Private _NutritionProtein As Decimal
    Private _NutritionFat As Decimal
    Private _NutritionCarbTotal As Decimal
    Private _NutritionSugars As Decimal
    Private _NutritionSodium As Decimal
    Private _NutritionPotassium As Decimal
    Private _NutritionIngredients As String
    Private _NutritionAllergens As String
    ''' <summary>
    ''' Both country-of-origin fields stay Nothing when IXRORIO has no additional record for the
    ''' product code.
    ''' </summary>
    Private _CountryOfOrigin As String
    Private _CountryOfOriginPercentAustralian As String

    Private _NutritionFatTotal As Decimal
    ''' <summary>
    ''' Resolved lookup rows; any of them can be Nothing, and the matching name fields below then
    ''' stay Nothing.
    ''' </summary>
    Private _IxrorioProductType As DbIxrorioProductType
    Private _IxrorioSpecies As DbIxrorioSpecies

    Private _IxrorioPackage As DbIxrorioPackage
    Private _IxrorioProductLocation As DbIxrorioProductLocation
    Private _IxrorioProductCategory As DbIxrorioProductCategory
    Private _SmsProductCategory As DbSmsProductCategory
    Private _SmsProductGroup As DbSmsProductGroup
    Private _SmsSpecies As DbSmsSpecies
    Private _SmsCypher As String
    Private _SmsProductType As DbSmsProductType
    Private _SmsProductPackaging As DbSmsProductPackaging
    Private _SmsProductLocation As DbSmsProductLocation
    Private _SmsProductArea As DbSmsProductArea
    Private _SmsCompanyType As DbSmsCompanyType
    Private _SmsPackSize As DbSmsPackSize

    ''' <summary>
    ''' Description strings taken from the lookup rows above once those rows are resolved; they stay
    ''' Nothing whenever the row is Nothing.
    ''' </summary>
    Private _IxrorioProductTypeName As String
    Private _IxrorioSpeciesName As String
    Private _IxrorioPackageName As String
    Private _IxrorioProductLocationName As String
    Private _IxrorioProductCategoryName As String

    Private _SmsProductCategoryName As String
    Private _SmsProductGroupName As String
    Private _SmsSpeciesName As String
    Private _SmsProductTypeName As String
    Private _SmsProductPackagingName As String
    Private _SmsProductLocationName As String
    Private _SmsProductAreaName As String
    Private _SmsCompanyTypeName As String
    Private _SmsPackSizeName As String
    Private _IxrorioProductGrade As String

    ''' <summary>
    ''' Set only when GetFileMD5 returned a hash. A non-Nothing path therefore always comes with a
    ''' hash, and LoadImage treats a Nothing path as no image.
    ''' </summary>
    Private _ProductImagePath As String

    Private _ProductImageMD5 As Byte()

    ''' <summary>
    ''' Starts as an empty list, and the constructors leave it empty.
    ''' </summary>
    Public Property Barcodes As List(Of LocalBarcode) = New List(Of LocalBarcode)

    ''' <summary>
    ''' The constructors never set this, so it starts as False. It is the only scalar value that can
    ''' change after construction.
    ''' </summary>
    Private _NonPublic As Boolean

    Public ReadOnly Property IxrorioProduct As DbIxrorioProduct
        Get
            Return _IxrorioProduct
        End Get
    End Property


    Public ReadOnly Property SmsProduct As DbSmsProduct
        Get
            Return _SmsProduct
        End Get
    End Property

    Public ReadOnly Property ProductUnitsOfMeasure As List(Of LocalProductUnitOfMeasure)
        Get
            Return _ProductUnitsOfMeasure
        End Get
    End Property

    Public ReadOnly Property WooGrouping As String
        Get
            Return _WooGrouping
        End Get
    End Property

    Public ReadOnly Property ProductID As Integer
        Get
            Return _ProductID
        End Get
    End Property

    Public ReadOnly Property ProductPLUCode As String
        Get
            Return _ProductPLUCode
        End Get
    End Property

    Public ReadOnly Property ProductName As String
        Get
            Return _ProductName
        End Get
    End Property

    Public ReadOnly Property WebsiteCategory As String
        Get
            Return _WebsiteCategory
        End Get
    End Property

    Public ReadOnly Property MultipleCategories As List(Of String)
        Get
            Return _MultipleCategories
        End Get
    End Property

    Public ReadOnly Property DefaultUom As String
        Get
            Return _DefaultUom
        End Get
    End Property

    Public ReadOnly Property ProductCustomText1 As String
        Get
            Return _ProductCustomText1
        End Get
    End Property

    Public ReadOnly Property ProductCustomText2 As String
        Get
            Return _ProductCustomText2
        End Get
    End Property

    Public ReadOnly Property ProductCustomText3 As String
        Get
            Return _ProductCustomText3
        End Get
    End Property

    Public ReadOnly Property ProductCustomText4 As String
        Get
            Return _ProductCustomText4
        End Get
    End Property

    Public ReadOnly Property ProductCustomText5 As String
        Get
            Return _ProductCustomText5
        End Get
    End Property

    Public ReadOnly Property ProductWeight As Decimal
        Get
            Return _ProductWeight
        End Get
    End Property

    Public ReadOnly Property ProductPriceExTax As Decimal
        Get
            Return _ProductPriceExTax
        End Get
    End Property

    Public ReadOnly Property ProductPriceTax As Decimal
        Get
            Return _ProductPriceTax
        End Get
    End Property

    Public ReadOnly Property ProductPriceIncTax As Decimal
        Get
            Return _ProductPriceIncTax
        End Get
    End Property

    Public ReadOnly Property ProductWeightBased As Boolean
        Get
            Return _ProductWeightBased
        End Get
    End Property

    Public ReadOnly Property ProductTax As Boolean
        Get
            Return _ProductTax
        End Get
    End Property

    Public ReadOnly Property ProductMinPrice As Decimal
        Get
            Return _ProductMinPrice
        End Get
    End Property

    Public ReadOnly Property ProductMinWeight As Decimal
        Get
            Return _ProductMinWeight
        End Get
    End Property

    Public ReadOnly Property ProductFixWeight As Decimal
        Get
            Return _ProductFixWeight
        End Get
    End Property

    Public ReadOnly Property ProductMaxWeight As Decimal
        Get
            Return _ProductMaxWeight
        End Get
    End Property

    Public ReadOnly Property ProductEANBarcode As Long
        Get
            Return _ProductEANBarcode
        End Get
    End Property

    Public ReadOnly Property NutritionServes As Decimal
        Get
            Return _NutritionServes
        End Get
    End Property

    Public ReadOnly Property NutritionSize As Decimal
        Get
            Return _NutritionSize
        End Get
    End Property

    Public ReadOnly Property NutritionEnergy As Decimal
        Get
            Return _NutritionEnergy
        End Get
    End Property

    Public ReadOnly Property NutritionProtein As Decimal
        Get
            Return _NutritionProtein
        End Get
    End Property

    Public ReadOnly Property NutritionFat As Decimal
        Get
            Return _NutritionFat
        End Get
    End Property

    Public ReadOnly Property NutritionCarbTotal As Decimal
        Get
            Return _NutritionCarbTotal
        End Get
    End Property

    Public ReadOnly Property NutritionSugars As Decimal
        Get
            Return _NutritionSugars
        End Get
    End Property

    Public ReadOnly Property NutritionSodium As Decimal
        Get
            Return _NutritionSodium
        End Get
    End Property

    Public ReadOnly Property NutritionPotassium As Decimal
        Get
            Return _NutritionPotassium
        End Get
    End Property

    Public ReadOnly Property NutritionIngredients As String
        Get
            Return _NutritionIngredients
        End Get
    End Property

    Public ReadOnly Property NutritionAllergens As String
        Get
            Return _NutritionAllergens
        End Get
    End Property

    Public ReadOnly Property CountryOfOrigin As String
        Get
            Return _CountryOfOrigin
        End Get
    End Property

    Public ReadOnly Property CountryOfOriginPercentAustralian As String
        Get
            Return _CountryOfOriginPercentAustralian
        End Get
    End Property

    Public ReadOnly Property NutritionFatTotal As Decimal
        Get
            Return _NutritionFatTotal
        End Get
    End Property

    ''' <summary>
    ''' Browsable(False) hides the raw lookup object from designer property grids and from bound
    ''' grid columns; the matching Name property further down exposes its description instead.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property IxrorioProductType As DbIxrorioProductType
        Get
            Return _IxrorioProductType
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IxrorioSpecies As DbIxrorioSpecies
        Get
            Return _IxrorioSpecies
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IxrorioPackage As DbIxrorioPackage
        Get
            Return _IxrorioPackage
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IxrorioProductLocation As DbIxrorioProductLocation
        Get
            Return _IxrorioProductLocation
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IxrorioProductCategory As DbIxrorioProductCategory
        Get
            Return _IxrorioProductCategory
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsProductCategory As DbSmsProductCategory
        Get
            Return _SmsProductCategory
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsProductGroup As DbSmsProductGroup
        Get
            Return _SmsProductGroup
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsSpecies As DbSmsSpecies
        Get
            Return _SmsSpecies
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsCypher As String
        Get
            Return _SmsCypher
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsProductType As DbSmsProductType
        Get
            Return _SmsProductType
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsProductPackaging As DbSmsProductPackaging
        Get
            Return _SmsProductPackaging
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsProductLocation As DbSmsProductLocation
        Get
            Return _SmsProductLocation
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsProductArea As DbSmsProductArea
        Get
            Return _SmsProductArea
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsCompanyType As DbSmsCompanyType
        Get
            Return _SmsCompanyType
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SmsPackSize As DbSmsPackSize
        Get
            Return _SmsPackSize
        End Get
    End Property

    Public ReadOnly Property IxrorioProductTypeName As String
        Get
            Return _IxrorioProductTypeName
        End Get
    End Property

    Public ReadOnly Property IxrorioSpeciesName As String
        Get
            Return _IxrorioSpeciesName
        End Get
    End Property

    Public ReadOnly Property IxrorioPackageName As String
        Get
            Return _IxrorioPackageName
        End Get
    End Property

    Public ReadOnly Property IxrorioProductLocationName As String
        Get
            Return _IxrorioProductLocationName
        End Get
    End Property

    Public ReadOnly Property IxrorioProductCategoryName As String
        Get
            Return _IxrorioProductCategoryName
        End Get
    End Property

    Public ReadOnly Property SmsProductCategoryName As String
        Get
            Return _SmsProductCategoryName
        End Get
    End Property

    Public ReadOnly Property SmsProductGroupName As String
        Get
            Return _SmsProductGroupName
        End Get
    End Property

    Public ReadOnly Property SmsSpeciesName As String
        Get
            Return _SmsSpeciesName
        End Get
    End Property

    Public ReadOnly Property SmsProductTypeName As String
        Get
            Return _SmsProductTypeName
        End Get
    End Property

    Public ReadOnly Property SmsProductPackagingName As String
        Get
            Return _SmsProductPackagingName
        End Get
    End Property

    Public ReadOnly Property SmsProductLocationName As String
        Get
            Return _SmsProductLocationName
        End Get
    End Property

    Public ReadOnly Property SmsProductAreaName As String
        Get
            Return _SmsProductAreaName
        End Get
    End Property

    Public ReadOnly Property SmsCompanyTypeName As String
        Get
            Return _SmsCompanyTypeName
        End Get
    End Property

    Public ReadOnly Property SmsPackSizeName As String
        Get
            Return _SmsPackSizeName
        End Get
    End Property

    Public ReadOnly Property IxrorioProductGrade As String
        Get
            Return _IxrorioProductGrade
        End Get
    End Property

    Public ReadOnly Property ProductImagePath As String
        Get
            Return _ProductImagePath
        End Get
    End Property

    ''' <summary>
    ''' Hidden for the same reason as the lookup objects: it is a raw 16-byte hash rather than a
    ''' value meant for display.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ProductImageMD5 As Byte()
        Get
            Return _ProductImageMD5
        End Get
    End Property

    Public Property NonPublic As Boolean
        Get
            Return _NonPublic
        End Get
        Set(ByVal value As Boolean)
            _NonPublic = value
        End Set
    End Property

    ''' <summary>
    ''' This single-category constructor is used for WooCommerce. Both IxrorioProduct and SmsProduct in
    ''' the pair must be non-null, since their members are read directly.
    ''' </summary>
    Private Sub New(ByVal ppProduct As ProductPair, ByVal pldLookups As ProductLookupData, ByVal strProductName As String, ByVal strCategory As String, ByVal strDefaultUom As String, ByVal strWooGrouping As String, ByVal psPriceSet As PriceSet)

        ' Fields are filled in order, and later steps read some of them back through properties,
        ' so assignments must stay ahead of the steps that read them.
        Me._IxrorioProduct = ppProduct.IxrorioProduct
        Me._SmsProduct = ppProduct.SmsProduct
        ' ProductID and PLU code always come from the SMS record, even though most detail fields
        ' come from IXRORIO.
        Me._ProductID = ppProduct.SmsProduct.ProductID
        Me._ProductPLUCode = ppProduct.SmsProduct.ProductPLUCode
        Me._ProductName = strProductName
        Me._WebsiteCategory = strCategory
        Me._DefaultUom = strDefaultUom
        Me._WooGrouping = strWooGrouping
        Me._ProductPriceExTax = psPriceSet.PriceExTax
        Me._ProductPriceTax = psPriceSet.PriceTax
        Me._ProductPriceIncTax = psPriceSet.PriceIncTax
        Me._ProductWeightBased = ppProduct.SmsProduct.ProductWeightBased
        ' A Nothing tax flag becomes False. CreatePriceSet reads the same flag the same way, so
        ' this stored flag agrees with how the price was taxed.
        Me._ProductTax = ppProduct.SmsProduct.ProductTax.GetValueOrDefault
        Me._ProductMinPrice = ppProduct.SmsProduct.ProductMinPrice.GetValueOrDefault
        Me._ProductMinWeight = ppProduct.IxrorioProduct.ProductMinWeight.GetValueOrDefault
        Me._ProductFixWeight = ppProduct.IxrorioProduct.ProductFixWeight.GetValueOrDefault
        Me._ProductMaxWeight = ppProduct.IxrorioProduct.ProductMaxWeight.GetValueOrDefault
        Me._ProductEANBarcode = ppProduct.IxrorioProduct.ProductEANBarcode
        Me._NutritionServes = ppProduct.IxrorioProduct.ProductNutritionServes.GetValueOrDefault
        Me._NutritionSize = ppProduct.IxrorioProduct.ProductNutritionSize.GetValueOrDefault
        Me._NutritionEnergy = ppProduct.IxrorioProduct.ProductNutritionEnergy.GetValueOrDefault
        Me._NutritionProtein = ppProduct.IxrorioProduct.ProductNutritionProtein.GetValueOrDefault
        Me._NutritionFat = ppProduct.IxrorioProduct.ProductNutritionFat.GetValueOrDefault
        Me._NutritionCarbTotal = ppProduct.IxrorioProduct.ProductNutritionCarbTotal.GetValueOrDefault
        Me._NutritionSugars = ppProduct.IxrorioProduct.ProductNutritionSugars.GetValueOrDefault
        Me._NutritionSodium = ppProduct.IxrorioProduct.ProductNutritionSodium.GetValueOrDefault
        Me._NutritionPotassium = ppProduct.IxrorioProduct.ProductNutritionPotassium.GetValueOrDefault
        Me._NutritionIngredients = ppProduct.IxrorioProduct.ProductNutritionIngredients
        Me._NutritionAllergens = ppProduct.IxrorioProduct.ProductNutritionAllergens
        Me._NutritionFatTotal = ppProduct.IxrorioProduct.ProductNutritionFatTotal.GetValueOrDefault
        
        ' The additional IXRORIO row is keyed by the IXRORIO product code, not by the SMS
        ' ProductID used elsewhere.
        Dim ixrorioProductAdditional = Lookup(pldLookups.IxrorioProductAdditional, ppProduct.IxrorioProduct.ProductCode)
        If Not ixrorioProductAdditional Is Nothing Then
        
            Me._CountryOfOrigin = ixrorioProductAdditional.ProductCoOLDescription
            If ixrorioProductAdditional.ProductCoOLPercentage.HasValue Then
                ' CStr formats with the current culture, so a percentage of 85.5 becomes "85.5" or
                ' "85,5" depending on the machine. A Nothing percentage becomes "0".
                Me._CountryOfOriginPercentAustralian = CStr(ixrorioProductAdditional.ProductCoOLPercentage.Value)
            Else
                Me._CountryOfOriginPercentAustralian = CStr(0D)
            End If
        End If


        ' SmsProduct here is the property that reads the field set a few lines above, so these
        ' lines must stay after that assignment.
        Me._ProductCustomText1 = SmsProduct.ProductCustomText1
        Me._ProductCustomText2 = SmsProduct.ProductCustomText2
        Me._ProductCustomText3 = SmsProduct.ProductCustomText3
        Me._ProductCustomText4 = SmsProduct.ProductCustomText4
        Me._ProductCustomText5 = SmsProduct.ProductCustomText5
        Me._ProductWeight = SmsProduct.ProductWeight.GetValueOrDefault
        ' Each Lookup call uses a key from the matching record: the IXRORIO lookups read the
        ' IXRORIO record, and the SMS lookups below read the SMS record.
        Me._IxrorioProductType = Lookup(pldLookups.IxrorioProductTypeLookup, ppProduct.IxrorioProduct.ProductTypeID)
        Me._IxrorioSpecies = Lookup(pldLookups.IxrorioSpeciesLookup, ppProduct.IxrorioProduct.SpecieCode)
        Me._IxrorioPackage = Lookup(pldLookups.IxrorioPackageLookup, ppProduct.IxrorioProduct.ProductPackage)
        Me._IxrorioProductLocation = Lookup(pldLookups.IxrorioProductLocationLookup, ppProduct.IxrorioProduct.ProductLocationID)
        Me._IxrorioProductCategory = Lookup(pldLookups.IxrorioProductCategoryLookup, ppProduct.IxrorioProduct.ProductCategoryID)

        Me._SmsProductCategory = Lookup(pldLookups.SmsProductCategoryLookup, ppProduct.SmsProduct.ProductCategoryID)
        Me._SmsProductGroup = Lookup(pldLookups.SmsProductGroupLookup, ppProduct.SmsProduct.ProductGroupID)
        Me._SmsSpecies = Lookup(pldLookups.SmsSpeciesLookup, ppProduct.SmsProduct.SpecieCode)
        Me._SmsCypher = ppProduct.SmsProduct.CyhperType
        Me._SmsProductType = Lookup(pldLookups.SmsProductTypeLookup, ppProduct.SmsProduct.ProductTypeID)
        Me._SmsProductPackaging = Lookup(pldLookups.SmsProductPackagingLookup, ppProduct.SmsProduct.ProductPackagingID)
        Me._SmsProductLocation = Lookup(pldLookups.SmsProductLocationLookup, ppProduct.SmsProduct.ProductLocationID)
        Me._SmsProductArea = Lookup(pldLookups.SmsProductAreaLookup, ppProduct.SmsProduct.ProductAreaID)
        Me._SmsCompanyType = Lookup(pldLookups.SmsCompanyTypeLookup, ppProduct.SmsProduct.CompanyTypeID)
        Me._SmsPackSize = Lookup(pldLookups.SmsPackSizeLookup, ppProduct.SmsProduct.PackSizeID)
       
        ' These lines read the lookup properties filled just above, so they must come after the
        ' Lookup calls. The ?. operator turns a missing row into a Nothing name instead of an
        ' exception.
        Me._IxrorioProductTypeName = IxrorioProductType?.ProductTypeDescription
        Me._IxrorioSpeciesName = IxrorioSpecies?.SpecieDescription
        Me._IxrorioPackageName = IxrorioPackage?.PackageDescription
        Me._IxrorioProductLocationName = IxrorioProductLocation?.ProductLocationDescription
        Me._IxrorioProductCategoryName = IxrorioProductCategory?.fldProductCategoryDescription
        Me._IxrorioProductGrade = IxrorioProduct?.ProductGrade
        Me._SmsProductCategoryName = SmsProductCategory?.ProductCategoryDescription
        Me._SmsProductGroupName = SmsProductGroup?.ProductGroupDescription
        Me._SmsSpeciesName = SmsSpecies?.SpecieDescription
        Me._SmsProductTypeName = SmsProductType?.ProductType
        Me._SmsProductPackagingName = SmsProductPackaging?.ProductPackaging
        Me._SmsProductLocationName = SmsProductLocation?.ProductLocationDescription
        Me._SmsProductAreaName = SmsProductArea?.ProductAreaDescription
        Me._SmsCompanyTypeName = SmsCompanyType?.CompanyTypeDesc
        Me._SmsPackSizeName = SmsPackSize?.PackSizeDescription
        
        ' Images are found by SMS PLU code. A product with no entry keeps both the hash and the
        ' path as Nothing.
        If pldLookups.ProductImageLookup.ContainsKey(ppProduct.SmsProduct.ProductPLUCode) Then
            Dim imgImageSet As (Byte(), String) = GetFileMD5(pldLookups.ProductImageLookup(ppProduct.SmsProduct.ProductPLUCode))
            Me._ProductImageMD5 = imgImageSet.Item1
            ' When GetFileMD5 fails it returns the default tuple, whose hash is Nothing, so the
            ' path is left unset as well.
            If Not ProductImageMD5 Is Nothing Then
                Me._ProductImagePath = imgImageSet.Item2
            End If
        End If
    End Sub

    ''' <summary>
    ''' Used by the SMS Web Orders loaders. It fills the same fields in the same order as the
    ''' single-category constructor; the difference is that it receives a category list and a source
    ''' setting that decides which category field gets filled.
    ''' </summary>
    Private Sub New(ByVal ppProduct As ProductPair, ByVal pldLookups As ProductLookupData, ByVal strProductName As String, ByVal lstCategories As List(Of String), ByVal strDefaultUom As String, ByVal strWooGrouping As String, ByVal psPriceSet As PriceSet, ByVal pcseSource As ProductCategorySourceEnum)

        Me._IxrorioProduct = ppProduct.IxrorioProduct
        Me._SmsProduct = ppProduct.SmsProduct
        Me._ProductID = ppProduct.SmsProduct.ProductID
        Me._ProductPLUCode = ppProduct.SmsProduct.ProductPLUCode
        Me._ProductName = strProductName
        If pcseSource = ProductCategorySourceEnum.MultipleCategories Then
            ' The caller's list instance is stored as it is, so later changes to that list show
            ' through MultipleCategories.
            Me._MultipleCategories = lstCategories
        Else
            ' Only the first category is kept. An empty list raises ArgumentOutOfRangeException
            ' here, and a Nothing list raises NullReferenceException.
            Me._WebsiteCategory = lstCategories.Item(0)
        End If
        Me._DefaultUom = strDefaultUom
        Me._WooGrouping = strWooGrouping
        Me._ProductPriceExTax = psPriceSet.PriceExTax
        Me._ProductPriceTax = psPriceSet.PriceTax
        Me._ProductPriceIncTax = psPriceSet.PriceIncTax
        Me._ProductWeightBased = ppProduct.SmsProduct.ProductWeightBased
        Me._ProductTax = ppProduct.SmsProduct.ProductTax.GetValueOrDefault
        Me._ProductMinPrice = ppProduct.SmsProduct.ProductMinPrice.GetValueOrDefault
        Me._ProductMinWeight = ppProduct.IxrorioProduct.ProductMinWeight.GetValueOrDefault
        Me._ProductFixWeight = ppProduct.IxrorioProduct.ProductFixWeight.GetValueOrDefault
        Me._ProductMaxWeight = ppProduct.IxrorioProduct.ProductMaxWeight.GetValueOrDefault
        Me._ProductEANBarcode = ppProduct.IxrorioProduct.ProductEANBarcode
        Me._NutritionServes = ppProduct.IxrorioProduct.ProductNutritionServes.GetValueOrDefault
        Me._NutritionSize = ppProduct.IxrorioProduct.ProductNutritionSize.GetValueOrDefault
        Me._NutritionEnergy = ppProduct.IxrorioProduct.ProductNutritionEnergy.GetValueOrDefault
        Me._NutritionProtein = ppProduct.IxrorioProduct.ProductNutritionProtein.GetValueOrDefault
        Me._NutritionFat = ppProduct.IxrorioProduct.ProductNutritionFat.GetValueOrDefault
        Me._NutritionCarbTotal = ppProduct.IxrorioProduct.ProductNutritionCarbTotal.GetValueOrDefault
        Me._NutritionSugars = ppProduct.IxrorioProduct.ProductNutritionSugars.GetValueOrDefault
        Me._NutritionSodium = ppProduct.IxrorioProduct.ProductNutritionSodium.GetValueOrDefault
        Me._NutritionPotassium = ppProduct.IxrorioProduct.ProductNutritionPotassium.GetValueOrDefault
        Me._NutritionIngredients = ppProduct.IxrorioProduct.ProductNutritionIngredients
        Me._NutritionAllergens = ppProduct.IxrorioProduct.ProductNutritionAllergens
        Me._NutritionFatTotal = ppProduct.IxrorioProduct.ProductNutritionFatTotal.GetValueOrDefault
        
        ' The same additional-record rules apply as in the single-category constructor: no row
        ' leaves both country fields Nothing, and a row with no percentage gives "0".
        Dim ixrorioProductAdditional = Lookup(pldLookups.IxrorioProductAdditional, ppProduct.IxrorioProduct.ProductCode)
        If Not ixrorioProductAdditional Is Nothing Then
        
            Me._CountryOfOrigin = ixrorioProductAdditional.ProductCoOLDescription
            If ixrorioProductAdditional.ProductCoOLPercentage.HasValue Then
                Me._CountryOfOriginPercentAustralian = CStr(ixrorioProductAdditional.ProductCoOLPercentage.Value)
            Else
                Me._CountryOfOriginPercentAustralian = CStr(0D)
            End If
        End If


        Me._ProductCustomText1 = SmsProduct.ProductCustomText1
        Me._ProductCustomText2 = SmsProduct.ProductCustomText2
        Me._ProductCustomText3 = SmsProduct.ProductCustomText3
        Me._ProductCustomText4 = SmsProduct.ProductCustomText4
        Me._ProductCustomText5 = SmsProduct.ProductCustomText5
        Me._ProductWeight = SmsProduct.ProductWeight.GetValueOrDefault
        Me._IxrorioProductType = Lookup(pldLookups.IxrorioProductTypeLookup, ppProduct.IxrorioProduct.ProductTypeID)
        Me._IxrorioSpecies = Lookup(pldLookups.IxrorioSpeciesLookup, ppProduct.IxrorioProduct.SpecieCode)
        Me._IxrorioPackage = Lookup(pldLookups.IxrorioPackageLookup, ppProduct.IxrorioProduct.ProductPackage)
        Me._IxrorioProductLocation = Lookup(pldLookups.IxrorioProductLocationLookup, ppProduct.IxrorioProduct.ProductLocationID)
        Me._IxrorioProductCategory = Lookup(pldLookups.IxrorioProductCategoryLookup, ppProduct.IxrorioProduct.ProductCategoryID)

        Me._SmsProductCategory = Lookup(pldLookups.SmsProductCategoryLookup, ppProduct.SmsProduct.ProductCategoryID)
        Me._SmsProductGroup = Lookup(pldLookups.SmsProductGroupLookup, ppProduct.SmsProduct.ProductGroupID)
        Me._SmsSpecies = Lookup(pldLookups.SmsSpeciesLookup, ppProduct.SmsProduct.SpecieCode)
        Me._SmsCypher = ppProduct.SmsProduct.CyhperType
        Me._SmsProductType = Lookup(pldLookups.SmsProductTypeLookup, ppProduct.SmsProduct.ProductTypeID)
        Me._SmsProductPackaging = Lookup(pldLookups.SmsProductPackagingLookup, ppProduct.SmsProduct.ProductPackagingID)
        Me._SmsProductLocation = Lookup(pldLookups.SmsProductLocationLookup, ppProduct.SmsProduct.ProductLocationID)
        Me._SmsProductArea = Lookup(pldLookups.SmsProductAreaLookup, ppProduct.SmsProduct.ProductAreaID)
        Me._SmsCompanyType = Lookup(pldLookups.SmsCompanyTypeLookup, ppProduct.SmsProduct.CompanyTypeID)
        Me._SmsPackSize = Lookup(pldLookups.SmsPackSizeLookup, ppProduct.SmsProduct.PackSizeID)

        ' These read the lookup properties set just above, so this block must stay after the
        ' Lookup calls.
        Me._IxrorioProductTypeName = IxrorioProductType?.ProductTypeDescription
        Me._IxrorioSpeciesName = IxrorioSpecies?.SpecieDescription
        Me._IxrorioPackageName = IxrorioPackage?.PackageDescription
        Me._IxrorioProductLocationName = IxrorioProductLocation?.ProductLocationDescription
        Me._IxrorioProductCategoryName = IxrorioProductCategory?.fldProductCategoryDescription
        Me._IxrorioProductGrade = IxrorioProduct?.ProductGrade
        Me._SmsProductCategoryName = SmsProductCategory?.ProductCategoryDescription
        Me._SmsProductGroupName = SmsProductGroup?.ProductGroupDescription
        Me._SmsSpeciesName = SmsSpecies?.SpecieDescription
        Me._SmsProductTypeName = SmsProductType?.ProductType
        Me._SmsProductPackagingName = SmsProductPackaging?.ProductPackaging
        Me._SmsProductLocationName = SmsProductLocation?.ProductLocationDescription
        Me._SmsProductAreaName = SmsProductArea?.ProductAreaDescription
        Me._SmsCompanyTypeName = SmsCompanyType?.CompanyTypeDesc
        Me._SmsPackSizeName = SmsPackSize?.PackSizeDescription

        ' The image is looked up by PLU code and its path is kept only if hashing succeeded,
        ' exactly as in the single-category constructor.
        If pldLookups.ProductImageLookup.ContainsKey(ppProduct.SmsProduct.ProductPLUCode) Then
            Dim imgImageSet As (Byte(), String) = GetFileMD5(pldLookups.ProductImageLookup(ppProduct.SmsProduct.ProductPLUCode))
            Me._ProductImageMD5 = imgImageSet.Item1
            If Not ProductImageMD5 Is Nothing Then
                Me._ProductImagePath = imgImageSet.Item2
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the image bytes with their content type, or (Nothing, Nothing) when there is no
    ''' image path or anything fails. The path is the one set by a constructor after a successful
    ''' hash.
    ''' </summary>
    Public Function LoadImage() As (Byte(), String)
        If ProductImagePath Is Nothing Then
            Return (Nothing, Nothing)
        End If
        Try
            ' MaxSize is 1,048,576 bytes. A file of exactly that size is not over the limit and is
            ' returned unchanged.
            Const MaxSize = 1024 * 1024
            Dim fiImage As FileInfo = New FileInfo(ProductImagePath)
            If fiImage.Length > MaxSize Then
                ' Resamples the image until the file is small enough, max 1MB.
                Using imgImage As FileStream = New FileStream(ProductImagePath, FileMode.Open, FileAccess.Read)
                    ' The image is decoded once, and every shrink attempt below resamples this
                    ' original rather than the previous attempt.
                    Using bmpSource As Bitmap = Image.FromStream(imgImage)
                        ' For every loop, the scale factor increases. i=2 will produce an image half the original size. i=3 will shrink by a third.
                        Dim i As Integer = 1
                        Dim bufImage As Byte()
                        Dim strContentType As String
                        Do
                            ' i is raised before the first attempt, so the first try is already
                            ' half size. A 4000x3000 image is tried at 2000x1500, then 1333x1000,
                            ' then 1000x750.
                            i = i + 1
                            Using msDestination As MemoryStream = New MemoryStream()
                                ' Width / i is floating-point division, and the result is rounded
                                ' to an Integer for Size, so 4000 / 3 gives 1333.
                                Using bmpDestination As Bitmap = New Bitmap(bmpSource, New Size(bmpSource.Width / i, bmpSource.Height / i))
                                    ' Every shrunk image is written as JPEG whatever the source
                                    ' format was, which is why the content type in this branch is
                                    ' fixed.
                                    bmpDestination.Save(msDestination, ImageFormat.Jpeg)
                                End Using
                                bufImage = msDestination.ToArray()
                                strContentType = "image/jpeg"
                            End Using
                        Loop While bufImage.Length > MaxSize
                        Return (bufImage, strContentType)
                    End Using
                End Using
            Else
                ' A small file is returned byte for byte, with the MIME type that
                ' MimeType.GetMimeType gives for its path.
                Return (File.ReadAllBytes(ProductImagePath), Valtatia.SMSWebOrders.API.MimeType.GetMimeType(ProductImagePath))
            End If
        Catch
            ' Any I/O or decoding failure produces the same result as having no image, so callers
            ' cannot tell the two apart.
            Return (Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SMS Web Orders catalogue keyed by ProductID. Products whose pricing gives Nothing
    ''' are left out, and each kept product receives every unit of measure loaded for its ID.
    ''' </summary>
    Public Shared Function LoadForSmsWebOrders(ByVal scSmsConnection As SqlClient.SqlConnection, ByVal lstProducts As List(Of ProductPair), ByVal dicUomTranslations As Dictionary(Of String, LocalUomTranslation), ByVal dicLocalUnitsOfMeasure As Dictionary(Of Integer, LocalUnitOfMeasure), ByVal pldLookup As ProductLookupData, swsSupplier As SMSWebSupplier, ByVal luomEach As LocalUnitOfMeasure, ByVal luomKilo As LocalUnitOfMeasure) As Dictionary(Of Integer, LocalProduct)
        Dim dicProducts As Dictionary(Of Integer, LocalProduct) = New Dictionary(Of Integer, LocalProduct)
        Dim psPriceSet As PriceSet
        Dim strProductName As String
        Dim lstCategories As List(Of String)
        Dim strDefaultUom As String
        ' All product units of measure are loaded in one call before the loop and grouped by
        ' ProductID, instead of querying once per product.
        Dim dicAllSupplierUnitOfMeasures As Dictionary(Of Integer, List(Of LocalProductUnitOfMeasure)) = LocalProductUnitOfMeasure.Load(scSmsConnection, dicLocalUnitsOfMeasure)

        For Each ppProduct As ProductPair In lstProducts
            ' In RetailReady mode this is Nothing when no retail price and no permitted base price
            ' exists. The product is then skipped, although name, categories and default UOM are
            ' still computed below.
            psPriceSet = GetSmsWebOrdersPrice(ppProduct, swsSupplier.Mode, swsSupplier.TaxRate, swsSupplier.IncludeBasePriceInRetailReady)
            strProductName = ppProduct.GetName(swsSupplier.ProductNameSource)
            lstCategories = ppProduct.GetCategoriesForWebOrders(swsSupplier.ProductCategorySource, pldLookup)
            strDefaultUom = GetSmsWebOrdersDefaultUom(ppProduct, dicUomTranslations, dicLocalUnitsOfMeasure, swsSupplier.DefaultUomOverride, swsSupplier.ForceDefaultUom, luomEach, luomKilo)

            If Not psPriceSet Is Nothing Then
                ' The Web Orders path never uses WooCommerce grouping, so Nothing is passed for
                ' it.
                Dim newProduct As LocalProduct = New LocalProduct(ppProduct, pldLookup, strProductName, lstCategories, strDefaultUom, Nothing, psPriceSet, swsSupplier.ProductCategorySource)
                If dicAllSupplierUnitOfMeasures.ContainsKey(newProduct.ProductID) Then
                    newProduct.ProductUnitsOfMeasure.AddRange(dicAllSupplierUnitOfMeasures(newProduct.ProductID))
                End If
                ' Dictionary.Add throws ArgumentException on a duplicate ProductID, which ends the
                ' whole load rather than skipping that product.
                dicProducts.Add(newProduct.ProductID, newProduct)
            End If
        Next

        Return dicProducts
    End Function

    ''' <summary>
    ''' Builds the WooCommerce list. Prices come from the company's price level when a company ID is
    ''' given, otherwise from the base SMS price, and only products with a positive ex-tax price are
    ''' kept.
    ''' </summary>
    Public Shared Function LoadForWooCommerce(ByVal scSmsConnection As SqlClient.SqlConnection, ByVal lstProducts As List(Of ProductPair), ByVal pldLookup As ProductLookupData, ByVal wcsSupplier As WooCommerceSupplier, Optional ByVal intCompanyID As Integer? = Nothing) As List(Of LocalProduct)
        Dim lstProductList As List(Of LocalProduct) = New List(Of LocalProduct)
        Dim intPriceLevel As Integer? = Nothing
        If intCompanyID.HasValue Then
            ' The price level is read once for the whole list. A missing company raises
            ' ApplicationException from here without the CompanyID/PriceLevel suffix, because this
            ' call is outside the Try below.
            intPriceLevel = GetCompanyPriceLevel(scSmsConnection, intCompanyID.Value)
        End If
        Dim psPriceSet As PriceSet
        Dim strProductName As String
        Dim strProductCategory As String
        Dim strProductTypeOrder As String

        For Each ppProduct As ProductPair In lstProducts

            Try
                psPriceSet = GetPriceLevelPrice(ppProduct.SmsProduct, intPriceLevel, wcsSupplier.TaxRate)
            Catch ex As ApplicationException
                ' The message gains context, for example "...: CompanyID=42, PriceLevel=3".
                ' Without a company ID it reads "CompanyID=, PriceLevel=Null".
                Throw New ApplicationException(ex.Message & ": CompanyID=" & If(intCompanyID.HasValue, CStr(intCompanyID.GetValueOrDefault), Nothing) & ", PriceLevel=" & If(intPriceLevel.HasValue, intPriceLevel.GetValueOrDefault, "Null"))
            End Try

            strProductName = ppProduct.GetName(wcsSupplier.ProductNameSource)
            strProductCategory = ppProduct.GetCategory(wcsSupplier.ProductCategorySource, pldLookup)
            ' ProductTypeOrder is passed in the default-UOM slot of the constructor, and a Nothing
            ' value becomes an empty string.
            strProductTypeOrder = If(ppProduct.SmsProduct.ProductTypeOrder, String.Empty)

            ' Zero and negative prices are skipped here. The Web Orders path keeps a zero price
            ' that has a value.
            If psPriceSet.PriceExTax > 0 Then
                ' The grouping value is computed only when variant grouping is enabled; otherwise
                ' Nothing is stored.
                lstProductList.Add(New LocalProduct(ppProduct, pldLookup, strProductName, strProductCategory, strProductTypeOrder, If(wcsSupplier.ProductVariantGroupingEnable, ppProduct.GetWooGrouping(wcsSupplier.ProductVariantGroupingField, pldLookup), Nothing), psPriceSet))
            End If
        Next

        Return lstProductList
    End Function

    ''' <summary>
    ''' Picks the unit-of-measure name for a Web Orders product. The configured candidate wins only
    ''' when ForceDefaultUom is set; otherwise the SMS ProductTypeOrder is used, translated when a
    ''' translation exists.
    ''' </summary>
    Private Shared Function GetSmsWebOrdersDefaultUom(ByVal ppProduct As ProductPair, ByVal dicUomTranslations As Dictionary(Of String, LocalUomTranslation), ByVal dicLocalUnitsOfMeasure As Dictionary(Of Integer, LocalUnitOfMeasure), ByVal strDefaultUomOverride As String, ByVal blnForceDefaultUom As Boolean, ByVal luomEach As LocalUnitOfMeasure, ByVal luomKilo As LocalUnitOfMeasure) As String
        Dim strDefaultUom As String

        ' Candidate order: the override, then Each for non-weight-based products, then Kilo for
        ' weight-based ones, then any local unit, and finally Nothing.
        If Not String.IsNullOrEmpty(strDefaultUomOverride) Then
            strDefaultUom = strDefaultUomOverride
        ElseIf Not luomEach Is Nothing AndAlso ppProduct.SmsProduct.ProductWeightBased = False Then
            strDefaultUom = luomEach.Name
        ElseIf Not luomKilo Is Nothing AndAlso ppProduct.SmsProduct.ProductWeightBased = True Then
            strDefaultUom = luomKilo.Name
        ElseIf Not dicLocalUnitsOfMeasure Is Nothing AndAlso dicLocalUnitsOfMeasure.Count > 0 Then
            ' Dictionary enumeration order decides which unit counts as first, so this is not tied
            ' to any ID order.
            strDefaultUom = dicLocalUnitsOfMeasure.First.Value.Name
        Else
            strDefaultUom = Nothing
        End If

        ' If forcing is on but no candidate was found, the code falls through to the
        ' ProductTypeOrder rule below instead of returning Nothing.
        If blnForceDefaultUom AndAlso strDefaultUom IsNot Nothing Then
            Return strDefaultUom
        End If

        ' The candidate is discarded here. dicUomTranslations must not be Nothing, and an empty
        ' ProductTypeOrder is looked up under the key "".
        strDefaultUom = If(ppProduct.SmsProduct.ProductTypeOrder, String.Empty)
        If dicUomTranslations.ContainsKey(strDefaultUom) Then
            ' For example, ProductTypeOrder "CTN" with a translation entry for "CTN" returns that
            ' entry's ToUom; without an entry "CTN" is returned as it is.
            Return dicUomTranslations(strDefaultUom).ToUom
        Else
            Return strDefaultUom
        End If
    End Function

    ''' <summary>
    ''' Chooses the ex-tax price for the supplier mode and wraps it in a PriceSet. The result is
    ''' Nothing when no price is available, and callers treat that as skipping the product.
    ''' </summary>
    Private Shared Function GetSmsWebOrdersPrice(ByVal ppProduct As ProductPair, ByVal swsmMode As SMSWebSupplierMode, ByVal decTaxRate As Decimal, ByVal blnIncludeBasePriceInRetailReady As Boolean) As PriceSet

        Dim decPriceExTax As Decimal? = Nothing
        Dim psPriceSet As PriceSet = Nothing

        Select Case swsmMode
            Case SMSWebSupplierMode.Wholesale
                ' Wholesale mode and every mode not listed use the SMS ProductPrice, and a Nothing
                ' there yields a Nothing result.
                decPriceExTax = ppProduct.SmsProduct.ProductPrice
            Case SMSWebSupplierMode.RetailReady
                ' In RetailReady mode, the first IXRORIO retail price from 1 to 10 that has a value
                ' greater than zero wins. For example, Price1 = 0, Price2 = null and Price3 = 4.50
                ' give 4.50.
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice1.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice1.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice1
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice2.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice2.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice2
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice3.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice3.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice3
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice4.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice4.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice4
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice5.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice5.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice5
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice6.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice6.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice6
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice7.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice7.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice7
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice8.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice8.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice8
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice9.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice9.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice9
                End If
                If Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice10.HasValue AndAlso ppProduct.IxrorioProduct.PriceRetailPrice10.Value > 0 Then
                    decPriceExTax = ppProduct.IxrorioProduct.PriceRetailPrice10
                End If
                ' The IXRORIO base price is used only as a last resort and only when the supplier
                ' allows it. Unlike the retail prices, it is not required to be positive.
                If blnIncludeBasePriceInRetailReady AndAlso Not decPriceExTax.HasValue AndAlso ppProduct.IxrorioProduct.ProductPrice.HasValue Then
                    decPriceExTax = ppProduct.IxrorioProduct.ProductPrice
                End If
            Case Else
                decPriceExTax = ppProduct.SmsProduct.ProductPrice
        End Select

        If decPriceExTax.HasValue Then
            ' The tax flag always comes from the SMS record, even when the price itself came from
            ' IXRORIO in RetailReady mode.
            psPriceSet = CreatePriceSet(decPriceExTax.Value, ppProduct.SmsProduct.ProductTax.GetValueOrDefault, decTaxRate)
        End If

        Return psPriceSet
    End Function
    ''' <summary>
    ''' A price level above zero selects the SMS record's indexed price for that level. No level,
    ''' zero or a negative level falls back to ProductPrice.
    ''' </summary>
    Private Shared Function GetPriceLevelPrice(ByVal spProduct As DbSmsProduct, ByVal intPriceLevel As Integer?, ByVal decTaxRate As Decimal) As PriceSet

        Dim decPriceExTax As Decimal

        If intPriceLevel.HasValue AndAlso intPriceLevel.Value > 0 Then
            ' The level is passed to the record's default indexer; what each level maps to is
            ' decided by DbSmsProduct.
            decPriceExTax = spProduct(intPriceLevel)
        Else
            decPriceExTax = spProduct.ProductPrice
        End If

        Return CreatePriceSet(decPriceExTax, spProduct.ProductTax.GetValueOrDefault, decTaxRate)
    End Function

    ''' <summary>
    ''' The tax rate is applied as a fraction: 10.00 taxable at rate 0.1 gives 11.00 inc, 1.00 tax
    ''' and 10.00 ex. Untaxed gives 10.00, 0 and 10.00. No rounding is applied, so 9.99 at rate 0.1
    ''' gives 10.989.
    ''' </summary>
    Private Shared Function CreatePriceSet(ByVal decPriceExTax As Decimal, ByVal blnTaxable As Boolean, ByVal decTaxRate As Decimal) As PriceSet
        Dim decPriceIncTax As Decimal

        If blnTaxable Then
            decPriceIncTax = decPriceExTax * (1 + decTaxRate)
        Else
            decPriceIncTax = decPriceExTax
        End If

        ' Tax is derived as a difference, so ex-tax plus tax always equals inc-tax exactly.
        Dim decPriceTax As Decimal = decPriceIncTax - decPriceExTax


        Return New PriceSet(decPriceExTax, decPriceTax, decPriceIncTax)
    End Function

    ''' <summary>
    ''' Reads the pricing level of one company. The connection must already be open, because
    ''' ExecuteReader needs an open connection.
    ''' </summary>
    Private Shared Function GetCompanyPriceLevel(ByVal scSmsConnection As SqlClient.SqlConnection, ByVal intCompanyID As Integer) As Integer

        Dim CommandText As String = "SELECT [CompanyPricingLevel] FROM [Company] WHERE [CompanyID] = @CompanyID"

        Using scmdCompany As SqlClient.SqlCommand = New SqlClient.SqlCommand(CommandText, scSmsConnection)
            ' The ID goes in as a typed parameter rather than being joined into the SQL text.
            scmdCompany.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID

            Using sdrCompany As SqlClient.SqlDataReader = scmdCompany.ExecuteReader()
                Try
                    If sdrCompany.Read Then
                        ' Only the first row is read. A NULL pricing level makes CInt throw
                        ' InvalidCastException, which is not wrapped into an ApplicationException.
                        Return CInt(sdrCompany.Item(0))
                    Else
                        Throw New ApplicationException("CompanyID " & intCompanyID & " not found in SMS database")
                    End If

                Finally
                    sdrCompany.Close()
                End Try

            End Using
        End Using


    End Function

#Region " Lookup Functions "


    ''' <summary>
    ''' Produces &lt;Product&gt; with &lt;IxrorioProduct&gt; then &lt;SmsProduct&gt;. Each found lookup
    ''' row is added as a child named after the key field plus "_Data". The translator's template
    ''' depends on these element names.
    ''' </summary>
    Private Shared Function BuildProductHtml(ByVal xtBodyHtmlTranslator As XmlTranslator, ByVal ppProduct As ProductPair, pldLookup As ProductLookupData) As String


        ' The SMS element is built first, but it appears second in the final document.
        Dim xmlSmsProduct As XElement = DataToXml(ppProduct.SmsProduct, "SmsProduct")

        ' ProductTypeID and ProductPackagingID go straight to ContainsKey; the keys further down
        ' are first tested against Nothing. A key that is not found simply adds no _Data child.
        If pldLookup.SmsProductTypeLookup.ContainsKey(ppProduct.SmsProduct.ProductTypeID) Then
            xmlSmsProduct.Add(DataToXml(pldLookup.SmsProductTypeLookup.Item(ppProduct.SmsProduct.ProductTypeID), "ProductTypeID_Data"))
        End If
        If pldLookup.SmsProductPackagingLookup.ContainsKey(ppProduct.SmsProduct.ProductPackagingID) Then
            xmlSmsProduct.Add(DataToXml(pldLookup.SmsProductPackagingLookup.Item(ppProduct.SmsProduct.ProductPackagingID), "ProductPackagingID_Data"))
        End If
        If Not ppProduct.SmsProduct.CompanyTypeID Is Nothing Then
            If pldLookup.SmsCompanyTypeLookup.ContainsKey(ppProduct.SmsProduct.CompanyTypeID) Then
                xmlSmsProduct.Add(DataToXml(pldLookup.SmsCompanyTypeLookup.Item(ppProduct.SmsProduct.CompanyTypeID), "CompanyTypeID_Data"))
            End If
        End If
        If Not ppProduct.SmsProduct.ProductLocationID Is Nothing Then
            If pldLookup.SmsProductLocationLookup.ContainsKey(ppProduct.SmsProduct.ProductLocationID) Then
                xmlSmsProduct.Add(DataToXml(pldLookup.SmsProductLocationLookup.Item(ppProduct.SmsProduct.ProductLocationID), "ProductLocationID_Data"))
            End If
        End If
        If Not ppProduct.SmsProduct.SpecieCode Is Nothing Then
            If pldLookup.SmsSpeciesLookup.ContainsKey(ppProduct.SmsProduct.SpecieCode) Then
                xmlSmsProduct.Add(DataToXml(pldLookup.SmsSpeciesLookup.Item(ppProduct.SmsProduct.SpecieCode), "SpecieCode_Data"))
            End If
        End If
        If Not ppProduct.SmsProduct.ProductAreaID Is Nothing Then
            If pldLookup.SmsProductAreaLookup.ContainsKey(ppProduct.SmsProduct.ProductAreaID) Then
                xmlSmsProduct.Add(DataToXml(pldLookup.SmsProductAreaLookup.Item(ppProduct.SmsProduct.ProductAreaID), "ProductAreaID_Data"))
            End If
        End If
        If Not ppProduct.SmsProduct.ProductGroupID Is Nothing Then
            If pldLookup.SmsProductGroupLookup.ContainsKey(ppProduct.SmsProduct.ProductGroupID) Then
                xmlSmsProduct.Add(DataToXml(pldLookup.SmsProductGroupLookup.Item(ppProduct.SmsProduct.ProductGroupID), "ProductGroupID_Data"))
            End If
        End If
        If Not ppProduct.SmsProduct.PackSizeID Is Nothing Then
            If pldLookup.SmsPackSizeLookup.ContainsKey(ppProduct.SmsProduct.PackSizeID) Then
                xmlSmsProduct.Add(DataToXml(pldLookup.SmsPackSizeLookup.Item(ppProduct.SmsProduct.PackSizeID), "PackSizeID_Data"))
            End If
        End If

        ' The IXRORIO children reuse names such as ProductTypeID_Data, so the translator must tell
        ' them apart by their parent element.
        Dim xmlIxrorioProduct As XElement = DataToXml(ppProduct.IxrorioProduct, "IxrorioProduct")
        If Not ppProduct.IxrorioProduct.ProductTypeID Is Nothing Then
            If pldLookup.IxrorioProductTypeLookup.ContainsKey(ppProduct.IxrorioProduct.ProductTypeID) Then
                xmlIxrorioProduct.Add(DataToXml(pldLookup.IxrorioProductTypeLookup.Item(ppProduct.IxrorioProduct.ProductTypeID), "ProductTypeID_Data"))
            End If
        End If

        If Not ppProduct.IxrorioProduct.SpecieCode Is Nothing Then
            If pldLookup.IxrorioSpeciesLookup.ContainsKey(ppProduct.IxrorioProduct.SpecieCode) Then
                xmlIxrorioProduct.Add(DataToXml(pldLookup.IxrorioSpeciesLookup.Item(ppProduct.IxrorioProduct.SpecieCode), "SpecieCode_Data"))
            End If
        End If
        If Not ppProduct.IxrorioProduct.ProductPackage Is Nothing Then
            If pldLookup.IxrorioPackageLookup.ContainsKey(ppProduct.IxrorioProduct.ProductPackage) Then
                xmlIxrorioProduct.Add(DataToXml(pldLookup.IxrorioPackageLookup.Item(ppProduct.IxrorioProduct.ProductPackage), "ProductPackage_Data"))
            End If
        End If
        If Not ppProduct.IxrorioProduct.ProductLocationID Is Nothing Then
            If pldLookup.IxrorioProductLocationLookup.ContainsKey(ppProduct.IxrorioProduct.ProductLocationID) Then
                xmlIxrorioProduct.Add(DataToXml(pldLookup.IxrorioProductLocationLookup.Item(ppProduct.IxrorioProduct.ProductLocationID), "ProductLocationID_Data"))
            End If
        End If
        If Not ppProduct.IxrorioProduct.ProductCategoryID Is Nothing Then
            If pldLookup.IxrorioProductCategoryLookup.ContainsKey(ppProduct.IxrorioProduct.ProductCategoryID) Then
                xmlIxrorioProduct.Add(DataToXml(pldLookup.IxrorioProductCategoryLookup.Item(ppProduct.IxrorioProduct.ProductCategoryID), "ProductCategoryID_Data"))
            End If
        End If

        ' The IXRORIO element comes before the SMS element under the Product root.
        Dim xmlDocument As XDocument = New XDocument(New XElement("Product", xmlIxrorioProduct, xmlSmsProduct))

        ' Translate must run before Body is read, because Body returns the output of the last
        ' translation.
        xtBodyHtmlTranslator.Translate(xmlDocument)

        Return xtBodyHtmlTranslator.Body
    End Function

    ''' <summary>
    ''' Writes one child element per public instance property that takes no index, named after
    ''' the property. A Nothing value gives an empty element. GetProperties does not promise any
    ''' particular order, so element order is not guaranteed.
    ''' </summary>
    Private Shared Function DataToXml(ByVal objModel As Object, ByVal strName As String) As XElement

        ' The element is named from strName, so the same routine serves records and lookup rows
        ' alike.
        Dim xmlReservationData As XElement = New XElement(strName)

        For Each piProperty As Reflection.PropertyInfo In objModel.GetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            ' Indexed properties are skipped because GetValue needs index arguments for them and
            ' would throw.
            If piProperty.GetIndexParameters().Length = 0 Then
                xmlReservationData.Add(New XElement(piProperty.Name, piProperty.GetValue(objModel)))
            End If
        Next

        Return xmlReservationData
    End Function

#End Region

#Region " Get File MD Functions "


    ''' <summary>
    ''' Returns the MD5 of the file at strPath together with that path, using a cached hash from the
    ''' alternate stream when the cache is not stale. Any failure outside the cache handling returns
    ''' the default tuple, with both items Nothing.
    ''' </summary>
    Private Shared Function GetFileMD5(ByVal strPath As String) As (Byte(), String)


        Dim MD5Data As Byte() = Nothing


        Try


            Dim fiProduct As FileInfo = New FileInfo(strPath)

            Dim blnAlternateStreamExists As Boolean = False
            Dim intTimestamp As Long
            Try
                ' Any failure while listing or reading the cache is caught below and leads to a
                ' fresh hash instead of an error.
                For Each strStreamName As String In AlternateFileStreams.GetFileStreamNames(strPath)
                    If strStreamName = ALTERNATE_MD5_STREAM_NAME Then
                        blnAlternateStreamExists = True
                        Exit For
                    End If
                Next

                If blnAlternateStreamExists Then
                    Using fsAlternate As FileStream = AlternateFileStreams.CreateAlternateFileStream(strPath, ALTERNATE_MD5_STREAM_NAME, FileMode.Open, FileAccess.Read, FileShare.None)
                        Using brAlternate As BinaryReader = New BinaryReader(fsAlternate)

                            ' This read layout must match the write further down: an Int64 of
                            ' ticks followed by the 16 hash bytes.
                            intTimestamp = brAlternate.ReadInt64
                            MD5Data = brAlternate.ReadBytes(16)

                        End Using
                    End Using

                    ' The stored ticks came from Date.UtcNow, so comparing them with
                    ' LastWriteTimeUtc compares UTC with UTC.
                    Dim datLastWritten As Date = New Date(intTimestamp)
                    ' The cache counts as stale only if the file was written more than five
                    ' seconds after it. A cache stamped 10:00:00 still holds for a write at
                    ' 10:00:04, but a write at 10:00:06 forces a new hash.
                    If datLastWritten.AddSeconds(5) < fiProduct.LastWriteTimeUtc Then
                        MD5Data = Nothing
                    End If
                End If

            Catch ex As Exception
                ' The hash is recomputed below.
            End Try

            If MD5Data Is Nothing Then

                ' The whole file is read into memory to hash it, so memory use grows with the size
                ' of the image.
                Dim bufPath As Byte() = File.ReadAllBytes(strPath)

                Using md5Alg As MD5 = MD5.Create
                    MD5Data = md5Alg.ComputeHash(bufPath)
                End Using

                ' Save MD5 code to alternate stream as a cache optimisation.
                Try
                    ' The timestamp is taken before the stream is written, so the cache time never
                    ' comes after the moment the hash was computed.
                    Dim datLastWritten As Date = Date.UtcNow
                    Using fsAlternate As FileStream = AlternateFileStreams.CreateAlternateFileStream(strPath, ALTERNATE_MD5_STREAM_NAME, FileMode.Create, FileAccess.Write, FileShare.None)
                        Using brAlternate As BinaryWriter = New BinaryWriter(fsAlternate)

                            brAlternate.Write(datLastWritten.Ticks)
                            brAlternate.Write(MD5Data)

                        End Using
                    End Using

                Catch ex As Exception
                    ' The hash is returned without its cache.
                End Try
            End If

            ' The input path is returned unchanged next to the hash so the caller can keep both
            ' together.
            Return (MD5Data, strPath)

        Catch
            ' Nothing for a value tuple becomes the default tuple, and the constructors read its
            ' Nothing hash as no image.
            Return Nothing
        End Try

    End Function

#End Region

#Region " Async Routines "

    ''' <summary>
    ''' Does the same work in the same order as LoadForSmsWebOrders and differs only in awaiting
    ''' LoadAsync for the units of measure, so any change to one must be repeated in the other.
    ''' </summary>
    Public Shared Async Function LoadForSmsWebOrdersAsync(ByVal scSmsConnection As SqlClient.SqlConnection, ByVal lstProducts As List(Of ProductPair), ByVal dicUomTranslations As Dictionary(Of String, LocalUomTranslation), ByVal dicLocalUnitsOfMeasure As Dictionary(Of Integer, LocalUnitOfMeasure), ByVal pldLookup As ProductLookupData, swsSupplier As SMSWebSupplier, ByVal luomEach As LocalUnitOfMeasure, ByVal luomKilo As LocalUnitOfMeasure) As Task(Of Dictionary(Of Integer, LocalProduct))
        Dim dicProducts As Dictionary(Of Integer, LocalProduct) = New Dictionary(Of Integer, LocalProduct)
        Dim psPriceSet As PriceSet
        Dim strProductName As String
        Dim lstCategories As List(Of String)
        Dim strDefaultUom As String
        Dim dicAllSupplierUnitOfMeasures As Dictionary(Of Integer, List(Of LocalProductUnitOfMeasure)) = Await LocalProductUnitOfMeasure.LoadAsync(scSmsConnection, dicLocalUnitsOfMeasure)

        For Each ppProduct As ProductPair In lstProducts
            psPriceSet = GetSmsWebOrdersPrice(ppProduct, swsSupplier.Mode, swsSupplier.TaxRate, swsSupplier.IncludeBasePriceInRetailReady)
            strProductName = ppProduct.GetName(swsSupplier.ProductNameSource)
            lstCategories = ppProduct.GetCategoriesForWebOrders(swsSupplier.ProductCategorySource, pldLookup)
            strDefaultUom = GetSmsWebOrdersDefaultUom(ppProduct, dicUomTranslations, dicLocalUnitsOfMeasure, swsSupplier.DefaultUomOverride, swsSupplier.ForceDefaultUom, luomEach, luomKilo)

            If Not psPriceSet Is Nothing Then
                Dim newProduct As LocalProduct = New LocalProduct(ppProduct, pldLookup, strProductName, lstCategories, strDefaultUom, Nothing, psPriceSet, swsSupplier.ProductCategorySource)
                If dicAllSupplierUnitOfMeasures.ContainsKey(newProduct.ProductID) Then
                    newProduct.ProductUnitsOfMeasure.AddRange(dicAllSupplierUnitOfMeasures(newProduct.ProductID))
                End If
                ' As in the synchronous version, a duplicate ProductID makes Add throw and ends
                ' the whole load.
                dicProducts.Add(newProduct.ProductID, newProduct)
            End If
        Next

        Return dicProducts
    End Function

#End Region

    ''' <summary>
    ''' Gives, for example, "1234: Beef Mince" for ProductID 1234, and uses the name chosen by the
    ''' loader rather than either source record's own name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1}", ProductID, ProductName)
    End Function
End Class
