' Loads reference tables from two SQL Server connections into in-memory dictionaries and bundles
' them into one object that callers query by ID or code. Load and LoadAsync run the same sequence
' of reads: nine tables from the SMS connection, then six from the Ixrorio connection. Between
' those reads, a product-picture table is read directly and its paths can have a leading prefix
' rewritten. Each finished dictionary is passed to the constructor, which keeps it as given and
' exposes it through a read-only property. After a load the object is filled once and never
' reloaded, so fresh data needs a new Load or LoadAsync call.
Imports Valtatia.Shopify
Imports Valtatia.SMSOrders

Public Class ProductLookupData
    ''' <summary>
    ''' Keyed by ProductTypeID. Like every field here, it is set once in the constructor and never
    ''' reassigned afterwards.
    ''' </summary>
    Private _SmsProductTypeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductType)
    Private _SmsProductPackagingLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductPackaging)
    ''' <summary>
    ''' Keyed by Short, not Integer, because Load keys it by CompanyTypeID. The species lookups at
    ''' fields 10 and 17 use Short for the same reason, being keyed by SpecieCode.
    ''' </summary>
    Private _SmsCompanyTypeLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsCompanyType)
    Private _SmsProductLocationLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductLocation)
    Private _SmsSpeciesLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsSpecies)
    Private _SmsProductAreaLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductArea)
    Private _SmsProductGroupLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductGroup)
    Private _SmsPackSizeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsPackSize)
    ''' <summary>
    ''' Keyed by Guid. This is the only SMS lookup not built with a lambda key: Load fills it
    ''' through modDeclarations.ToDictionary, passing the name "ProductCategoryID".
    ''' </summary>
    Private _SmsProductCategoryLookup As Dictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory)

    Private _IxrorioProductTypeLookup As Dictionary(Of Integer, Valtatia.IxrorioDb.DbIxrorioProductType)
    Private _IxrorioSpeciesLookup As Dictionary(Of Short, Valtatia.IxrorioDb.DbIxrorioSpecies)
    ''' <summary>
    ''' Keyed by the string PackageCode, so a lookup must match the code exactly as it is stored.
    ''' </summary>
    Private _IxrorioPackageLookup As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioPackage)
    Private _IxrorioProductLocationLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductLocation)
    ''' <summary>
    ''' Keyed by Long and built from the name "fldProductCategoryID". That name carries the fld
    ''' prefix, while the SMS category lookup uses "ProductCategoryID".
    ''' </summary>
    Private _IxrorioProductCategoryLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory)
    ''' <summary>
    ''' Maps a product code to its picture path, after the optional prefix rewrite in
    ''' LoadPictureDictionary. Product codes with no picture row, or with a null code or picture,
    ''' are absent.
    ''' </summary>
    Private _ProductImageLookup As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by ProductCode. Load builds it last, after the picture dictionary.
    ''' </summary>
    Private _IxrorioProductAdditional As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioProductAdditional)

    ''' <summary>
    ''' Every property returns the stored dictionary instance itself. ReadOnly stops callers from
    ''' replacing the reference, but whatever callers add or remove changes what every other holder
    ''' of this object sees.
    ''' </summary>
    Public ReadOnly Property SmsProductTypeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductType)
        Get
            Return _SmsProductTypeLookup
        End Get
    End Property

    Public ReadOnly Property SmsProductPackagingLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductPackaging)
        Get
            Return _SmsProductPackagingLookup
        End Get
    End Property

    Public ReadOnly Property SmsCompanyTypeLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsCompanyType)
        Get
            Return _SmsCompanyTypeLookup
        End Get
    End Property

    Public ReadOnly Property SmsProductLocationLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductLocation)
        Get
            Return _SmsProductLocationLookup
        End Get
    End Property

    Public ReadOnly Property SmsSpeciesLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsSpecies)
        Get
            Return _SmsSpeciesLookup
        End Get
    End Property

    Public ReadOnly Property SmsProductAreaLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductArea)
        Get
            Return _SmsProductAreaLookup
        End Get
    End Property

    Public ReadOnly Property SmsProductGroupLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductGroup)
        Get
            Return _SmsProductGroupLookup
        End Get
    End Property

    Public ReadOnly Property SmsPackSizeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsPackSize)
        Get
            Return _SmsPackSizeLookup
        End Get
    End Property

    Public ReadOnly Property SmsProductCategoryLookup As Dictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory)
        Get
            Return _SmsProductCategoryLookup
        End Get
    End Property

    Public ReadOnly Property IxrorioProductTypeLookup As Dictionary(Of Integer, Valtatia.IxrorioDb.DbIxrorioProductType)
        Get
            Return _IxrorioProductTypeLookup
        End Get
    End Property

    Public ReadOnly Property IxrorioSpeciesLookup As Dictionary(Of Short, Valtatia.IxrorioDb.DbIxrorioSpecies)
        Get
            Return _IxrorioSpeciesLookup
        End Get
    End Property

    Public ReadOnly Property IxrorioPackageLookup As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioPackage)
        Get
            Return _IxrorioPackageLookup
        End Get
    End Property

    Public ReadOnly Property IxrorioProductLocationLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductLocation)
        Get
            Return _IxrorioProductLocationLookup
        End Get
    End Property

    Public ReadOnly Property IxrorioProductCategoryLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory)
        Get
            Return _IxrorioProductCategoryLookup
        End Get
    End Property

    Public ReadOnly Property ProductImageLookup As Dictionary(Of String, String)
        Get
            Return _ProductImageLookup
        End Get
    End Property

    Public ReadOnly Property IxrorioProductAdditional As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioProductAdditional)
        Get
            Return _IxrorioProductAdditional
        End Get
    End Property

    ''' <summary>
    ''' Stores each argument by reference without copying or checking it. A null passed here comes
    ''' back as null from the matching property, and changes the caller makes later to a passed
    ''' dictionary show through this object.
    ''' </summary>
    Public Sub New(dicSmsProductTypeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductType),
                   dicSmsProductPackagingLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductPackaging),
                   dicSmsCompanyTypeLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsCompanyType),
                   dicSmsProductLocationLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductLocation),
                   dicSmsSpeciesLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsSpecies),
                   dicSmsProductAreaLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductArea),
                   dicSmsProductGroupLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductGroup),
                   dicSmsPackSizeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsPackSize),
                   dicSmsProductCategoryLookup As Dictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory),
                   dicIxrorioProductTypeLookup As Dictionary(Of Integer, Valtatia.IxrorioDb.DbIxrorioProductType),
                   dicIxrorioSpeciesLookup As Dictionary(Of Short, Valtatia.IxrorioDb.DbIxrorioSpecies),
                   dicIxrorioPackageLookup As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioPackage),
                   dicIxrorioProductLocationLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductLocation),
                   dicIxrorioProductCategoryLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory),
                   dicProductImageLookup As Dictionary(Of String, String),
                   dicIxrorioProductAdditional As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioProductAdditional))

        _SmsProductTypeLookup = dicSmsProductTypeLookup
        _SmsProductPackagingLookup = dicSmsProductPackagingLookup
        _SmsCompanyTypeLookup = dicSmsCompanyTypeLookup
        _SmsProductLocationLookup = dicSmsProductLocationLookup
        _SmsSpeciesLookup = dicSmsSpeciesLookup
        _SmsProductAreaLookup = dicSmsProductAreaLookup
        _SmsProductGroupLookup = dicSmsProductGroupLookup
        _SmsPackSizeLookup = dicSmsPackSizeLookup
        _SmsProductCategoryLookup = dicSmsProductCategoryLookup

        _IxrorioProductTypeLookup = dicIxrorioProductTypeLookup
        _IxrorioSpeciesLookup = dicIxrorioSpeciesLookup
        _IxrorioPackageLookup = dicIxrorioPackageLookup
        _IxrorioProductLocationLookup = dicIxrorioProductLocationLookup
        _IxrorioProductCategoryLookup = dicIxrorioProductCategoryLookup
        _ProductImageLookup = dicProductImageLookup
        _IxrorioProductAdditional = dicIxrorioProductAdditional
    End Sub

    ''' <summary>
    ''' Reads every lookup one after another, SMS first, then Ixrorio, and returns a new instance
    ''' only when every read succeeds. If any read or key build throws, the exception propagates and
    ''' nothing is returned. The two optional arguments go straight to LoadPictureDictionary.
    ''' Leaving the find prefix as Nothing or empty turns the path rewrite off.
    ''' </summary>
    Public Shared Function Load(scSmsConnection As SqlClient.SqlConnection, scIxrorioConnection As SqlClient.SqlConnection, Optional strProductImagePathFind As String = Nothing, Optional strProductImagePathReplace As String = Nothing) As ProductLookupData
        Dim dicSmsProductTypeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductType)
        Dim dicSmsProductPackagingLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductPackaging)
        Dim dicSmsCompanyTypeLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsCompanyType)
        Dim dicSmsProductLocationLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductLocation)
        Dim dicSmsSpeciesLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsSpecies)
        Dim dicSmsProductAreaLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductArea)
        Dim dicSmsProductGroupLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductGroup)
        Dim dicSmsPackSizeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsPackSize)
        Dim dicSmsProductCategoryLookup As Dictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory)

        Dim dicIxrorioProductTypeLookup As Dictionary(Of Integer, Valtatia.IxrorioDb.DbIxrorioProductType)
        Dim dicIxrorioSpeciesLookup As Dictionary(Of Short, Valtatia.IxrorioDb.DbIxrorioSpecies)
        Dim dicIxrorioPackageLookup As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioPackage)
        Dim dicIxrorioProductLocationLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductLocation)
        Dim dicIxrorioProductCategoryLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory)
        Dim dicProductImageLookup As Dictionary(Of String, String)
        Dim dicIxrorioProductAdditional As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioProductAdditional)

        ' Enumerable.ToDictionary throws ArgumentException if two rows share a key, so a duplicate
        ' ProductTypeID in the table stops the whole load. Every other lambda-keyed lookup below
        ' has the same rule.
        dicSmsProductTypeLookup = Valtatia.SMSOrders.DbSmsProductType.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.ProductTypeID)

        dicSmsProductPackagingLookup = Valtatia.SMSOrders.DbSmsProductPackaging.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.ProductPackagingID)

        dicSmsCompanyTypeLookup = Valtatia.SMSOrders.DbSmsCompanyType.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.CompanyTypeID)

        dicSmsProductLocationLookup = Valtatia.SMSOrders.DbSmsProductLocation.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.ProductLocationID)

        dicSmsSpeciesLookup = Valtatia.SMSOrders.DbSmsSpecies.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.SpecieCode)

        dicSmsProductAreaLookup = Valtatia.SMSOrders.DbSmsProductArea.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.ProductAreaID)

        dicSmsProductGroupLookup = Valtatia.SMSOrders.DbSmsProductGroup.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.ProductGroupID)

        dicSmsPackSizeLookup = Valtatia.SMSOrders.DbSmsPackSize.LoadAll(scSmsConnection, Nothing).ToDictionary(Function(r) r.PackSizeID)

        ' Category rows go through modDeclarations.ToDictionary with the key given as a property
        ' name string. The type arguments fix the key as Guid and the value as
        ' DbSmsProductCategory.
        dicSmsProductCategoryLookup = modDeclarations.ToDictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory)(Valtatia.SMSOrders.DbSmsProductCategory.LoadAll(scSmsConnection, Nothing), "ProductCategoryID")

        dicIxrorioProductTypeLookup = Valtatia.IxrorioDb.DbIxrorioProductType.LoadAll(scIxrorioConnection, Nothing).ToDictionary(Function(r) r.ProductTypeID)

        dicIxrorioSpeciesLookup = Valtatia.IxrorioDb.DbIxrorioSpecies.LoadAll(scIxrorioConnection, Nothing).ToDictionary(Function(r) r.SpecieCode)

        dicIxrorioPackageLookup = Valtatia.IxrorioDb.DbIxrorioPackage.LoadAll(scIxrorioConnection, Nothing).ToDictionary(Function(r) r.PackageCode)

        dicIxrorioProductLocationLookup = Valtatia.IxrorioDb.DbIxrorioProductLocation.LoadAll(scIxrorioConnection, Nothing).ToDictionary(Function(r) r.ProductLocationID)

        ' Same helper as the SMS categories, but with a Long key and the name
        ' "fldProductCategoryID". The Of types and the name string must stay consistent with each
        ' other.
        dicIxrorioProductCategoryLookup = modDeclarations.ToDictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory)(Valtatia.IxrorioDb.DbIxrorioProductCategory.LoadAll(scIxrorioConnection, Nothing), "fldProductCategoryID")

        ' Only the picture table is read by code in this class, not through a LoadAll method. It
        ' uses the Ixrorio connection and receives the caller's find and replace prefixes
        ' unchanged.
        dicProductImageLookup = ProductLookupData.LoadPictureDictionary(scIxrorioConnection, strProductImagePathFind, strProductImagePathReplace)

        ' Keyed by ProductCode. A repeated product code in this table throws, unlike the picture
        ' table, where repeats are skipped.
        dicIxrorioProductAdditional = Valtatia.IxrorioDb.DbIxrorioProductAdditional.LoadAll(scIxrorioConnection, Nothing).ToDictionary(Function(r) r.ProductCode)

        ' The argument order must match the constructor's parameter order exactly. Several
        ' neighbouring parameters share a type, for example the Integer-keyed SMS lookups, so
        ' swapping two of them would still compile but would store the wrong tables.
        Return New ProductLookupData(dicSmsProductTypeLookup,
                                     dicSmsProductPackagingLookup,
                                     dicSmsCompanyTypeLookup,
                                     dicSmsProductLocationLookup,
                                     dicSmsSpeciesLookup,
                                     dicSmsProductAreaLookup,
                                     dicSmsProductGroupLookup,
                                     dicSmsPackSizeLookup,
                                     dicSmsProductCategoryLookup,
                                     dicIxrorioProductTypeLookup,
                                     dicIxrorioSpeciesLookup,
                                     dicIxrorioPackageLookup,
                                     dicIxrorioProductLocationLookup,
                                     dicIxrorioProductCategoryLookup,
                                     dicProductImageLookup,
                                     dicIxrorioProductAdditional)
    End Function

    ''' <summary>
    ''' Builds a product-code-to-picture-path dictionary from the ProductPicture table. Null rows
    ''' are skipped, only the first row per code is kept, and an optional case-insensitive prefix
    ''' swap is applied. The connection must already be open for ExecuteReader to succeed.
    ''' </summary>
    Private Shared Function LoadPictureDictionary(scIxrorioConnection As SqlClient.SqlConnection, strProductImagePathFind As String, strProductImagePathReplace As String) As Dictionary(Of String, String)
        Dim dic As Dictionary(Of String, String)
        Dim hasFindPath As Boolean

        dic = New Dictionary(Of String, String)()
        ' Computed once before the loop. A Nothing or empty find prefix disables the rewrite,
        ' which matters because StartsWith with an empty string would match every path.
        hasFindPath = Not String.IsNullOrEmpty(strProductImagePathFind)

        ' Reads the columns by position, code first and picture second. The code below depends on
        ' that order through rs(0) and rs(1). There is no ORDER BY, so which duplicate comes first
        ' depends on the order the server returns rows.
        Dim strSql As String = "SELECT [fldProductCode], [fldProductPicture] FROM [ProductPicture]"

        Using cmd = New SqlClient.SqlCommand(strSql, scIxrorioConnection)
            ' CommandTimeout is in seconds. A query that runs longer than 15 seconds raises a
            ' SqlException, and that exception reaches the caller of Load.
            cmd.CommandTimeout = 15
            Using rs As SqlClient.SqlDataReader = cmd.ExecuteReader()
                Dim strProductCode As String
                Dim strProductPicture As String

                Try
                    Do While rs.Read()
                        ' A row is skipped entirely if either its code or its picture is DBNull,
                        ' so a product with a null picture never gets an entry.
                        If Not rs.IsDBNull(0) AndAlso Not rs.IsDBNull(1) Then
                            strProductCode = rs(0)
                            strProductPicture = rs(1)

                            ' The first row for a code wins, and later rows with the same code are
                            ' ignored rather than throwing. The default string comparer is
                            ' case-sensitive, so "AB1" and "ab1" are kept as separate entries.
                            If Not dic.ContainsKey(strProductCode) Then
                                ' The prefix match ignores case, while the product-code keys do
                                ' not. For example, with find "X:\old\" the path "x:\OLD\a.jpg"
                                ' still matches.
                                If hasFindPath AndAlso strProductPicture.StartsWith(strProductImagePathFind, StringComparison.OrdinalIgnoreCase) Then
                                    ' Cuts find.Length characters off the front and puts the
                                    ' replacement in their place. With find "X:\old\" (7
                                    ' characters) and replace "Y:\new\", the path "x:\OLD\a.jpg"
                                    ' becomes "Y:\new\a.jpg". If the replacement is Nothing, VB's
                                    ' & treats it as an empty string, giving "a.jpg".
                                    strProductPicture = strProductImagePathReplace & strProductPicture.Substring(strProductImagePathFind.Length)
                                End If
                                ' The key is known to be absent at this point, so Add cannot throw
                                ' for a duplicate key.
                                dic.Add(strProductCode, strProductPicture)
                            End If
                        End If
                    Loop
                Finally
                    ' Closes the reader even if a row conversion throws partway through the loop.
                    ' The enclosing Using blocks then dispose the reader and the command.
                    rs.Close()
                End Try
            End Using
        End Using

        ' Returns an empty dictionary, not Nothing, when the table has no usable rows.
        Return dic
    End Function

    ''' <summary>
    ''' Asynchronous counterpart of Load: the same tables, keys, order and picture handling. Each
    ''' read is awaited before the next starts, so only one command is active on each connection at
    ''' any moment. A failure in any await faults the returned task, and no instance is produced.
    ''' </summary>
    Public Shared Async Function LoadAsync(scSmsConnection As SqlClient.SqlConnection, scIxrorioConnection As SqlClient.SqlConnection, Optional strProductImagePathFind As String = Nothing, Optional strProductImagePathReplace As String = Nothing) As Task(Of ProductLookupData)
        Dim dicSmsProductTypeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductType)
        Dim dicSmsProductPackagingLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductPackaging)
        Dim dicSmsCompanyTypeLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsCompanyType)
        Dim dicSmsProductLocationLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductLocation)
        Dim dicSmsSpeciesLookup As Dictionary(Of Short, Valtatia.SMSOrders.DbSmsSpecies)
        Dim dicSmsProductAreaLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductArea)
        Dim dicSmsProductGroupLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsProductGroup)
        Dim dicSmsPackSizeLookup As Dictionary(Of Integer, Valtatia.SMSOrders.DbSmsPackSize)
        Dim dicSmsProductCategoryLookup As Dictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory)

        Dim dicIxrorioProductTypeLookup As Dictionary(Of Integer, Valtatia.IxrorioDb.DbIxrorioProductType)
        Dim dicIxrorioSpeciesLookup As Dictionary(Of Short, Valtatia.IxrorioDb.DbIxrorioSpecies)
        Dim dicIxrorioPackageLookup As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioPackage)
        Dim dicIxrorioProductLocationLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductLocation)
        Dim dicIxrorioProductCategoryLookup As Dictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory)
        Dim dicProductImageLookup As Dictionary(Of String, String)
        Dim dicIxrorioProductAdditional As Dictionary(Of String, Valtatia.IxrorioDb.DbIxrorioProductAdditional)

        ' Await sits inside the parentheses so that ToDictionary runs on the loaded rows, not on
        ' the task. Duplicate keys throw here just as they do in Load.
        dicSmsProductTypeLookup = (Await Valtatia.SMSOrders.DbSmsProductType.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.ProductTypeID)

        dicSmsProductPackagingLookup = (Await Valtatia.SMSOrders.DbSmsProductPackaging.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.ProductPackagingID)

        dicSmsCompanyTypeLookup = (Await Valtatia.SMSOrders.DbSmsCompanyType.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.CompanyTypeID)

        dicSmsProductLocationLookup = (Await Valtatia.SMSOrders.DbSmsProductLocation.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.ProductLocationID)

        dicSmsSpeciesLookup = (Await Valtatia.SMSOrders.DbSmsSpecies.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.SpecieCode)

        dicSmsProductAreaLookup = (Await Valtatia.SMSOrders.DbSmsProductArea.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.ProductAreaID)

        dicSmsProductGroupLookup = (Await Valtatia.SMSOrders.DbSmsProductGroup.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.ProductGroupID)

        dicSmsPackSizeLookup = (Await Valtatia.SMSOrders.DbSmsPackSize.LoadAllAsync(scSmsConnection, Nothing)).ToDictionary(Function(r) r.PackSizeID)

        ' The await is written inline as the helper's first argument. The name string
        ' "ProductCategoryID" must stay the same as in Load, so that both paths key categories the
        ' same way.
        dicSmsProductCategoryLookup = modDeclarations.ToDictionary(Of System.Guid, Valtatia.SMSOrders.DbSmsProductCategory)(Await Valtatia.SMSOrders.DbSmsProductCategory.LoadAllAsync(scSmsConnection, Nothing), "ProductCategoryID")

        dicIxrorioProductTypeLookup = (Await Valtatia.IxrorioDb.DbIxrorioProductType.LoadAllAsync(scIxrorioConnection, Nothing)).ToDictionary(Function(r) r.ProductTypeID)

        dicIxrorioSpeciesLookup = (Await Valtatia.IxrorioDb.DbIxrorioSpecies.LoadAllAsync(scIxrorioConnection, Nothing)).ToDictionary(Function(r) r.SpecieCode)

        dicIxrorioPackageLookup = (Await Valtatia.IxrorioDb.DbIxrorioPackage.LoadAllAsync(scIxrorioConnection, Nothing)).ToDictionary(Function(r) r.PackageCode)

        dicIxrorioProductLocationLookup = (Await Valtatia.IxrorioDb.DbIxrorioProductLocation.LoadAllAsync(scIxrorioConnection, Nothing)).ToDictionary(Function(r) r.ProductLocationID)

        dicIxrorioProductCategoryLookup = modDeclarations.ToDictionary(Of Long, Valtatia.IxrorioDb.DbIxrorioProductCategory)(Await Valtatia.IxrorioDb.DbIxrorioProductCategory.LoadAllAsync(scIxrorioConnection, Nothing), "fldProductCategoryID")

        ' Uses the asynchronous picture reader. Its filtering, first-row-wins and prefix rules
        ' match LoadPictureDictionary, so a change to one of these methods should be made in the
        ' other as well.
        dicProductImageLookup = Await ProductLookupData.LoadPictureDictionaryAsync(scIxrorioConnection, strProductImagePathFind, strProductImagePathReplace)

        dicIxrorioProductAdditional = (Await Valtatia.IxrorioDb.DbIxrorioProductAdditional.LoadAllAsync(scIxrorioConnection, Nothing)).ToDictionary(Function(r) r.ProductCode)

        ' The same argument order as Load's constructor call. The two methods must stay aligned
        ' with the constructor's parameter list.
        Return New ProductLookupData(dicSmsProductTypeLookup,
                                     dicSmsProductPackagingLookup,
                                     dicSmsCompanyTypeLookup,
                                     dicSmsProductLocationLookup,
                                     dicSmsSpeciesLookup,
                                     dicSmsProductAreaLookup,
                                     dicSmsProductGroupLookup,
                                     dicSmsPackSizeLookup,
                                     dicSmsProductCategoryLookup,
                                     dicIxrorioProductTypeLookup,
                                     dicIxrorioSpeciesLookup,
                                     dicIxrorioPackageLookup,
                                     dicIxrorioProductLocationLookup,
                                     dicIxrorioProductCategoryLookup,
                                     dicProductImageLookup,
                                     dicIxrorioProductAdditional)
    End Function

    ''' <summary>
    ''' Mirrors LoadPictureDictionary row for row, but opens and reads the result set
    ''' asynchronously. It returns the same product-code-to-path dictionary, applying the same null
    ''' skipping, duplicate skipping and prefix replacement.
    ''' </summary>
    Private Shared Async Function LoadPictureDictionaryAsync(scIxrorioConnection As SqlClient.SqlConnection, strProductImagePathFind As String, strProductImagePathReplace As String) As Task(Of Dictionary(Of String, String))
        Dim dic As Dictionary(Of String, String)
        Dim hasFindPath As Boolean

        dic = New Dictionary(Of String, String)()
        hasFindPath = Not String.IsNullOrEmpty(strProductImagePathFind)

        Dim strSql As String = "SELECT [fldProductCode], [fldProductPicture] FROM [ProductPicture]"

        Using cmd = New SqlClient.SqlCommand(strSql, scIxrorioConnection)
            cmd.CommandTimeout = 15
            ' ExecuteReaderAsync still needs an open connection. The 15-second CommandTimeout set
            ' above applies to this query too.
            Using rs As SqlClient.SqlDataReader = Await cmd.ExecuteReaderAsync()
                Dim strProductCode As String
                Dim strProductPicture As String

                Try
                    ' ReadAsync is awaited for each row. The column reads that follow use the
                    ' synchronous IsDBNull and the indexer on a row that is already loaded.
                    While Await rs.ReadAsync
                        If Not rs.IsDBNull(0) AndAlso Not rs.IsDBNull(1) Then
                            strProductCode = rs(0)
                            strProductPicture = rs(1)

                            ' Same rule as the synchronous version: the first row seen per code is
                            ' kept, and the comparison is case-sensitive.
                            If Not dic.ContainsKey(strProductCode) Then
                                If hasFindPath AndAlso strProductPicture.StartsWith(strProductImagePathFind, StringComparison.OrdinalIgnoreCase) Then
                                    strProductPicture = strProductImagePathReplace & strProductPicture.Substring(strProductImagePathFind.Length)
                                End If
                                dic.Add(strProductCode, strProductPicture)
                            End If
                        End If
                    End While
                Finally
                    ' Closes the reader when the loop ends and also when a row throws, before the
                    ' Using blocks dispose the reader and the command.
                    rs.Close()
                End Try
            End Using
        End Using

        Return dic
    End Function

End Class
