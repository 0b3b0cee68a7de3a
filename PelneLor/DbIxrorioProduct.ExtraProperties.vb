' Adds a group of product fields to the partial DbIxrorioProduct class as change-tracked
' properties. Each getter returns its backing field unchanged. Each setter compares the incoming
' value with the stored one through Object.Equals and acts only when they differ: it stores the
' value, sets the shared m_blnIsDirty flag, then calls RaisePropertyChanged with the property's
' own name. Every setter here only ever sets m_blnIsDirty to True, so one real change to any
' property marks the whole object as changed. Assigning a value equal to the current one does
' nothing, so reloading identical data raises no events and leaves the flag alone.
Imports System.ComponentModel
Imports Valtatia.Data

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged

#Region "Compilator generated fields"

    ''' <summary>
    ''' Starts as True for every instance created, and no member in this code changes it.
    ''' </summary>
    Private m_blnIsNew As Boolean = True

#End Region

    ''' <summary>
    ''' Typed as a plain Long rather than a nullable, so unlike the grade IDs further down it cannot
    ''' hold an empty value, only a number.
    ''' </summary>
    Public Property MSAYakinikuGradeID() As Long
        Get
            Return m_lngMSAYakinikuGradeID
        End Get

        Set(ByVal value As Long)
            ' Object.Equals boxes both Long values and compares them by value, so assigning 7 over
            ' a stored 7 returns True here and skips the assignment, the dirty flag and the event.
            If Not Object.Equals(m_lngMSAYakinikuGradeID, value) Then
                ' Assign new value
                m_lngMSAYakinikuGradeID = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("MSAYakinikuGradeID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A three-state flag: Nothing, True or False, where Nothing and False are distinct values for
    ''' change tracking.
    ''' </summary>
    Public Property ProductFrozen() As Nullable(Of Boolean)
        Get
            Return m_blnProductFrozen
        End Get

        Set(ByVal value As Nullable(Of Boolean))
            ' A Nullable(Of Boolean) holding Nothing boxes to Nothing, and Object.Equals(Nothing,
            ' Nothing) is True, so clearing an already empty flag is a no-op, while going from
            ' Nothing to False counts as a change and marks the object dirty.
            If Not Object.Equals(m_blnProductFrozen, value) Then
                ' Assign new value
                m_blnProductFrozen = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductFrozen")
            End If
        End Set
    End Property

    Public Property ProductExport() As Nullable(Of Boolean)
        Get
            Return m_blnProductExport
        End Get

        Set(ByVal value As Nullable(Of Boolean))
            ' Same three-state comparison as ProductFrozen; True to Nothing is a change here too.
            If Not Object.Equals(m_blnProductExport, value) Then
                ' Assign new value
                m_blnProductExport = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductExport")
            End If
        End Set
    End Property

    'Bugfix_13652---
    Public Property ProductCustom4() As String
        Get
            Return m_strProductCustom4
        End Get

        Set(ByVal value As String)
            ' Strings are compared by content, ordinal and case-sensitive, so changing "abc" to
            ' "ABC" marks the object dirty. Nothing and an empty string are also different values,
            ' so replacing Nothing with "" raises the event even though both look blank.
            If Not Object.Equals(m_strProductCustom4, value) Then
                ' Assign new value
                m_strProductCustom4 = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductCustom4")
            End If
        End Set
    End Property

    Public Property ProductCustom5() As String
        Get
            Return m_strProductCustom5
        End Get

        Set(ByVal value As String)
            ' No trimming or length check happens before the comparison, so "x" and "x " differ
            ' and the trailing space is stored as given.
            If Not Object.Equals(m_strProductCustom5, value) Then
                ' Assign new value
                m_strProductCustom5 = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductCustom5")
            End If
        End Set
    End Property
    'Bugfix_13652---

    Public Property ProductIsSynch() As Nullable(Of Boolean)
        Get
            Return m_blnProductIsSynch
        End Get

        Set(ByVal value As Nullable(Of Boolean))
            ' Assignment comes before RaisePropertyChanged so that a handler reading
            ' ProductIsSynch back during the event sees the new value rather than the old one.
            If Not Object.Equals(m_blnProductIsSynch, value) Then
                ' Assign new value
                m_blnProductIsSynch = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductIsSynch")
            End If
        End Set
    End Property

    Public Property ProductLabel() As String
        Get
            Return m_strProductLabel
        End Get

        Set(ByVal value As String)
            ' The dirty flag is set before the event is raised, so a listener that checks whether
            ' the object needs saving already sees it as changed.
            If Not Object.Equals(m_strProductLabel, value) Then
                ' Assign new value
                m_strProductLabel = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductLabel")
            End If
        End Set
    End Property

    Public Property ProductPrice2() As Nullable(Of Decimal)
        Get
            Return m_decProductPrice2
        End Get

        Set(ByVal value As Nullable(Of Decimal))
            ' Decimal equality is by numeric value, not by scale: with 2.50 stored, assigning 2.5
            ' makes Object.Equals return True, so the field keeps 2.50 and no event fires.
            If Not Object.Equals(m_decProductPrice2, value) Then
                ' Assign new value
                m_decProductPrice2 = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductPrice2")
            End If
        End Set
    End Property

    Public Property ProductPosForeColor() As String
        Get
            Return m_strProductPosForeColor
        End Get

        Set(ByVal value As String)
            ' Colour values are stored as whatever text is given; no parsing or validation happens
            ' in the setter, so an unreadable colour string is accepted and only compared as text.
            If Not Object.Equals(m_strProductPosForeColor, value) Then
                ' Assign new value
                m_strProductPosForeColor = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductPosForeColor")
            End If
        End Set
    End Property

    Public Property ProductPosBackColor() As String
        Get
            Return m_strProductPosBackColor
        End Get

        Set(ByVal value As String)
            ' Handled independently of ProductPosForeColor, so setting both colours raises two
            ' separate change events, one per property name.
            If Not Object.Equals(m_strProductPosBackColor, value) Then
                ' Assign new value
                m_strProductPosBackColor = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductPosBackColor")
            End If
        End Set
    End Property

    Public Property ProductPosSortOrder() As Nullable(Of Integer)
        Get
            Return m_intProductPosSortOrder
        End Get

        Set(ByVal value As Nullable(Of Integer))
            ' Nothing and 0 are different values here, so clearing a sort order of 0 counts as a
            ' change and marks the object dirty.
            If Not Object.Equals(m_intProductPosSortOrder, value) Then
                ' Assign new value
                m_intProductPosSortOrder = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductPosSortOrder")
            End If
        End Set
    End Property

    Public Property ProductMinPrice() As Nullable(Of Decimal)
        Get
            Return m_decProductMinPrice
        End Get

        Set(ByVal value As Nullable(Of Decimal))
            ' Same by-value Decimal comparison as ProductPrice2, so 10 and 10.00 are treated as
            ' equal and the stored scale is kept. No check against ProductPrice2 or any other
            ' price is made when this is set.
            If Not Object.Equals(m_decProductMinPrice, value) Then
                ' Assign new value
                m_decProductMinPrice = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductMinPrice")
            End If
        End Set
    End Property


    ''' <summary>
    ''' A plain Boolean, so it has only True and False and cannot be left unset, unlike the nullable
    ''' flags above.
    ''' </summary>
    Public Property PosAllowDiscount() As Boolean
        Get
            Return m_blnPosAllowDiscount
        End Get
        Set(ByVal value As Boolean)
            ' Both values box to Boolean and compare by value, so only a real flip from False to
            ' True or back gets past this test.
            If Not Object.Equals(m_blnPosAllowDiscount, value) Then
                ' The new value is stored before the dirty flag and event, keeping the same order
                ' as the other setters.
                m_blnPosAllowDiscount = value

                'Set dirty flag
                m_blnIsDirty = True

                'raise property change event
                RaisePropertyChanged("PosAllowDiscount")
            End If
        End Set
    End Property


    Public Property IgnoreVariableMeasure() As Nullable(Of Boolean)
        Get
            Return m_blnIgnoreVariableMeasure
        End Get

        Set(ByVal value As Nullable(Of Boolean))
            ' Another three-state flag; moving between Nothing and either Boolean value counts as
            ' a change.
            If Not Object.Equals(m_blnIgnoreVariableMeasure, value) Then
                ' Assign new value
                m_blnIgnoreVariableMeasure = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("IgnoreVariableMeasure")
            End If
        End Set
    End Property

    Public Property ProductGLCode() As String
        Get
            Return m_strProductGLCode
        End Get

        Set(ByVal value As String)
            ' Compared case-sensitively like the other strings, so "abc100" and "ABC100" are
            ' different codes.
            If Not Object.Equals(m_strProductGLCode, value) Then
                ' Assign new value
                m_strProductGLCode = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductGLCode")
            End If
        End Set
    End Property

    Public Property fldMSARoastCombiOvenGradeID() As Nullable(Of Integer)
        Get
            Return m_intfldMSARoastCombiOvenGradeID
        End Get

        Set(ByVal value As Nullable(Of Integer))
            ' The string passed to RaisePropertyChanged must match the property name exactly,
            ' including the fld prefix, since INotifyPropertyChanged listeners identify the
            ' changed property by that name.
            If Not Object.Equals(m_intfldMSARoastCombiOvenGradeID, value) Then
                ' Assign new value
                m_intfldMSARoastCombiOvenGradeID = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldMSARoastCombiOvenGradeID")
            End If
        End Set
    End Property

    Public Property fldMSASousVideDicedGradeID() As Nullable(Of Integer)
        Get
            Return m_intfldMSASousVideDicedGradeID
        End Get

        Set(ByVal value As Nullable(Of Integer))
            ' Nullable(Of Integer) comparison: 3 against 3 is no change, Nothing against 0 is a
            ' change.
            If Not Object.Equals(m_intfldMSASousVideDicedGradeID, value) Then
                ' Assign new value
                m_intfldMSASousVideDicedGradeID = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldMSASousVideDicedGradeID")
            End If
        End Set
    End Property

    Public Property fldMSARoastCold2GradeID() As Nullable(Of Integer)
        Get
            Return m_intfldMSARoastCold2GradeID
        End Get

        Set(ByVal value As Nullable(Of Integer))
            ' If this property is renamed, the name string below has to change with it, or
            ' listeners will be told about a property that does not exist.
            If Not Object.Equals(m_intfldMSARoastCold2GradeID, value) Then
                ' Assign new value
                m_intfldMSARoastCold2GradeID = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldMSARoastCold2GradeID")
            End If
        End Set
    End Property

    Public Property fldMSARoastCold10GradeID() As Nullable(Of Integer)
        Get
            Return m_intfldMSARoastCold10GradeID
        End Get

        Set(ByVal value As Nullable(Of Integer))
            ' Same pattern as fldMSARoastCold2GradeID; the two fields are stored and tracked
            ' separately.
            If Not Object.Equals(m_intfldMSARoastCold10GradeID, value) Then
                ' Assign new value
                m_intfldMSARoastCold10GradeID = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldMSARoastCold10GradeID")
            End If
        End Set
    End Property

    Public Property fldModifiedDate() As Nullable(Of Date)
        Get
            Return m_dfldModifiedDate
        End Get

        Set(ByVal value As Nullable(Of Date))
            ' Date equality compares ticks only and ignores DateTimeKind, so the same clock time
            ' tagged Local and then Utc counts as equal, and the stored value keeps its earlier
            ' Kind. Setting this date is itself a change, so it marks the object dirty like any
            ' other property.
            If Not Object.Equals(m_dfldModifiedDate, value) Then
                ' Assign new value
                m_dfldModifiedDate = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldModifiedDate")
            End If
        End Set
    End Property

    Public Property fldProductCartonTareWeight() As Nullable(Of Decimal)
        Get
            Return m_decfldProductCartonTareWeight
        End Get

        Set(ByVal value As Nullable(Of Decimal))
            ' A stored 0 and Nothing are different values, so replacing an empty tare weight with
            ' 0 marks the object dirty.
            If Not Object.Equals(m_decfldProductCartonTareWeight, value) Then
                ' Assign new value
                m_decfldProductCartonTareWeight = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldProductCartonTareWeight")
            End If
        End Set
    End Property

    Public Property IntegrationSystemProductSource() As String
        Get
            Return m_strIntegrationSystemProductSource
        End Get

        Set(ByVal value As String)
            ' Each setter raises its own event, so updating both this and
            ' IntegrationSystemProductID in turn produces two change notifications and two chances
            ' for listeners to react.
            If Not Object.Equals(m_strIntegrationSystemProductSource, value) Then
                ' Assign new value
                m_strIntegrationSystemProductSource = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("IntegrationSystemProductSource")
            End If
        End Set
    End Property

    Public Property IntegrationSystemProductID() As String
        Get
            Return m_strIntegrationSystemProductID
        End Get

        Set(ByVal value As String)
            ' Stored as a string, so an ID such as "0042" keeps its leading zeros and is not equal
            ' to "42".
            If Not Object.Equals(m_strIntegrationSystemProductID, value) Then
                ' Assign new value
                m_strIntegrationSystemProductID = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("IntegrationSystemProductID")
            End If
        End Set
    End Property

    Public Property ProductFamilyBarcode() As String
        Get
            Return m_strProductFamilyBarcode
        End Get

        Set(ByVal value As String)
            ' No barcode format is enforced here; any text, Nothing or "" is accepted and only
            ' compared with the stored value.
            If Not Object.Equals(m_strProductFamilyBarcode, value) Then
                ' Assign new value
                m_strProductFamilyBarcode = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("ProductFamilyBarcode")
            End If
        End Set
    End Property

    Public Property fldProductNutritionTransFats() As Nullable(Of Decimal)
        Get
            Return m_decfldProductNutritionTransFats
        End Get

        Set(ByVal value As Nullable(Of Decimal))
            ' Decimal by-value comparison again: 0.5 over a stored 0.50 is no change, while 0.5
            ' over Nothing is.
            If Not Object.Equals(m_decfldProductNutritionTransFats, value) Then
                ' Assign new value
                m_decfldProductNutritionTransFats = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldProductNutritionTransFats")
            End If
        End Set
    End Property

    Public Property fldProductNutritionPolyunsaturatedFats() As Nullable(Of Decimal)
        Get
            Return m_decfldProductNutritionPolyunsaturatedFats
        End Get

        Set(ByVal value As Nullable(Of Decimal))
            ' Set independently of the other nutrition values; nothing here checks them against
            ' one another.
            If Not Object.Equals(m_decfldProductNutritionPolyunsaturatedFats, value) Then
                ' Assign new value
                m_decfldProductNutritionPolyunsaturatedFats = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldProductNutritionPolyunsaturatedFats")
            End If
        End Set
    End Property

    Public Property fldProductNutritionMonounsaturatedFats() As Nullable(Of Decimal)
        Get
            Return m_decfldProductNutritionMonounsaturatedFats
        End Get

        Set(ByVal value As Nullable(Of Decimal))
            ' Follows the same compare, assign, flag, notify order as every other setter in the
            ' class.
            If Not Object.Equals(m_decfldProductNutritionMonounsaturatedFats, value) Then
                ' Assign new value
                m_decfldProductNutritionMonounsaturatedFats = value

                ' Set dirty flag
                m_blnIsDirty = True

                ' Raise property change event
                RaisePropertyChanged("fldProductNutritionMonounsaturatedFats")
            End If
        End Set
    End Property

End Class
