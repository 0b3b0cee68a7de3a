' Decides whether a product pair passes a set of configured filters. FilterProducts applies every
' ProductFilter in a list to the IXRORIO and SMS products of one ProductPair, and the pair passes
' only if all of them pass. Each filter picks one product field through Field, reads it in
' DoFilterNonInverted, and hands it to the Contains overload that matches the field's declared
' type, which compares it with the filter's string Values. MatchType affects only string fields,
' while number and flag fields parse each value instead. FilterProduct then flips the result when
' InvertMatch is set, and SslThumbprint is an unrelated serializable pair of strings.
Imports System.Text.RegularExpressions

<Serializable()> _
Public Class ProductFilter
    ''' <summary>
    ''' Selects both which product of the pair is read and which of its properties is compared.
    ''' </summary>
    Private _Field As ProductFilterFieldEnum
    ''' <summary>
    ''' Created once and reachable only through the read-only Values property, so callers edit the
    ''' list's contents rather than replace it; an empty list switches the filter off.
    ''' </summary>
    Private _Values As New List(Of String)
    Private _InvertMatch As Boolean
    Private _MatchType As ProductFilterTypeEnum = ProductFilterTypeEnum.ExactMatchCaseSensitive

    Public Property Field() As ProductFilterFieldEnum
        Get
            Return Me._Field
        End Get
        Set(ByVal value As ProductFilterFieldEnum)
            Me._Field = value
        End Set
    End Property

    ''' <summary>
    ''' The editor and converter attributes let a property-grid style designer show and edit the
    ''' string list, since the property itself has no setter.
    ''' </summary>
    <System.ComponentModel.Editor(GetType(StringListEditor), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(StringListTypeConverter))> _
    Public ReadOnly Property Values() As List(Of String)
        Get
            Return Me._Values
        End Get
    End Property

    Public Property InvertMatch() As Boolean
        Get
            Return Me._InvertMatch
        End Get
        Set(ByVal value As Boolean)
            Me._InvertMatch = value
        End Set
    End Property

    Public Property MatchType() As ProductFilterTypeEnum
        Get
            Return Me._MatchType
        End Get
        Set(ByVal value As ProductFilterTypeEnum)
            Me._MatchType = value
        End Set
    End Property

    ''' <summary>
    ''' Acts as a logical AND. It returns False at the first filter that rejects the pair and never
    ''' evaluates the filters after it. It returns True for an empty list. Example: filters A
    ''' (passes), B (fails), C gives False without running C.
    ''' </summary>
    Public Shared Function FilterProducts(ByVal lstProductFilters As List(Of ProductFilter), ByVal ppProduct As ProductPair) As Boolean
        For Each filter As ProductFilter In lstProductFilters
            If filter.FilterProduct(ppProduct.IxrorioProduct, ppProduct.SmsProduct) = False Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns True when this filter lets the pair through; the chosen field decides whether the
    ''' IXRORIO or the SMS product is read.
    ''' </summary>
    Public Function FilterProduct(ByVal pIxrorioProduct As DbIxrorioProduct, ByVal pSmsProduct As DbSmsProduct) As Boolean
        ' A filter with no values passes every pair and ignores InvertMatch, so an empty inverted
        ' filter does not reject everything.
        If Me.Values.Count > 0 Then
            ' Xor flips the raw match only when InvertMatch is True: match True with invert True
            ' gives False, and match False with invert True gives True.
            Return Me.DoFilterNonInverted(pIxrorioProduct, pSmsProduct) Xor Me.InvertMatch
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the raw match before inversion. Which Contains overload runs is fixed at compile
    ''' time by the declared type of each product property, so changing a property's type changes
    ''' how its values are compared.
    ''' </summary>
    Private Function DoFilterNonInverted(ByVal ppIxrorioProduct As DbIxrorioProduct, ByVal spSmsProduct As DbSmsProduct) As Boolean
        Select Case Me.Field
            Case ProductFilterFieldEnum.IxrorioProductCode
                Return Me.Contains(ppIxrorioProduct.ProductCode)
            Case ProductFilterFieldEnum.IxrorioProductTypeID
                Return Me.Contains(ppIxrorioProduct.ProductTypeID)
            Case ProductFilterFieldEnum.IxrorioProductWeightBased
                Return Me.Contains(ppIxrorioProduct.ProductWeightBase)
            Case ProductFilterFieldEnum.IxrorioProductSpeciesCode
                Return Me.Contains(ppIxrorioProduct.SpecieCode)
            Case ProductFilterFieldEnum.IxrorioProductPackage
                Return Me.Contains(ppIxrorioProduct.ProductPackage)
            Case ProductFilterFieldEnum.IxrorioProductGrade
                Return Me.Contains(ppIxrorioProduct.ProductGrade)
            Case ProductFilterFieldEnum.IxrorioProductShelfSize
                Return Me.Contains(ppIxrorioProduct.ProductShelfSize)
            Case ProductFilterFieldEnum.IxrorioProductLocationID
                Return Me.Contains(ppIxrorioProduct.ProductLocationID)
            Case ProductFilterFieldEnum.IxrorioProductCategoryID
                Return Me.Contains(ppIxrorioProduct.ProductCategoryID)
            Case ProductFilterFieldEnum.IxrorioProductCustom1
                Return Me.Contains(ppIxrorioProduct.ProductCustom1)
            Case ProductFilterFieldEnum.IxrorioProductCustom2
                Return Me.Contains(ppIxrorioProduct.ProductCustom2)
            Case ProductFilterFieldEnum.IxrorioProductCustom3
                Return Me.Contains(ppIxrorioProduct.ProductCustom3)
            Case ProductFilterFieldEnum.IxrorioProductCustom4
                Return Me.Contains(ppIxrorioProduct.ProductCustom4)
            Case ProductFilterFieldEnum.IxrorioProductCustom5
                Return Me.Contains(ppIxrorioProduct.ProductCustom5)
            Case ProductFilterFieldEnum.IxrorioProductCustomText1
                Return Me.Contains(ppIxrorioProduct.ProductCustomText1)
            Case ProductFilterFieldEnum.IxrorioProductCustomText2
                Return Me.Contains(ppIxrorioProduct.ProductCustomText2)
            Case ProductFilterFieldEnum.IxrorioProductRetailReadyPackage
                Return Me.Contains(ppIxrorioProduct.ProductRetailReadyPackage)
            Case ProductFilterFieldEnum.IxrorioProductCounter
                Return Me.Contains(ppIxrorioProduct.ProductCounter)
            Case ProductFilterFieldEnum.IxrorioProductTrigger
                Return Me.Contains(ppIxrorioProduct.ProductTriger)
            Case ProductFilterFieldEnum.IxrorioProductNonInventory
                Return Me.Contains(ppIxrorioProduct.ProductNonInventory)
            Case ProductFilterFieldEnum.SmsProductID
                Return Me.Contains(spSmsProduct.ProductID)
            Case ProductFilterFieldEnum.SmsProductPLU
                Return Me.Contains(spSmsProduct.ProductPLUCode)
            Case ProductFilterFieldEnum.SmsProductTypeID
                Return Me.Contains(spSmsProduct.ProductTypeID)
            Case ProductFilterFieldEnum.SmsProductPackagingID
                Return Me.Contains(spSmsProduct.ProductPackagingID)
            Case ProductFilterFieldEnum.SmsProductWeightBased
                Return Me.Contains(spSmsProduct.ProductWeightBased)
            Case ProductFilterFieldEnum.SmsProductCipherType
                Return Me.Contains(spSmsProduct.CyhperType)
            Case ProductFilterFieldEnum.SmsProductCompanyTypeID
                Return Me.Contains(spSmsProduct.CompanyTypeID)
            Case ProductFilterFieldEnum.SmsProductLocationID
                Return Me.Contains(spSmsProduct.ProductLocationID)
            Case ProductFilterFieldEnum.SmsProductSpeciesCode
                Return Me.Contains(spSmsProduct.SpecieCode)
            Case ProductFilterFieldEnum.SmsProductAreaID
                Return Me.Contains(spSmsProduct.ProductAreaID)
            Case ProductFilterFieldEnum.SmsProductGroupID
                Return Me.Contains(spSmsProduct.ProductGroupID)
            Case ProductFilterFieldEnum.SmsProductCustomText1
                Return Me.Contains(spSmsProduct.ProductCustomText1)
            Case ProductFilterFieldEnum.SmsProductCustomText2
                Return Me.Contains(spSmsProduct.ProductCustomText2)
            Case ProductFilterFieldEnum.SmsProductCustomText3
                Return Me.Contains(spSmsProduct.ProductCustomText3)
            Case ProductFilterFieldEnum.SmsProductCustomText4
                Return Me.Contains(spSmsProduct.ProductCustomText4)
            Case ProductFilterFieldEnum.SmsProductCustomText5
                Return Me.Contains(spSmsProduct.ProductCustomText5)
            Case ProductFilterFieldEnum.SmsProductPackSizeID
                Return Me.Contains(spSmsProduct.PackSizeID)
            Case ProductFilterFieldEnum.SmsProductBrandName
                Return Me.Contains(spSmsProduct.ProductBrandName)
            Case ProductFilterFieldEnum.SmsProductUnitOfMeasureID
                Return Me.Contains(spSmsProduct.UnitOfMeasureID)
            ' A field value not listed above counts as a match, so with InvertMatch set such a
            ' filter rejects every pair.
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' This is the only overload that reads MatchType; the numeric and flag overloads always
    ''' compare by parsed value.
    ''' </summary>
    Private Function Contains(ByVal strData As String) As Boolean
        ' A missing string never matches, so an inverted filter lets through products whose field
        ' is Nothing.
        If strData Is Nothing Then
            Return False
        End If
        ' Values are tried in order and the first hit returns True, so the values of one filter
        ' are OR-ed together.
        For Each fltr In Me.Values
            Select Case MatchType
                Case ProductFilterTypeEnum.ExactMatchCaseSensitive
                    If fltr.Equals(strData, StringComparison.Ordinal) Then
                        Return True
                    End If
                Case ProductFilterTypeEnum.ExactMatchCaseInsensitive
                    If fltr.Equals(strData, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                Case ProductFilterTypeEnum.ContainsCaseSensitive
                    If fltr.Contains(strData) Then
                        Return True
                    End If
                Case ProductFilterTypeEnum.ContainsCaseInsensitive
                    If fltr.ToLower.Contains(strData.ToLower) Then
                        Return True
                    End If
                Case ProductFilterTypeEnum.RegularExpression
                    ' Each value is used as the regular expression pattern and the data as input.
                    ' An unanchored pattern matches anywhere in the data, and an invalid pattern
                    ' makes Regex throw ArgumentException.
                    If Regex.IsMatch(strData, fltr) Then
                        Return True
                    End If
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares for equality after parsing each value. Values that do not parse, including ones
    ''' outside the Int16 range such as "40000", are skipped rather than raising an error.
    ''' </summary>
    Private Function Contains(ByVal shtData As Int16) As Boolean
        Dim shtVal As Int16
        For Each fltr In Me.Values
            If Int16.TryParse(fltr, shtVal) AndAlso shtVal = shtData Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing never matches, the same rule as for a missing string.
    ''' </summary>
    Private Function Contains(ByVal shtData As Int16?) As Boolean
        If shtData IsNot Nothing Then
            Dim shtVal As Int16
            For Each fltr In Me.Values
                If Int16.TryParse(fltr, shtVal) AndAlso shtVal = shtData.Value Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same parse-and-compare rule at 32-bit width.
    ''' </summary>
    Private Function Contains(ByVal intData As Integer) As Boolean
        Dim intVal As Integer
        For Each fltr In Me.Values
            If Integer.TryParse(fltr, intVal) AndAlso intVal = intData Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing never matches; otherwise the rule is the same as for a plain Integer.
    ''' </summary>
    Private Function Contains(ByVal intData As Integer?) As Boolean
        If intData IsNot Nothing Then
            Dim intVal As Integer
            For Each fltr In Me.Values
                If Integer.TryParse(fltr, intVal) AndAlso intVal = intData.Value Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same parse-and-compare rule at 64-bit width, so values that overflow Int32 can still match
    ''' here.
    ''' </summary>
    Private Function Contains(ByVal lngData As Long) As Boolean
        Dim lngVal As Long
        For Each fltr In Me.Values
            If Long.TryParse(fltr, lngVal) AndAlso lngVal = lngData Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing never matches; otherwise the rule is the same as for a plain Long.
    ''' </summary>
    Private Function Contains(ByVal lngData As Long?) As Boolean
        If lngData IsNot Nothing Then
            Dim lngVal As Long
            For Each fltr In Me.Values
                If Long.TryParse(fltr, lngVal) AndAlso lngVal = lngData.Value Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads "1", "y", "yes", "t" and "true" as True and "0", "n", "no", "f" and "false" as False,
    ''' with the letter forms case-insensitive. Unrecognized values are skipped. Example: Values
    ''' {"Yes", "maybe"} matches data True through "Yes", and matches nothing for data False.
    ''' </summary>
    Private Function Contains(ByVal blnData As Boolean) As Boolean
        For Each fltr In Me.Values
            Dim aBolVal As Boolean
            If fltr.Equals("1") OrElse fltr.Equals("y", StringComparison.OrdinalIgnoreCase) OrElse fltr.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse _
               fltr.Equals("t", StringComparison.OrdinalIgnoreCase) OrElse fltr.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                aBolVal = True
            ElseIf fltr.Equals("0") OrElse fltr.Equals("n", StringComparison.OrdinalIgnoreCase) OrElse fltr.Equals("no", StringComparison.OrdinalIgnoreCase) OrElse _
                   fltr.Equals("f", StringComparison.OrdinalIgnoreCase) OrElse fltr.Equals("false", StringComparison.OrdinalIgnoreCase) Then
                aBolVal = False
            Else
                Continue For
            End If
            If aBolVal = blnData Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A missing flag never matches; otherwise the plain Boolean rules apply.
    ''' </summary>
    Private Function Contains(ByVal blnData As Boolean?) As Boolean
        If blnData IsNot Nothing Then
            Return Me.Contains(blnData.Value)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The text for a filter is only its field name, so two filters on the same field with
    ''' different values look identical.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Field.ToString()
    End Function

End Class

''' <summary>
''' A serializable holder for Name and Thumbprint strings with no behaviour of its own.
''' </summary>
<Serializable()> _
Public Class SslThumbprint
    Public Property Name As String
    Public Property Thumbprint As String
End Class
