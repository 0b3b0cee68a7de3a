' Holds a supplier product's catalogue data, its ImageData and ImageMD5 byte arrays, and related
' lists of units and barcodes, and also defines Supplier_ProductUoM for per-unit settings. Scalar
' and list setters delegate to the inherited SetValue under the property's name. The two
' byte-array setters instead compare contents with CompareBytes, so an equal copy of an array does
' not count as a change. The auto-properties near the end raise no notifications, and MarkDirty
' lets code that edits them set IsDirty explicitly.
Imports Newtonsoft.Json

Public Class Supplier_Product

    Inherits BaseDataClass

#Region " Private Fields "

    ''' <summary>
    ''' Starts at -1 until an ID is assigned.
    ''' </summary>
    Private m_intProductID As Integer = -1
    ''' <summary>
    ''' Both category lists start as Nothing, so Categories and CategoriesTemp return Nothing until
    ''' a list is assigned. UOMs and Barcodes, by contrast, start as empty lists.
    ''' </summary>
    Private m_lstCategories As List(Of Supplier_Category)
    Private m_lstCategoriesTemp As List(Of String)
    Private m_strCode As String = String.Empty
    Private m_strName As String = String.Empty
    Private m_strUom As String = String.Empty
    Private m_strCategory As String = String.Empty
    Private m_decPriceExTax As Decimal
    Private m_decPriceTax As Decimal
    Private m_decPriceIncTax As Decimal
    Private m_blnWeightBased As Boolean
    Private m_blnTaxable As Boolean
    Private m_blnIsInventory As Boolean
    Private m_decQuantityOnHand As Decimal
    Private m_blnNonPublic As Boolean
    ''' <summary>
    ''' The image arrays start as Nothing. CompareBytes treats Nothing and an empty array as
    ''' different, so assigning an empty array here counts as a change.
    ''' </summary>
    Private m_abytImageData() As Byte
    Private m_strImageMime As String
    Private m_abytImageMD5() As Byte
    Private m_decMinPrice As Decimal
    Private m_lngEANBarcode As Long
    Private m_decProductWeight As Decimal?

#End Region

#Region " Public Properties "

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(m_intProductID, value, "ProductID")
        End Set
    End Property

    Public Property Category() As String
        Get
            Return m_strCategory
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strCategory, If(value, String.Empty), "Category")
        End Set
    End Property

    Public Property Categories() As List(Of Supplier_Category)
        Get
            Return m_lstCategories
        End Get
        Set(ByVal value As List(Of Supplier_Category))
            Me.SetValue(m_lstCategories, value, "Categories")
        End Set
    End Property

    Public Property CategoriesTemp() As List(Of String)
        Get
            Return m_lstCategoriesTemp
        End Get
        Set(ByVal value As List(Of String))
            Me.SetValue(m_lstCategoriesTemp, value, "CategoriesTemp")
        End Set
    End Property

    Public Property Code() As String
        Get
            Return m_strCode
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strCode, If(value, String.Empty), "Code")
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strName, If(value, String.Empty), "Name")
        End Set
    End Property

    ''' <summary>
    ''' Newtonsoft writes and reads this property under the JSON name "Uom", while change
    ''' notification uses "DefaultUomName". Renaming one does not change the other.
    ''' </summary>
    <JsonProperty("Uom")>
    Public Property DefaultUomName() As String
        Get
            Return m_strUom
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strUom, If(value, String.Empty), "DefaultUomName")
        End Set
    End Property

    Public Property PriceExTax() As Decimal
        Get
            Return m_decPriceExTax
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decPriceExTax, value, "PriceExTax")
        End Set
    End Property

    Public Property PriceTax() As Decimal
        Get
            Return m_decPriceTax
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decPriceTax, value, "PriceTax")
        End Set
    End Property

    Public Property PriceIncTax() As Decimal
        Get
            Return m_decPriceIncTax
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decPriceIncTax, value, "PriceIncTax")
        End Set
    End Property

    Public Property MinPrice() As Decimal
        Get
            Return m_decMinPrice
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decMinPrice, value, "MinPrice")
        End Set
    End Property

    Public Property WeightBased() As Boolean
        Get
            Return m_blnWeightBased
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(m_blnWeightBased, value, "WeightBased")
        End Set
    End Property

    Public Property Taxable() As Boolean
        Get
            Return m_blnTaxable
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(m_blnTaxable, value, "Taxable")
        End Set
    End Property

    Public Property IsInventory() As Boolean
        Get
            Return m_blnIsInventory
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(m_blnIsInventory, value, "IsInventory")
        End Set
    End Property

    Public Property QuantityOnHand() As Decimal
        Get
            Return m_decQuantityOnHand
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decQuantityOnHand, value, "QuantityOnHand")
        End Set
    End Property

    Public Property NonPublic() As Boolean
        Get
            Return m_blnNonPublic
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(m_blnNonPublic, value, "NonPublic")
        End Set
    End Property

    Public Property ImageData() As Byte()
        Get
            Return m_abytImageData
        End Get
        Set(ByVal value() As Byte)

            ' Comparing contents rather than references means assigning a new array with the same
            ' bytes raises no event and leaves IsDirty alone. Only the reference is stored, so
            ' later writes into the caller's array change the image without any notification.
            If Not CompareBytes(m_abytImageData, value) Then
                m_abytImageData = value
                OnPropertyChanged("ImageData")
                IsDirty = True
            End If

        End Set
    End Property

    Public Property ImageMime() As String
        Get
            Return m_strImageMime
        End Get
        Set(ByVal value As String)
            ' ImageMime is passed on without coalescing, so unlike Name or Code it can hold
            ' Nothing.
            Me.SetValue(m_strImageMime, value, "ImageMime")
        End Set
    End Property

    Public Property ImageMD5() As Byte()
        Get
            Return m_abytImageMD5
        End Get
        Set(ByVal value() As Byte)

            If Not CompareBytes(m_abytImageMD5, value) Then
                m_abytImageMD5 = value
                OnPropertyChanged("ImageMD5")
                IsDirty = True
            End If

        End Set
    End Property

    Public Property EANBarcode() As Long
        Get
            Return m_lngEANBarcode
        End Get
        Set(ByVal value As Long)
            Me.SetValue(m_lngEANBarcode, value, "EANBarcode")
        End Set
    End Property

    Public Property ProductWeight() As Decimal?
        Get
            Return m_decProductWeight
        End Get
        Set(ByVal value As Decimal?)
            Me.SetValue(m_decProductWeight, value, "ProductWeight")
        End Set
    End Property

    ''' <summary>
    ''' These auto-properties start as new empty lists. Adding or removing entries raises no change
    ''' and does not set IsDirty; MarkDirty is the way to flag such edits.
    ''' </summary>
    Public Property UOMs As New List(Of Supplier_ProductUoM)

    Public Property Barcodes As New List(Of Supplier_Barcode)

    ''' <summary>
    ''' Starts as Nothing, and like Nationality below it raises no notification and leaves IsDirty
    ''' alone when assigned.
    ''' </summary>
    Public Property NutritionInformation As Supplier_NutritionInformation

    Public Property Nationality As String

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Sets IsDirty without raising any property notification, for changes that bypass the
    ''' notifying setters, such as edits to UOMs or Barcodes.
    ''' </summary>
    Public Sub MarkDirty()
        IsDirty = True
    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Returns True only when both arrays are Nothing, or when both have the same length and equal
    ''' bytes at every index. For example, {1,2,3} against {1,2,4} passes the length check and
    ''' returns False at index 2. Two empty arrays return True because the loop never runs, while
    ''' Nothing against an empty array returns False.
    ''' </summary>
    Private Function CompareBytes( _
     ByVal abytArray1() As Byte, _
     ByVal abytArray2() As Byte) As Boolean

        If abytArray1 Is Nothing AndAlso abytArray2 Is Nothing Then
            Return True
        Else
            If abytArray1 IsNot Nothing AndAlso abytArray2 Is Nothing Then
                Return False
            Else
                If abytArray1 Is Nothing AndAlso abytArray2 IsNot Nothing Then
                    Return False
                Else
                    ' This point is reached only when neither array is Nothing, so reading Length
                    ' cannot fail on a null reference.
                    If abytArray1.Length <> abytArray2.Length Then
                        Return False
                    Else

                        For i As Integer = 0 To abytArray1.Length - 1

                            If abytArray1(i) <> abytArray2(i) Then
                                Return False
                            End If

                        Next

                        Return True

                    End If
                End If
            End If
        End If

    End Function

#End Region

End Class

''' <summary>
''' Holds one unit-of-measure entry for a product: UomID starts at -1, Mult at 1, and the three
''' nullable limits at Nothing. Every setter goes through SetValue with its property name. Nothing
''' here checks that ProductUomMin is not above ProductUomMax, or that ProductUomStep is positive.
''' </summary>
Public Class Supplier_ProductUoM
    Inherits BaseDataClass

#Region " Private Fields "

    Private m_intUomID As Integer = -1
    Private m_decMult As Decimal = 1

#End Region

#Region " Public Properties "

    Public Property UomID() As Integer
        Get
            Return m_intUomID
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(m_intUomID, value, "UomID")
        End Set
    End Property

    Public Property Mult() As Decimal
        Get
            Return m_decMult
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decMult, value, "Mult")
        End Set
    End Property

    Public Property ProductUomMin() As Decimal?
        Get
            Return m_decProductUomMin
        End Get
        Set(ByVal value As Decimal?)
            Me.SetValue(m_decProductUomMin, value, "ProductUomMin")
        End Set
    End Property

    Public Property ProductUomMax() As Decimal?
        Get
            Return m_decProductUomMax
        End Get
        Set(ByVal value As Decimal?)
            Me.SetValue(m_decProductUomMax, value, "ProductUomMax")
        End Set
    End Property

    Public Property ProductUomStep() As Decimal?
        Get
            Return m_decProductUomStep
        End Get
        Set(ByVal value As Decimal?)
            Me.SetValue(m_decProductUomStep, value, "ProductUomStep")
        End Set
    End Property

    ''' <summary>
    ''' These backing fields are declared after the properties that use them; Visual Basic allows
    ''' members in any order, so the placement has no effect.
    ''' </summary>
    Private m_decProductUomMin As Decimal?
    Private m_decProductUomMax As Decimal?
    Private m_decProductUomStep As Decimal?

#End Region

End Class
