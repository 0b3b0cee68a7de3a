' Loads the prices of products in active specials and keeps each price ex-tax, its tax and inc-tax
' alongside the matching local product. Load reads joined special, product and price rows, builds
' each item through the private constructor, and groups them by special ID, then product ID.
' Products absent from the supplied product dictionary are skipped, so that dictionary must be
' filled first.
Imports System.Data.SqlClient

<DebuggerDisplay("{SpecialID}/{Product.Code}: {PriceExTax}")>
Public Class LocalSpecialProduct
    Public Property SpecialID As Integer
    Public Property Product As LocalProduct
    Public Property PriceExTax As Decimal
    Public Property PriceTax As Decimal
    Public Property PriceIncTax As Decimal

    ''' <summary>
    ''' Private, so instances come only from Load; the reader must sit on a row in Load's column
    ''' order: special ID, product ID, special price, product tax flag.
    ''' </summary>
    Private Sub New(ByVal drReader As SqlDataReader, ByVal lpProduct As LocalProduct, ByVal decTaxRate As Decimal)
        ' The raw special price and whether the product is taxed go through CalculatePrices with
        ' the given rate to yield all three price properties.
        Dim psPrices As PriceSet = CalculatePrices(CDec(drReader(2)), CBool(drReader(3)), decTaxRate)

        Me.SpecialID = CInt(drReader(0))
        Me.Product = lpProduct
        Me.PriceExTax = psPrices.PriceExTax
        Me.PriceTax = psPrices.PriceTax
        Me.PriceIncTax = psPrices.PriceIncTax
    End Sub

    Public Shared Function Load(ByVal scSmsConnection As SqlConnection, ByVal dicLocalProducts As Dictionary(Of Integer, LocalProduct), ByVal decTaxRate As Decimal) As Dictionary(Of Integer, Dictionary(Of Integer, LocalSpecialProduct))
        Dim strSql As String = "SELECT sp.[SpecialID], sp.[ProductID], sp.[SpecialPrice], p.[ProductTax]" & vbNewLine & _
                               "FROM [SpecialsProducts] sp" & vbNewLine & _
                               "INNER JOIN [Product] p ON sp.[ProductID] = p.[ProductID]" & vbNewLine & _
                               "INNER JOIN [Specials] s ON s.[SpecialID] = sp.[SpecialID]" & vbNewLine & _
                               "WHERE p.[ProductInactive] = 0" & vbNewLine & _
                               "AND s.[SpecialActive] = 1"
        Dim dicSpecials As New Dictionary(Of Integer, Dictionary(Of Integer, LocalSpecialProduct))
        Dim dicSpecialData As Dictionary(Of Integer, LocalSpecialProduct)
        Dim spSpProduct As LocalSpecialProduct

        Using scmCmd As New SqlCommand(strSql, scSmsConnection)
            ' The timeout is in seconds, so the query may run for hours before failing.
            scmCmd.CommandTimeout = 30000
            Using drReader As SqlDataReader = scmCmd.ExecuteReader
                Try
                    While drReader.Read
                        ' Rows whose product is not in the local product dictionary are dropped
                        ' without error.
                        If dicLocalProducts.ContainsKey(CInt(drReader(1))) Then
                            spSpProduct = New LocalSpecialProduct(drReader, dicLocalProducts(CInt(drReader(1))), decTaxRate)

                            If dicSpecials.ContainsKey(spSpProduct.SpecialID) Then
                                dicSpecialData = dicSpecials(spSpProduct.SpecialID)
                            Else
                                dicSpecialData = New Dictionary(Of Integer, LocalSpecialProduct)
                                dicSpecials.Add(spSpProduct.SpecialID, dicSpecialData)
                            End If

                            ' Indexer assignment rather than Add, so a repeated special and
                            ' product pair keeps the last row read instead of throwing.
                            dicSpecialData(CInt(drReader(1))) = spSpProduct
                        End If
                    End While
                Finally
                    drReader.Close()
                End Try
            End Using
        End Using

        Return dicSpecials
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0}/{1}: {2}", Me.SpecialID, Me.Product.ProductPLUCode, Me.PriceExTax)
    End Function
End Class
