''' <summary>
''' Links a barcode number and a code string to a product on the supplier side; both IDs start at -1
''' until assigned. Every setter defers to the inherited SetValue with the field, the new value and
''' the property name.
''' </summary>
Public Class Supplier_Barcode
    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intBarcodeID As Integer = -1
    Private m_intProductID As Integer = -1
    ''' <summary>
    ''' Has no initializer, and the Code setter does not coalesce, so Code is Nothing on a new
    ''' object and can be set back to Nothing.
    ''' </summary>
    Private m_strCode As String
    Private m_lngBarcode As Long

#End Region

#Region " Public Properties "

    Public Property BarcodeID() As Integer
        Get
            Return m_intBarcodeID
        End Get
        Set(ByVal value As Integer)
            SetValue(Of Integer)(m_intBarcodeID, value, "BarcodeID")
        End Set
    End Property

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            SetValue(Of Integer)(m_intProductID, value, "ProductID")
        End Set
    End Property

    Public Property Code() As String
        Get
            Return m_strCode
        End Get
        Set(ByVal value As String)
            SetValue(Of String)(m_strCode, value, "Code")
        End Set
    End Property

    Public Property Barcode() As Long
        Get
            Return m_lngBarcode
        End Get
        Set(ByVal value As Long)
            SetValue(Of Long)(m_lngBarcode, value, "Barcode")

        End Set
    End Property

#End Region

End Class
