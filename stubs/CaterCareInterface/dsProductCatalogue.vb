' Stands for the typed DataSet dsProductCatalogue of the outside CaterCare exchange library, not to be had here.
' The supplier's product catalogue (FileType.ProductCatalogue). Only the tables, columns and members the program calls.
Public Class dsProductCatalogue
    Inherits DataSet

    Public ReadOnly Property Catalogue As New CatalogueDataTable

    Public Sub New()
        DataSetName = "dsProductCatalogue"
        Tables.AddRange({Catalogue})
    End Sub

    Public Class CatalogueDataTable
        Inherits CaterCareTable(Of CatalogueRow)

        Public Sub New()
            MyBase.New("Catalogue", Function(rbBuilder) New CatalogueRow(rbBuilder))
            Columns.Add("ProductCode", GetType(String))
            Columns.Add("BrandName", GetType(String))
            Columns.Add("ProductDesc", GetType(String))
            Columns.Add("PackSize", GetType(String))
            Columns.Add("UOM", GetType(String))
            Columns.Add("TaxPercent", GetType(Integer))
            Columns.Add("UnitCost", GetType(Decimal))
            Columns.Add("ProductCatCode", GetType(String))
            Columns.Add("ProductCatName", GetType(String))
        End Sub

        Public Function NewCatalogueRow() As CatalogueRow
            Return NewRow()
        End Function

        Public Sub AddCatalogueRow(rowNew As CatalogueRow)
            Rows.Add(rowNew)
        End Sub
    End Class

    Public Class CatalogueRow
        Inherits DataRow

        Friend Sub New(rbBuilder As DataRowBuilder)
            MyBase.New(rbBuilder)
        End Sub

        ''' <summary>
        ''' Reading a column that holds DBNull fails here with the InvalidCastException of VB's
        ''' conversion, whereas a designer-generated typed DataSet row turns that failure into a
        ''' StrongTypingException.
        ''' </summary>
        Public Property ProductCode As String
            Get
                Return Me("ProductCode")
            End Get
            Set(value As String)
                Me("ProductCode") = value
            End Set
        End Property
        Public Property BrandName As String
            Get
                Return Me("BrandName")
            End Get
            Set(value As String)
                Me("BrandName") = value
            End Set
        End Property
        Public Property ProductDesc As String
            Get
                Return Me("ProductDesc")
            End Get
            Set(value As String)
                Me("ProductDesc") = value
            End Set
        End Property
        Public Property PackSize As String
            Get
                Return Me("PackSize")
            End Get
            Set(value As String)
                Me("PackSize") = value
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
        Public Property TaxPercent As Integer
            Get
                Return Me("TaxPercent")
            End Get
            Set(value As Integer)
                Me("TaxPercent") = value
            End Set
        End Property
        Public Property UnitCost As Decimal
            Get
                Return Me("UnitCost")
            End Get
            Set(value As Decimal)
                Me("UnitCost") = value
            End Set
        End Property
        Public Property ProductCatCode As String
            Get
                Return Me("ProductCatCode")
            End Get
            Set(value As String)
                Me("ProductCatCode") = value
            End Set
        End Property
        Public Property ProductCatName As String
            Get
                Return Me("ProductCatName")
            End Get
            Set(value As String)
                Me("ProductCatName") = value
            End Set
        End Property
    End Class
End Class
