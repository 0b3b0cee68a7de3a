' Builds one price list per price level by reading every product row and finding the level columns
' by their names instead of by a fixed list. Load and LoadAsync share the same logic, and the
' async one only awaits the reader. The first row read decides which columns are the product ID,
' base price, tax and level columns. Each later row then adds one entry per level to that level's
' product list, and the levels are put into a dictionary keyed by level number once the reader is
' closed.
Imports System.Data.SqlClient

<DebuggerDisplay("Level {PriceLevel}: {Products.Count} Products")>
Public Class LocalPriceListLevel

    Private _PriceLevel As Integer
    Public Property PriceLevel() As Integer
        Get
            Return _PriceLevel
        End Get
        Set(value As Integer)
            _PriceLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The list reference never changes, while Load adds entries to it as product rows are read.
    ''' </summary>
    Private ReadOnly _Products As New List(Of LocalPriceListLevelProduct)
    Public ReadOnly Property Products() As List(Of LocalPriceListLevelProduct)
        Get
            Return _Products
        End Get
    End Property

    ''' <summary>
    ''' Private, so levels exist only as built by Load or LoadASync from the column names they find.
    ''' </summary>
    Private Sub New(ByVal intPriceLevel As Integer)

        PriceLevel = intPriceLevel

    End Sub


    ''' <summary>
    ''' Needs an open connection and the product dictionary already loaded. Product rows whose ID is
    ''' not in that dictionary are ignored, so any product filtering comes from whoever built it and
    ''' not from this query.
    ''' </summary>
    Public Shared Function Load(ByVal scSmsConnection As SqlConnection, ByVal dicLocalProducts As Dictionary(Of Integer, LocalProduct), ByVal decTaxRate As Decimal) As Dictionary(Of Integer, LocalPriceListLevel)

        Dim dicLocalPriceLists As New Dictionary(Of Integer, LocalPriceListLevel)

        ' Selects every column because the set of price-level columns is not fixed and is found at
        ' run time.
        Dim strSql As String = "SELECT * FROM [Product]"
        Using scCmd As New SqlCommand(strSql, scSmsConnection)
            Using scDr As SqlDataReader = scCmd.ExecuteReader()

                ' Each tuple holds the level number, the column ordinal it is read from and the
                ' level object being filled.
                Dim lstColumns As List(Of (Integer, Integer, LocalPriceListLevel)) = Nothing

                ' If a column name is not found, its index keeps the default value 0.
                Dim intProductIDField As Integer
                Dim intPriceField As Integer
                Dim intTaxField As Integer

                Try
                    While scDr.Read

                        ' Column discovery runs once, on the first row, because the reader's
                        ' schema is read inside the loop. With no rows it never runs.
                        If lstColumns Is Nothing Then
                            lstColumns = New List(Of (Integer, Integer, LocalPriceListLevel))
                            For intColumn As Integer = 0 To scDr.FieldCount - 1
                                If scDr.GetName(intColumn).ToLower = "productid" Then
                                    intProductIDField = intColumn
                                End If

                                If scDr.GetName(intColumn).ToLower = "productprice" Then
                                    intPriceField = intColumn
                                End If

                                If scDr.GetName(intColumn).ToLower = "producttax" Then
                                    intTaxField = intColumn
                                End If

                                ' Names are compared in lower case. For example, "PriceLvl3"
                                ' becomes "3" after Substring(8) and yields level 3, while a name
                                ' such as "PriceLvlX" fails TryParse and is not treated as a
                                ' level.
                                If scDr.GetName(intColumn).ToLower.StartsWith("pricelvl") Then
                                    Dim intP As Integer
                                    If Integer.TryParse(scDr.GetName(intColumn).Substring(8), intP) Then
                                        lstColumns.Add((intP, intColumn, New LocalPriceListLevel(intP)))
                                    End If
                                End If
                            Next
                        End If

                        ' For every product row, each level column with a non-NULL value adds one
                        ' entry to that level, so a product can appear in many levels.
                        For Each lstColumn In lstColumns
                            If Not scDr.IsDBNull(lstColumn.Item2) Then
                                If dicLocalProducts.ContainsKey(scDr(intProductIDField)) Then
                                    ' A level price above zero is used as it is, and zero or less
                                    ' falls back to the base ProductPrice. For example, with
                                    ' PriceLvl2 at 0 and ProductPrice at 4.50, level 2 gets an
                                    ' entry priced at 4.50.
                                    If scDr(lstColumn.Item2) > 0 Then
                                        lstColumn.Item3.Products.Add(New LocalPriceListLevelProduct(dicLocalProducts(scDr(intProductIDField)), scDr(lstColumn.Item2), scDr(intTaxField), decTaxRate))
                                    Else
                                        lstColumn.Item3.Products.Add(New LocalPriceListLevelProduct(dicLocalProducts(scDr(intProductIDField)), scDr(intPriceField), scDr(intTaxField), decTaxRate))
                                    End If
                                End If
                            End If
                        Next
                    End While
                Finally
                    ' Closes the reader even if a row throws; the level objects already filled are
                    ' then discarded along with the exception.
                    scDr.Close()
                End Try

                ' When the table returned no rows, lstColumns is still Nothing and an empty
                ' dictionary is returned.
                If lstColumns IsNot Nothing Then
                    For Each lstColumn In lstColumns
                        ' Levels are keyed by their parsed number. Two columns that parse to the
                        ' same number, such as "PriceLvl1" and "PriceLvl01", would make Add throw
                        ' an ArgumentException.
                        dicLocalPriceLists.Add(lstColumn.Item1, lstColumn.Item3)
                    Next
                End If
            End Using
        End Using

        Return dicLocalPriceLists

    End Function

    Public Overrides Function ToString() As String
        Return String.Format("Level {0}: {1} Products", PriceLevel, Products.Count)
    End Function

    ''' <summary>
    ''' Same column discovery, fallback pricing and level grouping as Load, with the reader opened
    ''' and read through awaits, so the two must be kept identical.
    ''' </summary>
    Public Shared Async Function LoadASync(ByVal scSmsConnection As SqlConnection, ByVal dicLocalProducts As Dictionary(Of Integer, LocalProduct), ByVal decTaxRate As Decimal) As Task(Of Dictionary(Of Integer, LocalPriceListLevel))

        Dim dicLocalPriceLists As New Dictionary(Of Integer, LocalPriceListLevel)

        Dim strSql As String = "SELECT * FROM [Product]"
        Using scCmd As New SqlCommand(strSql, scSmsConnection)
            Using scDr As SqlDataReader = Await scCmd.ExecuteReaderAsync()

                Dim lstColumns As List(Of (Integer, Integer, LocalPriceListLevel)) = Nothing

                Dim intProductIDField As Integer
                Dim intPriceField As Integer
                Dim intTaxField As Integer

                Try
                    While Await scDr.ReadAsync()

                        If lstColumns Is Nothing Then
                            lstColumns = New List(Of (Integer, Integer, LocalPriceListLevel))
                            For intColumn As Integer = 0 To scDr.FieldCount - 1
                                If scDr.GetName(intColumn).ToLower = "productid" Then
                                    intProductIDField = intColumn
                                End If

                                If scDr.GetName(intColumn).ToLower = "productprice" Then
                                    intPriceField = intColumn
                                End If

                                If scDr.GetName(intColumn).ToLower = "producttax" Then
                                    intTaxField = intColumn
                                End If

                                If scDr.GetName(intColumn).ToLower.StartsWith("pricelvl") Then
                                    Dim intP As Integer
                                    If Integer.TryParse(scDr.GetName(intColumn).Substring(8), intP) Then
                                        lstColumns.Add((intP, intColumn, New LocalPriceListLevel(intP)))
                                    End If
                                End If
                            Next
                        End If

                        For Each lstColumn In lstColumns
                            If Not scDr.IsDBNull(lstColumn.Item2) Then
                                If dicLocalProducts.ContainsKey(scDr(intProductIDField)) Then
                                    If scDr(lstColumn.Item2) > 0 Then
                                        lstColumn.Item3.Products.Add(New LocalPriceListLevelProduct(dicLocalProducts(scDr(intProductIDField)), scDr(lstColumn.Item2), scDr(intTaxField), decTaxRate))
                                    Else
                                        lstColumn.Item3.Products.Add(New LocalPriceListLevelProduct(dicLocalProducts(scDr(intProductIDField)), scDr(intPriceField), scDr(intTaxField), decTaxRate))
                                    End If
                                End If
                            End If
                        Next
                    End While
                Finally
                    scDr.Close()
                End Try

                If lstColumns IsNot Nothing Then
                    For Each lstColumn In lstColumns
                        dicLocalPriceLists.Add(lstColumn.Item1, lstColumn.Item3)
                    Next
                End If
            End Using
        End Using

        Return dicLocalPriceLists

    End Function

End Class
