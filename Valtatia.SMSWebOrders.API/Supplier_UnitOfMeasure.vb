''' <summary>
''' Holds an ID, starting at -1, and a name kept non-null by storing Nothing as an empty string,
''' with both setters routed through SetValue.
''' </summary>
Public Class Supplier_UnitOfMeasure
    Inherits Domain.BaseDataClass

    Private m_intUnitOfMeasureID As Integer = -1
    Private m_strName As String = String.Empty

    Public Property UnitOfMeasureID As Integer
        Get
            Return m_intUnitOfMeasureID
        End Get
        Set(value As Integer)
            SetValue(m_intUnitOfMeasureID, value, "UnitOfMeasureID")
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(value As String)
            SetValue(m_strName, If(value, String.Empty), "Name")
        End Set
    End Property
End Class
