' Shared helpers for building SQL parameters, splitting a price into ex-tax, tax and inc-tax
' parts, comparing byte arrays and integer lists, and parsing date strings against a fixed list of
' formats. ParseDateTime and TryParseDateTime share that format list and the invariant culture.
' They differ only in throwing versus returning False.
Imports System.Data.SqlClient
Imports System.IO.Path
Imports System.Runtime.CompilerServices

Module modGeneral
    ''' <summary>
    ''' Formats are tried in order. When both leading numbers are 12 or less, the day-first
    ''' patterns, which are listed earlier, decide the result.
    ''' </summary>
    Private ReadOnly __dateTimeFormats() As String = {
        "dd/MM/yyyy", "dd/MM/yyyy h:mm:ss tt", "dd/MM/yyyy hh:mm:ss tt", "dd/MM/yyyy HH:mm:ss",
        "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss",
        "MM/dd/yyyy", "MM/dd/yyyy h:mm:ss tt", "MM/dd/yyyy hh:mm:ss tt",
        "dd-MM-yyyy", "dd-MM-yyyy h:mm:ss tt", "dd-MM-yyyy hh:mm:ss tt", "dd-MM-yyyy HH:mm:ss",
        "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss",
        "MM-dd-yyyy", "MM-dd-yyyy h:mm:ss tt", "MM-dd-yyyy hh:mm:ss tt",
        "d MMM, yyyy", "dd MMM, yyyy", "d MMMM, yyyy", "dd MMMM, yyyy", "d MMM yyyy", "dd MMM yyyy", "d MMMM yyyy", "dd MMMM yyyy",
        "MMM d, yyyy", "MMM dd, yyyy", "MMMM d, yyyy", "MMMM dd, yyyy", "MMM d yyyy", "MMM dd yyyy", "MMMM d yyyy", "MMMM dd yyyy"
    }

    Public Function CreateParam(strParamName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' Value is set after construction, so the declared SqlDbType is kept rather than inferred
        ' from the value.
        Return New SqlParameter(strParamName, sdtType) With {.Value = objValue}
    End Function

    Public Function CalculatePrices(decPriceExTax As Decimal, blnTaxable As Boolean, decTaxRate As Decimal) As PriceSet
        Dim decPriceIncTax As Decimal

        'Calculate ex and inc tax prices
        If blnTaxable Then
            ' The rate is a fraction, not a percent. For example, 100 ex tax at 0.1 gives 110 inc
            ' tax and 10 tax; nothing is rounded.
            decPriceIncTax = decPriceExTax * (1 + decTaxRate)
        Else
            ' Non-taxable items get a tax of 0, with equal ex and inc prices.
            decPriceIncTax = decPriceExTax
        End If
        Dim decTax As Decimal = decPriceIncTax - decPriceExTax

        Return New PriceSet(decPriceExTax, decTax, decPriceIncTax)
    End Function

    Public Function CompareByteArrays(abytArray1() As Byte, abytArray2() As Byte) As Boolean
        ' Two null arrays count as equal; a null array against a non-null one is unequal.
        If abytArray1 Is Nothing AndAlso abytArray2 Is Nothing Then Return True
        If abytArray1 IsNot Nothing AndAlso abytArray2 Is Nothing Then Return False
        If abytArray1 Is Nothing AndAlso abytArray2 IsNot Nothing Then Return False
        If Not abytArray1.Length = abytArray2.Length Then Return False

        For intByte As Integer = 0 To abytArray1.Length - 1
            If Not abytArray1(intByte) = abytArray2(intByte) Then Return False
        Next

        Return True
    End Function

    Public Function IntegerListsMatch(lstLocal As List(Of Integer), lstRemote As List(Of Integer)) As Boolean
        'Are counts are the same
        If Not lstLocal.Count = lstRemote.Count Then Return False

        'Are all local items remotely
        For Each intItem In lstLocal
            ' Equal counts plus mutual containment compare content as sets, and order does not
            ' matter. For example, {1, 1, 2} and {1, 2, 2} match.
            If Not lstRemote.Contains(intItem) Then Return False
        Next

        'Are all remote items locally
        For Each intItem In lstRemote
            If Not lstLocal.Contains(intItem) Then Return False
        Next

        Return True
    End Function

    Public Function ParseDateTime(s As String) As DateTime
        ' Surrounding whitespace is trimmed first. A string that matches none of the formats
        ' throws FormatException, and AssumeLocal gives a result of kind Local.
        Return DateTime.ParseExact(s.Trim(), __dateTimeFormats, Globalization.CultureInfo.InvariantCulture,
                                   Globalization.DateTimeStyles.AssumeLocal)
    End Function

    Public Function TryParseDateTime(s As String, ByRef value As DateTime) As Boolean
        ' Parses the same way as ParseDateTime but returns False instead of throwing.
        Return DateTime.TryParseExact(s.Trim(), __dateTimeFormats, Globalization.CultureInfo.InvariantCulture,
                                      Globalization.DateTimeStyles.AssumeLocal, value)
    End Function
End Module
