''' <summary>
''' Pairs a unit-of-measure ID with a Mult decimal for a product, and both start at 0. Each setter
''' hands the backing field, the new value and the property name to the inherited SetValue instead
''' of comparing and notifying itself.
''' </summary>
Public Class Client_ProductUom
    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intUomID As Integer
    Private m_decMult As Decimal

#End Region

#Region " Public Properties "

    Public Property UomID() As Integer
        Get
            Return m_intUomID
        End Get
        Set(ByVal value As Integer)
            SetValue(Of Integer)(m_intUomID, value, "UomID")
        End Set
    End Property

    Public Property Mult() As Decimal
        Get
            Return m_decMult
        End Get
        Set(ByVal value As Decimal)
            SetValue(Of Decimal)(m_decMult, value, "Mult")
        End Set
    End Property

#End Region

End Class
