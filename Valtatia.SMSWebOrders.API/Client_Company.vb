''' <summary>
''' Holds a company's ID, name and extra delivery days. Each setter stores a value only when it
''' differs from the current one, then raises a change notice and marks the object dirty, using
''' members inherited from BaseDataClass.
''' </summary>
Public Class Client_Company
    Inherits BaseDataClass

    ''' <summary>
    ''' Starts at -1 rather than 0 until a real ID is assigned.
    ''' </summary>
    Private m_intCompanyID As Integer = -1
    Private m_strName As String = String.Empty
    Private m_intExtraDeliveryDays As Integer

#Region "Properties"

    Public Property CompanyID() As Integer
        Get
            Return m_intCompanyID
        End Get
        Set
            If Object.Equals(m_intCompanyID, Value) = False Then
                m_intCompanyID = Value
                OnPropertyChanged("CompanyID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set
            ' Nothing is stored as an empty string, so Name never returns Nothing, and setting
            ' Nothing over an empty name counts as no change.
            If Value Is Nothing Then Value = String.Empty

            If Object.Equals(m_strName, Value) = False Then
                m_strName = Value
                OnPropertyChanged("Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property ExtraDeliveryDays() As Integer
        Get
            Return m_intExtraDeliveryDays
        End Get
        Set
            If Object.Equals(m_intExtraDeliveryDays, Value) = False Then
                m_intExtraDeliveryDays = Value
                OnPropertyChanged("ExtraDeliveryDays")
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
