' Builds an in-memory set of SMS order templates from the database, each with its item lines
' sorted. Load first reads every template detail row, translates its unit code and groups the rows
' by template ID. It then reads the active templates and pairs each one with its group and its
' company. The private constructor copies the template fields and sorts the items, so templates
' can only be created through Load. LocalOrderTemplateItem holds one read-only line.
Option Strict On
Option Explicit On 

Imports System.Data.SqlClient
Imports Valtatia.SMSOrders
Imports Valtatia.Logging

<DebuggerDisplay("{OrderTemplateID}/{CompanyID}: {Name}")>
Public Class LocalOrderTemplate
    ' SMS fields
    Public Property OrderTemplateID As Integer
    Public Property Company As LocalCompany
    Public Property Name As String
    Public Property Instructions As String
    Public Property Notes As String
    Public Property PONumber As String
    Public ReadOnly Property OrderTemplateItems As New List(Of LocalOrderTemplateItem)

#Region "Constructors"
    Private Sub New(sotTemplate As DbSmsOrderTemplate, lcCompany As LocalCompany, lstItems As List(Of LocalOrderTemplateItem))
        Me.OrderTemplateID = sotTemplate.OrderTemplateID
        Me.Company = lcCompany
        Me.Name = sotTemplate.OrderTemplateDescription
        Me.Instructions = sotTemplate.OrderTemplateOrderInstructions
        Me.Notes = sotTemplate.OrderTemplateOrderNote
        Me.PONumber = sotTemplate.OrderTemplateOrderNo
        ' Assigning the backing field replaces the empty list with the grouped list itself, so the
        ' sort below also reorders the list held in Load's dictionary.
        Me._OrderTemplateItems = lstItems
        ' List.Sort is not stable, so items with equal SortOrder may come out in any order.
        Me.OrderTemplateItems.Sort(Function(l, r) l.SortOrder.CompareTo(r.SortOrder))
    End Sub
#End Region

    ''' <summary>
    ''' Needs an open connection. The three lookup dictionaries decide which units are rewritten and
    ''' which products and companies are kept. The result is keyed by OrderTemplateID.
    ''' </summary>
    Public Shared Function Load(scSmsConnection As SqlConnection, dicUomTranslations As Dictionary(Of String, LocalUomTranslation), dicLocalCompanies As Dictionary(Of Integer, LocalCompany), dicLocalProducts As Dictionary(Of Integer, LocalProduct)) As Dictionary(Of Integer, LocalOrderTemplate)
        Dim retVal As New Dictionary(Of Integer, LocalOrderTemplate)
        Dim dicItems As New Dictionary(Of Integer, List(Of LocalOrderTemplateItem))

        Dim strUom As String

        For Each iItem As DbSmsOrderTemplateDetail In DbSmsOrderTemplateDetail.LoadAll(scSmsConnection, Nothing)
            ' A null item type becomes the empty string so it can be used as a dictionary key.
            ' Types with no translation entry pass through unchanged.
            strUom = If(iItem.OrderTemplateItemType, String.Empty)
            If dicUomTranslations.ContainsKey(strUom) Then
                strUom = dicUomTranslations(strUom).ToUom
            End If
            ' Lines whose product is not in dicLocalProducts are dropped, so a template can lose
            ' items or end up with none.
            If Not dicLocalProducts.ContainsKey(iItem.ProductID) Then
                ' Ignore
            ElseIf dicItems.ContainsKey(iItem.OrderTemplateID) Then
                ' A missing stored order becomes -1, which sorts ahead of any order of zero or
                ' more.
                dicItems(iItem.OrderTemplateID).Add(New LocalOrderTemplateItem(dicLocalProducts(iItem.ProductID), iItem.OrderTemplateQty, iItem.OrderTemplateNote, strUom, iItem.OrderTemplatesOrder.GetValueOrDefault(-1)))
            Else
                dicItems.Add(iItem.OrderTemplateID, New List(Of LocalOrderTemplateItem) From {
                    New LocalOrderTemplateItem(dicLocalProducts(iItem.ProductID), iItem.OrderTemplateQty, iItem.OrderTemplateNote, strUom, iItem.OrderTemplatesOrder.GetValueOrDefault(-1))
                })
            End If
        Next

        For Each iTemplate As DbSmsOrderTemplate In DbSmsOrderTemplate.LoadAllActive(scSmsConnection, Nothing)
            ' A template is kept only if at least one of its items survived and its company is
            ' either absent or known. A null CompanyID gives a template with no Company.
            If dicItems.ContainsKey(iTemplate.OrderTemplateID) AndAlso (iTemplate.CompanyID Is Nothing OrElse dicLocalCompanies.ContainsKey(CInt(iTemplate.CompanyID))) Then
                ' Add throws if the active templates contain the same ID twice.
                retVal.Add(iTemplate.OrderTemplateID, New LocalOrderTemplate(iTemplate, If(iTemplate.CompanyID Is Nothing, Nothing, dicLocalCompanies(CInt(iTemplate.CompanyID))), dicItems(iTemplate.OrderTemplateID)))
            End If
        Next

        Return retVal
    End Function

    Public Overrides Function ToString() As String
        ' The null-conditional keeps ToString working for templates that have no company.
        Return $"{OrderTemplateID}/{Company?.Name}: {Name}"
    End Function
End Class

<DebuggerDisplay("{Quantity} x {ProductID} ({Uom})")>
Public Class LocalOrderTemplateItem
    Public ReadOnly Property Product As LocalProduct
    Public ReadOnly Property Quantity As Decimal
    Public ReadOnly Property Notes As String
    Public ReadOnly Property Uom As String
    Public ReadOnly Property SortOrder As Integer

    ''' <summary>
    ''' Only stores values; Load supplies the translated unit and the defaulted sort order.
    ''' </summary>
    Public Sub New(lpProduct As LocalProduct, decQuantity As Decimal, strNotes As String, strUom As String, intSortOrder As Integer)
        Me.Product = lpProduct
        Me.Quantity = decQuantity
        Me.Notes = strNotes
        Me.Uom = strUom
        Me.SortOrder = intSortOrder
    End Sub

    Public Overrides Function ToString() As String
        ' Shows the product's PLU code; a Nothing Product would throw here.
        Return $"{Quantity} x {Product.ProductPLUCode} ({Uom})"
    End Function
End Class
