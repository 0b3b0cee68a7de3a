' Maps rows of the Sales table to change-tracked objects and moves them between memory and SQL
' Server, either one record at a time or in bulk. Readers fill instances by fixed column position
' or through an Ordinals lookup. Property setters mark an instance dirty and raise
' PropertyChanged, and the private new and dirty flags then decide whether Save issues an INSERT,
' an UPDATE or nothing. The bulk save, sync and delete paths stage rows in a session temp table
' named #Source with SqlBulkCopy, run one set-based statement against Sales, then drop the temp
' table, so only one #Source can exist on a connection at a time. The Async region repeats these
' flows with awaited ADO.NET calls.
Option Strict On

Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class DbIxrorioSale
	Implements INotifyPropertyChanged

#Region "Field Inspection"

	''' <summary>
	''' Assigned to every command's CommandTimeout in this class; ADO.NET reads CommandTimeout in
	''' seconds.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' Name of the extra boolean column carried by every merge row. It is used in three places that
	''' must agree: as the last DataTable column in CreateBulkMergeTable, as a NOT NULL column of
	''' #Source, and in the WHEN MATCHED condition of the MERGE. Matched rows whose flag is 0 are
	''' left unchanged.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	''' <summary>
	''' Bracket-quoted column names in the same order as CreateSelect's column list and the
	''' positional reader constructor, so entry n describes reader ordinal n. Changing the order
	''' here without changing those two breaks the position-based mapping.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = { _
			"[fldSaleID]", _
			"[fldSaleDateTime]", _
			"[fldOperatorCode]", _
			"[fldCustomerID]", _
			"[fldSaleMoneyReceived]", _
			"[fldDiscountResonID]", _
			"[fldDiscountTypeID]", _
			"[fldSaleDiscount]", _
			"[fldSaleInvoiceNumber]", _
			"[fldSaleMarkDown]", _
			"[fldSaleComputerName]", _
			"[fldSalesShiftID]", _
			"[fldSaleGrandTotalEx]", _
			"[fldSaleHoldComment]", _
			"[fldSaledHold]", _
			"[fldSalePostcode]", _
			"[fldSaleComplete]", _
			"[fldSaleInTender]", _
			"[fldSaleTaxTotal]", _
			"[fldSaleExported]", _
			"[SaleNotes]", _
			"[SaleInTenderTimestampUtc]", _
			"[TableID]", _
			"[LoyaltyCardID]", _
			"[LastExportError]", _
			"[SmsOrderID]", _
			"[ExternalSaleID]", _
			"[ExternalSaleSource]" _
			}

	''' <summary>
	''' Maximum character lengths, parallel by position to EscapedSelectFields; Nothing means no
	''' length is recorded for that column. For example, index 8 is [fldSaleInvoiceNumber] and holds
	''' 50, the same value as FieldLength_SaleInvoiceNumber.
	''' </summary>
	Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			50, _
			Nothing, _
			50, _
			Nothing, _
			Nothing, _
			50, _
			Nothing, _
			20, _
			Nothing, _
			50, _
			Nothing, _
			Nothing, _
			Nothing, _
			3, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			40, _
			50 _
			}

	''' <summary>
	''' Precision per column in the same order as EscapedSelectFields; every entry is Nothing.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing, _
			Nothing _
			}

	''' <summary>
	''' Named copies of the non-Nothing entries of FieldLengths, so a caller can check one column
	''' without indexing the array. The values are duplicated, so a length change has to be made
	''' both here and in the array.
	''' </summary>
	Public Shared ReadOnly FieldLength_SaleInvoiceNumber As Integer = 50
	Public Shared ReadOnly FieldLength_SaleComputerName As Integer = 50
	Public Shared ReadOnly FieldLength_SaleHoldComment As Integer = 50
	Public Shared ReadOnly FieldLength_SalePostcode As Integer = 20
	Public Shared ReadOnly FieldLength_SaleInTender As Integer = 50
	Public Shared ReadOnly FieldLength_SaleInTenderTimestampUtc As Integer = 3
	Public Shared ReadOnly FieldLength_ExternalSaleID As Integer = 40
	Public Shared ReadOnly FieldLength_ExternalSaleSource As Integer = 50

#End Region

#Region "Fields & Properties"


	''' <summary>
	''' Backing store for the primary key. A record built in code holds 0 here until Save or a bulk
	''' merge writes back the key the database generated.
	''' </summary>
	Private m_lngSaleID As Long

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' Unlike every other setter, this one does not set m_blnIsDirty. Writing the generated key
	''' back after an insert or merge therefore leaves the record clean, while PropertyChanged still
	''' fires so bound views see the new key.
	''' </summary>
	Public Property SaleID() As Long
		Get
			Return Me.m_lngSaleID
		End Get
		Set(ByVal lngValue As Long)
			' Object.Equals boxes both values, so assigning the value already held does nothing:
			' no event is raised and, in the other setters, the dirty flag stays as it was.
			If Not Object.Equals(Me.m_lngSaleID, lngValue) Then
				Me.m_lngSaleID = lngValue
				Me.RaisePropertyChanged("SaleID")
			End If
		End Set
	End Property

	Private m_dSaleDateTime As Date

	''' <summary>
	''' All later setters follow this pattern: on a real change they store the value, set
	''' m_blnIsDirty so that Save and the bulk merge treat the row as modified, and then notify
	''' listeners.
	''' </summary>
	Public Property SaleDateTime() As Date
		Get
			Return Me.m_dSaleDateTime
		End Get
		Set(ByVal dValue As Date)
			' The check comes first so that re-assigning an unchanged date never flags the record
			' for an UPDATE.
			If Not Object.Equals(Me.m_dSaleDateTime, dValue) Then
				Me.m_dSaleDateTime = dValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleDateTime")
			End If
		End Set
	End Property

	Private m_shtOperatorCode As Short?

	Public Property OperatorCode() As Short?
		Get
			Return Me.m_shtOperatorCode
		End Get
		Set(ByVal shtValue As Short?)
			' For a Nullable, the comparison also covers Nothing. Going from Nothing to 0 counts
			' as a change, because a Nullable without a value boxes to Nothing and Equals(Nothing,
			' 0) is False. Going from Nothing to Nothing is not a change.
			If Not Object.Equals(Me.m_shtOperatorCode, shtValue) Then
				Me.m_shtOperatorCode = shtValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("OperatorCode")
			End If
		End Set
	End Property

	Private m_lngCustomerID As Long

	Public Property CustomerID() As Long
		Get
			Return Me.m_lngCustomerID
		End Get
		Set(ByVal lngValue As Long)
			If Not Object.Equals(Me.m_lngCustomerID, lngValue) Then
				Me.m_lngCustomerID = lngValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CustomerID")
			End If
		End Set
	End Property

	Private m_decSaleMoneyReceived As Decimal

	Public Property SaleMoneyReceived() As Decimal
		Get
			Return Me.m_decSaleMoneyReceived
		End Get
		Set(ByVal decValue As Decimal)
			If Not Object.Equals(Me.m_decSaleMoneyReceived, decValue) Then
				Me.m_decSaleMoneyReceived = decValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleMoneyReceived")
			End If
		End Set
	End Property

	Private m_lngDiscountResonID As Long?

	Public Property DiscountResonID() As Long?
		Get
			Return Me.m_lngDiscountResonID
		End Get
		Set(ByVal lngValue As Long?)
			If Not Object.Equals(Me.m_lngDiscountResonID, lngValue) Then
				Me.m_lngDiscountResonID = lngValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("DiscountResonID")
			End If
		End Set
	End Property

	Private m_lngDiscountTypeID As Long?

	Public Property DiscountTypeID() As Long?
		Get
			Return Me.m_lngDiscountTypeID
		End Get
		Set(ByVal lngValue As Long?)
			If Not Object.Equals(Me.m_lngDiscountTypeID, lngValue) Then
				Me.m_lngDiscountTypeID = lngValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("DiscountTypeID")
			End If
		End Set
	End Property

	Private m_decSaleDiscount As Decimal?

	Public Property SaleDiscount() As Decimal?
		Get
			Return Me.m_decSaleDiscount
		End Get
		Set(ByVal decValue As Decimal?)
			If Not Object.Equals(Me.m_decSaleDiscount, decValue) Then
				Me.m_decSaleDiscount = decValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleDiscount")
			End If
		End Set
	End Property

	Private m_strSaleInvoiceNumber As String

	Public Property SaleInvoiceNumber() As String
		Get
			Return Me.m_strSaleInvoiceNumber
		End Get
		Set(ByVal strValue As String)
			' For strings, Object.Equals compares contents, so assigning an equal but separate
			' string instance is not a change. Nothing and an empty string are different values
			' here and are saved differently: Nothing becomes NULL, while the empty string is sent
			' as an empty string.
			If Not Object.Equals(Me.m_strSaleInvoiceNumber, strValue) Then
				Me.m_strSaleInvoiceNumber = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleInvoiceNumber")
			End If
		End Set
	End Property

	Private m_decSaleMarkDown As Decimal?

	Public Property SaleMarkDown() As Decimal?
		Get
			Return Me.m_decSaleMarkDown
		End Get
		Set(ByVal decValue As Decimal?)
			If Not Object.Equals(Me.m_decSaleMarkDown, decValue) Then
				Me.m_decSaleMarkDown = decValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleMarkDown")
			End If
		End Set
	End Property

	Private m_strSaleComputerName As String

	Public Property SaleComputerName() As String
		Get
			Return Me.m_strSaleComputerName
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strSaleComputerName, strValue) Then
				Me.m_strSaleComputerName = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleComputerName")
			End If
		End Set
	End Property

	Private m_lngSalesShiftID As Long?

	Public Property SalesShiftID() As Long?
		Get
			Return Me.m_lngSalesShiftID
		End Get
		Set(ByVal lngValue As Long?)
			If Not Object.Equals(Me.m_lngSalesShiftID, lngValue) Then
				Me.m_lngSalesShiftID = lngValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SalesShiftID")
			End If
		End Set
	End Property

	Private m_decSaleGrandTotalEx As Decimal?

	Public Property SaleGrandTotalEx() As Decimal?
		Get
			Return Me.m_decSaleGrandTotalEx
		End Get
		Set(ByVal decValue As Decimal?)
			If Not Object.Equals(Me.m_decSaleGrandTotalEx, decValue) Then
				Me.m_decSaleGrandTotalEx = decValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleGrandTotalEx")
			End If
		End Set
	End Property

	Private m_strSaleHoldComment As String

	Public Property SaleHoldComment() As String
		Get
			Return Me.m_strSaleHoldComment
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strSaleHoldComment, strValue) Then
				Me.m_strSaleHoldComment = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleHoldComment")
			End If
		End Set
	End Property

	Private m_blnSaledHold As Boolean?

	Public Property SaledHold() As Boolean?
		Get
			Return Me.m_blnSaledHold
		End Get
		Set(ByVal blnValue As Boolean?)
			' Nullable Boolean has three states. Moving between Nothing, False and True in any
			' direction counts as a change and marks the record dirty.
			If Not Object.Equals(Me.m_blnSaledHold, blnValue) Then
				Me.m_blnSaledHold = blnValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaledHold")
			End If
		End Set
	End Property

	Private m_strSalePostcode As String

	Public Property SalePostcode() As String
		Get
			Return Me.m_strSalePostcode
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strSalePostcode, strValue) Then
				Me.m_strSalePostcode = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SalePostcode")
			End If
		End Set
	End Property

	Private m_blnSaleComplete As Boolean?

	Public Property SaleComplete() As Boolean?
		Get
			Return Me.m_blnSaleComplete
		End Get
		Set(ByVal blnValue As Boolean?)
			If Not Object.Equals(Me.m_blnSaleComplete, blnValue) Then
				Me.m_blnSaleComplete = blnValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleComplete")
			End If
		End Set
	End Property

	Private m_strSaleInTender As String

	Public Property SaleInTender() As String
		Get
			Return Me.m_strSaleInTender
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strSaleInTender, strValue) Then
				Me.m_strSaleInTender = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleInTender")
			End If
		End Set
	End Property

	Private m_decSaleTaxTotal As Decimal?

	Public Property SaleTaxTotal() As Decimal?
		Get
			Return Me.m_decSaleTaxTotal
		End Get
		Set(ByVal decValue As Decimal?)
			If Not Object.Equals(Me.m_decSaleTaxTotal, decValue) Then
				Me.m_decSaleTaxTotal = decValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleTaxTotal")
			End If
		End Set
	End Property

	Private m_blnSaleExported As Boolean?

	Public Property SaleExported() As Boolean?
		Get
			Return Me.m_blnSaleExported
		End Get
		Set(ByVal blnValue As Boolean?)
			If Not Object.Equals(Me.m_blnSaleExported, blnValue) Then
				Me.m_blnSaleExported = blnValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleExported")
			End If
		End Set
	End Property

	Private m_strSaleNotes As String

	Public Property SaleNotes() As String
		Get
			Return Me.m_strSaleNotes
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strSaleNotes, strValue) Then
				Me.m_strSaleNotes = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleNotes")
			End If
		End Set
	End Property

	Private m_dSaleInTenderTimestampUtc As Date?

	Public Property SaleInTenderTimestampUtc() As Date?
		Get
			Return Me.m_dSaleInTenderTimestampUtc
		End Get
		Set(ByVal dValue As Date?)
			If Not Object.Equals(Me.m_dSaleInTenderTimestampUtc, dValue) Then
				Me.m_dSaleInTenderTimestampUtc = dValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SaleInTenderTimestampUtc")
			End If
		End Set
	End Property

	Private m_gTableID As Guid?

	''' <summary>
	''' Guid equality compares the value, so assigning a new Guid instance that holds the same value
	''' is not a change.
	''' </summary>
	Public Property TableID() As Guid?
		Get
			Return Me.m_gTableID
		End Get
		Set(ByVal gValue As Guid?)
			If Not Object.Equals(Me.m_gTableID, gValue) Then
				Me.m_gTableID = gValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("TableID")
			End If
		End Set
	End Property

	Private m_gLoyaltyCardID As Guid?

	Public Property LoyaltyCardID() As Guid?
		Get
			Return Me.m_gLoyaltyCardID
		End Get
		Set(ByVal gValue As Guid?)
			If Not Object.Equals(Me.m_gLoyaltyCardID, gValue) Then
				Me.m_gLoyaltyCardID = gValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("LoyaltyCardID")
			End If
		End Set
	End Property

	Private m_strLastExportError As String

	Public Property LastExportError() As String
		Get
			Return Me.m_strLastExportError
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strLastExportError, strValue) Then
				Me.m_strLastExportError = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("LastExportError")
			End If
		End Set
	End Property

	Private m_intSmsOrderID As Integer?

	Public Property SmsOrderID() As Integer?
		Get
			Return Me.m_intSmsOrderID
		End Get
		Set(ByVal intValue As Integer?)
			If Not Object.Equals(Me.m_intSmsOrderID, intValue) Then
				Me.m_intSmsOrderID = intValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("SmsOrderID")
			End If
		End Set
	End Property

	Private m_strExternalSaleID As String

	Public Property ExternalSaleID() As String
		Get
			Return Me.m_strExternalSaleID
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strExternalSaleID, strValue) Then
				Me.m_strExternalSaleID = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("ExternalSaleID")
			End If
		End Set
	End Property

	Private m_strExternalSaleSource As String

	Public Property ExternalSaleSource() As String
		Get
			Return Me.m_strExternalSaleSource
		End Get
		Set(ByVal strValue As String)
			If Not Object.Equals(Me.m_strExternalSaleSource, strValue) Then
				Me.m_strExternalSaleSource = strValue
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("ExternalSaleSource")
			End If
		End Set
	End Property

#End Region

#Region "Constructors"

	''' <summary>
	''' A record built in code starts with m_blnIsNew set and m_blnIsDirty clear. Its first Save
	''' therefore inserts even if no property was touched, and the bulk Save picks it up because of
	''' the new flag. SaleID stays 0 until that insert returns a key.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Me.m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads a row by position, so the reader must return its columns in CreateSelect's order (the
	''' same order as EscapedSelectFields). Both flags keep their default False, so a loaded record
	''' is neither new nor dirty. Fields are assigned directly rather than through the properties,
	''' so loading raises no PropertyChanged events.
	''' </summary>
	Protected Sub New(ByVal drReader As SqlDataReader)
		' Columns 0, 1, 3 and 4 are converted without a DBNull check, so the row must hold values
		' in those columns; every other column turns DBNull into Nothing.
		Me.m_lngSaleID = CType(drReader(0), Long)
		Me.m_dSaleDateTime = CType(drReader(1), Date)
		' CType(Nothing, Short?) gives both branches of If the type Short?. A bare Nothing would
		' take the Short type of the other branch and arrive as 0 instead of Nothing.
		Me.m_shtOperatorCode = If(drReader.IsDBNull(2), CType(Nothing, Short?), CType(drReader(2), Short))
		Me.m_lngCustomerID = CType(drReader(3), Long)
		Me.m_decSaleMoneyReceived = CType(drReader(4), Decimal)
		Me.m_lngDiscountResonID = If(drReader.IsDBNull(5), CType(Nothing, Long?), CType(drReader(5), Long))
		Me.m_lngDiscountTypeID = If(drReader.IsDBNull(6), CType(Nothing, Long?), CType(drReader(6), Long))
		Me.m_decSaleDiscount = If(drReader.IsDBNull(7), CType(Nothing, Decimal?), CType(drReader(7), Decimal))
		Me.m_strSaleInvoiceNumber = If(drReader.IsDBNull(8), CType(Nothing, String), CType(drReader(8), String))
		Me.m_decSaleMarkDown = If(drReader.IsDBNull(9), CType(Nothing, Decimal?), CType(drReader(9), Decimal))
		Me.m_strSaleComputerName = If(drReader.IsDBNull(10), CType(Nothing, String), CType(drReader(10), String))
		Me.m_lngSalesShiftID = If(drReader.IsDBNull(11), CType(Nothing, Long?), CType(drReader(11), Long))
		Me.m_decSaleGrandTotalEx = If(drReader.IsDBNull(12), CType(Nothing, Decimal?), CType(drReader(12), Decimal))
		Me.m_strSaleHoldComment = If(drReader.IsDBNull(13), CType(Nothing, String), CType(drReader(13), String))
		Me.m_blnSaledHold = If(drReader.IsDBNull(14), CType(Nothing, Boolean?), CType(drReader(14), Boolean))
		Me.m_strSalePostcode = If(drReader.IsDBNull(15), CType(Nothing, String), CType(drReader(15), String))
		Me.m_blnSaleComplete = If(drReader.IsDBNull(16), CType(Nothing, Boolean?), CType(drReader(16), Boolean))
		Me.m_strSaleInTender = If(drReader.IsDBNull(17), CType(Nothing, String), CType(drReader(17), String))
		Me.m_decSaleTaxTotal = If(drReader.IsDBNull(18), CType(Nothing, Decimal?), CType(drReader(18), Decimal))
		Me.m_blnSaleExported = If(drReader.IsDBNull(19), CType(Nothing, Boolean?), CType(drReader(19), Boolean))
		Me.m_strSaleNotes = If(drReader.IsDBNull(20), CType(Nothing, String), CType(drReader(20), String))
		Me.m_dSaleInTenderTimestampUtc = If(drReader.IsDBNull(21), CType(Nothing, Date?), CType(drReader(21), Date))
		Me.m_gTableID = If(drReader.IsDBNull(22), CType(Nothing, Guid?), CType(drReader(22), Guid))
		Me.m_gLoyaltyCardID = If(drReader.IsDBNull(23), CType(Nothing, Guid?), CType(drReader(23), Guid))
		Me.m_strLastExportError = If(drReader.IsDBNull(24), CType(Nothing, String), CType(drReader(24), String))
		Me.m_intSmsOrderID = If(drReader.IsDBNull(25), CType(Nothing, Integer?), CType(drReader(25), Integer))
		Me.m_strExternalSaleID = If(drReader.IsDBNull(26), CType(Nothing, String), CType(drReader(26), String))
		Me.m_strExternalSaleSource = If(drReader.IsDBNull(27), CType(Nothing, String), CType(drReader(27), String))
	End Sub

	''' <summary>
	''' Reads by ordinals looked up from column names, which suits queries whose column order
	''' differs or that add joined columns. An ordinal of -1 means the column is absent, and the
	''' field keeps its default: 0, Nothing or Date's default value. The instance is not new, so if
	''' it is later changed and saved, the UPDATE also writes those defaults for the absent columns.
	''' </summary>
	Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
		' Non-nullable columns such as the key are cast without a DBNull check when present, so
		' the query must not return NULL for them.
		If (oOrdinals.FieldSaleID > -1) Then Me.m_lngSaleID = CType(drReader(oOrdinals.FieldSaleID), Long)
		If (oOrdinals.FieldSaleDateTime > -1) Then Me.m_dSaleDateTime = CType(drReader(oOrdinals.FieldSaleDateTime), Date)
		If (oOrdinals.FieldOperatorCode > -1) Then Me.m_shtOperatorCode = If(drReader.IsDBNull(oOrdinals.FieldOperatorCode), CType(Nothing, Short?), CType(drReader(oOrdinals.FieldOperatorCode), Short))
		If (oOrdinals.FieldCustomerID > -1) Then Me.m_lngCustomerID = CType(drReader(oOrdinals.FieldCustomerID), Long)
		If (oOrdinals.FieldSaleMoneyReceived > -1) Then Me.m_decSaleMoneyReceived = CType(drReader(oOrdinals.FieldSaleMoneyReceived), Decimal)
		If (oOrdinals.FieldDiscountResonID > -1) Then Me.m_lngDiscountResonID = If(drReader.IsDBNull(oOrdinals.FieldDiscountResonID), CType(Nothing, Long?), CType(drReader(oOrdinals.FieldDiscountResonID), Long))
		If (oOrdinals.FieldDiscountTypeID > -1) Then Me.m_lngDiscountTypeID = If(drReader.IsDBNull(oOrdinals.FieldDiscountTypeID), CType(Nothing, Long?), CType(drReader(oOrdinals.FieldDiscountTypeID), Long))
		If (oOrdinals.FieldSaleDiscount > -1) Then Me.m_decSaleDiscount = If(drReader.IsDBNull(oOrdinals.FieldSaleDiscount), CType(Nothing, Decimal?), CType(drReader(oOrdinals.FieldSaleDiscount), Decimal))
		If (oOrdinals.FieldSaleInvoiceNumber > -1) Then Me.m_strSaleInvoiceNumber = If(drReader.IsDBNull(oOrdinals.FieldSaleInvoiceNumber), CType(Nothing, String), CType(drReader(oOrdinals.FieldSaleInvoiceNumber), String))
		If (oOrdinals.FieldSaleMarkDown > -1) Then Me.m_decSaleMarkDown = If(drReader.IsDBNull(oOrdinals.FieldSaleMarkDown), CType(Nothing, Decimal?), CType(drReader(oOrdinals.FieldSaleMarkDown), Decimal))
		If (oOrdinals.FieldSaleComputerName > -1) Then Me.m_strSaleComputerName = If(drReader.IsDBNull(oOrdinals.FieldSaleComputerName), CType(Nothing, String), CType(drReader(oOrdinals.FieldSaleComputerName), String))
		If (oOrdinals.FieldSalesShiftID > -1) Then Me.m_lngSalesShiftID = If(drReader.IsDBNull(oOrdinals.FieldSalesShiftID), CType(Nothing, Long?), CType(drReader(oOrdinals.FieldSalesShiftID), Long))
		If (oOrdinals.FieldSaleGrandTotalEx > -1) Then Me.m_decSaleGrandTotalEx = If(drReader.IsDBNull(oOrdinals.FieldSaleGrandTotalEx), CType(Nothing, Decimal?), CType(drReader(oOrdinals.FieldSaleGrandTotalEx), Decimal))
		If (oOrdinals.FieldSaleHoldComment > -1) Then Me.m_strSaleHoldComment = If(drReader.IsDBNull(oOrdinals.FieldSaleHoldComment), CType(Nothing, String), CType(drReader(oOrdinals.FieldSaleHoldComment), String))
		If (oOrdinals.FieldSaledHold > -1) Then Me.m_blnSaledHold = If(drReader.IsDBNull(oOrdinals.FieldSaledHold), CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldSaledHold), Boolean))
		If (oOrdinals.FieldSalePostcode > -1) Then Me.m_strSalePostcode = If(drReader.IsDBNull(oOrdinals.FieldSalePostcode), CType(Nothing, String), CType(drReader(oOrdinals.FieldSalePostcode), String))
		If (oOrdinals.FieldSaleComplete > -1) Then Me.m_blnSaleComplete = If(drReader.IsDBNull(oOrdinals.FieldSaleComplete), CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldSaleComplete), Boolean))
		If (oOrdinals.FieldSaleInTender > -1) Then Me.m_strSaleInTender = If(drReader.IsDBNull(oOrdinals.FieldSaleInTender), CType(Nothing, String), CType(drReader(oOrdinals.FieldSaleInTender), String))
		If (oOrdinals.FieldSaleTaxTotal > -1) Then Me.m_decSaleTaxTotal = If(drReader.IsDBNull(oOrdinals.FieldSaleTaxTotal), CType(Nothing, Decimal?), CType(drReader(oOrdinals.FieldSaleTaxTotal), Decimal))
		If (oOrdinals.FieldSaleExported > -1) Then Me.m_blnSaleExported = If(drReader.IsDBNull(oOrdinals.FieldSaleExported), CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldSaleExported), Boolean))
		If (oOrdinals.FieldSaleNotes > -1) Then Me.m_strSaleNotes = If(drReader.IsDBNull(oOrdinals.FieldSaleNotes), CType(Nothing, String), CType(drReader(oOrdinals.FieldSaleNotes), String))
		If (oOrdinals.FieldSaleInTenderTimestampUtc > -1) Then Me.m_dSaleInTenderTimestampUtc = If(drReader.IsDBNull(oOrdinals.FieldSaleInTenderTimestampUtc), CType(Nothing, Date?), CType(drReader(oOrdinals.FieldSaleInTenderTimestampUtc), Date))
		If (oOrdinals.FieldTableID > -1) Then Me.m_gTableID = If(drReader.IsDBNull(oOrdinals.FieldTableID), CType(Nothing, Guid?), CType(drReader(oOrdinals.FieldTableID), Guid))
		If (oOrdinals.FieldLoyaltyCardID > -1) Then Me.m_gLoyaltyCardID = If(drReader.IsDBNull(oOrdinals.FieldLoyaltyCardID), CType(Nothing, Guid?), CType(drReader(oOrdinals.FieldLoyaltyCardID), Guid))
		If (oOrdinals.FieldLastExportError > -1) Then Me.m_strLastExportError = If(drReader.IsDBNull(oOrdinals.FieldLastExportError), CType(Nothing, String), CType(drReader(oOrdinals.FieldLastExportError), String))
		If (oOrdinals.FieldSmsOrderID > -1) Then Me.m_intSmsOrderID = If(drReader.IsDBNull(oOrdinals.FieldSmsOrderID), CType(Nothing, Integer?), CType(drReader(oOrdinals.FieldSmsOrderID), Integer))
		If (oOrdinals.FieldExternalSaleID > -1) Then Me.m_strExternalSaleID = If(drReader.IsDBNull(oOrdinals.FieldExternalSaleID), CType(Nothing, String), CType(drReader(oOrdinals.FieldExternalSaleID), String))
		If (oOrdinals.FieldExternalSaleSource > -1) Then Me.m_strExternalSaleSource = If(drReader.IsDBNull(oOrdinals.FieldExternalSaleSource), CType(Nothing, String), CType(drReader(oOrdinals.FieldExternalSaleSource), String))
	End Sub

#End Region

#Region "Dirty Functionality"

	''' <summary>
	''' Set only by the public parameterless constructor and cleared after a successful single or
	''' bulk save. It chooses INSERT over UPDATE in Save, puts a record into the bulk Save, and
	''' makes Delete do nothing.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every property setter except SaleID and cleared after a successful save or merge. It
	''' decides whether Save sends an UPDATE and whether the bulk Save includes the record, and it
	''' is uploaded as the __MODIFIED__ flag that gates the MERGE update.
	''' </summary>
	Private m_blnIsDirty As Boolean

	''' <summary>
	''' Shared by all setters. The string passed must match the property name exactly, or binding
	''' listeners will not refresh that property.
	''' </summary>
	Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

#End Region

#Region "Saving & Deleting"

	Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = CType(Me.m_dSaleDateTime, DateTime)
		' CObj gives both branches of If a common Object type, which Option Strict requires when
		' one branch is DBNull.Value and the other a Short.
		scCommand.Parameters(1).Value = If(Me.m_shtOperatorCode Is Nothing, DBNull.Value, CObj(CType(Me.m_shtOperatorCode, Short)))
		scCommand.Parameters(2).Value = CType(Me.m_lngCustomerID, Int64)
		scCommand.Parameters(3).Value = CType(Me.m_decSaleMoneyReceived, Decimal)
		scCommand.Parameters(4).Value = If(Me.m_lngDiscountResonID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngDiscountResonID, Int64)))
		scCommand.Parameters(5).Value = If(Me.m_lngDiscountTypeID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngDiscountTypeID, Int64)))
		scCommand.Parameters(6).Value = If(Me.m_decSaleDiscount Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleDiscount, Decimal)))
		' The two-argument If returns the string itself when it is not Nothing and DBNull.Value
		' otherwise, so an empty string is stored as empty text rather than NULL.
		scCommand.Parameters(7).Value = If(CObj(Me.m_strSaleInvoiceNumber), DBNull.Value)
		scCommand.Parameters(8).Value = If(Me.m_decSaleMarkDown Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleMarkDown, Decimal)))
		scCommand.Parameters(9).Value = If(CObj(Me.m_strSaleComputerName), DBNull.Value)
		scCommand.Parameters(10).Value = If(Me.m_lngSalesShiftID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngSalesShiftID, Int64)))
		scCommand.Parameters(11).Value = If(Me.m_decSaleGrandTotalEx Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleGrandTotalEx, Decimal)))
		scCommand.Parameters(12).Value = If(CObj(Me.m_strSaleHoldComment), DBNull.Value)
		scCommand.Parameters(13).Value = If(Me.m_blnSaledHold Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaledHold, Boolean)))
		scCommand.Parameters(14).Value = If(CObj(Me.m_strSalePostcode), DBNull.Value)
		scCommand.Parameters(15).Value = If(Me.m_blnSaleComplete Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaleComplete, Boolean)))
		scCommand.Parameters(16).Value = If(CObj(Me.m_strSaleInTender), DBNull.Value)
		scCommand.Parameters(17).Value = If(Me.m_decSaleTaxTotal Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleTaxTotal, Decimal)))
		scCommand.Parameters(18).Value = If(Me.m_blnSaleExported Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaleExported, Boolean)))
		scCommand.Parameters(19).Value = If(CObj(Me.m_strSaleNotes), DBNull.Value)
		scCommand.Parameters(20).Value = If(Me.m_dSaleInTenderTimestampUtc Is Nothing, DBNull.Value, CObj(CType(Me.m_dSaleInTenderTimestampUtc, DateTime)))
		scCommand.Parameters(21).Value = If(Me.m_gTableID Is Nothing, DBNull.Value, CObj(CType(Me.m_gTableID, Guid)))
		scCommand.Parameters(22).Value = If(Me.m_gLoyaltyCardID Is Nothing, DBNull.Value, CObj(CType(Me.m_gLoyaltyCardID, Guid)))
		scCommand.Parameters(23).Value = If(CObj(Me.m_strLastExportError), DBNull.Value)
		scCommand.Parameters(24).Value = If(Me.m_intSmsOrderID Is Nothing, DBNull.Value, CObj(CType(Me.m_intSmsOrderID, Integer)))
		scCommand.Parameters(25).Value = If(CObj(Me.m_strExternalSaleID), DBNull.Value)
		scCommand.Parameters(26).Value = If(CObj(Me.m_strExternalSaleSource), DBNull.Value)
	End Sub

	Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = CType(Me.m_lngSaleID, Int64)
		scCommand.Parameters(1).Value = CType(Me.m_dSaleDateTime, DateTime)
		scCommand.Parameters(2).Value = If(Me.m_shtOperatorCode Is Nothing, DBNull.Value, CObj(CType(Me.m_shtOperatorCode, Short)))
		scCommand.Parameters(3).Value = CType(Me.m_lngCustomerID, Int64)
		scCommand.Parameters(4).Value = CType(Me.m_decSaleMoneyReceived, Decimal)
		scCommand.Parameters(5).Value = If(Me.m_lngDiscountResonID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngDiscountResonID, Int64)))
		scCommand.Parameters(6).Value = If(Me.m_lngDiscountTypeID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngDiscountTypeID, Int64)))
		scCommand.Parameters(7).Value = If(Me.m_decSaleDiscount Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleDiscount, Decimal)))
		scCommand.Parameters(8).Value = If(CObj(Me.m_strSaleInvoiceNumber), DBNull.Value)
		scCommand.Parameters(9).Value = If(Me.m_decSaleMarkDown Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleMarkDown, Decimal)))
		scCommand.Parameters(10).Value = If(CObj(Me.m_strSaleComputerName), DBNull.Value)
		scCommand.Parameters(11).Value = If(Me.m_lngSalesShiftID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngSalesShiftID, Int64)))
		scCommand.Parameters(12).Value = If(Me.m_decSaleGrandTotalEx Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleGrandTotalEx, Decimal)))
		scCommand.Parameters(13).Value = If(CObj(Me.m_strSaleHoldComment), DBNull.Value)
		scCommand.Parameters(14).Value = If(Me.m_blnSaledHold Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaledHold, Boolean)))
		scCommand.Parameters(15).Value = If(CObj(Me.m_strSalePostcode), DBNull.Value)
		scCommand.Parameters(16).Value = If(Me.m_blnSaleComplete Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaleComplete, Boolean)))
		scCommand.Parameters(17).Value = If(CObj(Me.m_strSaleInTender), DBNull.Value)
		scCommand.Parameters(18).Value = If(Me.m_decSaleTaxTotal Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleTaxTotal, Decimal)))
		scCommand.Parameters(19).Value = If(Me.m_blnSaleExported Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaleExported, Boolean)))
		scCommand.Parameters(20).Value = If(CObj(Me.m_strSaleNotes), DBNull.Value)
		scCommand.Parameters(21).Value = If(Me.m_dSaleInTenderTimestampUtc Is Nothing, DBNull.Value, CObj(CType(Me.m_dSaleInTenderTimestampUtc, DateTime)))
		scCommand.Parameters(22).Value = If(Me.m_gTableID Is Nothing, DBNull.Value, CObj(CType(Me.m_gTableID, Guid)))
		scCommand.Parameters(23).Value = If(Me.m_gLoyaltyCardID Is Nothing, DBNull.Value, CObj(CType(Me.m_gLoyaltyCardID, Guid)))
		scCommand.Parameters(24).Value = If(CObj(Me.m_strLastExportError), DBNull.Value)
		scCommand.Parameters(25).Value = If(Me.m_intSmsOrderID Is Nothing, DBNull.Value, CObj(CType(Me.m_intSmsOrderID, Integer)))
		scCommand.Parameters(26).Value = If(CObj(Me.m_strExternalSaleID), DBNull.Value)
		scCommand.Parameters(27).Value = If(CObj(Me.m_strExternalSaleSource), DBNull.Value)
	End Sub

	''' <summary>
	''' Only the key is bound, matching the single parameter that CreateDelete adds.
	''' </summary>
	Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = CType(Me.m_lngSaleID, Int64)
	End Sub

	''' <summary>
	''' Fills one row of the CreateBulkMergeTable layout by column index, 0 through 28. Unlike the
	''' insert, the key is included so the MERGE can match existing rows; a new record sends its
	''' default key 0.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		drRow(0) = CType(Me.m_lngSaleID, Long)
		drRow(1) = CType(Me.m_dSaleDateTime, Date)
		drRow(2) = If(Me.m_shtOperatorCode Is Nothing, DBNull.Value, CObj(CType(Me.m_shtOperatorCode, Short)))
		drRow(3) = CType(Me.m_lngCustomerID, Long)
		drRow(4) = CType(Me.m_decSaleMoneyReceived, Decimal)
		drRow(5) = If(Me.m_lngDiscountResonID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngDiscountResonID, Long)))
		drRow(6) = If(Me.m_lngDiscountTypeID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngDiscountTypeID, Long)))
		drRow(7) = If(Me.m_decSaleDiscount Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleDiscount, Decimal)))
		drRow(8) = If(CObj(Me.m_strSaleInvoiceNumber), DBNull.Value)
		drRow(9) = If(Me.m_decSaleMarkDown Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleMarkDown, Decimal)))
		drRow(10) = If(CObj(Me.m_strSaleComputerName), DBNull.Value)
		drRow(11) = If(Me.m_lngSalesShiftID Is Nothing, DBNull.Value, CObj(CType(Me.m_lngSalesShiftID, Long)))
		drRow(12) = If(Me.m_decSaleGrandTotalEx Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleGrandTotalEx, Decimal)))
		drRow(13) = If(CObj(Me.m_strSaleHoldComment), DBNull.Value)
		drRow(14) = If(Me.m_blnSaledHold Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaledHold, Boolean)))
		drRow(15) = If(CObj(Me.m_strSalePostcode), DBNull.Value)
		drRow(16) = If(Me.m_blnSaleComplete Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaleComplete, Boolean)))
		drRow(17) = If(CObj(Me.m_strSaleInTender), DBNull.Value)
		drRow(18) = If(Me.m_decSaleTaxTotal Is Nothing, DBNull.Value, CObj(CType(Me.m_decSaleTaxTotal, Decimal)))
		drRow(19) = If(Me.m_blnSaleExported Is Nothing, DBNull.Value, CObj(CType(Me.m_blnSaleExported, Boolean)))
		drRow(20) = If(CObj(Me.m_strSaleNotes), DBNull.Value)
		drRow(21) = If(Me.m_dSaleInTenderTimestampUtc Is Nothing, DBNull.Value, CObj(CType(Me.m_dSaleInTenderTimestampUtc, Date)))
		drRow(22) = If(Me.m_gTableID Is Nothing, DBNull.Value, CObj(CType(Me.m_gTableID, Guid)))
		drRow(23) = If(Me.m_gLoyaltyCardID Is Nothing, DBNull.Value, CObj(CType(Me.m_gLoyaltyCardID, Guid)))
		drRow(24) = If(CObj(Me.m_strLastExportError), DBNull.Value)
		drRow(25) = If(Me.m_intSmsOrderID Is Nothing, DBNull.Value, CObj(CType(Me.m_intSmsOrderID, Integer)))
		drRow(26) = If(CObj(Me.m_strExternalSaleID), DBNull.Value)
		drRow(27) = If(CObj(Me.m_strExternalSaleSource), DBNull.Value)
		' Column 28 is __MODIFIED__. The MERGE updates a matched row only when this is True, so a
		' clean record sent in a Sync is matched but not rewritten or counted.
		drRow(28) = Me.m_blnIsDirty
	End Sub

	''' <summary>
	''' Fills a row of CreateBulkDeleteTable, whose only column is the key.
	''' </summary>
	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow(0) = CType(Me.m_lngSaleID, Long)
	End Sub

#End Region

#Region "Selecting"

	''' <summary>
	''' Counts every row of Sales with no filter. COUNT(*) returns an int, so the scalar converts
	''' directly to Integer.
	''' </summary>
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CType(LoadFromScalar(scCommand), Integer)
		End Using

	End Function

	''' <summary>
	''' No filter, sort or limit is applied, so every row of Sales is read into memory in one list.
	''' </summary>
	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbIxrorioSale)

		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using

	End Function

	''' <summary>
	''' Returns Nothing when no row has the given key. The key is bound as a BigInt parameter rather
	''' than placed in the SQL text.
	''' </summary>
	Public Shared Function LoadByID( _
			ByVal lngSaleID As Long, _
			ByVal scConnection As SqlConnection, _
			Optional ByVal stTransaction As SqlTransaction = Nothing) As DbIxrorioSale

		Using scCommand As SqlCommand = CreateSelect( _
				{"[fldSaleID] = @fldSaleID"}, _
				{CreateParam("@fldSaleID", SqlDbType.BigInt, CType(lngSaleID, Int64))}, _
				Nothing, scConnection, stTransaction)

			Return LoadFromCommand(scCommand)
		End Using

	End Function

#End Region

#Region "Saving / Deleting"

	''' <summary>
	''' Acts only on this instance's flags: a new record is inserted, a dirty one updated, and a
	''' clean one left alone. Because both flags are cleared after success, calling Save twice in a
	''' row reaches the database only once. A transaction, if given, is attached to the command, and
	''' committing it is left to the caller.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

		'If this was just created directly in vb, rather than selected from database, then INSERT
		If Me.m_blnIsNew Then
			' == INSERT ==

			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				' The insert batch ends with SELECT * FROM @Output, so the first row of the reader
				' holds the generated key. Assigning it through SaleID raises PropertyChanged
				' without marking the record dirty again.
				Using drReader As SqlDataReader = scCommand.ExecuteReader
					Try
						If (drReader.Read) Then
							Me.SaleID = CType(drReader(0), Long)
						End If
					Finally
						drReader.Close()
					End Try
				End Using

				'No need to set dirty flag,
				'We've just inserted from the current values
				Me.m_blnIsNew = False
				' If the insert throws, these lines are skipped and the record keeps its new flag,
				' so a later Save attempts the INSERT again.
				Me.m_blnIsDirty = False
			End Using

		ElseIf Me.m_blnIsDirty Then
			' == UPDATE ==

			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				Me.SetParamsUpdate(scCommand)
				' The affected-row count is not checked. If no row has this SaleID, the UPDATE
				' changes nothing and the record is still marked clean.
				scCommand.ExecuteNonQuery()

				'No need to set dirty flag,
				'We've just updated from the current values
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		End If

	End Sub

	''' <summary>
	''' A record that was never saved has no row in the table, so nothing is sent. The flags are
	''' left as they are after the DELETE runs.
	''' </summary>
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

		If Not Me.m_blnIsNew Then
			' == DELETE ==

			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using

		End If

	End Sub

	''' <summary>
	''' Tally returned by the bulk merge operations. Total is computed once in the constructor as
	''' the sum of the three counts; for example, 2 inserted, 3 updated and 1 deleted give a Total
	''' of 6.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted
		End Sub
	End Structure

	''' <summary>
	''' Bulk counterpart of Save. Only new or dirty records are sent, in a single MERGE that may
	''' insert and update but never deletes. Clean records in the list are skipped and keep their
	''' flags. An empty selection still creates, fills and drops #Source and returns zero counts.
	''' </summary>
	Public Shared Function Save(
			ByVal lstRecords As List(Of DbIxrorioSale),
			ByVal scConnection As SqlConnection,
			Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		Dim lstChanges As New LinkedList(Of DbIxrorioSale)

		For Each oItem As DbIxrorioSale In lstRecords
			If (oItem.m_blnIsNew OrElse oItem.m_blnIsDirty) Then
				' A LinkedList keeps the records in list order, and that order becomes the array
				' order that __RecordIndex__ refers to.
				lstChanges.AddLast(oItem)
			End If
		Next

		' The filtered array, not lstRecords, is passed, so the record indexes returned by the
		' merge point into this array.
		Return BulkMerge(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Makes Sales match the list. Every record is uploaded, and because deleting is enabled with
	''' no partition fields, any row of Sales whose key is not among the uploaded keys is deleted.
	''' For example, if the table holds keys 1, 2 and 3 and the list holds records 1 and 3 plus one
	''' new record: row 2 is deleted, the new record is inserted, and rows 1 and 3 are updated only
	''' if their records are dirty.
	''' </summary>
	Public Shared Function Sync(
			ByVal lstRecords As List(Of DbIxrorioSale),
			ByVal scConnection As SqlConnection,
			Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Deletes the rows whose keys appear in the list and returns the row count reported by the
	''' DELETE. The records' flags are neither read nor changed, and a new record contributes its
	''' key 0.
	''' </summary>
	Public Shared Function Delete(
			ByVal lstRecords As List(Of DbIxrorioSale),
			ByVal scConnection As SqlConnection,
			Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

	''' <summary>
	''' Runs the staging steps in a fixed order: create #Source, upload the records, run the MERGE
	''' and read its output. The three booleans choose which WHEN clauses CreateBulkMerge writes.
	''' The records are marked saved only after all steps succeed.
	''' </summary>
	Protected Shared Function BulkMerge(
			atRecords As DbIxrorioSale(),
			blnInsert As Boolean,
			blnUpdate As Boolean,
			blnDelete As Boolean,
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As Changes

		Dim oChanges As Changes
		Dim oException As Exception = Nothing

		' Called before the Try, so if creating the temp table fails, the exception propagates
		' directly and no drop is attempted.
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			' The exception is held rather than thrown at once so the Finally block can decide on
			' cleanup first; it is rethrown below.
			oException = ex
		Finally
			' On success, or on failure without a transaction, #Source is dropped so the
			' connection can run another bulk operation. After a failure inside a transaction, no
			' drop is issued and #Source stays on the connection.
			If (oException Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try

		If (oException IsNot Nothing) Then Throw oException

		' Reached only on success. Every uploaded record is marked as saved, including clean ones
		' sent by Sync. Keys for inserted records were already written back by ProcessMerge.
		For Each oRecord As DbIxrorioSale In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges
	End Function

	''' <summary>
	''' Same staging pattern as BulkMerge, with a one-column #Source holding only keys. The result
	''' is the DELETE's own row count, so keys that match no row add nothing, and a key listed twice
	''' still removes and counts its row only once.
	''' </summary>
	Protected Shared Function BulkDelete(
			atRecords As DbIxrorioSale(),
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As Integer

		Dim oException As Exception = Nothing

		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try

			' Built inside the outer Try, so an error anywhere after #Source exists still reaches
			' the drop logic.
			Dim dtSource As DataTable = CreateBulkDeleteTable()

			Try
				For Each oRecord As DbIxrorioSale In atRecords
					Dim drRow As DataRow = dtSource.NewRow
					oRecord.SetRowDelete(drRow)
					dtSource.Rows.Add(drRow)
				Next

				Using bcBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					bcBulkCopy.DestinationTableName = "#Source"

					For Each odcColumn As DataColumn In dtSource.Columns
						' Columns are mapped by name, so the DataTable's column names must match
						' the temp table's; SqlBulkCopy would map by position if no mappings were
						' added.
						bcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(odcColumn.ColumnName, odcColumn.ColumnName))
					Next

					bcBulkCopy.WriteToServer(dtSource)
				End Using

			Finally
				' Disposed in its own Finally, so the DataTable is released before the DELETE
				' runs, whether or not the upload succeeded.
				If (dtSource IsNot Nothing) Then dtSource.Dispose()
			End Try

			Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' Returning from inside the Try still runs the Finally, so the temp table is
				' dropped before the count reaches the caller.
				Return scMerge.ExecuteNonQuery()
			End Using

		Catch ex As Exception
			oException = ex
		Finally
			If (oException Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try

		' Reached only after an exception, because on success the function has already returned
		' inside the Try.
		If (oException IsNot Nothing) Then Throw oException
	End Function

	Protected Shared Function ProcessMerge(
			ByVal atRecords As DbIxrorioSale(),
			ByVal scMerge As SqlCommand,
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As Changes

		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drResults As SqlDataReader = scMerge.ExecuteReader()
			Try
				While drResults.Read()
					' Deleted rows have no source row, so their record index is NULL and no record
					' is touched. For inserts and updates the code relies on __RecordIndex__, an
					' IDENTITY(0, 1) column, being assigned in upload order. For example, the
					' third record uploaded carries index 2, and atRecords(2) receives its key.
					If Not drResults.IsDBNull(2) Then atRecords(CInt(drResults(2))).SaleID = CType(drResults(0), Int64)

					' $action yields INSERT, UPDATE or DELETE in upper case; lowering the text
					' lets the checks below use lower-case literals.
					Dim strAction As String = CStr(drResults(1)).ToLower()
					If strAction = "insert" Then
						intInserted += 1
					ElseIf strAction = "update" Then
						intUpdated += 1
					ElseIf strAction = "delete" Then
						intDeleted += 1
					End If
				End While
			Finally
				drResults.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Builds one DataTable row per record, in array order, through SetRowMerge, then bulk copies
	''' the rows into #Source. __RecordIndex__ is not a DataTable column, so it gets no mapping and
	''' SQL Server fills it from its identity.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(
			atRecords As DbIxrorioSale(),
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction)

		Using dtSource As DataTable = CreateBulkMergeTable()
			For Each oRecord As DbIxrorioSale In atRecords
				Dim drRow As DataRow = dtSource.NewRow
				oRecord.SetRowMerge(drRow)
				dtSource.Rows.Add(drRow)
			Next

			Using bcBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcBulkCopy.DestinationTableName = "#Source"

				For Each odcColumn As DataColumn In dtSource.Columns
					bcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(odcColumn.ColumnName, odcColumn.ColumnName))
				Next

				bcBulkCopy.WriteToServer(dtSource)
			End Using
		End Using
	End Sub

	''' <summary>
	''' Column types follow the parameter types used by CreateInsert. Text columns are
	''' NVARCHAR(MAX), so staged values are not cut to any length here. __RecordIndex__ starts at 0
	''' and steps by 1 to line up with array positions. __MODIFIED__ is NOT NULL, so every uploaded
	''' row must carry the flag. The # prefix makes the table local to this connection's session.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strSql As String = _
			"CREATE TABLE [#Source] (" & _
			"[fldSaleID] BIGINT, " & _
			"[fldSaleDateTime] DATETIME, " & _
			"[fldOperatorCode] SMALLINT, " & _
			"[fldCustomerID] BIGINT, " & _
			"[fldSaleMoneyReceived] MONEY, " & _
			"[fldDiscountResonID] BIGINT, " & _
			"[fldDiscountTypeID] BIGINT, " & _
			"[fldSaleDiscount] MONEY, " & _
			"[fldSaleInvoiceNumber] NVARCHAR(MAX), " & _
			"[fldSaleMarkDown] MONEY, " & _
			"[fldSaleComputerName] NVARCHAR(MAX), " & _
			"[fldSalesShiftID] BIGINT, " & _
			"[fldSaleGrandTotalEx] MONEY, " & _
			"[fldSaleHoldComment] NVARCHAR(MAX), " & _
			"[fldSaledHold] BIT, " & _
			"[fldSalePostcode] NVARCHAR(MAX), " & _
			"[fldSaleComplete] BIT, " & _
			"[fldSaleInTender] NVARCHAR(MAX), " & _
			"[fldSaleTaxTotal] MONEY, " & _
			"[fldSaleExported] BIT, " & _
			"[SaleNotes] NVARCHAR(MAX), " & _
			"[SaleInTenderTimestampUtc] DATETIME2(7), " & _
			"[TableID] UNIQUEIDENTIFIER, " & _
			"[LoyaltyCardID] UNIQUEIDENTIFIER, " & _
			"[LastExportError] NVARCHAR(MAX), " & _
			"[SmsOrderID] INT, " & _
			"[ExternalSaleID] NVARCHAR(MAX), " & _
			"[ExternalSaleSource] NVARCHAR(MAX), " & _
			"[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
			"[__MODIFIED__] BIT NOT NULL" & _
			")"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Key-only staging table used by the bulk delete; it reuses the name #Source, so it cannot
	''' coexist with a merge staging table on the same connection.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strSql As String = _
			"CREATE TABLE [#Source] (" & _
			"[fldSaleID] BIGINT" & _
			")"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Shared by both bulk paths, since both name their staging table #Source.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strSql As String = "DROP TABLE [#Source]"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Column names and order must match the indexes 0 to 28 used in SetRowMerge and the #Source
	''' column names, because bulk copy maps by name. The DataTable's own name, "Sales", plays no
	''' part in the copy.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("Sales")
		dtTable.Columns.Add("fldSaleID", GetType(Long))
		dtTable.Columns.Add("fldSaleDateTime", GetType(Date))
		dtTable.Columns.Add("fldOperatorCode", GetType(Short))
		dtTable.Columns.Add("fldCustomerID", GetType(Long))
		dtTable.Columns.Add("fldSaleMoneyReceived", GetType(Decimal))
		dtTable.Columns.Add("fldDiscountResonID", GetType(Long))
		dtTable.Columns.Add("fldDiscountTypeID", GetType(Long))
		dtTable.Columns.Add("fldSaleDiscount", GetType(Decimal))
		dtTable.Columns.Add("fldSaleInvoiceNumber", GetType(String))
		dtTable.Columns.Add("fldSaleMarkDown", GetType(Decimal))
		dtTable.Columns.Add("fldSaleComputerName", GetType(String))
		dtTable.Columns.Add("fldSalesShiftID", GetType(Long))
		dtTable.Columns.Add("fldSaleGrandTotalEx", GetType(Decimal))
		dtTable.Columns.Add("fldSaleHoldComment", GetType(String))
		dtTable.Columns.Add("fldSaledHold", GetType(Boolean))
		dtTable.Columns.Add("fldSalePostcode", GetType(String))
		dtTable.Columns.Add("fldSaleComplete", GetType(Boolean))
		dtTable.Columns.Add("fldSaleInTender", GetType(String))
		dtTable.Columns.Add("fldSaleTaxTotal", GetType(Decimal))
		dtTable.Columns.Add("fldSaleExported", GetType(Boolean))
		dtTable.Columns.Add("SaleNotes", GetType(String))
		dtTable.Columns.Add("SaleInTenderTimestampUtc", GetType(Date))
		dtTable.Columns.Add("TableID", GetType(Guid))
		dtTable.Columns.Add("LoyaltyCardID", GetType(Guid))
		dtTable.Columns.Add("LastExportError", GetType(String))
		dtTable.Columns.Add("SmsOrderID", GetType(Integer))
		dtTable.Columns.Add("ExternalSaleID", GetType(String))
		dtTable.Columns.Add("ExternalSaleSource", GetType(String))
		' Added last, so its index is 28, the index SetRowMerge writes the dirty flag to.
		dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		Return dtTable
	End Function

	''' <summary>
	''' Holds only the key column, named to match #Source for the name-based bulk copy mapping.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("Sales")
		dtTable.Columns.Add("fldSaleID", GetType(Long))
		Return dtTable
	End Function

#End Region

#Region "Load From Commands"

	''' <summary>
	''' Returns the first column of the first row as Object; callers convert it to the type they
	''' expect.
	''' </summary>
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function

	''' <summary>
	''' Returns the first row only, or Nothing when there is none. It uses the positional
	''' constructor, so the command must select its columns in CreateSelect's order.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbIxrorioSale
		Dim oResult As DbIxrorioSale = Nothing

		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If (drReader.Read()) Then oResult = New DbIxrorioSale(drReader)
			Finally
				drReader.Close()
			End Try
		End Using

		Return oResult
	End Function

	''' <summary>
	''' Also relies on the positional constructor. An empty result gives an empty list, never
	''' Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbIxrorioSale)
		Dim lstResult As New List(Of DbIxrorioSale)

		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				While (drReader.Read())
					lstResult.Add(New DbIxrorioSale(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstResult
	End Function

#End Region

#Region "Setup Commands"

	''' <summary>
	''' Maps non-Unicode types to their Unicode forms: Char to NChar, VarChar to NVarChar and Text
	''' to NText. All other types pass through unchanged, so a VarChar request sends the value as
	''' Unicode text.
	''' </summary>
	Protected Shared Function CreateParam(
		ByVal strName As String,
		ByVal sdtType As SqlDbType,
		ByVal objValue As Object) As SqlParameter

		Select Case (sdtType)
			Case SqlDbType.Char : sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text : sdtType = SqlDbType.NText
		End Select

		Dim spReturn As New SqlParameter(strName, sdtType)
		spReturn.Value = objValue

		Return spReturn
	End Function

	''' <summary>
	''' Where clauses are raw SQL, each wrapped in parentheses and joined with AND on separate
	''' lines. For example, {"a = 1", "b = 2"} gives WHERE (a = 1) AND (b = 2). Values are expected
	''' to arrive as parameters in aspParams.
	''' </summary>
	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String = _
			"SELECT COUNT(*)" & vbNewLine & _
			"FROM [Sales]"

		' Nothing or an empty array leaves the count unfiltered.
		If (Not astrWhere Is Nothing AndAlso astrWhere.Length > 0) Then strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If (Not aspParams Is Nothing AndAlso aspParams.Length > 0) Then scCommand.Parameters.AddRange(aspParams)

		Return scCommand
	End Function

	''' <summary>
	''' Passes -1 as the limit, which means no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(
		ByVal astrWhere As String(),
		ByVal aspParams As SqlParameter(),
		ByVal astrSort As String(),
		ByVal scConnection As SqlConnection,
		ByVal stTransaction As SqlTransaction) As SqlCommand

		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(
		ByVal astrWhere As String(),
		ByVal aspParams As SqlParameter(),
		ByVal astrSort As String(),
		ByVal intLimit As Integer,
		ByVal scConnection As SqlConnection,
		ByVal stTransaction As SqlTransaction) As SqlCommand

		' Any negative limit omits TOP. A limit of 5 gives SELECT TOP (5), and 0 gives TOP (0),
		' which returns no rows.
		Dim strSql As String = If(intLimit < 0, _
			"SELECT ", _
			"SELECT TOP (" & CStr(intLimit) & ") ")

		' This column order is what the positional reader constructor relies on, so the two must
		' change together.
		strSql &= _
			"[fldSaleID], " & _
			"[fldSaleDateTime], " & _
			"[fldOperatorCode], " & _
			"[fldCustomerID], " & _
			"[fldSaleMoneyReceived], " & _
			"[fldDiscountResonID], " & _
			"[fldDiscountTypeID], " & _
			"[fldSaleDiscount], " & _
			"[fldSaleInvoiceNumber], " & _
			"[fldSaleMarkDown], " & _
			"[fldSaleComputerName], " & _
			"[fldSalesShiftID], " & _
			"[fldSaleGrandTotalEx], " & _
			"[fldSaleHoldComment], " & _
			"[fldSaledHold], " & _
			"[fldSalePostcode], " & _
			"[fldSaleComplete], " & _
			"[fldSaleInTender], " & _
			"[fldSaleTaxTotal], " & _
			"[fldSaleExported], " & _
			"[SaleNotes], " & _
			"[SaleInTenderTimestampUtc], " & _
			"[TableID], " & _
			"[LoyaltyCardID], " & _
			"[LastExportError], " & _
			"[SmsOrderID], " & _
			"[ExternalSaleID], " & _
			"[ExternalSaleSource]" & vbNewLine & _
			"FROM [Sales]"

		If (Not astrWhere Is Nothing AndAlso astrWhere.Length > 0) Then strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		' Sort entries are raw SQL joined with commas, for example {"[fldSaleDateTime] DESC",
		' "[fldSaleID]"}. Without them, SQL Server guarantees no row order.
		If (Not astrSort Is Nothing AndAlso astrSort.Length > 0) Then strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If (Not aspParams Is Nothing AndAlso aspParams.Length > 0) Then scCommand.Parameters.AddRange(aspParams)

		Return scCommand
	End Function

	''' <summary>
	''' Builds the single-row INSERT that returns the generated key. Every column but fldSaleID is
	''' written, and parameter values are filled in afterwards by SetParamsInsert.
	''' </summary>
	Protected Shared Function CreateInsert(
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim sbdSql As New System.Text.StringBuilder
		' The key is captured in a table variable and returned by a final SELECT. SQL Server
		' rejects an OUTPUT clause without INTO on a table that has enabled triggers, and this
		' form is accepted either way.
		sbdSql.Append("DECLARE @Output TABLE([fldSaleID] BIGINT);" & vbNewLine)
		sbdSql.Append("INSERT INTO [Sales] (")
		sbdSql.Append("[fldSaleDateTime], ")
		sbdSql.Append("[fldOperatorCode], ")
		sbdSql.Append("[fldCustomerID], ")
		sbdSql.Append("[fldSaleMoneyReceived], ")
		sbdSql.Append("[fldDiscountResonID], ")
		sbdSql.Append("[fldDiscountTypeID], ")
		sbdSql.Append("[fldSaleDiscount], ")
		sbdSql.Append("[fldSaleInvoiceNumber], ")
		sbdSql.Append("[fldSaleMarkDown], ")
		sbdSql.Append("[fldSaleComputerName], ")
		sbdSql.Append("[fldSalesShiftID], ")
		sbdSql.Append("[fldSaleGrandTotalEx], ")
		sbdSql.Append("[fldSaleHoldComment], ")
		sbdSql.Append("[fldSaledHold], ")
		sbdSql.Append("[fldSalePostcode], ")
		sbdSql.Append("[fldSaleComplete], ")
		sbdSql.Append("[fldSaleInTender], ")
		sbdSql.Append("[fldSaleTaxTotal], ")
		sbdSql.Append("[fldSaleExported], ")
		sbdSql.Append("[SaleNotes], ")
		sbdSql.Append("[SaleInTenderTimestampUtc], ")
		sbdSql.Append("[TableID], ")
		sbdSql.Append("[LoyaltyCardID], ")
		sbdSql.Append("[LastExportError], ")
		sbdSql.Append("[SmsOrderID], ")
		sbdSql.Append("[ExternalSaleID], ")
		sbdSql.Append("[ExternalSaleSource]")
		sbdSql.Append(")" & vbNewLine)
		sbdSql.Append("OUTPUT INSERTED.[fldSaleID] INTO @Output" & vbNewLine)
		sbdSql.Append("VALUES (")
		sbdSql.Append("@fldSaleDateTime, ")
		sbdSql.Append("@fldOperatorCode, ")
		sbdSql.Append("@fldCustomerID, ")
		sbdSql.Append("@fldSaleMoneyReceived, ")
		sbdSql.Append("@fldDiscountResonID, ")
		sbdSql.Append("@fldDiscountTypeID, ")
		sbdSql.Append("@fldSaleDiscount, ")
		sbdSql.Append("@fldSaleInvoiceNumber, ")
		sbdSql.Append("@fldSaleMarkDown, ")
		sbdSql.Append("@fldSaleComputerName, ")
		sbdSql.Append("@fldSalesShiftID, ")
		sbdSql.Append("@fldSaleGrandTotalEx, ")
		sbdSql.Append("@fldSaleHoldComment, ")
		sbdSql.Append("@fldSaledHold, ")
		sbdSql.Append("@fldSalePostcode, ")
		sbdSql.Append("@fldSaleComplete, ")
		sbdSql.Append("@fldSaleInTender, ")
		sbdSql.Append("@fldSaleTaxTotal, ")
		sbdSql.Append("@fldSaleExported, ")
		sbdSql.Append("@SaleNotes, ")
		sbdSql.Append("@SaleInTenderTimestampUtc, ")
		sbdSql.Append("@TableID, ")
		sbdSql.Append("@LoyaltyCardID, ")
		sbdSql.Append("@LastExportError, ")
		sbdSql.Append("@SmsOrderID, ")
		sbdSql.Append("@ExternalSaleID, ")
		sbdSql.Append("@ExternalSaleSource")
		sbdSql.Append(");" & vbNewLine)
		sbdSql.Append("SELECT * FROM @Output")

		Dim scCommand As New SqlCommand(sbdSql.ToString(), scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' The Add order fixes the indexes that SetParamsInsert uses, from @fldSaleDateTime at 0 to
		' @ExternalSaleSource at 26.
		scCommand.Parameters.Add("@fldSaleDateTime", SqlDbType.DateTime)
		scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
		scCommand.Parameters.Add("@fldCustomerID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleMoneyReceived", SqlDbType.Money)
		scCommand.Parameters.Add("@fldDiscountResonID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldDiscountTypeID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleDiscount", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleInvoiceNumber", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaleMarkDown", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleComputerName", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSalesShiftID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleGrandTotalEx", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleHoldComment", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaledHold", SqlDbType.Bit)
		scCommand.Parameters.Add("@fldSalePostcode", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaleComplete", SqlDbType.Bit)
		scCommand.Parameters.Add("@fldSaleInTender", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaleTaxTotal", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleExported", SqlDbType.Bit)
		scCommand.Parameters.Add("@SaleNotes", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@SaleInTenderTimestampUtc", SqlDbType.DateTime2)
		scCommand.Parameters.Add("@TableID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@LoyaltyCardID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@LastExportError", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@SmsOrderID", SqlDbType.Int)
		scCommand.Parameters.Add("@ExternalSaleID", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@ExternalSaleSource", SqlDbType.NVarChar)

		Return scCommand
	End Function

	''' <summary>
	''' Every column except the key is overwritten from the record, not only the ones that changed.
	''' </summary>
	Protected Shared Function CreateUpdate(
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim sbdSql As New System.Text.StringBuilder
		sbdSql.Append("UPDATE [Sales]" & vbNewLine)
		sbdSql.Append("SET [fldSaleDateTime] = @fldSaleDateTime, ")
		sbdSql.Append("[fldOperatorCode] = @fldOperatorCode, ")
		sbdSql.Append("[fldCustomerID] = @fldCustomerID, ")
		sbdSql.Append("[fldSaleMoneyReceived] = @fldSaleMoneyReceived, ")
		sbdSql.Append("[fldDiscountResonID] = @fldDiscountResonID, ")
		sbdSql.Append("[fldDiscountTypeID] = @fldDiscountTypeID, ")
		sbdSql.Append("[fldSaleDiscount] = @fldSaleDiscount, ")
		sbdSql.Append("[fldSaleInvoiceNumber] = @fldSaleInvoiceNumber, ")
		sbdSql.Append("[fldSaleMarkDown] = @fldSaleMarkDown, ")
		sbdSql.Append("[fldSaleComputerName] = @fldSaleComputerName, ")
		sbdSql.Append("[fldSalesShiftID] = @fldSalesShiftID, ")
		sbdSql.Append("[fldSaleGrandTotalEx] = @fldSaleGrandTotalEx, ")
		sbdSql.Append("[fldSaleHoldComment] = @fldSaleHoldComment, ")
		sbdSql.Append("[fldSaledHold] = @fldSaledHold, ")
		sbdSql.Append("[fldSalePostcode] = @fldSalePostcode, ")
		sbdSql.Append("[fldSaleComplete] = @fldSaleComplete, ")
		sbdSql.Append("[fldSaleInTender] = @fldSaleInTender, ")
		sbdSql.Append("[fldSaleTaxTotal] = @fldSaleTaxTotal, ")
		sbdSql.Append("[fldSaleExported] = @fldSaleExported, ")
		sbdSql.Append("[SaleNotes] = @SaleNotes, ")
		sbdSql.Append("[SaleInTenderTimestampUtc] = @SaleInTenderTimestampUtc, ")
		sbdSql.Append("[TableID] = @TableID, ")
		sbdSql.Append("[LoyaltyCardID] = @LoyaltyCardID, ")
		sbdSql.Append("[LastExportError] = @LastExportError, ")
		sbdSql.Append("[SmsOrderID] = @SmsOrderID, ")
		sbdSql.Append("[ExternalSaleID] = @ExternalSaleID, ")
		sbdSql.Append("[ExternalSaleSource] = @ExternalSaleSource" & vbNewLine)
		sbdSql.Append("WHERE ([fldSaleID] = @fldSaleID)")

		Dim scCommand As New SqlCommand(sbdSql.ToString(), scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' Added first so that it is index 0 in SetParamsUpdate, even though it appears in the
		' WHERE clause at the end of the text.
		scCommand.Parameters.Add("@fldSaleID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleDateTime", SqlDbType.DateTime)
		scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
		scCommand.Parameters.Add("@fldCustomerID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleMoneyReceived", SqlDbType.Money)
		scCommand.Parameters.Add("@fldDiscountResonID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldDiscountTypeID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleDiscount", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleInvoiceNumber", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaleMarkDown", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleComputerName", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSalesShiftID", SqlDbType.BigInt)
		scCommand.Parameters.Add("@fldSaleGrandTotalEx", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleHoldComment", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaledHold", SqlDbType.Bit)
		scCommand.Parameters.Add("@fldSalePostcode", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaleComplete", SqlDbType.Bit)
		scCommand.Parameters.Add("@fldSaleInTender", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@fldSaleTaxTotal", SqlDbType.Money)
		scCommand.Parameters.Add("@fldSaleExported", SqlDbType.Bit)
		scCommand.Parameters.Add("@SaleNotes", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@SaleInTenderTimestampUtc", SqlDbType.DateTime2)
		scCommand.Parameters.Add("@TableID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@LoyaltyCardID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@LastExportError", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@SmsOrderID", SqlDbType.Int)
		scCommand.Parameters.Add("@ExternalSaleID", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@ExternalSaleSource", SqlDbType.NVarChar)

		Return scCommand
	End Function

	''' <summary>
	''' Deletes at most the one row with the bound key.
	''' </summary>
	Protected Shared Function CreateDelete(
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim strSql As String = _
			"DELETE FROM [Sales]" & vbNewLine & _
			"WHERE [fldSaleID] = @fldSaleID"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		scCommand.Parameters.Add("@fldSaleID", SqlDbType.BigInt)

		Return scCommand
	End Function

	''' <summary>
	''' Builds a MERGE from #Source into Sales whose clauses depend on the three booleans. Every
	''' output row goes into a table variable and comes back with a final SELECT for ProcessMerge.
	''' The command takes no parameters of its own.
	''' </summary>
	Protected Shared Function CreateBulkMerge(
			blnInsert As Boolean,
			blnUpdate As Boolean,
			blnDelete As Boolean,
			astrPartitionFields As String(),
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As SqlCommand

		' The ON clause treats two NULL keys as equal and otherwise compares values. Uploaded keys
		' come from a non-nullable Long field, so they are never NULL, and every new record sends
		' 0.
		Dim strSql As String = _
			"DECLARE @Output TABLE([fldSaleID] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
			"MERGE INTO [Sales] AS d" & vbNewLine & _
			"USING [#Source] AS s" & vbNewLine & _
			"ON (((d.[fldSaleID] IS NOT NULL AND s.[fldSaleID] IS NOT NULL AND d.[fldSaleID] = s.[fldSaleID]) OR (d.[fldSaleID] IS NULL AND s.[fldSaleID] IS NULL)))" & vbNewLine

		' Optional partition fields narrow a match to rows that also agree on those columns. For
		' example, {"fldSalesShiftID"} appends AND (d.[fldSalesShiftID] = s.[fldSalesShiftID]).
		' The bulk callers shown pass Nothing.
		If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then strSql &= "AND (" & String.Join(
				") AND (",
				(From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()
			) & ")" & vbNewLine

		If blnInsert Then
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
			' fldSaleID is left out of the column list, so the database generates the key for each
			' inserted row.
			strSql &= "    THEN INSERT ([fldSaleDateTime], [fldOperatorCode], [fldCustomerID], [fldSaleMoneyReceived], [fldDiscountResonID], [fldDiscountTypeID], [fldSaleDiscount], [fldSaleInvoiceNumber], [fldSaleMarkDown], [fldSaleComputerName], [fldSalesShiftID], [fldSaleGrandTotalEx], [fldSaleHoldComment], [fldSaledHold], [fldSalePostcode], [fldSaleComplete], [fldSaleInTender], [fldSaleTaxTotal], [fldSaleExported], [SaleNotes], [SaleInTenderTimestampUtc], [TableID], [LoyaltyCardID], [LastExportError], [SmsOrderID], [ExternalSaleID], [ExternalSaleSource])" & vbNewLine
			strSql &= "    VALUES (s.[fldSaleDateTime], s.[fldOperatorCode], s.[fldCustomerID], s.[fldSaleMoneyReceived], s.[fldDiscountResonID], s.[fldDiscountTypeID], s.[fldSaleDiscount], s.[fldSaleInvoiceNumber], s.[fldSaleMarkDown], s.[fldSaleComputerName], s.[fldSalesShiftID], s.[fldSaleGrandTotalEx], s.[fldSaleHoldComment], s.[fldSaledHold], s.[fldSalePostcode], s.[fldSaleComplete], s.[fldSaleInTender], s.[fldSaleTaxTotal], s.[fldSaleExported], s.[SaleNotes], s.[SaleInTenderTimestampUtc], s.[TableID], s.[LoyaltyCardID], s.[LastExportError], s.[SmsOrderID], s.[ExternalSaleID], s.[ExternalSaleSource])" & vbNewLine
		End If

		If blnDelete Then
			' With partition fields, deletion is limited to target rows whose field equals a
			' parameter named @ followed by the field name. This command does not add those
			' parameters, so the caller must. Without partition fields, every unmatched row in
			' Sales is deleted.
			If Not (astrPartitionFields Is Nothing OrElse astrPartitionFields.Length = 0) Then
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(
						") AND (",
						(From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()
					) & ")" & vbNewLine
			Else
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If

			strSql &= "    THEN DELETE" & vbNewLine
		End If

		If blnUpdate Then
			' The flag refers to the source column, since only #Source has it. Matched rows with 0
			' are neither updated nor reported.
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			strSql &= "    THEN UPDATE SET d.[fldSaleDateTime] = s.[fldSaleDateTime], d.[fldOperatorCode] = s.[fldOperatorCode], d.[fldCustomerID] = s.[fldCustomerID], d.[fldSaleMoneyReceived] = s.[fldSaleMoneyReceived], d.[fldDiscountResonID] = s.[fldDiscountResonID], d.[fldDiscountTypeID] = s.[fldDiscountTypeID], d.[fldSaleDiscount] = s.[fldSaleDiscount], d.[fldSaleInvoiceNumber] = s.[fldSaleInvoiceNumber], d.[fldSaleMarkDown] = s.[fldSaleMarkDown], d.[fldSaleComputerName] = s.[fldSaleComputerName], d.[fldSalesShiftID] = s.[fldSalesShiftID], d.[fldSaleGrandTotalEx] = s.[fldSaleGrandTotalEx], d.[fldSaleHoldComment] = s.[fldSaleHoldComment], d.[fldSaledHold] = s.[fldSaledHold], d.[fldSalePostcode] = s.[fldSalePostcode], d.[fldSaleComplete] = s.[fldSaleComplete], d.[fldSaleInTender] = s.[fldSaleInTender], d.[fldSaleTaxTotal] = s.[fldSaleTaxTotal], d.[fldSaleExported] = s.[fldSaleExported], d.[SaleNotes] = s.[SaleNotes], d.[SaleInTenderTimestampUtc] = s.[SaleInTenderTimestampUtc], d.[TableID] = s.[TableID], d.[LoyaltyCardID] = s.[LoyaltyCardID], d.[LastExportError] = s.[LastExportError], d.[SmsOrderID] = s.[SmsOrderID], d.[ExternalSaleID] = s.[ExternalSaleID], d.[ExternalSaleSource] = s.[ExternalSaleSource]" & vbNewLine
		End If

		' INSERTED holds the key for inserts and updates and NULL for deletes. s.[__RecordIndex__]
		' is NULL for deletes because no source row exists.
		strSql &= "OUTPUT INSERTED.[fldSaleID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		strSql &= "SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		Return scCommand
	End Function

	''' <summary>
	''' Joins on the same NULL-aware key comparison as the MERGE. A target row matched by several
	''' staged keys is still deleted once.
	''' </summary>
	Protected Shared Function CreateBulkDelete(
			ByVal scConnection As SqlConnection,
			ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim strSql As String = _
			"DELETE d" & vbNewLine & _
			"FROM [Sales] d" & vbNewLine & _
			"INNER JOIN [#Source] s ON (((d.[fldSaleID] IS NOT NULL AND s.[fldSaleID] IS NOT NULL AND d.[fldSaleID] = s.[fldSaleID]) OR (d.[fldSaleID] IS NULL AND s.[fldSaleID] IS NULL)))"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		Return scCommand
	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
	''' </summary>
	Protected Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

#End Region

#Region "Ordinals"

	''' <summary>
	''' Column positions looked up by name for the ordinal-based constructor; -1 marks a column that
	''' the reader does not return.
	''' </summary>
	Public NotInheritable Class Ordinals

		Public FieldSaleID As Integer
		Public FieldSaleDateTime As Integer
		Public FieldOperatorCode As Integer
		Public FieldCustomerID As Integer
		Public FieldSaleMoneyReceived As Integer
		Public FieldDiscountResonID As Integer
		Public FieldDiscountTypeID As Integer
		Public FieldSaleDiscount As Integer
		Public FieldSaleInvoiceNumber As Integer
		Public FieldSaleMarkDown As Integer
		Public FieldSaleComputerName As Integer
		Public FieldSalesShiftID As Integer
		Public FieldSaleGrandTotalEx As Integer
		Public FieldSaleHoldComment As Integer
		Public FieldSaledHold As Integer
		Public FieldSalePostcode As Integer
		Public FieldSaleComplete As Integer
		Public FieldSaleInTender As Integer
		Public FieldSaleTaxTotal As Integer
		Public FieldSaleExported As Integer
		Public FieldSaleNotes As Integer
		Public FieldSaleInTenderTimestampUtc As Integer
		Public FieldTableID As Integer
		Public FieldLoyaltyCardID As Integer
		Public FieldLastExportError As Integer
		Public FieldSmsOrderID As Integer
		Public FieldExternalSaleID As Integer
		Public FieldExternalSaleSource As Integer

		''' <summary>
		''' Reader names are lower-cased, but the prefix is appended as given, so only a lower-case
		''' prefix can match. For example, prefix "s_" finds a column named S_FldSaleID. IndexOf
		''' returns -1 for a missing column and the first position when a name repeats.
		''' </summary>
		Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
			Dim aFieldNames As New List(Of String)

			For intOrdinal As Integer = 0 To (drReader.FieldCount - 1)
				aFieldNames.Add(drReader.GetName(intOrdinal).ToLower())
			Next

			FieldSaleID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaleid")
			FieldSaleDateTime = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaledatetime")
			FieldOperatorCode = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldoperatorcode")
			FieldCustomerID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldcustomerid")
			FieldSaleMoneyReceived = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalemoneyreceived")
			FieldDiscountResonID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "flddiscountresonid")
			FieldDiscountTypeID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "flddiscounttypeid")
			FieldSaleDiscount = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalediscount")
			FieldSaleInvoiceNumber = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaleinvoicenumber")
			FieldSaleMarkDown = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalemarkdown")
			FieldSaleComputerName = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalecomputername")
			FieldSalesShiftID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalesshiftid")
			FieldSaleGrandTotalEx = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalegrandtotalex")
			FieldSaleHoldComment = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaleholdcomment")
			FieldSaledHold = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaledhold")
			FieldSalePostcode = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalepostcode")
			FieldSaleComplete = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsalecomplete")
			FieldSaleInTender = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaleintender")
			FieldSaleTaxTotal = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaletaxtotal")
			FieldSaleExported = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldsaleexported")
			FieldSaleNotes = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "salenotes")
			FieldSaleInTenderTimestampUtc = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "saleintendertimestamputc")
			FieldTableID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "tableid")
			FieldLoyaltyCardID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "loyaltycardid")
			FieldLastExportError = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "lastexporterror")
			FieldSmsOrderID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "smsorderid")
			FieldExternalSaleID = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "externalsaleid")
			FieldExternalSaleSource = aFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "externalsalesource")
		End Sub

	End Class

#End Region

#Region "Async Methods"

	#Region "Async Selecting"

	''' <summary>
	''' Async form of GetCount; the command is disposed only after the awaited scalar returns.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CType(Await LoadFromScalarAsync(scCommand), Integer)
		End Using

	End Function

	''' <summary>
	''' Async form of LoadAll, using the same positional reader constructor.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbIxrorioSale))

		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using

	End Function

	''' <summary>
	''' Async form of LoadByID; the task's result is Nothing when no row has the key.
	''' </summary>
	Public Shared Async Function LoadByIDAsync(
		lngSaleID As Long,
		scConnection As SqlConnection,
		Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbIxrorioSale)

		Using scCommand As SqlCommand = CreateSelect(
				{"[fldSaleID] = @fldSaleID"},
				{CreateParam("@fldSaleID", SqlDbType.BigInt, CType(lngSaleID, Int64))},
				Nothing, scConnection, stTransaction
			)

			Return Await LoadFromCommandAsync(scCommand)
		End Using

	End Function

	#End Region

	#Region "Async Saving / Deleting"

	''' <summary>
	''' Follows the same flag logic as Save. Because the flags are cleared only after the awaited
	''' work completes, a faulted task leaves the record new or dirty.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

		'If this was just created directly in vb, rather than selected from database, then INSERT
		If Me.m_blnIsNew Then
			' == INSERT ==

			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
					Try
						' The first row of @Output holds the generated key, exactly as in the
						' synchronous insert.
						If Await drReader.ReadAsync Then
							Me.SaleID = CType(drReader(0), Long)
						End If
					Finally
						drReader.Close()
					End Try
				End Using

				'No need to set dirty flag,
				'We've just inserted from the current values
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		ElseIf Me.m_blnIsDirty Then
			' == UPDATE ==

			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				Me.SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()

				'No need to set dirty flag,
				'We've just updated from the current values
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		End If

	End Function

	''' <summary>
	''' Async form of Delete. A record that was never saved sends nothing, and its flags are not
	''' changed.
	''' </summary>
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

		If Not Me.m_blnIsNew Then
			' == DELETE ==

			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using

		End If

	End Function

	''' <summary>
	''' Same filtering as the synchronous bulk Save: only new or dirty records are merged, with
	''' deletion disabled.
	''' </summary>
	Public Shared Async Function SaveAsync(
			lstRecords As List(Of DbIxrorioSale),
			scConnection As SqlConnection,
			Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		Dim lstChanges As New LinkedList(Of DbIxrorioSale)

		For Each oItem As DbIxrorioSale In lstRecords
			If (oItem.m_blnIsNew OrElse oItem.m_blnIsDirty) Then
				lstChanges.AddLast(oItem)
			End If
		Next

		Return Await BulkMergeAsync(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Async Sync. Rows in Sales whose keys are absent from the list are deleted, as in the
	''' synchronous version.
	''' </summary>
	Public Shared Async Function SyncAsync(
			lstRecords As List(Of DbIxrorioSale),
			scConnection As SqlConnection,
			Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Async bulk delete; returns the DELETE's row count and leaves the records' flags unchanged.
	''' </summary>
	Public Shared Async Function DeleteAsync(
			lstRecords As List(Of DbIxrorioSale),
			scConnection As SqlConnection,
			Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	''' <summary>
	''' Same create, upload, merge and drop order as BulkMerge, with awaited calls.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(
			atRecords As DbIxrorioSale(),
			blnInsert As Boolean,
			blnUpdate As Boolean,
			blnDelete As Boolean,
			scConnection As SqlConnection,
			stTransaction As SqlTransaction) As Task(Of Changes)

		Dim oChanges As Changes
		Dim oException As Exception = Nothing

		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			oException = ex
		Finally
			' Visual Basic does not allow Await inside a Finally block, so the temp table is
			' dropped with the synchronous call.
			If (oException Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try

		If (oException IsNot Nothing) Then Throw oException

		' Reached only when no exception was captured, so the records are marked saved only after
		' the whole merge succeeded.
		For Each oRecord As DbIxrorioSale In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges
	End Function

	Protected Shared Async Function BulkDeleteAsync(
			atRecords As DbIxrorioSale(),
			scConnection As SqlConnection,
			stTransaction As SqlTransaction) As Task(Of Integer)

		Dim oException As Exception = Nothing

		' Awaited before the Try, so a failure creating the table propagates with no drop
		' attempted.
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			Dim dtSource As DataTable = CreateBulkDeleteTable()

			Try
				For Each oRecord As DbIxrorioSale In atRecords
					Dim drRow As DataRow = dtSource.NewRow
					oRecord.SetRowDelete(drRow)
					dtSource.Rows.Add(drRow)
				Next

				Using bcBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					bcBulkCopy.DestinationTableName = "#Source"

					For Each odcColumn As DataColumn In dtSource.Columns
						bcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(odcColumn.ColumnName, odcColumn.ColumnName))
					Next

					Await bcBulkCopy.WriteToServerAsync(dtSource)
				End Using
			Finally
				If (dtSource IsNot Nothing) Then dtSource.Dispose()
			End Try

			Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' Awaiting inside the Try still lets the Finally drop #Source before the count is
				' returned.
				Return Await scMerge.ExecuteNonQueryAsync()
			End Using
		Catch ex As Exception
			oException = ex
		Finally
			' Dropped synchronously for the same reason as in BulkMergeAsync: Await is not allowed
			' in a Finally block.
			If (oException Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try

		If (oException IsNot Nothing) Then Throw oException
	End Function

	''' <summary>
	''' Same result handling as ProcessMerge, written with Select Case; actions other than the three
	''' listed are ignored.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(
			atRecords As DbIxrorioSale(),
			scMerge As SqlCommand,
			scConnection As SqlConnection,
			stTransaction As SqlTransaction) As Task(Of Changes)

		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try
				While Await drResults.ReadAsync()
					' A NULL index marks a deleted row, which has no record to update.
					If Not drResults.IsDBNull(2) Then
						atRecords(CInt(drResults(2))).SaleID = CType(drResults(0), Long)
					End If

					Dim strAction As String = CStr(drResults(1)).ToLower()
					Select Case strAction
						Case "insert"
							intInserted += 1

						Case "update"
							intUpdated += 1

						Case "delete"
							intDeleted += 1
					End Select
				End While
			Finally
				drResults.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Row order here must match the array order, because __RecordIndex__ values map back to array
	''' positions.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(
			atRecords As DbIxrorioSale(),
			scConnection As SqlConnection,
			stTransaction As SqlTransaction) As Task

		Using dtSource As DataTable = CreateBulkMergeTable()
			For Each oRecord As DbIxrorioSale In atRecords
				Dim drRow As DataRow = dtSource.NewRow
				oRecord.SetRowMerge(drRow)
				dtSource.Rows.Add(drRow)
			Next

			Using bcBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcBulkCopy.DestinationTableName = "#Source"

				For Each odcColumn As DataColumn In dtSource.Columns
					bcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(odcColumn.ColumnName, odcColumn.ColumnName))
				Next

				Await bcBulkCopy.WriteToServerAsync(dtSource)
			End Using
		End Using
	End Function

	''' <summary>
	''' Must create the same columns as CreateMergeSourceTempTable, since the shared CreateBulkMerge
	''' and the upload both depend on that layout.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strSql As String = _
			"CREATE TABLE [#Source] (" & _
			"[fldSaleID] BIGINT, " & _
			"[fldSaleDateTime] DATETIME, " & _
			"[fldOperatorCode] SMALLINT, " & _
			"[fldCustomerID] BIGINT, " & _
			"[fldSaleMoneyReceived] MONEY, " & _
			"[fldDiscountResonID] BIGINT, " & _
			"[fldDiscountTypeID] BIGINT, " & _
			"[fldSaleDiscount] MONEY, " & _
			"[fldSaleInvoiceNumber] NVARCHAR(MAX), " & _
			"[fldSaleMarkDown] MONEY, " & _
			"[fldSaleComputerName] NVARCHAR(MAX), " & _
			"[fldSalesShiftID] BIGINT, " & _
			"[fldSaleGrandTotalEx] MONEY, " & _
			"[fldSaleHoldComment] NVARCHAR(MAX), " & _
			"[fldSaledHold] BIT, " & _
			"[fldSalePostcode] NVARCHAR(MAX), " & _
			"[fldSaleComplete] BIT, " & _
			"[fldSaleInTender] NVARCHAR(MAX), " & _
			"[fldSaleTaxTotal] MONEY, " & _
			"[fldSaleExported] BIT, " & _
			"[SaleNotes] NVARCHAR(MAX), " & _
			"[SaleInTenderTimestampUtc] DATETIME2(7), " & _
			"[TableID] UNIQUEIDENTIFIER, " & _
			"[LoyaltyCardID] UNIQUEIDENTIFIER, " & _
			"[LastExportError] NVARCHAR(MAX), " & _
			"[SmsOrderID] INT, " & _
			"[ExternalSaleID] NVARCHAR(MAX), " & _
			"[ExternalSaleSource] NVARCHAR(MAX), " & _
			"[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
			"[__MODIFIED__] BIT NOT NULL" & _
			")"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Same key-only layout as CreateDeleteSourceTempTable.
	''' </summary>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strSql As String = _
			"CREATE TABLE [#Source] (" & _
			"[fldSaleID] BIGINT" & _
			")"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Awaitable form of DropSourceTempTable, issuing the same DROP TABLE statement.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strSql As String = "DROP TABLE [#Source]"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	#End Region

	#Region "Async Load From Commands"

	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	''' <summary>
	''' Reads only the first row and returns Nothing when the command returns no rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbIxrorioSale)
		Dim oResult As DbIxrorioSale = Nothing

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then oResult = New DbIxrorioSale(drReader)
			Finally
				drReader.Close()
			End Try
		End Using

		Return oResult
	End Function

	''' <summary>
	''' Returns an empty list when the command returns no rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbIxrorioSale))
		Dim lstResult As New List(Of DbIxrorioSale)

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					lstResult.Add(New DbIxrorioSale(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstResult
	End Function

	#End Region

#End Region

End Class
