''' <summary>
''' Holds one line of an order template: a product ID, a quantity, a unit-of-measure string and
''' free-text notes. Every setter follows one pattern. It compares the new value with the stored one
''' through Object.Equals, and only when they differ does it store the value, raise
''' OnPropertyChanged with the property name and set the inherited IsDirty flag. Assigning the value
''' already held therefore leaves the object clean.
''' </summary>
Public Class Client_OrderTemplateItem

    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intProductID As Integer
    Private m_decQuantity As Decimal
    Private m_strNotes As String = String.Empty
    Private m_strUom As String = String.Empty

#End Region

#Region " Public Properties "

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                OnPropertyChanged("ProductID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Quantity As Decimal
        Get
            Return m_decQuantity
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores scale, so changing 1.0 to 1.00 counts as no change: the
            ' stored 1.0 is kept and no event fires.
            If Not Object.Equals(m_decQuantity, value) Then
                m_decQuantity = value
                OnPropertyChanged("Quantity")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Notes As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)
            ' Nothing becomes an empty string before the comparison, so Notes never returns
            ' Nothing and clearing an already empty value raises nothing.
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strNotes, value) Then
                m_strNotes = value
                OnPropertyChanged("Notes")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Uom As String
        Get
            Return m_strUom
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strUom, value) Then
                m_strUom = value
                OnPropertyChanged("Uom")
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
