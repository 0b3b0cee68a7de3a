''' <summary>
''' Names a group that companies can belong to. The nullable CompanyGroupID starts as Nothing, so a
''' new group has no ID until one is assigned. Both setters act only when Object.Equals sees a new
''' value, then raise OnPropertyChanged and set IsDirty.
''' </summary>
Public Class Supplier_CompanyGroup
    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_strName As String = String.Empty
    Private m_intCompanyGroupID As Integer?

#End Region

#Region " Public Properties "

    Public Property CompanyGroupID As Integer?
        Get
            Return m_intCompanyGroupID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intCompanyGroupID, value) Then
                m_intCompanyGroupID = value
                OnPropertyChanged("CompanyGroupID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is stored in m_strName, but the event is raised as GroupName, the name that
    ''' bindings see.
    ''' </summary>
    Public Property GroupName As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strName, value) Then
                m_strName = value
                OnPropertyChanged("GroupName")
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
