' Holds one sale line record in memory, with a private backing field for each database column and
' a public property over each field. Every setter compares the incoming value with the stored one
' through Object.Equals and acts only on a real change: it stores the value, sets the dirty flag
' (except for SaleID and SaleProductID), and calls RaisePropertyChanged with the property's own
' name. Shared arrays describe the same 32 columns by position: escaped names for SELECT lists,
' text lengths and float precisions. Named length constants repeat the five text lengths. Beyond
' column values, the only state is the new and dirty flags, and nothing in this file clears either
' one.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbIxrorioSaleProduct

    Implements INotifyPropertyChanged


    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Name of pseudo field created when bulk-merging data which indicates whether the record
    ''' has been marked just inserted/updated during the merge process.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"


    '----------------------------------------------------------------------------------------------
    '                              Database Field Name Constants
    '-----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Array of escaped database column names.
    ''' </summary>
    ''' <remarks>Useful in SELECT statements.</remarks>
    Public Shared ReadOnly EscapedSelectFields As String() =
        {"[fldSaleID]", "[fldSaleProductID]", "[fldSaleProductCode]",
         "[fldSaleProductWeight]", "[fldSaleProductPrice]", "[fldSaleProductQuantity]",
         "[fldSaleProductDescription]", "[fldSaleProductTax]", "[fldSaleProductPriceOrg]",
         "[fldSaleProductPricePerUnit]", "[fldSaleProductManualWeight]",
         "[fldSaleProductManualPrice]", "[fldSaleProductWeightBased]", "[fldSaleProductCostPrice]",
         "[GiftCardID]", "[ScannedBarcode]", "[IsWeightCalculated]", "[ParentSaleProductID]",
         "[PosKitItemID]", "[PosKitID]", "[Notes]", "[IsSpecial]", "[PriceBreakPricePerUnitIncTax]",
         "[PriceBreakTaxPerItem]", "[Taxable]", "[ProductPLU]", "[Printed]", "[GiftCardCode]",
         "[IsPriceBreak]", "[PosProductOptionID]", "[IsSurchargeRow]", "[IsDiscountable]"}

    ''' <summary>
    ''' Array of database field lengths, or Nothing where not applicable.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() =
        {Nothing, Nothing, 25, Nothing, Nothing, Nothing, 100, Nothing,
         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 60,
         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
         Nothing, 50, Nothing, 32, Nothing, Nothing, Nothing, Nothing}

    ''' <summary>
    ''' Array of float field lengths (precision), or Nothing where not applicable.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() =
        {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}

    ''' <summary>
    ''' The arrays above are parallel by index with EscapedSelectFields, so a column added or
    ''' removed must change the same position in all three. These five values repeat the non-Nothing
    ''' FieldLengths entries: index 2 holds 25 for fldSaleProductCode, 6 holds 100 for the
    ''' description, 15 holds 60 for ScannedBarcode, 25 holds 50 for ProductPLU and 27 holds 32 for
    ''' GiftCardCode. A changed length must be edited in both places.
    ''' </summary>
    Public Shared ReadOnly FieldLength_SaleProductCode As Integer = 25

    Public Shared ReadOnly FieldLength_SaleProductDescription As Integer = 100

    Public Shared ReadOnly FieldLength_ScannedBarcode As Integer = 60

    Public Shared ReadOnly FieldLength_ProductPLU As Integer = 50

    Public Shared ReadOnly FieldLength_GiftCardCode As Integer = 32


    'private members
    Private m_lngSaleID As Long
    ''' <summary>
    ''' The two key fields differ in width: SaleID is a Long, while SaleProductID is an Integer.
    ''' </summary>
    Private m_intSaleProductID As Integer
    ''' <summary>
    ''' Reference-typed string fields start as Nothing on a new instance, not as empty strings.
    ''' </summary>
    Private m_strSaleProductCode As String
    ''' <summary>
    ''' Non-nullable numeric fields start at 0, so "not yet set" cannot be told apart from a real
    ''' zero.
    ''' </summary>
    Private m_decSaleProductWeight As Decimal
    Private m_decSaleProductPrice As Decimal
    Private m_intSaleProductQuantity As Integer
    Private m_strSaleProductDescription As String
    ''' <summary>
    ''' Nullable fields start as Nothing, which stays distinct from 0 or False and lets "no value
    ''' recorded" be kept separately.
    ''' </summary>
    Private m_decSaleProductTax As Decimal?
    Private m_decSaleProductPriceOrg As Decimal?
    Private m_decSaleProductPricePerUnit As Decimal?
    Private m_blnSaleProductManualWeight As Boolean?
    ''' <summary>
    ''' Unlike the other flags, this one is a plain Boolean, so it has no unknown state and starts
    ''' False.
    ''' </summary>
    Private m_blnSaleProductManualPrice As Boolean
    Private m_blnSaleProductWeightBased As Boolean?
    Private m_decSaleProductCostPrice As Decimal?
    Private m_intGiftCardID As Integer?
    Private m_strScannedBarcode As String
    Private m_blnIsWeightCalculated As Boolean?
    Private m_intParentSaleProductID As Integer?
    ''' <summary>
    ''' The kit identifiers are nullable Guids, so a line outside any kit carries Nothing rather
    ''' than Guid.Empty.
    ''' </summary>
    Private m_gPosKitItemID As Guid?
    Private m_gPosKitID As Guid?
    Private m_strNotes As String
    Private m_blnIsSpecial As Boolean?
    Private m_decPriceBreakPricePerUnitIncTax As Decimal?
    Private m_decPriceBreakTaxPerItem As Decimal?
    Private m_blnTaxable As Boolean?
    Private m_strProductPLU As String
    Private m_blnPrinted As Boolean?
    Private m_strGiftCardCode As String
    Private m_blnIsPriceBreak As Boolean?
    Private m_gPosProductOptionID As Guid?
    Private m_blnIsSurchargeRow As Boolean?
    Private m_blnIsDiscountable As Boolean?

    ''' <summary>
    ''' This flag starts True, so a freshly constructed instance counts as not yet stored; no code
    ''' in this file sets it to False.
    ''' </summary>
    Private m_blnIsNew As Boolean = True
    ''' <summary>
    ''' This flag starts False and is raised by every setter except SaleID and SaleProductID. No
    ''' code here resets it after a save.
    ''' </summary>
    Private m_blnIsDirty As Boolean


    'public property methods
    Public Property SaleID As Long
        Get
            Return m_lngSaleID
        End Get
        Set(ByVal value As Long)
            ' Object.Equals boxes both Long values and compares them by value, so assigning the
            ' current SaleID does nothing. This setter, unlike the column setters, leaves the
            ' dirty flag untouched, so changing only the key does not mark the record modified.
            If Object.Equals(m_lngSaleID, value) = False Then
                m_lngSaleID = value
                RaisePropertyChanged("SaleID")
            End If
        End Set
    End Property

    Public Property SaleProductID As Integer
        Get
            Return m_intSaleProductID
        End Get
        Set(ByVal value As Integer)
            ' As with SaleID, a changed SaleProductID raises a notification but does not set the
            ' dirty flag.
            If Object.Equals(m_intSaleProductID, value) = False Then
                m_intSaleProductID = value
                RaisePropertyChanged("SaleProductID")
            End If
        End Set
    End Property

    Public Property SaleProductCode As String
        Get
            Return m_strSaleProductCode
        End Get
        Set(ByVal value As String)
            ' String comparison here is ordinal and case-sensitive, so "ABC" replacing "abc"
            ' counts as a change. Nothing and an empty string also compare unequal, so assigning
            ' "" over Nothing marks the record dirty. The value is not checked against
            ' FieldLength_SaleProductCode, so a 30-character code is stored as given.
            If Object.Equals(m_strSaleProductCode, value) = False Then
                m_strSaleProductCode = value
                ' The dirty flag is set before the notification is raised, so any handler already
                ' sees the record as modified.
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductCode")
            End If
        End Set
    End Property

    Public Property SaleProductWeight As Decimal
        Get
            Return m_decSaleProductWeight
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores scale. If the stored weight is 1.0 and 1.00 is assigned,
            ' the two compare equal, the assignment is skipped, and the stored value keeps the
            ' scale of 1.0.
            If Object.Equals(m_decSaleProductWeight, value) = False Then
                m_decSaleProductWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductWeight")
            End If
        End Set
    End Property

    Public Property SaleProductPrice As Decimal
        Get
            Return m_decSaleProductPrice
        End Get
        Set(ByVal value As Decimal)
            If Object.Equals(m_decSaleProductPrice, value) = False Then
                m_decSaleProductPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductPrice")
            End If
        End Set
    End Property

    Public Property SaleProductQuantity As Integer
        Get
            Return m_intSaleProductQuantity
        End Get
        Set(ByVal value As Integer)
            ' No range check is made, so 0 or a negative quantity is stored and marks the record
            ' dirty like any other value.
            If Object.Equals(m_intSaleProductQuantity, value) = False Then
                m_intSaleProductQuantity = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductQuantity")
            End If
        End Set
    End Property

    Public Property SaleProductDescription As String
        Get
            Return m_strSaleProductDescription
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strSaleProductDescription, value) = False Then
                m_strSaleProductDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductDescription")
            End If
        End Set
    End Property

    Public Property SaleProductTax As Decimal?
        Get
            Return m_decSaleProductTax
        End Get
        Set(ByVal value As Decimal?)
            ' A Decimal? with no value boxes to Nothing, so Nothing against Nothing is equal, but
            ' Nothing against 0 is not. Setting a tax of 0 on a fresh instance is therefore a
            ' change that raises a notification.
            If Object.Equals(m_decSaleProductTax, value) = False Then
                m_decSaleProductTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductTax")
            End If
        End Set
    End Property

    Public Property SaleProductPriceOrg As Decimal?
        Get
            Return m_decSaleProductPriceOrg
        End Get
        Set(ByVal value As Decimal?)
            If Object.Equals(m_decSaleProductPriceOrg, value) = False Then
                m_decSaleProductPriceOrg = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductPriceOrg")
            End If
        End Set
    End Property

    Public Property SaleProductPricePerUnit As Decimal?
        Get
            Return m_decSaleProductPricePerUnit
        End Get
        Set(ByVal value As Decimal?)
            If Object.Equals(m_decSaleProductPricePerUnit, value) = False Then
                m_decSaleProductPricePerUnit = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductPricePerUnit")
            End If
        End Set
    End Property

    Public Property SaleProductManualWeight As Boolean?
        Get
            Return m_blnSaleProductManualWeight
        End Get
        Set(ByVal value As Boolean?)
            ' With a three-state Boolean?, assigning False over Nothing counts as a change, even
            ' though both may read as "not manual" to callers.
            If Object.Equals(m_blnSaleProductManualWeight, value) = False Then
                m_blnSaleProductManualWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductManualWeight")
            End If
        End Set
    End Property

    Public Property SaleProductManualPrice As Boolean
        Get
            Return m_blnSaleProductManualPrice
        End Get
        Set(ByVal value As Boolean)
            ' Because this field is a plain Boolean that starts False, assigning False to a new
            ' instance is no change: no notification is raised and the dirty flag stays clear.
            If Object.Equals(m_blnSaleProductManualPrice, value) = False Then
                m_blnSaleProductManualPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductManualPrice")
            End If
        End Set
    End Property

    Public Property SaleProductWeightBased As Boolean?
        Get
            Return m_blnSaleProductWeightBased
        End Get
        Set(ByVal value As Boolean?)
            If Object.Equals(m_blnSaleProductWeightBased, value) = False Then
                m_blnSaleProductWeightBased = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductWeightBased")
            End If
        End Set
    End Property

    Public Property SaleProductCostPrice As Decimal?
        Get
            Return m_decSaleProductCostPrice
        End Get
        Set(ByVal value As Decimal?)
            If Object.Equals(m_decSaleProductCostPrice, value) = False Then
                m_decSaleProductCostPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleProductCostPrice")
            End If
        End Set
    End Property

    Public Property GiftCardID As Integer?
        Get
            Return m_intGiftCardID
        End Get
        Set(ByVal value As Integer?)
            ' GiftCardID and GiftCardCode have independent setters. Setting one neither clears nor
            ' checks the other.
            If Object.Equals(m_intGiftCardID, value) = False Then
                m_intGiftCardID = value
                m_blnIsDirty = True
                RaisePropertyChanged("GiftCardID")
            End If
        End Set
    End Property

    Public Property ScannedBarcode As String
        Get
            Return m_strScannedBarcode
        End Get
        Set(ByVal value As String)
            ' The scanned barcode is not checked against FieldLength_ScannedBarcode (60) before it
            ' is stored.
            If Object.Equals(m_strScannedBarcode, value) = False Then
                m_strScannedBarcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("ScannedBarcode")
            End If
        End Set
    End Property

    Public Property IsWeightCalculated As Boolean?
        Get
            Return m_blnIsWeightCalculated
        End Get
        Set(ByVal value As Boolean?)
            If Object.Equals(m_blnIsWeightCalculated, value) = False Then
                m_blnIsWeightCalculated = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsWeightCalculated")
            End If
        End Set
    End Property

    Public Property ParentSaleProductID As Integer?
        Get
            Return m_intParentSaleProductID
        End Get
        Set(ByVal value As Integer?)
            If Object.Equals(m_intParentSaleProductID, value) = False Then
                m_intParentSaleProductID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ParentSaleProductID")
            End If
        End Set
    End Property

    Public Property PosKitItemID As Guid?
        Get
            Return m_gPosKitItemID
        End Get
        Set(ByVal value As Guid?)
            ' Nullable Guids compare by value, so Guid.Empty and Nothing are different. Assigning
            ' Guid.Empty over Nothing marks the record dirty.
            If Object.Equals(m_gPosKitItemID, value) = False Then
                m_gPosKitItemID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PosKitItemID")
            End If
        End Set
    End Property

    Public Property PosKitID As Guid?
        Get
            Return m_gPosKitID
        End Get
        Set(ByVal value As Guid?)
            If Object.Equals(m_gPosKitID, value) = False Then
                m_gPosKitID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PosKitID")
            End If
        End Set
    End Property

    Public Property Notes As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)
            ' Notes has no entry in FieldLengths, so there is no recorded length to check the text
            ' against.
            If Object.Equals(m_strNotes, value) = False Then
                m_strNotes = value
                m_blnIsDirty = True
                RaisePropertyChanged("Notes")
            End If
        End Set
    End Property

    Public Property IsSpecial As Boolean?
        Get
            Return m_blnIsSpecial
        End Get
        Set(ByVal value As Boolean?)
            If Object.Equals(m_blnIsSpecial, value) = False Then
                m_blnIsSpecial = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsSpecial")
            End If
        End Set
    End Property

    Public Property PriceBreakPricePerUnitIncTax As Decimal?
        Get
            Return m_decPriceBreakPricePerUnitIncTax
        End Get
        Set(ByVal value As Decimal?)
            ' The two price-break amounts and IsPriceBreak are set separately. Assigning an amount
            ' does not change the flag, so callers must keep them consistent.
            If Object.Equals(m_decPriceBreakPricePerUnitIncTax, value) = False Then
                m_decPriceBreakPricePerUnitIncTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceBreakPricePerUnitIncTax")
            End If
        End Set
    End Property

    Public Property PriceBreakTaxPerItem As Decimal?
        Get
            Return m_decPriceBreakTaxPerItem
        End Get
        Set(ByVal value As Decimal?)
            If Object.Equals(m_decPriceBreakTaxPerItem, value) = False Then
                m_decPriceBreakTaxPerItem = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceBreakTaxPerItem")
            End If
        End Set
    End Property

    Public Property Taxable As Boolean?
        Get
            Return m_blnTaxable
        End Get
        Set(ByVal value As Boolean?)
            If Object.Equals(m_blnTaxable, value) = False Then
                m_blnTaxable = value
                m_blnIsDirty = True
                RaisePropertyChanged("Taxable")
            End If
        End Set
    End Property

    Public Property ProductPLU As String
        Get
            Return m_strProductPLU
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductPLU, value) = False Then
                m_strProductPLU = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPLU")
            End If
        End Set
    End Property

    Public Property Printed As Boolean?
        Get
            Return m_blnPrinted
        End Get
        Set(ByVal value As Boolean?)
            ' Printed follows the same pattern as the data columns, so flipping it alone still
            ' marks the record dirty.
            If Object.Equals(m_blnPrinted, value) = False Then
                m_blnPrinted = value
                m_blnIsDirty = True
                RaisePropertyChanged("Printed")
            End If
        End Set
    End Property

    Public Property GiftCardCode As String
        Get
            Return m_strGiftCardCode
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strGiftCardCode, value) = False Then
                ' The gift card code is stored without comparison against FieldLength_GiftCardCode
                ' (32).
                m_strGiftCardCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("GiftCardCode")
            End If
        End Set
    End Property

    Public Property IsPriceBreak As Boolean?
        Get
            Return m_blnIsPriceBreak
        End Get
        Set(ByVal value As Boolean?)
            If Object.Equals(m_blnIsPriceBreak, value) = False Then
                m_blnIsPriceBreak = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsPriceBreak")
            End If
        End Set
    End Property

    Public Property PosProductOptionID As Guid?
        Get
            Return m_gPosProductOptionID
        End Get
        Set(ByVal value As Guid?)
            If Object.Equals(m_gPosProductOptionID, value) = False Then
                m_gPosProductOptionID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PosProductOptionID")
            End If
        End Set
    End Property

    Public Property IsSurchargeRow As Boolean?
        Get
            Return m_blnIsSurchargeRow
        End Get
        Set(ByVal value As Boolean?)
            If Object.Equals(m_blnIsSurchargeRow, value) = False Then
                m_blnIsSurchargeRow = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsSurchargeRow")
            End If
        End Set
    End Property

    Public Property IsDiscountable As Boolean?
        Get
            Return m_blnIsDiscountable
        End Get
        Set(ByVal value As Boolean?)
            ' Adding a column means adding a field, a property in this pattern, and an entry at
            ' the same index in EscapedSelectFields, FieldLengths and FieldPrecisions.
            If Object.Equals(m_blnIsDiscountable, value) = False Then
                m_blnIsDiscountable = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsDiscountable")
            End If
        End Set
    End Property

End Class
