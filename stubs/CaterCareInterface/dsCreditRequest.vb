' Stands for the typed DataSet dsCreditRequest of the outside CaterCare exchange library, not to be had here.
' A customer's request for credit against an invoice (FileType.CreditRequest). Only the tables, columns and members the program calls.
Public Class dsCreditRequest
    Inherits DataSet

    Public ReadOnly Property Header As New HeaderDataTable
    Public ReadOnly Property ShipTo As New ShipToDataTable
    Public ReadOnly Property LineItems As New LineItemsDataTable

    Public Sub New()
        DataSetName = "dsCreditRequest"
        Tables.AddRange({Header, ShipTo, LineItems})
    End Sub

    Public Class HeaderDataTable
        Inherits CaterCareTable(Of HeaderRow)

        Public Sub New()
            MyBase.New("Header", Function(rbBuilder) New HeaderRow(rbBuilder))
            Columns.Add("idCreditRequest", GetType(String))
            Columns.Add("idInvoice", GetType(String))
            Columns.Add("DateCreated", GetType(Date))
            Columns.Add("Comment", GetType(String))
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
        ''' Reading any of these properties while its column still holds DBNull fails here with an
        ''' InvalidCastException from the late-bound conversion, whereas a designer-generated typed
        ''' DataSet row catches that and throws StrongTypingException instead.
        ''' </summary>
        Public Property idCreditRequest As String
            Get
                Return Me("idCreditRequest")
            End Get
            Set(value As String)
                Me("idCreditRequest") = value
            End Set
        End Property
        Public Property idInvoice As String
            Get
                Return Me("idInvoice")
            End Get
            Set(value As String)
                Me("idInvoice") = value
            End Set
        End Property
        Public Property DateCreated As Date
            Get
                Return Me("DateCreated")
            End Get
            Set(value As Date)
                Me("DateCreated") = value
            End Set
        End Property
        Public Property Comment As String
            Get
                Return Me("Comment")
            End Get
            Set(value As String)
                Me("Comment") = value
            End Set
        End Property
    End Class

    Public Class ShipToDataTable
        Inherits CaterCareTable(Of ShipToRow)

        Public Sub New()
            MyBase.New("ShipTo", Function(rbBuilder) New ShipToRow(rbBuilder))
            Columns.Add("CustomerAccount", GetType(String))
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
    End Class

    Public Class LineItemsDataTable
        Inherits CaterCareTable(Of LineItemsRow)

        Public Sub New()
            MyBase.New("LineItems", Function(rbBuilder) New LineItemsRow(rbBuilder))
            Columns.Add("ProductCode", GetType(String))
            Columns.Add("QtyRequest", GetType(Decimal))
            Columns.Add("Price_incTax", GetType(Decimal))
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

        Public Property ProductCode As String
            Get
                Return Me("ProductCode")
            End Get
            Set(value As String)
                Me("ProductCode") = value
            End Set
        End Property
        Public Property QtyRequest As Decimal
            Get
                Return Me("QtyRequest")
            End Get
            Set(value As Decimal)
                Me("QtyRequest") = value
            End Set
        End Property
        Public Property Price_incTax As Decimal
            Get
                Return Me("Price_incTax")
            End Get
            Set(value As Decimal)
                Me("Price_incTax") = value
            End Set
        End Property
    End Class
End Class
