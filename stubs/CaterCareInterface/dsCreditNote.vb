' Stands for the typed DataSet dsCreditNote of the outside CaterCare exchange library, not to be had here.
' A credit note the supplier sends (FileType.CreditNote). Only the tables, columns and members the program calls.
Public Class dsCreditNote
    Inherits DataSet

    Public ReadOnly Property Header As New HeaderDataTable
    Public ReadOnly Property ShipTo As New ShipToDataTable
    Public ReadOnly Property Supplier As New SupplierDataTable
    Public ReadOnly Property LineItems As New LineItemsDataTable

    Public Sub New()
        DataSetName = "dsCreditNote"
        Tables.AddRange({Header, ShipTo, Supplier, LineItems})
    End Sub

    Public Class HeaderDataTable
        Inherits CaterCareTable(Of HeaderRow)

        Public Sub New()
            MyBase.New("Header", Function(rbBuilder) New HeaderRow(rbBuilder))
            Columns.Add("InvoiceType", GetType(String))
            Columns.Add("CreditNoteNo", GetType(String))
            Columns.Add("CreditNoteDate", GetType(Date))
            Columns.Add("InvoiceNo", GetType(String))
            Columns.Add("PoNo", GetType(String))
            Columns.Add("CreditTotal", GetType(Decimal))
            Columns.Add("Freight", GetType(Decimal))
            Columns.Add("TaxType", GetType(String))
            Columns.Add("TaxAmount", GetType(Decimal))
        End Sub

        Public Function NewHeaderRow() As HeaderRow
            Return NewRow()
        End Function

        Public Sub AddHeaderRow(rowNew As HeaderRow)
            Rows.Add(rowNew)
        End Sub
    End Class

    Public Class HeaderRow
        Inherits DataRow

        Friend Sub New(rbBuilder As DataRowBuilder)
            MyBase.New(rbBuilder)
        End Sub

        ''' <summary>
        ''' Each typed getter in this stub returns the cell through a plain conversion, so an unset
        ''' (DBNull) cell fails with an InvalidCastException; a typed DataSet generated by Visual
        ''' Studio instead catches that cast and throws a StrongTypingException naming the column
        ''' and table.
        ''' </summary>
        Public Property InvoiceType As String
            Get
                Return Me("InvoiceType")
            End Get
            Set(value As String)
                Me("InvoiceType") = value
            End Set
        End Property
        Public Property CreditNoteNo As String
            Get
                Return Me("CreditNoteNo")
            End Get
            Set(value As String)
                Me("CreditNoteNo") = value
            End Set
        End Property
        Public Property CreditNoteDate As Date
            Get
                Return Me("CreditNoteDate")
            End Get
            Set(value As Date)
                Me("CreditNoteDate") = value
            End Set
        End Property
        Public Property InvoiceNo As String
            Get
                Return Me("InvoiceNo")
            End Get
            Set(value As String)
                Me("InvoiceNo") = value
            End Set
        End Property
        Public Property PoNo As String
            Get
                Return Me("PoNo")
            End Get
            Set(value As String)
                Me("PoNo") = value
            End Set
        End Property
        Public Property CreditTotal As Decimal
            Get
                Return Me("CreditTotal")
            End Get
            Set(value As Decimal)
                Me("CreditTotal") = value
            End Set
        End Property
        Public Property Freight As Decimal
            Get
                Return Me("Freight")
            End Get
            Set(value As Decimal)
                Me("Freight") = value
            End Set
        End Property
        Public Property TaxType As String
            Get
                Return Me("TaxType")
            End Get
            Set(value As String)
                Me("TaxType") = value
            End Set
        End Property
        Public Property TaxAmount As Decimal
            Get
                Return Me("TaxAmount")
            End Get
            Set(value As Decimal)
                Me("TaxAmount") = value
            End Set
        End Property
    End Class

    Public Class ShipToDataTable
        Inherits CaterCareTable(Of ShipToRow)

        Public Sub New()
            MyBase.New("ShipTo", Function(rbBuilder) New ShipToRow(rbBuilder))
            Columns.Add("CustomerAccount", GetType(String))
            Columns.Add("Location", GetType(String))
            Columns.Add("ShipAddress1", GetType(String))
            Columns.Add("ShipAddress2", GetType(String))
            Columns.Add("ShipAddress3", GetType(String))
            Columns.Add("ShipAddress4", GetType(String))
        End Sub

        Public Function NewShipToRow() As ShipToRow
            Return NewRow()
        End Function

        Public Sub AddShipToRow(rowNew As ShipToRow)
            Rows.Add(rowNew)
        End Sub
    End Class

    Public Class ShipToRow
        Inherits DataRow

        Friend Sub New(rbBuilder As DataRowBuilder)
            MyBase.New(rbBuilder)
        End Sub

        Public Property CustomerAccount As String
            Get
                Return Me("CustomerAccount")
            End Get
            Set(value As String)
                Me("CustomerAccount") = value
            End Set
        End Property
        Public Property Location As String
            Get
                Return Me("Location")
            End Get
            Set(value As String)
                Me("Location") = value
            End Set
        End Property
        Public Property ShipAddress1 As String
            Get
                Return Me("ShipAddress1")
            End Get
            Set(value As String)
                Me("ShipAddress1") = value
            End Set
        End Property
        Public Property ShipAddress2 As String
            Get
                Return Me("ShipAddress2")
            End Get
            Set(value As String)
                Me("ShipAddress2") = value
            End Set
        End Property
        Public Property ShipAddress3 As String
            Get
                Return Me("ShipAddress3")
            End Get
            Set(value As String)
                Me("ShipAddress3") = value
            End Set
        End Property
        Public Property ShipAddress4 As String
            Get
                Return Me("ShipAddress4")
            End Get
            Set(value As String)
                Me("ShipAddress4") = value
            End Set
        End Property
    End Class

    Public Class SupplierDataTable
        Inherits CaterCareTable(Of SupplierRow)

        Public Sub New()
            MyBase.New("Supplier", Function(rbBuilder) New SupplierRow(rbBuilder))
            Columns.Add("SupplierFull", GetType(String))
        End Sub

        Public Function NewSupplierRow() As SupplierRow
            Return NewRow()
        End Function

        Public Sub AddSupplierRow(rowNew As SupplierRow)
            Rows.Add(rowNew)
        End Sub
    End Class

    Public Class SupplierRow
        Inherits DataRow

        Friend Sub New(rbBuilder As DataRowBuilder)
            MyBase.New(rbBuilder)
        End Sub

        Public Property SupplierFull As String
            Get
                Return Me("SupplierFull")
            End Get
            Set(value As String)
                Me("SupplierFull") = value
            End Set
        End Property
    End Class

    Public Class LineItemsDataTable
        Inherits CaterCareTable(Of LineItemsRow)

        Public Sub New()
            MyBase.New("LineItems", Function(rbBuilder) New LineItemsRow(rbBuilder))
            Columns.Add("CreditLineNo", GetType(Integer))
            Columns.Add("SupplierProdCode", GetType(String))
            Columns.Add("ProductDescription", GetType(String))
            Columns.Add("Quantity", GetType(Decimal))
            Columns.Add("UOM", GetType(String))
            Columns.Add("UnitPrice", GetType(Decimal))
            Columns.Add("LineItemGST", GetType(Decimal))
            Columns.Add("ExtendedGST", GetType(Decimal))
            Columns.Add("ExtendedLineTotal", GetType(Decimal))
            Columns.Add("Currency", GetType(String))
        End Sub

        Public Function NewLineItemsRow() As LineItemsRow
            Return NewRow()
        End Function

        Public Sub AddLineItemsRow(rowNew As LineItemsRow)
            Rows.Add(rowNew)
        End Sub
    End Class

    Public Class LineItemsRow
        Inherits DataRow

        Friend Sub New(rbBuilder As DataRowBuilder)
            MyBase.New(rbBuilder)
        End Sub

        Public Property CreditLineNo As Integer
            Get
                Return Me("CreditLineNo")
            End Get
            Set(value As Integer)
                Me("CreditLineNo") = value
            End Set
        End Property
        Public Property SupplierProdCode As String
            Get
                Return Me("SupplierProdCode")
            End Get
            Set(value As String)
                Me("SupplierProdCode") = value
            End Set
        End Property
        Public Property ProductDescription As String
            Get
                Return Me("ProductDescription")
            End Get
            Set(value As String)
                Me("ProductDescription") = value
            End Set
        End Property
        Public Property Quantity As Decimal
            Get
                Return Me("Quantity")
            End Get
            Set(value As Decimal)
                Me("Quantity") = value
            End Set
        End Property
        Public Property UOM As String
            Get
                Return Me("UOM")
            End Get
            Set(value As String)
                Me("UOM") = value
            End Set
        End Property
        Public Property UnitPrice As Decimal
            Get
                Return Me("UnitPrice")
            End Get
            Set(value As Decimal)
                Me("UnitPrice") = value
            End Set
        End Property
        Public Property LineItemGST As Decimal
            Get
                Return Me("LineItemGST")
            End Get
            Set(value As Decimal)
                Me("LineItemGST") = value
            End Set
        End Property
        Public Property ExtendedGST As Decimal
            Get
                Return Me("ExtendedGST")
            End Get
            Set(value As Decimal)
                Me("ExtendedGST") = value
            End Set
        End Property
        Public Property ExtendedLineTotal As Decimal
            Get
                Return Me("ExtendedLineTotal")
            End Get
            Set(value As Decimal)
                Me("ExtendedLineTotal") = value
            End Set
        End Property
        Public Property Currency As String
            Get
                Return Me("Currency")
            End Get
            Set(value As String)
                Me("Currency") = value
            End Set
        End Property
    End Class
End Class
