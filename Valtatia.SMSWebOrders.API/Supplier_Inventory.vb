''' <summary>
''' Reports stock for a product: an IsInventory flag and the quantity on hand. ProductID starts at
''' -1 until assigned. All three setters hand the field, the new value and the property name to the
''' inherited SetValue. QuantityOnHand is a Decimal, so fractional amounts such as 2.5 are kept.
''' </summary>
Public Class Supplier_Inventory
    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intProductID As Integer = -1
    Private m_blnIsInventory As Boolean
    Private m_decQuantityOnHand As Decimal

#End Region

#Region " Public Properties "

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            SetValue(Of Integer)(m_intProductID, value, "ProductID")
        End Set
    End Property

    Public Property IsInventory() As Boolean
        Get
            Return m_blnIsInventory
        End Get
        Set(ByVal value As Boolean)
            SetValue(Of Boolean)(m_blnIsInventory, value, "IsInventory")
        End Set
    End Property

    Public Property QuantityOnHand() As Decimal
        Get
            Return m_decQuantityOnHand
        End Get
        Set(ByVal value As Decimal)
            SetValue(Of Decimal)(m_decQuantityOnHand, value, "QuantityOnHand")
        End Set
    End Property

#End Region

End Class
