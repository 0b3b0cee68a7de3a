' Holds a product record's editable values as properties that each check, store, flag and announce
' a change. Every setter compares the incoming value with its backing field through Object.Equals
' and returns at once when they match, so assigning the current value again neither marks the
' object dirty nor raises an event. Otherwise the field is overwritten, the shared m_blnIsDirty
' flag is set to True, and RaisePropertyChanged receives the property's name, in that order.
' ProductCode is the one setter that leaves the dirty flag alone. Getters return the backing field
' as stored, with no conversion or default applied.
Imports System.ComponentModel

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Listeners learn which property changed only from the string literal each setter passes to
    ''' RaisePropertyChanged. If a property is renamed and its literal is not, subscribers keep
    ''' waiting for a name that is never sent again.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is the only setter here that does not set m_blnIsDirty. An object whose sole edit is a
    ''' new ProductCode keeps whatever dirty state it had before, although listeners are still
    ''' notified of the change.
    ''' </summary>
    Public Property ProductCode As String
        Get
            Return m_strProductCode
        End Get
        Set(ByVal value As String)
            ' For two strings, Object.Equals compares content, ordinally and case-sensitively.
            ' "ab" against "AB" counts as a change, and Nothing equals only Nothing, so replacing
            ' Nothing with an empty string is stored and announced.
            If Object.Equals(m_strProductCode, value) Then
                Exit Property
            End If
            m_strProductCode = value
            ' Raised only after the field holds the new text, so a handler that reads ProductCode
            ' back sees the value just assigned.
            RaisePropertyChanged("ProductCode")
        End Set
    End Property
    ''' <summary>
    ''' As a plain Int64, this property has no absent state the way the Nullable properties below
    ''' do. Numeric storage also keeps no leading zeros, so a code entered as 0123 reads back as
    ''' 123.
    ''' </summary>
    Public Property ProductEANBarcode As Int64
        Get
            Return m_lngProductEANBarcode
        End Get
        Set(ByVal value As Int64)
            ' When both values are the same Int64 number, Object.Equals returns True and the
            ' setter stops. Assigning 5 over a stored 5 therefore leaves the dirty flag and
            ' listeners untouched.
            If Object.Equals(m_lngProductEANBarcode, value) Then
                Exit Property
            End If
            m_lngProductEANBarcode = value
            ' The flag is set before the event is raised. Any handler that checks whether the
            ' object has unsaved changes therefore already sees it as modified.
            m_blnIsDirty = True
            RaisePropertyChanged("ProductEANBarcode")
        End Set
    End Property
    ''' <summary>
    ''' Free text with no length or content check. Whatever string arrives, including Nothing, is
    ''' stored as given once it differs from the current one.
    ''' </summary>
    Public Property ProductGeneralStatement As String
        Get
            Return m_strProductGeneralStatement
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductGeneralStatement, value) Then
                Exit Property
            End If
            ' Writing the field before notifying matters: a listener that reads
            ' ProductGeneralStatement inside its handler gets the new text rather than the old
            ' one.
            m_strProductGeneralStatement = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductGeneralStatement")
        End Set
    End Property
    ''' <summary>
    ''' Follows the same guard, store, flag, notify order as the other setters. A two-way bound
    ''' control that writes the same text back after the event stops at the equality check instead
    ''' of raising the event again.
    ''' </summary>
    Public Property ProductDescription As String
        Get
            Return m_strProductDescription
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductDescription, value) Then
                Exit Property
            End If
            m_strProductDescription = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductDescription")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Decimal) has three outcomes at the guard. Nothing over Nothing exits, because
    ''' both box to a null reference. Nothing over 0 is a change. Two equal numbers exit.
    ''' </summary>
    Public Property ProductFixWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductFixWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            ' Decimal equality ignores scale, so assigning 2.50 over a stored 2.5 exits here. The
            ' field keeps 2.5 with its original scale for any later formatting.
            If Object.Equals(m_decProductFixWeight, value) Then
                Exit Property
            End If
            m_decProductFixWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductFixWeight")
        End Set
    End Property
    ''' <summary>
    ''' Stored independently of ProductFixWeight; setting a minimum does not clear, adjust or check
    ''' the fixed weight.
    ''' </summary>
    Public Property ProductMinWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductMinWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductMinWeight, value) Then
                Exit Property
            End If
            m_decProductMinWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMinWeight")
        End Set
    End Property
    ''' <summary>
    ''' No check relates ProductMaxWeight to ProductMinWeight. A maximum of 1 with a minimum of 3 is
    ''' stored exactly as given, and each assignment raises its own notification.
    ''' </summary>
    Public Property ProductMaxWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductMaxWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductMaxWeight, value) Then
                Exit Property
            End If
            m_decProductMaxWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMaxWeight")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int16) limits values to the Int16 range of -32768 to 32767. Nothing remains
    ''' distinct from 0, so clearing a grade of 0 to Nothing counts as a change.
    ''' </summary>
    Public Property ProductMSAGrade As System.Nullable(Of System.Int16)
        Get
            Return m_shtProductMSAGrade
        End Get
        Set(ByVal value As System.Nullable(Of System.Int16))
            If Object.Equals(m_shtProductMSAGrade, value) Then
                Exit Property
            End If
            m_shtProductMSAGrade = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMSAGrade")
        End Set
    End Property
    ''' <summary>
    ''' Plain string with the same case-sensitive comparison as the other text properties. Changing
    ''' only the letter case of the style marks the object dirty.
    ''' </summary>
    Public Property ProductHungStyle As String
        Get
            Return m_strProductHungStyle
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductHungStyle, value) Then
                Exit Property
            End If
            m_strProductHungStyle = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductHungStyle")
        End Set
    End Property
    ''' <summary>
    ''' The seven MSA...GradeID properties share this non-nullable Int64 shape and are set
    ''' independently. A caller updating all seven raises up to seven separate PropertyChanged
    ''' events, one for each value that actually differs.
    ''' </summary>
    Public Property MSAGrillGradeID As Int64
        Get
            Return m_lngMSAGrillGradeID
        End Get
        Set(ByVal value As Int64)
            ' An Int64 guard compares numbers, so assigning the same ID again is skipped entirely.
            If Object.Equals(m_lngMSAGrillGradeID, value) Then
                Exit Property
            End If
            m_lngMSAGrillGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSAGrillGradeID")
        End Set
    End Property
    ''' <summary>
    ''' Uses the same non-nullable Int64 pattern as MSAGrillGradeID. No value is reserved by this
    ''' code to mean "none".
    ''' </summary>
    Public Property MSACornGradeID As Int64
        Get
            Return m_lngMSACornGradeID
        End Get
        Set(ByVal value As Int64)
            If Object.Equals(m_lngMSACornGradeID, value) Then
                Exit Property
            End If
            m_lngMSACornGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSACornGradeID")
        End Set
    End Property
    ''' <summary>
    ''' Independent of the other grade IDs. Setting this one never touches or validates its
    ''' siblings.
    ''' </summary>
    Public Property MSARoastGradeID As Int64
        Get
            Return m_lngMSARoastGradeID
        End Get
        Set(ByVal value As Int64)
            If Object.Equals(m_lngMSARoastGradeID, value) Then
                Exit Property
            End If
            m_lngMSARoastGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSARoastGradeID")
        End Set
    End Property
    ''' <summary>
    ''' Same guard, store, flag, notify steps. The property name literal must match exactly for
    ''' bound listeners to react.
    ''' </summary>
    Public Property MSAStirFryGradeID As Int64
        Get
            Return m_lngMSAStirFryGradeID
        End Get
        Set(ByVal value As Int64)
            If Object.Equals(m_lngMSAStirFryGradeID, value) Then
                Exit Property
            End If
            m_lngMSAStirFryGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSAStirFryGradeID")
        End Set
    End Property
    ''' <summary>
    ''' Behaves like the other grade IDs. The early exit keeps a repeated assignment from dirtying
    ''' the object.
    ''' </summary>
    Public Property MSASlowCookGradeID As Int64
        Get
            Return m_lngMSASlowCookGradeID
        End Get
        Set(ByVal value As Int64)
            If Object.Equals(m_lngMSASlowCookGradeID, value) Then
                Exit Property
            End If
            m_lngMSASlowCookGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSASlowCookGradeID")
        End Set
    End Property
    ''' <summary>
    ''' Independent non-nullable Int64. Only a differing number reaches the store and notify steps.
    ''' </summary>
    Public Property MSAThinSliceGradeID As Int64
        Get
            Return m_lngMSAThinSliceGradeID
        End Get
        Set(ByVal value As Int64)
            If Object.Equals(m_lngMSAThinSliceGradeID, value) Then
                Exit Property
            End If
            m_lngMSAThinSliceGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSAThinSliceGradeID")
        End Set
    End Property
    ''' <summary>
    ''' A plain Boolean offers only True and False, unlike ProductTax and the other Nullable(Of
    ''' Boolean) properties, which also allow Nothing.
    ''' </summary>
    Public Property ProductActive As Boolean
        Get
            Return m_blnProductActive
        End Get
        Set(ByVal value As Boolean)
            ' A boxed Boolean compares by value, so writing True over True exits without marking
            ' the object dirty.
            If Object.Equals(m_blnProductActive, value) Then
                Exit Property
            End If
            m_blnProductActive = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductActive")
        End Set
    End Property
    ''' <summary>
    ''' Two-state flag with no link in this code to ProductPieces or ProductPiecesDependent. Each is
    ''' stored and announced on its own.
    ''' </summary>
    Public Property ProductEnterPieces As Boolean
        Get
            Return m_blnProductEnterPieces
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(m_blnProductEnterPieces, value) Then
                Exit Property
            End If
            m_blnProductEnterPieces = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductEnterPieces")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Decimal) price. Clearing it to Nothing counts as a change when a number was
    ''' stored, while 10.0 over 10.00 does not, because Decimal equality ignores trailing zeros.
    ''' </summary>
    Public Property ProductPrice As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductPrice
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductPrice, value) Then
                Exit Property
            End If
            m_decProductPrice = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPrice")
        End Set
    End Property
    ''' <summary>
    ''' Two-state flag. Toggling it raises one event and sets the dirty flag, with no effect on any
    ''' date property here.
    ''' </summary>
    Public Property ProductUseExpiry As Boolean
        Get
            Return m_blnProductUseExpiry
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(m_blnProductUseExpiry, value) Then
                Exit Property
            End If
            m_blnProductUseExpiry = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductUseExpiry")
        End Set
    End Property
    ''' <summary>
    ''' No arithmetic links this value to ProductFixWeight or ProductPackedWeight; each is kept
    ''' exactly as assigned.
    ''' </summary>
    Public Property ProductTareWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductTareWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductTareWeight, value) Then
                Exit Property
            End If
            m_decProductTareWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductTareWeight")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int32) identifier. Nothing and 0 are different states, so switching between them
    ''' is recorded as a change.
    ''' </summary>
    Public Property ProductTypeID As System.Nullable(Of System.Int32)
        Get
            Return m_intProductTypeID
        End Get
        Set(ByVal value As System.Nullable(Of System.Int32))
            If Object.Equals(m_intProductTypeID, value) Then
                Exit Property
            End If
            m_intProductTypeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductTypeID")
        End Set
    End Property
    ''' <summary>
    ''' Three-state flag: Nothing, True or False. Moving from Nothing to False is stored and marks
    ''' the object dirty, even though a VB test such as If ProductTax = True treats both as not
    ''' true.
    ''' </summary>
    Public Property ProductTax As System.Nullable(Of Boolean)
        Get
            Return m_blnProductTax
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductTax, value) Then
                Exit Property
            End If
            m_blnProductTax = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductTax")
        End Set
    End Property
    ''' <summary>
    ''' Same three-state behaviour as ProductTax. Only a transition between two distinct states
    ''' reaches the store.
    ''' </summary>
    Public Property ProductWeightBase As System.Nullable(Of Boolean)
        Get
            Return m_blnProductWeightBase
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductWeightBase, value) Then
                Exit Property
            End If
            m_blnProductWeightBase = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductWeightBase")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int16), so it is limited to -32768 through 32767. A converted caller value
    ''' outside that range fails before the setter runs.
    ''' </summary>
    Public Property SpecieCode As System.Nullable(Of System.Int16)
        Get
            Return m_shtSpecieCode
        End Get
        Set(ByVal value As System.Nullable(Of System.Int16))
            If Object.Equals(m_shtSpecieCode, value) Then
                Exit Property
            End If
            m_shtSpecieCode = value
            m_blnIsDirty = True
            RaisePropertyChanged("SpecieCode")
        End Set
    End Property
    ''' <summary>
    ''' Free-text field with no validation. An empty string and Nothing are distinct, so changing
    ''' one to the other is recorded.
    ''' </summary>
    Public Property ProductPackage As String
        Get
            Return m_strProductPackage
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductPackage, value) Then
                Exit Property
            End If
            m_strProductPackage = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPackage")
        End Set
    End Property
    ''' <summary>
    ''' Text grade kept apart from ProductMSAGrade and the numeric grade IDs. Nothing here keeps
    ''' them in step.
    ''' </summary>
    Public Property ProductGrade As String
        Get
            Return m_strProductGrade
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductGrade, value) Then
                Exit Property
            End If
            m_strProductGrade = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductGrade")
        End Set
    End Property
    ''' <summary>
    ''' Stored as given. No trimming is applied, so " 100" and "100" count as different values.
    ''' </summary>
    Public Property ProductAccountingCode As String
        Get
            Return m_strProductAccountingCode
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductAccountingCode, value) Then
                Exit Property
            End If
            m_strProductAccountingCode = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductAccountingCode")
        End Set
    End Property
    ''' <summary>
    ''' Level values such as this one, ProductLevel, ProductMaxLevel and their "2" counterparts are
    ''' each stored independently. No ordering such as minimum below maximum is enforced here.
    ''' </summary>
    Public Property ProductMinLevel As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductMinLevel
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductMinLevel, value) Then
                Exit Property
            End If
            m_decProductMinLevel = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMinLevel")
        End Set
    End Property
    Public Property ProductValue As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductValue
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductValue, value) Then
                Exit Property
            End If
            m_decProductValue = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductValue")
        End Set
    End Property
    ''' <summary>
    ''' Changing the level marks the object dirty like any user edit. A caller that updates it
    ''' routinely will also make the object report unsaved changes.
    ''' </summary>
    Public Property ProductLevel As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductLevel
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductLevel, value) Then
                Exit Property
            End If
            m_decProductLevel = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLevel")
        End Set
    End Property
    Public Property ProductPieces As System.Nullable(Of System.Int32)
        Get
            Return m_intProductPieces
        End Get
        Set(ByVal value As System.Nullable(Of System.Int32))
            If Object.Equals(m_intProductPieces, value) Then
                Exit Property
            End If
            m_intProductPieces = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPieces")
        End Set
    End Property
    ''' <summary>
    ''' Second minimum level. Independent of ProductMinLevel, with no fallback from one to the
    ''' other.
    ''' </summary>
    Public Property ProductMinLevel2 As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductMinLevel2
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductMinLevel2, value) Then
                Exit Property
            End If
            m_decProductMinLevel2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMinLevel2")
        End Set
    End Property
    ''' <summary>
    ''' Accepts any Decimal or Nothing, including a value below ProductMinLevel.
    ''' </summary>
    Public Property ProductMaxLevel As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductMaxLevel
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductMaxLevel, value) Then
                Exit Property
            End If
            m_decProductMaxLevel = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMaxLevel")
        End Set
    End Property
    ''' <summary>
    ''' Kept as raw text with no parsing or validation, so the string is stored exactly as supplied.
    ''' </summary>
    Public Property ProductLevelDays As String
        Get
            Return m_strProductLevelDays
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductLevelDays, value) Then
                Exit Property
            End If
            m_strProductLevelDays = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLevelDays")
        End Set
    End Property
    ''' <summary>
    ''' Same raw-text treatment as ProductLevelDays, held in its own field.
    ''' </summary>
    Public Property ProductLevelDays2 As String
        Get
            Return m_strProductLevelDays2
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductLevelDays2, value) Then
                Exit Property
            End If
            m_strProductLevelDays2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLevelDays2")
        End Set
    End Property
    ''' <summary>
    ''' DateTime equality compares ticks only. A value that differs from the stored one only in
    ''' Kind, Local versus Utc, exits here, and the stored Kind is kept.
    ''' </summary>
    Public Property ProductLastPrint As System.Nullable(Of DateTime)
        Get
            Return m_dProductLastPrint
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            ' Two Nothing values match, so clearing an already empty date is a no-op.
            If Object.Equals(m_dProductLastPrint, value) Then
                Exit Property
            End If
            m_dProductLastPrint = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLastPrint")
        End Set
    End Property
    ''' <summary>
    ''' Three-state flag. As with the other Nullable(Of Boolean) properties, Nothing counts as
    ''' different from False.
    ''' </summary>
    Public Property ProductTriger As System.Nullable(Of Boolean)
        Get
            Return m_blnProductTriger
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductTriger, value) Then
                Exit Property
            End If
            m_blnProductTriger = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductTriger")
        End Set
    End Property
    ''' <summary>
    ''' Same tick-based comparison as ProductLastPrint. Assigning the same instant again raises
    ''' nothing.
    ''' </summary>
    Public Property ProductLastWarning As System.Nullable(Of System.DateTime)
        Get
            Return m_dProductLastWarning
        End Get
        Set(ByVal value As System.Nullable(Of System.DateTime))
            If Object.Equals(m_dProductLastWarning, value) Then
                Exit Property
            End If
            m_dProductLastWarning = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLastWarning")
        End Set
    End Property
    ''' <summary>
    ''' Second maximum level, unchecked against ProductMinLevel2 or ProductMaxLevel.
    ''' </summary>
    Public Property ProductMaxLevel2 As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductMaxLevel2
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductMaxLevel2, value) Then
                Exit Property
            End If
            m_decProductMaxLevel2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductMaxLevel2")
        End Set
    End Property
    ''' <summary>
    ''' Decimal weight stored as given. Nothing in this setter derives it from the level or weight
    ''' properties.
    ''' </summary>
    Public Property ProductLevelWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductLevelWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductLevelWeight, value) Then
                Exit Property
            End If
            m_decProductLevelWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLevelWeight")
        End Set
    End Property
    ''' <summary>
    ''' Three-state flag guarded and announced in the same way as ProductTax.
    ''' </summary>
    Public Property ProductCounter As System.Nullable(Of Boolean)
        Get
            Return m_blnProductCounter
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductCounter, value) Then
                Exit Property
            End If
            m_blnProductCounter = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCounter")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int32), so fractional sizes cannot be held. Negative numbers are not rejected by
    ''' this setter.
    ''' </summary>
    Public Property ProductShelfSize As System.Nullable(Of System.Int32)
        Get
            Return m_intProductShelfSize
        End Get
        Set(ByVal value As System.Nullable(Of System.Int32))
            If Object.Equals(m_intProductShelfSize, value) Then
                Exit Property
            End If
            m_intProductShelfSize = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductShelfSize")
        End Set
    End Property
    ''' <summary>
    ''' Whole-number count held apart from ProductPickedTarget. Reaching or passing the target
    ''' triggers nothing here.
    ''' </summary>
    Public Property ProductPicked As System.Nullable(Of System.Int32)
        Get
            Return m_intProductPicked
        End Get
        Set(ByVal value As System.Nullable(Of System.Int32))
            If Object.Equals(m_intProductPicked, value) Then
                Exit Property
            End If
            m_intProductPicked = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPicked")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int64) identifier. Unlike the non-nullable grade IDs, it can be cleared to
    ''' Nothing.
    ''' </summary>
    Public Property ProductLocationID As System.Nullable(Of System.Int64)
        Get
            Return m_lngProductLocationID
        End Get
        Set(ByVal value As System.Nullable(Of System.Int64))
            If Object.Equals(m_lngProductLocationID, value) Then
                Exit Property
            End If
            m_lngProductLocationID = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductLocationID")
        End Set
    End Property
    ''' <summary>
    ''' Case-sensitive text comparison, so "abc" over "ABC" is a change.
    ''' </summary>
    Public Property ProductCustCode As String
        Get
            Return m_strProductCustCode
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductCustCode, value) Then
                Exit Property
            End If
            m_strProductCustCode = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCustCode")
        End Set
    End Property
    ''' <summary>
    ''' Three-state flag. Its value does not alter how any level or count property behaves in this
    ''' code.
    ''' </summary>
    Public Property ProductNonInventory As System.Nullable(Of Boolean)
        Get
            Return m_blnProductNonInventory
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductNonInventory, value) Then
                Exit Property
            End If
            m_blnProductNonInventory = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNonInventory")
        End Set
    End Property
    ''' <summary>
    ''' Declared as Decimal rather than an integer, so fractional values such as 1.5 are accepted
    ''' and stored.
    ''' </summary>
    Public Property ProductPackets As System.Nullable(Of Decimal)
        Get
            Return m_decProductPackets
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductPackets, value) Then
                Exit Property
            End If
            m_decProductPackets = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPackets")
        End Set
    End Property
    ''' <summary>
    ''' Stored independently of ProductPackets and ProductPackedWeight. No total is recomputed when
    ''' it changes.
    ''' </summary>
    Public Property ProductPacked As System.Nullable(Of Decimal)
        Get
            Return m_decProductPacked
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductPacked, value) Then
                Exit Property
            End If
            m_decProductPacked = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPacked")
        End Set
    End Property
    Public Property ProductPackedWeight As System.Nullable(Of Decimal)
        Get
            Return m_decProductPackedWeight
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductPackedWeight, value) Then
                Exit Property
            End If
            m_decProductPackedWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPackedWeight")
        End Set
    End Property
    ''' <summary>
    ''' Free text of any length. A change of whitespace alone still counts as a change.
    ''' </summary>
    Public Property ProductNutritionAllergens As String
        Get
            Return m_strProductNutritionAllergens
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductNutritionAllergens, value) Then
                Exit Property
            End If
            m_strProductNutritionAllergens = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionAllergens")
        End Set
    End Property
    ''' <summary>
    ''' Free text stored as given, alongside ProductNutritionAllergens but independent of it.
    ''' </summary>
    Public Property ProductNutritionIngredients As String
        Get
            Return m_strProductNutritionIngredients
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductNutritionIngredients, value) Then
                Exit Property
            End If
            m_strProductNutritionIngredients = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionIngredients")
        End Set
    End Property
    ''' <summary>
    ''' The nutrition numbers are each stored on their own. Nothing derives or checks one against
    ''' another, so a sugars value above the total carbohydrate value is accepted.
    ''' </summary>
    Public Property ProductNutritionPotassium As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionPotassium
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionPotassium, value) Then
                Exit Property
            End If
            m_decProductNutritionPotassium = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionPotassium")
        End Set
    End Property
    Public Property ProductNutritionSodium As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionSodium
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionSodium, value) Then
                Exit Property
            End If
            m_decProductNutritionSodium = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionSodium")
        End Set
    End Property
    Public Property ProductNutritionSugars As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionSugars
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionSugars, value) Then
                Exit Property
            End If
            m_decProductNutritionSugars = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionSugars")
        End Set
    End Property
    ''' <summary>
    ''' Not computed from ProductNutritionSugars or any other value; it holds exactly what was
    ''' assigned.
    ''' </summary>
    Public Property ProductNutritionCarbTotal As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionCarbTotal
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionCarbTotal, value) Then
                Exit Property
            End If
            m_decProductNutritionCarbTotal = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionCarbTotal")
        End Set
    End Property
    Public Property ProductNutritionFat As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionFat
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionFat, value) Then
                Exit Property
            End If
            m_decProductNutritionFat = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionFat")
        End Set
    End Property
    ''' <summary>
    ''' Kept alongside ProductNutritionFat with no relation enforced between the two fat figures.
    ''' </summary>
    Public Property ProductNutritionFatTotal As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionFatTotal
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionFatTotal, value) Then
                Exit Property
            End If
            m_decProductNutritionFatTotal = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionFatTotal")
        End Set
    End Property
    Public Property ProductNutritionProtein As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionProtein
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionProtein, value) Then
                Exit Property
            End If
            m_decProductNutritionProtein = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionProtein")
        End Set
    End Property
    ''' <summary>
    ''' Equality ignores scale here as well, so 100 over 100.0 exits without an event.
    ''' </summary>
    Public Property ProductNutritionEnergy As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionEnergy
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionEnergy, value) Then
                Exit Property
            End If
            m_decProductNutritionEnergy = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionEnergy")
        End Set
    End Property
    ''' <summary>
    ''' Nothing divides or scales the other nutrition values by this size or by
    ''' ProductNutritionServes.
    ''' </summary>
    Public Property ProductNutritionSize As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionSize
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionSize, value) Then
                Exit Property
            End If
            m_decProductNutritionSize = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionSize")
        End Set
    End Property
    Public Property ProductNutritionServes As System.Nullable(Of Decimal)
        Get
            Return m_decProductNutritionServes
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decProductNutritionServes, value) Then
                Exit Property
            End If
            m_decProductNutritionServes = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductNutritionServes")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int64) reference that can be cleared to Nothing. It is not checked against any
    ''' list.
    ''' </summary>
    Public Property ProductCategoryID As System.Nullable(Of Int64)
        Get
            Return m_lngProductCategoryID
        End Get
        Set(ByVal value As System.Nullable(Of Int64))
            If Object.Equals(m_lngProductCategoryID, value) Then
                Exit Property
            End If
            m_lngProductCategoryID = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCategoryID")
        End Set
    End Property
    ''' <summary>
    ''' Generic text slot. ProductCustom1 to ProductCustom3 and ProductCustomText1 and 2 each have
    ''' their own field and event name.
    ''' </summary>
    Public Property ProductCustom1 As String
        Get
            Return m_strProductCustom1
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductCustom1, value) Then
                Exit Property
            End If
            m_strProductCustom1 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCustom1")
        End Set
    End Property
    Public Property ProductCustom2 As String
        Get
            Return m_strProductCustom2
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductCustom2, value) Then
                Exit Property
            End If
            m_strProductCustom2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCustom2")
        End Set
    End Property
    Public Property ProductCustom3 As String
        Get
            Return m_strProductCustom3
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductCustom3, value) Then
                Exit Property
            End If
            m_strProductCustom3 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCustom3")
        End Set
    End Property
    ''' <summary>
    ''' Same free-text treatment as ProductCustom1, under a separate property name for listeners.
    ''' </summary>
    Public Property ProductCustomText1 As String
        Get
            Return m_strProductCustomText1
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductCustomText1, value) Then
                Exit Property
            End If
            m_strProductCustomText1 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCustomText1")
        End Set
    End Property
    Public Property ProductCustomText2 As String
        Get
            Return m_strProductCustomText2
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductCustomText2, value) Then
                Exit Property
            End If
            m_strProductCustomText2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductCustomText2")
        End Set
    End Property
    ''' <summary>
    ''' Stored independently of ProductPackage; setting one never copies into the other.
    ''' </summary>
    Public Property ProductRetailReadyPackage As String
        Get
            Return m_strProductRetailReadyPackage
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductRetailReadyPackage, value) Then
                Exit Property
            End If
            m_strProductRetailReadyPackage = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductRetailReadyPackage")
        End Set
    End Property
    ''' <summary>
    ''' Retail cost figure with no link in this code to the numbered retail prices.
    ''' </summary>
    Public Property PriceRetailCost As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailCost
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailCost, value) Then
                Exit Property
            End If
            m_decPriceRetailCost = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailCost")
        End Set
    End Property
    ''' <summary>
    ''' PriceRetailPrice1 through PriceRetailPrice10 are ten separate Nullable(Of Decimal)
    ''' properties with identical guards. Setting every price raises up to ten events, one per value
    ''' that actually differs.
    ''' </summary>
    Public Property PriceRetailPrice1 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice1
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice1, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice1 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice1")
        End Set
    End Property
    Public Property PriceRetailPrice2 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice2
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice2, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice2")
        End Set
    End Property
    Public Property PriceRetailPrice3 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice3
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice3, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice3 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice3")
        End Set
    End Property
    Public Property PriceRetailPrice4 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice4
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice4, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice4 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice4")
        End Set
    End Property
    Public Property PriceRetailPrice5 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice5
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice5, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice5 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice5")
        End Set
    End Property
    Public Property PriceRetailPrice6 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice6
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice6, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice6 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice6")
        End Set
    End Property
    Public Property ProductRetailReadyDescription As String
        Get
            Return m_strProductRetailReadyDescription
        End Get
        Set(ByVal value As String)
            If Object.Equals(m_strProductRetailReadyDescription, value) Then
                Exit Property
            End If
            m_strProductRetailReadyDescription = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductRetailReadyDescription")
        End Set
    End Property
    ''' <summary>
    ''' Whole-number target, while ProductPickedTargetWeight beside it is a Decimal weight. The two
    ''' are stored separately.
    ''' </summary>
    Public Property ProductPickedTarget As System.Nullable(Of System.Int32)
        Get
            Return m_intProductPickedTarget
        End Get
        Set(ByVal value As System.Nullable(Of System.Int32))
            If Object.Equals(m_intProductPickedTarget, value) Then
                Exit Property
            End If
            m_intProductPickedTarget = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPickedTarget")
        End Set
    End Property
    ''' <summary>
    ''' Decimal target weight. A value like 12.0 over 12 exits unchanged, because Decimal equality
    ''' ignores scale.
    ''' </summary>
    Public Property ProductPickedTargetWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductPickedTargetWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductPickedTargetWeight, value) Then
                Exit Property
            End If
            m_decProductPickedTargetWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPickedTargetWeight")
        End Set
    End Property
    ''' <summary>
    ''' Separate from ProductFixWeight. Changing either one leaves the other as it was.
    ''' </summary>
    Public Property ProductRetailReadyFixWeight As System.Nullable(Of System.Decimal)
        Get
            Return m_decProductRetailReadyFixWeight
        End Get
        Set(ByVal value As System.Nullable(Of System.Decimal))
            If Object.Equals(m_decProductRetailReadyFixWeight, value) Then
                Exit Property
            End If
            m_decProductRetailReadyFixWeight = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductRetailReadyFixWeight")
        End Set
    End Property
    ''' <summary>
    ''' Three-state flag stored without reference to ProductEnterPieces or ProductPieces.
    ''' </summary>
    Public Property ProductPiecesDependent As System.Nullable(Of Boolean)
        Get
            Return m_blnProductPiecesDependent
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductPiecesDependent, value) Then
                Exit Property
            End If
            m_blnProductPiecesDependent = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductPiecesDependent")
        End Set
    End Property
    ''' <summary>
    ''' Continues the numbered price series. The setter neither reads nor compares any of the other
    ''' numbered prices.
    ''' </summary>
    Public Property PriceRetailPrice7 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice7
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice7, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice7 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice7")
        End Set
    End Property
    Public Property PriceRetailPrice8 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice8
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice8, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice8 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice8")
        End Set
    End Property
    Public Property PriceRetailPrice9 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice9
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice9, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice9 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice9")
        End Set
    End Property
    Public Property PriceRetailPrice10 As System.Nullable(Of Decimal)
        Get
            Return m_decPriceRetailPrice10
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If Object.Equals(m_decPriceRetailPrice10, value) Then
                Exit Property
            End If
            m_decPriceRetailPrice10 = value
            m_blnIsDirty = True
            RaisePropertyChanged("PriceRetailPrice10")
        End Set
    End Property
    ''' <summary>
    ''' Three-state flag. Nothing and False are distinct, so clearing a False is recorded as an
    ''' edit.
    ''' </summary>
    Public Property ProductHideReplenishment As System.Nullable(Of Boolean)
        Get
            Return m_blnProductHideReplenishment
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If Object.Equals(m_blnProductHideReplenishment, value) Then
                Exit Property
            End If
            m_blnProductHideReplenishment = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductHideReplenishment")
        End Set
    End Property
    ''' <summary>
    ''' Nullable(Of Int32) day count. Negative values and 0 pass through unchecked.
    ''' </summary>
    Public Property ProductWarningDays As System.Nullable(Of System.Int32)
        Get
            Return m_intProductWarningDays
        End Get
        Set(ByVal value As System.Nullable(Of System.Int32))
            If Object.Equals(m_intProductWarningDays, value) Then
                Exit Property
            End If
            m_intProductWarningDays = value
            m_blnIsDirty = True
            RaisePropertyChanged("ProductWarningDays")
        End Set
    End Property

    ''' <summary>
    ''' Same non-nullable Int64 shape as the other MSA...GradeID properties, guarded, flagged and
    ''' announced in the same order.
    ''' </summary>
    Public Property MSAShabuShabuGradeID As Int64
        Get
            Return m_lngMSAShabuShabuGradeID
        End Get
        Set(ByVal value As Int64)
            If Object.Equals(m_lngMSAShabuShabuGradeID, value) Then
                Exit Property
            End If
            m_lngMSAShabuShabuGradeID = value
            m_blnIsDirty = True
            RaisePropertyChanged("MSAShabuShabuGradeID")
        End Set
    End Property
End Class
