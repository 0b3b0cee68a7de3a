Imports System.Data.SqlClient

Partial Public Class ProductPair

    ''' <summary>
    ''' Active SMS products, each with the IXRORIO product of the same code; products without one are
    ''' left out.
    ''' </summary>
    Public Shared Function Load(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection) As List(Of ProductPair)
        Return Pair(DbSmsProduct.LoadAll(scSmsConnection, Nothing), DbIxrorioProduct.LoadAll(scIxrorioConnection, Nothing))
    End Function

    Public Shared Async Function LoadAsync(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection) As Task(Of List(Of ProductPair))
        Return Pair(Await DbSmsProduct.LoadAllAsync(scSmsConnection, Nothing), Await DbIxrorioProduct.LoadAllAsync(scIxrorioConnection, Nothing))
    End Function

    Private Shared Function Pair(lstSms As List(Of DbSmsProduct), lstIxrorio As List(Of DbIxrorioProduct)) As List(Of ProductPair)
        Dim dicIxrorio = lstIxrorio.Where(Function(p) p.ProductCode IsNot Nothing).GroupBy(Function(p) p.ProductCode).ToDictionary(Function(g) g.Key, Function(g) g.First())
        Return (From spProduct In lstSms
                Where Not spProduct.ProductInactive AndAlso spProduct.ProductPLUCode IsNot Nothing AndAlso dicIxrorio.ContainsKey(spProduct.ProductPLUCode)
                Select New ProductPair With {.SmsProduct = spProduct, .IxrorioProduct = dicIxrorio(spProduct.ProductPLUCode)}).ToList()
    End Function

    Public Function GetName(pnsSource As ProductNameSourceEnum) As String
        Return SmsProduct.ProductDescription
    End Function

    ''' <summary>
    ''' The SMS product type's name, or Nothing; with MultipleCategories, the first of the web orders
    ''' categories.
    ''' </summary>
    Public Function GetCategory(pcsSource As ProductCategorySourceEnum, pldLookup As ProductLookupData) As String
        Return GetCategoriesForWebOrders(pcsSource, pldLookup).FirstOrDefault()
    End Function

    ''' <summary>
    ''' One entry (the product type's name, maybe Nothing), or with MultipleCategories the names of
    ''' the product type and the product category that the product has.
    ''' </summary>
    Public Function GetCategoriesForWebOrders(pcsSource As ProductCategorySourceEnum, pldLookup As ProductLookupData) As List(Of String)
        Dim strType As String = Nothing
        If SmsProduct.ProductTypeID.HasValue AndAlso pldLookup.SmsProductTypeLookup.ContainsKey(SmsProduct.ProductTypeID.Value) Then
            strType = pldLookup.SmsProductTypeLookup(SmsProduct.ProductTypeID.Value).ProductType
        End If
        If pcsSource <> ProductCategorySourceEnum.MultipleCategories Then Return New List(Of String) From {strType}

        Dim lstCategories As New List(Of String)
        If Not String.IsNullOrEmpty(strType) Then lstCategories.Add(strType)
        If SmsProduct.ProductCategoryID.HasValue AndAlso pldLookup.SmsProductCategoryLookup.ContainsKey(SmsProduct.ProductCategoryID.Value) Then
            lstCategories.Add(pldLookup.SmsProductCategoryLookup(SmsProduct.ProductCategoryID.Value).ProductCategoryDescription)
        End If
        Return lstCategories
    End Function

    ''' <summary>
    ''' The name of the SMS product group that products are grouped under as variants, or Nothing.
    ''' </summary>
    Public Function GetWooGrouping(pgfField As ProductGroupingFieldEnum, pldLookup As ProductLookupData) As String
        If SmsProduct.ProductGroupID.HasValue AndAlso pldLookup.SmsProductGroupLookup.ContainsKey(SmsProduct.ProductGroupID.Value) Then
            Return pldLookup.SmsProductGroupLookup(SmsProduct.ProductGroupID.Value).ProductGroupDescription
        End If
        Return Nothing
    End Function

End Class
