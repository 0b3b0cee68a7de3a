Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Holds one row of the [Product] table. CreateSelect builds the query, the Load methods run it and
''' turn each row into an object through the reader constructor, and the property setters keep the
''' fields, the dirty flag and PropertyChanged listeners in step.
''' </summary>
Public Class DbSmsProduct
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' A record made here starts marked new and not dirty. Its numbers are zero, its Booleans
    ''' False, and its strings and nullable fields Nothing until a setter changes them.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns 0, 3, 4 and 7 are converted without a DBNull check. A NULL in any of them makes
        ' CInt, CBool or CDec throw, so LoadFromCommandList stops with that exception instead of
        ' returning a list.
        m_intProductID = CInt(drReader(0))
        ' The If yields Object here and CStr turns Nothing into Nothing, so a NULL text column is
        ' stored as Nothing.
        m_strProductPLUCode = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_strProductDescription = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
        m_blnProductInactive = CBool(drReader(3))
        m_decProductPrice = CDec(drReader(4))
        ' Wrapping the value in New Decimal? gives both branches of the If the type Decimal?.
        ' Without it the Nothing branch would be read as Decimal and a NULL would load as 0
        ' instead of Nothing.
        m_decProductCost = If(drReader.IsDBNull(5), Nothing, New Decimal?(CDec(drReader(5))))
        m_blnProductTax = If(drReader.IsDBNull(6), Nothing, New Boolean?(CBool(drReader(6))))
        m_blnProductWeightBased = CBool(drReader(7))
        m_decProductWeight = If(drReader.IsDBNull(8), Nothing, New Decimal?(CDec(drReader(8))))
        ' Both branches are String here, so a NULL stays Nothing without the Object detour used
        ' for the other text columns.
        m_strProductTypeOrder = If(drReader.IsDBNull(9), Nothing, CStr(drReader(9)))
        ' DirectCast only unboxes, so the column must arrive as a Guid. Any other runtime type
        ' throws InvalidCastException rather than being converted.
        m_gProductCategoryID = If(drReader.IsDBNull(10), Nothing, New Guid?(DirectCast(drReader(10), Guid)))
        m_intProductGroupID = If(drReader.IsDBNull(11), Nothing, New Integer?(CInt(drReader(11))))
        m_intProductLocationID = If(drReader.IsDBNull(12), Nothing, New Integer?(CInt(drReader(12))))
        m_intProductAreaID = If(drReader.IsDBNull(13), Nothing, New Integer?(CInt(drReader(13))))
        ' CShort narrows the value, and a stored number outside the Short range throws
        ' OverflowException while the row is read.
        m_shtSpecieCode = If(drReader.IsDBNull(14), Nothing, New Short?(CShort(drReader(14))))
        m_intProductTypeID = If(drReader.IsDBNull(15), Nothing, New Integer?(CInt(drReader(15))))
        m_intProductPackagingID = If(drReader.IsDBNull(16), Nothing, New Integer?(CInt(drReader(16))))
        m_intPackSizeID = If(drReader.IsDBNull(17), Nothing, New Integer?(CInt(drReader(17))))
        m_shtCompanyTypeID = If(drReader.IsDBNull(18), Nothing, New Short?(CShort(drReader(18))))
        m_intUnitOfMeasureID = If(drReader.IsDBNull(19), Nothing, New Integer?(CInt(drReader(19))))
        m_strProductBrandName = CStr(If(drReader.IsDBNull(20), Nothing, drReader(20)))
        m_strProductCustomText1 = CStr(If(drReader.IsDBNull(21), Nothing, drReader(21)))
        m_strProductCustomText2 = CStr(If(drReader.IsDBNull(22), Nothing, drReader(22)))
        m_strProductCustomText3 = CStr(If(drReader.IsDBNull(23), Nothing, drReader(23)))
        m_strProductCustomText4 = CStr(If(drReader.IsDBNull(24), Nothing, drReader(24)))
        m_strProductCustomText5 = CStr(If(drReader.IsDBNull(25), Nothing, drReader(25)))
        m_strCyhperType = CStr(If(drReader.IsDBNull(26), Nothing, drReader(26)))
        ' Columns 27 to 36 fill price levels 1 to 10 in order. PriceLevels rebuilds the same order
        ' from the fields, so both lists must move together if a level is added.
        m_decPriceLvl1 = If(drReader.IsDBNull(27), Nothing, New Decimal?(CDec(drReader(27))))
        m_decPriceLvl2 = If(drReader.IsDBNull(28), Nothing, New Decimal?(CDec(drReader(28))))
        m_decPriceLvl3 = If(drReader.IsDBNull(29), Nothing, New Decimal?(CDec(drReader(29))))
        m_decPriceLvl4 = If(drReader.IsDBNull(30), Nothing, New Decimal?(CDec(drReader(30))))
        m_decPriceLvl5 = If(drReader.IsDBNull(31), Nothing, New Decimal?(CDec(drReader(31))))
        m_decPriceLvl6 = If(drReader.IsDBNull(32), Nothing, New Decimal?(CDec(drReader(32))))
        m_decPriceLvl7 = If(drReader.IsDBNull(33), Nothing, New Decimal?(CDec(drReader(33))))
        m_decPriceLvl8 = If(drReader.IsDBNull(34), Nothing, New Decimal?(CDec(drReader(34))))
        m_decPriceLvl9 = If(drReader.IsDBNull(35), Nothing, New Decimal?(CDec(drReader(35))))
        m_decPriceLvl10 = If(drReader.IsDBNull(36), Nothing, New Decimal?(CDec(drReader(36))))
        ' Column 37 is the last one CreateSelect selects. A new column has to be appended to that
        ' SELECT list and read here at the same position.
        m_decProductMinPrice = If(drReader.IsDBNull(37), Nothing, New Decimal?(CDec(drReader(37))))
    End Sub

    ''' <summary>
    ''' Raised by every property setter after the field has changed, never when the new value equals
    ''' the old one.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached. The name passed must match the property
    ''' name exactly so that bound listeners refresh the right value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Applied by CreateSelect as CommandTimeout, which SqlCommand counts in seconds, to every
    ''' command it builds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' One backing field per selected column, in the SELECT order. Nullable value types mark the
    ''' columns the reader constructor accepts as NULL.
    ''' </summary>
    Private m_intProductID As Integer
    Private m_strProductPLUCode As String
    Private m_strProductDescription As String
    Private m_blnProductInactive As Boolean
    Private m_decProductPrice As Decimal
    Private m_decProductCost As Decimal?
    Private m_blnProductTax As Boolean?
    Private m_blnProductWeightBased As Boolean
    Private m_decProductWeight As Decimal?
    Private m_strProductTypeOrder As String
    Private m_gProductCategoryID As Guid?
    Private m_intProductGroupID As Integer?
    Private m_intProductLocationID As Integer?
    Private m_intProductAreaID As Integer?
    Private m_shtSpecieCode As Short?
    Private m_intProductTypeID As Integer?
    Private m_intProductPackagingID As Integer?
    Private m_intPackSizeID As Integer?
    Private m_shtCompanyTypeID As Short?
    Private m_intUnitOfMeasureID As Integer?
    Private m_strProductBrandName As String
    Private m_strProductCustomText1 As String
    Private m_strProductCustomText2 As String
    Private m_strProductCustomText3 As String
    Private m_strProductCustomText4 As String
    Private m_strProductCustomText5 As String
    Private m_strCyhperType As String
    Private m_decPriceLvl1 As Decimal?
    Private m_decPriceLvl2 As Decimal?
    Private m_decPriceLvl3 As Decimal?
    Private m_decPriceLvl4 As Decimal?
    Private m_decPriceLvl5 As Decimal?
    Private m_decPriceLvl6 As Decimal?
    Private m_decPriceLvl7 As Decimal?
    Private m_decPriceLvl8 As Decimal?
    Private m_decPriceLvl9 As Decimal?
    Private m_decPriceLvl10 As Decimal?
    Private m_decProductMinPrice As Decimal?
    ''' <summary>
    ''' True for records made with the public constructor, False for rows read through the reader
    ''' constructor.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except ProductID's when a value actually changes. The reader constructor
    ''' leaves it False.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(value As Integer)
            ' Changing the key raises PropertyChanged but, unlike the other setters, leaves
            ' m_blnIsDirty as it was.
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property ProductPLUCode As String
        Get
            Return m_strProductPLUCode
        End Get
        Set(value As String)
            ' Object.Equals compares strings by value and treats two Nothings as equal, so
            ' assigning the same text again neither marks the record dirty nor raises the event.
            If Not Object.Equals(m_strProductPLUCode, value) Then
                m_strProductPLUCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPLUCode")
            End If
        End Set
    End Property

    Public Property ProductDescription As String
        Get
            Return m_strProductDescription
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductDescription, value) Then
                m_strProductDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductDescription")
            End If
        End Set
    End Property

    Public Property ProductInactive As Boolean
        Get
            Return m_blnProductInactive
        End Get
        Set(value As Boolean)
            ' Both Booleans box before comparison, and boxed values compare by value, so setting
            ' False over False is not a change.
            If Not Object.Equals(m_blnProductInactive, value) Then
                m_blnProductInactive = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductInactive")
            End If
        End Set
    End Property

    Public Property ProductPrice As Decimal
        Get
            Return m_decProductPrice
        End Get
        Set(value As Decimal)
            ' Decimal equality ignores trailing zeros. Setting 5.00 over a stored 5.0 is therefore
            ' not a change: no dirty flag and no event.
            If Not Object.Equals(m_decProductPrice, value) Then
                m_decProductPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPrice")
            End If
        End Set
    End Property

    Public Property ProductCost As Decimal?
        Get
            Return m_decProductCost
        End Get
        Set(value As Decimal?)
            ' A Decimal? boxes either to its Decimal or to Nothing. Nothing over Nothing is equal,
            ' while 0 over Nothing is a change that marks the record dirty.
            If Not Object.Equals(m_decProductCost, value) Then
                m_decProductCost = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCost")
            End If
        End Set
    End Property

    Public Property ProductTax As Boolean?
        Get
            Return m_blnProductTax
        End Get
        Set(value As Boolean?)
            ' Nothing, True and False are three distinct values here, and moving between any two
            ' of them counts as a change.
            If Not Object.Equals(m_blnProductTax, value) Then
                m_blnProductTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductTax")
            End If
        End Set
    End Property

    Public Property ProductWeightBased As Boolean
        Get
            Return m_blnProductWeightBased
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnProductWeightBased, value) Then
                m_blnProductWeightBased = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductWeightBased")
            End If
        End Set
    End Property

    Public Property ProductWeight As Decimal?
        Get
            Return m_decProductWeight
        End Get
        Set(value As Decimal?)
            ' Stored whether or not ProductWeightBased is set; this setter does not check one
            ' against the other.
            If Not Object.Equals(m_decProductWeight, value) Then
                m_decProductWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductWeight")
            End If
        End Set
    End Property

    Public Property ProductTypeOrder As String
        Get
            Return m_strProductTypeOrder
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductTypeOrder, value) Then
                m_strProductTypeOrder = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductTypeOrder")
            End If
        End Set
    End Property

    Public Property ProductCategoryID As Guid?
        Get
            Return m_gProductCategoryID
        End Get
        Set(value As Guid?)
            ' Guids compare by their 16-byte value, so a new Guid instance with the same value is
            ' not a change.
            If Not Object.Equals(m_gProductCategoryID, value) Then
                m_gProductCategoryID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCategoryID")
            End If
        End Set
    End Property

    Public Property ProductGroupID As Integer?
        Get
            Return m_intProductGroupID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intProductGroupID, value) Then
                m_intProductGroupID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductGroupID")
            End If
        End Set
    End Property

    Public Property ProductLocationID As Integer?
        Get
            Return m_intProductLocationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intProductLocationID, value) Then
                m_intProductLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductLocationID")
            End If
        End Set
    End Property

    Public Property ProductAreaID As Integer?
        Get
            Return m_intProductAreaID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intProductAreaID, value) Then
                m_intProductAreaID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductAreaID")
            End If
        End Set
    End Property

    Public Property SpecieCode As Short?
        Get
            Return m_shtSpecieCode
        End Get
        Set(value As Short?)
            ' Holds a Short like the SpecieCode column, so callers passing larger numbers must
            ' convert first.
            If Not Object.Equals(m_shtSpecieCode, value) Then
                m_shtSpecieCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("SpecieCode")
            End If
        End Set
    End Property

    Public Property ProductTypeID As Integer?
        Get
            Return m_intProductTypeID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intProductTypeID, value) Then
                m_intProductTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductTypeID")
            End If
        End Set
    End Property

    Public Property ProductPackagingID As Integer?
        Get
            Return m_intProductPackagingID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intProductPackagingID, value) Then
                m_intProductPackagingID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPackagingID")
            End If
        End Set
    End Property

    Public Property PackSizeID As Integer?
        Get
            Return m_intPackSizeID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intPackSizeID, value) Then
                m_intPackSizeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PackSizeID")
            End If
        End Set
    End Property

    Public Property CompanyTypeID As Short?
        Get
            Return m_shtCompanyTypeID
        End Get
        Set(value As Short?)
            If Not Object.Equals(m_shtCompanyTypeID, value) Then
                m_shtCompanyTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTypeID")
            End If
        End Set
    End Property

    Public Property UnitOfMeasureID As Integer?
        Get
            Return m_intUnitOfMeasureID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intUnitOfMeasureID, value) Then
                m_intUnitOfMeasureID = value
                m_blnIsDirty = True
                RaisePropertyChanged("UnitOfMeasureID")
            End If
        End Set
    End Property

    Public Property ProductBrandName As String
        Get
            Return m_strProductBrandName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductBrandName, value) Then
                m_strProductBrandName = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductBrandName")
            End If
        End Set
    End Property

    Public Property ProductCustomText1 As String
        Get
            Return m_strProductCustomText1
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductCustomText1, value) Then
                m_strProductCustomText1 = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCustomText1")
            End If
        End Set
    End Property

    Public Property ProductCustomText2 As String
        Get
            Return m_strProductCustomText2
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductCustomText2, value) Then
                m_strProductCustomText2 = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCustomText2")
            End If
        End Set
    End Property

    Public Property ProductCustomText3 As String
        Get
            Return m_strProductCustomText3
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductCustomText3, value) Then
                m_strProductCustomText3 = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCustomText3")
            End If
        End Set
    End Property

    Public Property ProductCustomText4 As String
        Get
            Return m_strProductCustomText4
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductCustomText4, value) Then
                m_strProductCustomText4 = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCustomText4")
            End If
        End Set
    End Property

    Public Property ProductCustomText5 As String
        Get
            Return m_strProductCustomText5
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductCustomText5, value) Then
                m_strProductCustomText5 = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCustomText5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The column name is kept exactly as CreateSelect selects it. Renaming the property does not
    ''' rename the column.
    ''' </summary>
    Public Property CyhperType As String
        Get
            Return m_strCyhperType
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCyhperType, value) Then
                m_strCyhperType = value
                m_blnIsDirty = True
                RaisePropertyChanged("CyhperType")
            End If
        End Set
    End Property

    Public Property PriceLvl1 As Decimal?
        Get
            Return m_decPriceLvl1
        End Get
        Set(value As Decimal?)
            ' Changes here show through ProductPricingLevel and PriceLevelExists at once, because
            ' PriceLevels reads the fields on each call.
            If Not Object.Equals(m_decPriceLvl1, value) Then
                m_decPriceLvl1 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl1")
            End If
        End Set
    End Property

    Public Property PriceLvl2 As Decimal?
        Get
            Return m_decPriceLvl2
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl2, value) Then
                m_decPriceLvl2 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl2")
            End If
        End Set
    End Property

    Public Property PriceLvl3 As Decimal?
        Get
            Return m_decPriceLvl3
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl3, value) Then
                m_decPriceLvl3 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl3")
            End If
        End Set
    End Property

    Public Property PriceLvl4 As Decimal?
        Get
            Return m_decPriceLvl4
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl4, value) Then
                m_decPriceLvl4 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl4")
            End If
        End Set
    End Property

    Public Property PriceLvl5 As Decimal?
        Get
            Return m_decPriceLvl5
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl5, value) Then
                m_decPriceLvl5 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl5")
            End If
        End Set
    End Property

    Public Property PriceLvl6 As Decimal?
        Get
            Return m_decPriceLvl6
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl6, value) Then
                m_decPriceLvl6 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl6")
            End If
        End Set
    End Property

    Public Property PriceLvl7 As Decimal?
        Get
            Return m_decPriceLvl7
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl7, value) Then
                m_decPriceLvl7 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl7")
            End If
        End Set
    End Property

    Public Property PriceLvl8 As Decimal?
        Get
            Return m_decPriceLvl8
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl8, value) Then
                m_decPriceLvl8 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl8")
            End If
        End Set
    End Property

    Public Property PriceLvl9 As Decimal?
        Get
            Return m_decPriceLvl9
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl9, value) Then
                m_decPriceLvl9 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl9")
            End If
        End Set
    End Property

    Public Property PriceLvl10 As Decimal?
        Get
            Return m_decPriceLvl10
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decPriceLvl10, value) Then
                m_decPriceLvl10 = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceLvl10")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from the ten price levels; ProductPricingLevel never returns this value.
    ''' </summary>
    Public Property ProductMinPrice As Decimal?
        Get
            Return m_decProductMinPrice
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decProductMinPrice, value) Then
                m_decProductMinPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductMinPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs the query with no WHERE and no ORDER BY, so it returns every row in whatever order SQL
    ''' Server gives. Callers that need an order must sort the list themselves.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsProduct)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            ' The list is fully built before Return leaves the Using block, so disposing the
            ' command afterwards does not affect the records.
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' The Using block spans the Await, so the command is disposed only after the asynchronous read
    ''' has finished.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsProduct))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsProduct)
        ' The filter is fixed SQL text with no parameters. CreateSelect wraps it as WHERE
        ' ([ProductInactive] = 0).
        Using scCommand As SqlCommand = CreateSelect({"[ProductInactive] = 0"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadAllInActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsProduct)
        ' Same query as LoadAllActive, with the flag compared to 1.
        Using scCommand As SqlCommand = CreateSelect({"[ProductInactive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllInActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsProduct))
        ' Identical SQL to LoadAllInActive; only the execution and reading are asynchronous.
        Using scCommand As SqlCommand = CreateSelect({"[ProductInactive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Price levels 1 to 10 are the PriceLvl1 to PriceLvl10 columns; a level out of range or without a price reads 0.
    ''' </summary>
    Default Public ReadOnly Property ProductPricingLevel(intLevel As Integer) As Decimal
        Get
            ' Worked cases: with PriceLvl3 = 12.5, product(3) returns 12.5. With PriceLvl2
            ' Nothing, product(2) returns 0, and so do product(0) and product(11).
            If Not PriceLevelExists(intLevel) Then Return 0D
            ' Level 1 sits at index 0, so the level is shifted down by one. The check above
            ' guarantees Value is present here.
            Return PriceLevels(intLevel - 1).Value
        End Get
    End Property

    Public Function PriceLevelExists(intLevel As Integer) As Boolean
        ' AndAlso stops at the range tests, so PriceLevels is never indexed with -1 or 10 for
        ' levels such as 0 or 11.
        Return intLevel >= 1 AndAlso intLevel <= 10 AndAlso PriceLevels(intLevel - 1).HasValue
    End Function

    Private Function PriceLevels() As Decimal?()
        ' Builds a new array from the current fields on every call. The indexer calls this twice
        ' per read and sees the same values because nothing changes in between.
        Return {m_decPriceLvl1, m_decPriceLvl2, m_decPriceLvl3, m_decPriceLvl4, m_decPriceLvl5, m_decPriceLvl6, m_decPriceLvl7, m_decPriceLvl8, m_decPriceLvl9, m_decPriceLvl10}
    End Function

    ''' <summary>
    ''' Runs the command and turns every returned row into a record. The command's connection must
    ''' already be open, or ExecuteReader throws.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsProduct)
        Dim lstRecords As New Generic.List(Of DbSmsProduct)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    ' Each row goes through the positional reader constructor, so the command must
                    ' select the columns in CreateSelect's order.
                    lstRecords.Add(New DbSmsProduct(drReader))
                End While
            Finally
                ' Closing in Finally releases the reader even when a row fails to convert. The
                ' exception still propagates, and the partly filled list is discarded.
                drReader.Close()
            End Try
        End Using
        ' A query with no rows yields an empty list, never Nothing.
        Return lstRecords
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsProduct))
        Dim lstRecords As New Generic.List(Of DbSmsProduct)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' ReadAsync advances asynchronously, but each row is converted synchronously by
                ' the same constructor LoadFromCommandList uses.
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsProduct(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Builds a SELECT of all [Product] columns in the order the reader constructor expects. Each
    ''' WHERE string becomes one ANDed condition and each sort string one ORDER BY term. The caller
    ''' disposes the returned command.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' This column order is the contract with the reader constructor: inserting, removing or
        ' swapping a column shifts every position read there.
        Dim sql As String = "SELECT [ProductID], [ProductPLUCode], [ProductDescription], [ProductInactive], [ProductPrice], [ProductCost], [ProductTax], [ProductWeightBased], [ProductWeight], [ProductTypeOrder], [ProductCategoryID], [ProductGroupID], [ProductLocationID], [ProductAreaID], [SpecieCode], [ProductTypeID], [ProductPackagingID], [PackSizeID], [CompanyTypeID], [UnitOfMeasureID], [ProductBrandName], [ProductCustomText1], [ProductCustomText2], [ProductCustomText3], [ProductCustomText4], [ProductCustomText5], [CyhperType], [PriceLvl1], [PriceLvl2], [PriceLvl3], [PriceLvl4], [PriceLvl5], [PriceLvl6], [PriceLvl7], [PriceLvl8], [PriceLvl9], [PriceLvl10], [ProductMinPrice]" & vbNewLine & "FROM [Product]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in parentheses so an OR inside one cannot merge with the
            ' others. For example, {"A = 1", "B = 2 OR C = 3"} gives WHERE (A = 1) AND (B = 2 OR C
            ' = 3) on two lines.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Terms are joined as given: {"[ProductDescription]", "[ProductID] DESC"} gives ORDER BY
        ' [ProductDescription], [ProductID] DESC. An empty array adds no clause, just like
        ' Nothing.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        ' When a transaction is open on the connection, SqlClient requires the command to carry
        ' it. Passing Nothing then makes execution throw.
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' A SqlParameter can belong to only one command's collection at a time, so the same
        ' parameter objects cannot be reused for a second command while the first still holds
        ' them.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsProduct

End Namespace
