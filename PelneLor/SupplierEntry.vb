Imports System.ComponentModel

<Serializable()>
Public MustInherit Class SupplierEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, though the setter can still store Nothing.
    ''' </summary>
    Private m_strName As String = String.Empty
    ''' <summary>
    ''' Groups Name under "General" in designers such as a PropertyGrid.
    ''' </summary>
    <Category("General")>
    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(value As String)
            ' Shared Equals copes with Nothing on either side. Unchanged assignments raise no
            ' PropertyChanged.
            If Not Equals(m_strName, value) Then
                ' Stored before the event is raised so handlers reading Name see the new value.
                m_strName = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
