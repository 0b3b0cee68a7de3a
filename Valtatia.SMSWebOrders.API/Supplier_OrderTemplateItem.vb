' Holds one line of an order template: product, quantity, notes, unit of measure and sort
' position. Every setter delegates to the inherited SetValue under its property's name. Notes and
' Uom coalesce Nothing to an empty string first, so both always return a string. Unlike
' Supplier_OrderItem, it carries no prices or tax flags.
Imports Newtonsoft.Json

Public Class Supplier_OrderTemplateItem
    Inherits BaseDataClass

#Region " Private Fields "

    Dim m_intProductID As Integer
    Dim m_decQuantity As Decimal
    Dim m_strNotes As String = String.Empty
    Dim m_strUom As String = String.Empty
    Dim m_intSortOrder As Integer

#End Region

#Region " Public Properties "

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(m_intProductID, value, "ProductID")
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return m_decQuantity
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decQuantity, value, "Quantity")
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strNotes, If(value, String.Empty), "Notes")
        End Set
    End Property

    Public Property Uom() As String
        Get
            Return m_strUom
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strUom, If(value, String.Empty), "Uom")
        End Set
    End Property

    Public Property SortOrder() As Integer
        Get
            Return m_intSortOrder
        End Get
        Set(ByVal value As Integer)
            ' Zero by default; nothing here sorts, renumbers or checks sort positions for
            ' duplicates.
            Me.SetValue(m_intSortOrder, value, "SortOrder")
        End Set
    End Property

#End Region

End Class
