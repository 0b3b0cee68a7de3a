''' <summary>
''' Class comment: an active special that passed Load's filters.
''' </summary>
<DebuggerDisplay("{SpecialID}: {Name} ({Products.Count} products)")>
Public Class LocalSpecial

    ''' <summary>
    ''' Special ID (relates to SpecialID field)
    ''' </summary>
    ''' <returns></returns>
    Public Property SpecialID As Integer
    ''' <summary>
    ''' Name (relates to SpecialDescription field)
    ''' </summary>
    ''' <returns></returns>
    Public Property Name As String
    ''' <summary>
    ''' Start Date (relates to SpecialStartDate field)
    ''' </summary>
    ''' <returns></returns>
    Public Property StartDate As Date
    ''' <summary>
    ''' End Date (relates to SpecialEndDate field)
    ''' </summary>
    ''' <returns></returns>
    Public Property EndDate As Date
    ''' <summary>
    ''' List of companies to provide specials to (relates to CompanyID field of the Specials Company table)
    ''' 
    ''' NULL = All Companies
    ''' EMPTY = No companies
    ''' Populated = Only those companies requested
    ''' </summary>
    ''' <returns></returns>
    Public Property Companies As List(Of LocalCompany)

    ''' <summary>
    ''' Products available as part of this special
    ''' </summary>
    ''' <returns></returns>
    Public Property Products As List(Of LocalSpecialProduct)

    ''' <summary>
    ''' Returns only specials that have at least one product and apply either to all levels or to at
    ''' least one known company. decTaxRate is only passed through to the product loader.
    ''' </summary>
    Public Shared Function Load(scSmsConnection As SqlClient.SqlConnection,
                                dicLocalCompanies As Dictionary(Of Integer, LocalCompany),
                                dicLocalProducts As Dictionary(Of Integer, LocalProduct),
                                decTaxRate As Decimal) As Dictionary(Of Integer, LocalSpecial)

        Dim dicTrueSpecials As New Dictionary(Of Integer, LocalSpecial)

        ' The company and product lookups are read before the specials reader opens. Each query
        ' therefore runs with no other reader open on this connection.
        Dim dicSpecialCompanyQueue As Dictionary(Of Integer, List(Of Integer)) = GetSpecialCompanies(scSmsConnection)
        Dim dicSpecialProducts As Dictionary(Of Integer, Dictionary(Of Integer, LocalSpecialProduct)) = LocalSpecialProduct.Load(scSmsConnection, dicLocalProducts, decTaxRate)

        Dim strSpecialSQL As String =
            "SELECT [SpecialID], [SpecialDescription], [SpecialStartDate], [SpecialEndDate], [SpecialAllLevels] " &
            "FROM [Specials] " &
            "WHERE [SpecialActive] = 1"

        Dim ltsSpecial As LocalSpecial
        Dim blnAllCompanies As Boolean

        Using scmSpecial As New SqlClient.SqlCommand(strSpecialSQL, scSmsConnection), srSpecialReader As SqlClient.SqlDataReader = scmSpecial.ExecuteReader
            Try
                Do While srSpecialReader.Read
                    ltsSpecial = New LocalSpecial

                    ltsSpecial.SpecialID = srSpecialReader.Item(0)
                    ltsSpecial.Name = srSpecialReader.Item(1)
                    ltsSpecial.StartDate = srSpecialReader.Item(2)
                    ltsSpecial.EndDate = srSpecialReader.Item(3)
                    blnAllCompanies = srSpecialReader.Item(4)

                    ' For all-levels specials this list stays empty, and inclusion is decided by
                    ' blnAllCompanies instead.
                    ltsSpecial.Companies = New List(Of LocalCompany)

                    ' Only try to assign the companies if we aren't set for all
                    ' or we don't have anyone in the special company list (So we can make sure we don't try to build the list)
                    If Not blnAllCompanies Then
                        ' Do we have a list of companies to populate? If so, run through the list adding
                        If dicSpecialCompanyQueue.ContainsKey(ltsSpecial.SpecialID) Then
                            ' List of Company IDs for this special
                            For Each intCompanyID As Integer In dicSpecialCompanyQueue(ltsSpecial.SpecialID)
                                ' Company IDs missing from dicLocalCompanies are dropped silently.
                                ' If all of them are missing, the special is excluded.
                                If dicLocalCompanies.ContainsKey(intCompanyID) Then
                                    ltsSpecial.Companies.Add(dicLocalCompanies(intCompanyID))
                                End If
                            Next
                        End If
                    End If

                    ' Specials with no product entry keep Products as Nothing and are not
                    ' returned.
                    If dicSpecialProducts.ContainsKey(ltsSpecial.SpecialID) Then
                        ltsSpecial.Products = dicSpecialProducts(ltsSpecial.SpecialID).Values.ToList
                    End If

                    ' A special that is not all-levels is kept only when it has a matching
                    ' company.
                    If ltsSpecial.Companies IsNot Nothing AndAlso (blnAllCompanies OrElse (ltsSpecial.Companies.Count > 0)) Then
                        If ltsSpecial.Products IsNot Nothing AndAlso ltsSpecial.Products.Count > 0 Then
                            dicTrueSpecials.Add(ltsSpecial.SpecialID, ltsSpecial)
                        End If
                    End If
                Loop
            Finally
                ' The reader is closed here, and also disposed by Using, even if a row fails to
                ' convert.
                srSpecialReader.Close()
            End Try
        End Using

        Return dicTrueSpecials
    End Function

    ''' <summary>
    ''' Groups company IDs by special ID for active specials that are not all-levels. All-levels
    ''' specials never appear in the result. Duplicate rows add duplicate IDs.
    ''' </summary>
    Private Shared Function GetSpecialCompanies(scSmsConnection As SqlClient.SqlConnection) As Dictionary(Of Integer, List(Of Integer))

        Dim dicSpecialCompanies As New Dictionary(Of Integer, List(Of Integer))

        Dim strSpecialCompanySQL As String =
            "SELECT sc.[SpecialID], sc.[CompanyID]" & vbNewLine &
            "FROM [SpecialsCompany] sc" & vbNewLine &
            "INNER JOIN [Specials] s ON s.[SpecialID] = sc.[SpecialID]" & vbNewLine &
            "WHERE s.[SpecialActive] = 1" & vbNewLine &
            "AND s.[SpecialAllLevels] = 0"

        Dim lsiSpecialCompanies As List(Of Integer)

        Using scmCompany As New SqlClient.SqlCommand(strSpecialCompanySQL, scSmsConnection), srCompanyReader As SqlClient.SqlDataReader = scmCompany.ExecuteReader
            Try
                Do While srCompanyReader.Read

                    If dicSpecialCompanies.ContainsKey(srCompanyReader.Item(0)) Then
                        lsiSpecialCompanies = dicSpecialCompanies(srCompanyReader.Item(0))
                    Else
                        lsiSpecialCompanies = New List(Of Integer)
                        dicSpecialCompanies.Add(srCompanyReader.Item(0), lsiSpecialCompanies)
                    End If

                    lsiSpecialCompanies.Add(srCompanyReader.Item(1))

                Loop
            Finally
                srCompanyReader.Close()
            End Try
        End Using

        Return dicSpecialCompanies

    End Function

    Public Overrides Function ToString() As String
        ' Specials returned by Load always have a non-empty Products list.
        Return $"{Me.SpecialID}: {Me.Name} ({Me.Products.Count} products)"
    End Function

End Class
