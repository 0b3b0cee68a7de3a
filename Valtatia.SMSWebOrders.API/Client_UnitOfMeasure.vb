''' <summary>
''' Names a unit of measure by ID, and the ID stays -1 until one is assigned. Both setters store and
''' announce a value only when Object.Equals sees a change, then set IsDirty. Name turns Nothing
''' into an empty string first, so assigning Nothing to a new instance changes nothing.
''' </summary>
Public Class Client_UnitOfMeasure

    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intUnitOfMeasureID As Integer = -1
    Private m_strName As String = String.Empty

#End Region

#Region " Public Properties "

    Public Property UnitOfMeasureID As Integer
        Get
            Return m_intUnitOfMeasureID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intUnitOfMeasureID, value) Then
                m_intUnitOfMeasureID = value
                OnPropertyChanged("UnitOfMeasureID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strName, value) Then
                m_strName = value
                OnPropertyChanged("Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
