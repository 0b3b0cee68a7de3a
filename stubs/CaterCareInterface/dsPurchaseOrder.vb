' Stands for the typed DataSet dsPurchaseOrder of the outside CaterCare exchange library, not to be had here.
' A purchase order a customer sends to the supplier (FileType.PurchaseOrderToValtatia). Only the tables, columns and members the program calls.
Public Class dsPurchaseOrder
    Inherits DataSet

    Public ReadOnly Property Header As New HeaderDataTable
    Public ReadOnly Property ShipTo As New ShipToDataTable
    Public ReadOnly Property Supplier As New SupplierDataTable
    Public ReadOnly Property LineItems As New LineItemsDataTable

    Public Sub New()
        DataSetName = "dsPurchaseOrder"
        Tables.AddRange({Header, ShipTo, Supplier, LineItems})
    End Sub

    Public Class HeaderDataTable
        Inherits CaterCareTable(Of HeaderRow)

        Public Sub New()
            MyBase.New("Header", Function(rbBuilder) New HeaderRow(rbBuilder))
            Columns.Add("PoNo", GetType(String))
            Columns.Add("Comments", GetType(String))
            Columns.Add("OrderDate", GetType(Date))
            Columns.Add("DeliveryDate", GetType(Date))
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
        ''' Reading a column that holds DBNull, such as an unset PoNo or OrderDate, fails here with
        ''' the InvalidCastException of VB's conversion, whereas a designer-generated typed DataSet
        ''' row turns that failure into a StrongTypingException.
        ''' </summary>
        Public Property PoNo As String
            Get
                Return Me("PoNo")
            End Get
            Set(value As String)
                Me("PoNo") = value
            End Set
        End Property
        Public Property Comments As String
            Get
                Return Me("Comments")
            End Get
            Set(value As String)
                Me("Comments") = value
            End Set
        End Property
        Public Property OrderDate As Date
            Get
                Return Me("OrderDate")
            End Get
            Set(value As Date)
                Me("OrderDate") = value
            End Set
        End Property
        Public Property DeliveryDate As Date
            Get
                Return Me("DeliveryDate")
            End Get
            Set(value As Date)
                Me("DeliveryDate") = value
            End Set
        End Property
    End Class

    Public Class ShipToDataTable
        Inherits CaterCareTable(Of ShipToRow)

        Public Sub New()
            MyBase.New("ShipTo", Function(rbBuilder) New ShipToRow(rbBuilder))
            Columns.Add("CustomerAccount", GetType(String))
            Columns.Add("Location", GetType(String))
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
    End Class

    Public Class LineItemsDataTable
        Inherits CaterCareTable(Of LineItemsRow)

        Public Sub New()
            MyBase.New("LineItems", Function(rbBuilder) New LineItemsRow(rbBuilder))
            Columns.Add("SupplierProdCode", GetType(String))
            Columns.Add("Quantity", GetType(Decimal))
            Columns.Add("UnitPrice", GetType(Decimal))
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

        Public Property SupplierProdCode As String
            Get
                Return Me("SupplierProdCode")
            End Get
            Set(value As String)
                Me("SupplierProdCode") = value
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
        Public Property UnitPrice As Decimal
            Get
                Return Me("UnitPrice")
            End Get
            Set(value As Decimal)
                Me("UnitPrice") = value
            End Set
        End Property
    End Class
End Class
