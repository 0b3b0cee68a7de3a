' Loads active per-company price exceptions from the database and turns each one into an object
' that carries the company, the product, an optional date window and three prices worked out by
' CalculatePrices. Load and LoadAsync run the same query and the same row logic, differing only in
' whether the reader is awaited. Both take the already-loaded product and company dictionaries as
' lookups, so those must be built first, and rows whose company or product is missing from them
' are dropped. The result groups exceptions into one list per CompanyID.
Imports System.Data.SqlClient

<DebuggerDisplay("{CompanyID}/{ProductID}: {PriceExTax}")>
Public Class LocalPriceException

    ''' <summary>
    ''' Set only by the private constructor, so the company and product of an exception cannot
    ''' change after Load builds it.
    ''' </summary>
    Private _Company As LocalCompany
    Public ReadOnly Property Company() As LocalCompany
        Get
            Return _Company
        End Get
    End Property

    Private _Product As LocalProduct
    Public ReadOnly Property Product() As LocalProduct
        Get
            Return _Product
        End Get
    End Property

    ''' <summary>
    ''' The three prices are computed together in Load, but each setter only assigns its own field,
    ''' so changing one later does not update the other two.
    ''' </summary>
    Private _PriceExTax As Decimal
    Public Property PriceExTax() As Decimal
        Get
            Return _PriceExTax
        End Get
        Set(value As Decimal)
            _PriceExTax = value
        End Set
    End Property

    Private _PriceTax As Decimal
    Public Property PriceTax() As Decimal
        Get
            Return _PriceTax
        End Get
        Set(value As Decimal)
            _PriceTax = value
        End Set
    End Property

    Private _PriceIncTax As Decimal
    Public Property PriceIncTax() As Decimal
        Get
            Return _PriceIncTax
        End Get
        Set(value As Decimal)
            _PriceIncTax = value
        End Set
    End Property

    ''' <summary>
    ''' Both dates are Nothing when the exception row does not require dates, which leaves the
    ''' exception without a date window.
    ''' </summary>
    Private _StartDate As Date?
    Public Property StartDate() As Date?
        Get
            Return _StartDate
        End Get
        Set(value As Date?)
            _StartDate = value
        End Set
    End Property

    Private _EndDate As Date?
    Public Property EndDate() As Date?
        Get
            Return _EndDate
        End Get
        Set(value As Date?)
            _EndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Private, so instances come only from Load and LoadAsync, which pass in lookups taken from
    ''' the caller's dictionaries rather than raw IDs.
    ''' </summary>
    Private Sub New(ByVal lcCompany As LocalCompany, ByVal lpProduct As LocalProduct, ByVal dStartDate As Date?, ByVal dEndDate As Date?, ByVal decPriceExTax As Decimal, ByVal decPriceTax As Decimal, ByVal decPriceIncTax As Decimal)

        _Company = lcCompany
        _Product = lpProduct

        StartDate = dStartDate
        EndDate = dEndDate

        PriceExTax = decPriceExTax
        PriceTax = decPriceTax
        PriceIncTax = decPriceIncTax

    End Sub

    ''' <summary>
    ''' Returns a dictionary keyed by CompanyID, each value holding that company's exceptions in
    ''' reader order. A company with no qualifying rows gets no key at all, not an empty list, so
    ''' callers should check with ContainsKey or TryGetValue. The connection must already be open.
    ''' </summary>
    Public Shared Function Load(ByVal scSmsConnection As SqlConnection, ByVal dicLocalProducts As Dictionary(Of Integer, LocalProduct), ByVal ducLocalCompanies As Dictionary(Of Integer, LocalCompany), ByVal decTaxRate As Decimal) As Dictionary(Of Integer, List(Of LocalPriceException))

        Dim dicLocalPriceExceptions As New Dictionary(Of Integer, List(Of LocalPriceException))

        ' Columns are read by position below (0 CompanyID, 1 ProductID, 2 ExceptionPrice, 3 and 4
        ' the dates, 5 ExceptionDateRequired, 6 ProductTax), so reordering this SELECT list
        ' changes what every scDr(n) means. The joins keep only exceptions whose product and
        ' company are not flagged inactive.
        Dim strSql As String = "SELECT pe.[CompanyID], pe.[ProductID], pe.[ExceptionPrice], pe.[ExceptionStartDate], pe.[ExceptionEndDate], pe.[ExceptionDateRequired], p.[ProductTax]" & vbNewLine &
                               "FROM [ProductException] pe" & vbNewLine &
                               "INNER JOIN [Product] p ON p.[ProductID] = pe.[ProductID]" & vbNewLine &
                               "INNER JOIN [Company] c ON c.[CompanyID] = pe.[CompanyID]" & vbNewLine &
                               "WHERE pe.[ExceptionActive] = 1" & vbNewLine &
                               "AND p.[ProductInactive] = 0" & vbNewLine &
                               "AND c.[CompanyInactive] = 0"
        Using scCmd As New SqlCommand(strSql, scSmsConnection)
            Using scDr As SqlDataReader = scCmd.ExecuteReader
                Try
                    While scDr.Read

                        ' The Object column values are converted implicitly to the Integer keys,
                        ' and a row is skipped unless both its company and its product were passed
                        ' in.
                        If ducLocalCompanies.ContainsKey(scDr(0)) AndAlso dicLocalProducts.ContainsKey(scDr(1)) Then
                            Dim lcCompany As LocalCompany = ducLocalCompanies(scDr(0))
                            Dim lpProduct As LocalProduct = dicLocalProducts(scDr(1))

                            Dim lstExceptions As List(Of LocalPriceException)

                            ' The list for a company is created on its first row and reused for
                            ' later rows, so several exceptions for one company end up in the same
                            ' list.
                            If dicLocalPriceExceptions.ContainsKey(scDr(0)) Then
                                lstExceptions = dicLocalPriceExceptions(scDr(0))
                            Else
                                lstExceptions = New List(Of LocalPriceException)
                                dicLocalPriceExceptions.Add(scDr(0), lstExceptions)
                            End If

                            ' The exception price, the product's own tax column and the caller's
                            ' tax rate go in together, and the resulting PriceSet supplies all
                            ' three stored prices.
                            Dim pcPriceSet As PriceSet = CalculatePrices(scDr(2), scDr(6), decTaxRate)

                            ' When ExceptionDateRequired is false, the stored start and end dates
                            ' are ignored and Nothing is passed for both.
                            If scDr(5) Then
                                lstExceptions.Add(New LocalPriceException(lcCompany, lpProduct, scDr(3), scDr(4), pcPriceSet.PriceExTax, pcPriceSet.PriceTax, pcPriceSet.PriceIncTax))
                            Else
                                lstExceptions.Add(New LocalPriceException(lcCompany, lpProduct, Nothing, Nothing, pcPriceSet.PriceExTax, pcPriceSet.PriceTax, pcPriceSet.PriceIncTax))
                            End If

                        End If
                    End While
                Finally
                    ' Closes the reader even if a conversion or lookup throws partway through the
                    ' rows; the Using block then disposes it.
                    scDr.Close()
                End Try
            End Using
        End Using

        Return dicLocalPriceExceptions

    End Function

    Public Overrides Function ToString() As String
        ' Shows the PLU code rather than the product ID, together with the ex-tax price.
        Return String.Format("{0}/{1}: {2}", Company.CompanyID, Product.ProductPLUCode, PriceExTax)
    End Function

    ''' <summary>
    ''' Same query, filtering, grouping and price calculation as Load, with the reader opened and
    ''' advanced through awaits, so changes to either method need copying to the other.
    ''' </summary>
    Public Shared Async Function LoadAsync(ByVal scSmsConnection As SqlConnection, ByVal dicLocalProducts As Dictionary(Of Integer, LocalProduct), ByVal ducLocalCompanies As Dictionary(Of Integer, LocalCompany), ByVal decTaxRate As Decimal) As Task(Of Dictionary(Of Integer, List(Of LocalPriceException)))

        Dim dicLocalPriceExceptions As New Dictionary(Of Integer, List(Of LocalPriceException))

        Dim strSql As String = "SELECT pe.[CompanyID], pe.[ProductID], pe.[ExceptionPrice], pe.[ExceptionStartDate], pe.[ExceptionEndDate], pe.[ExceptionDateRequired], p.[ProductTax]" & vbNewLine &
                               "FROM [ProductException] pe" & vbNewLine &
                               "INNER JOIN [Product] p ON p.[ProductID] = pe.[ProductID]" & vbNewLine &
                               "INNER JOIN [Company] c ON c.[CompanyID] = pe.[CompanyID]" & vbNewLine &
                               "WHERE pe.[ExceptionActive] = 1" & vbNewLine &
                               "AND p.[ProductInactive] = 0" & vbNewLine &
                               "AND c.[CompanyInactive] = 0"
        Using scCmd As New SqlCommand(strSql, scSmsConnection)
            Using scDr As SqlDataReader = Await scCmd.ExecuteReaderAsync()
                Try
                    While Await scDr.ReadAsync()

                        If ducLocalCompanies.ContainsKey(scDr(0)) AndAlso dicLocalProducts.ContainsKey(scDr(1)) Then
                            Dim lcCompany As LocalCompany = ducLocalCompanies(scDr(0))
                            Dim lpProduct As LocalProduct = dicLocalProducts(scDr(1))

                            Dim lstExceptions As List(Of LocalPriceException)

                            If dicLocalPriceExceptions.ContainsKey(scDr(0)) Then
                                lstExceptions = dicLocalPriceExceptions(scDr(0))
                            Else
                                lstExceptions = New List(Of LocalPriceException)
                                dicLocalPriceExceptions.Add(scDr(0), lstExceptions)
                            End If

                            Dim pcPriceSet As PriceSet = CalculatePrices(scDr(2), scDr(6), decTaxRate)

                            If scDr(5) Then
                                lstExceptions.Add(New LocalPriceException(lcCompany, lpProduct, scDr(3), scDr(4), pcPriceSet.PriceExTax, pcPriceSet.PriceTax, pcPriceSet.PriceIncTax))
                            Else
                                lstExceptions.Add(New LocalPriceException(lcCompany, lpProduct, Nothing, Nothing, pcPriceSet.PriceExTax, pcPriceSet.PriceTax, pcPriceSet.PriceIncTax))
                            End If

                        End If
                    End While
                Finally
                    scDr.Close()
                End Try
            End Using
        End Using

        Return dicLocalPriceExceptions

    End Function
End Class
