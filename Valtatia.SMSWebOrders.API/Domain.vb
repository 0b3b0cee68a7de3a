Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Global.Valtatia.SMSWebOrders.Domain

    ''' <summary>
    ''' Base of the data classes: change notification plus the IsNew/IsDirty flags the save
    ''' methods use to pick what to upload (the flags stay off the wire).
    ''' </summary>
    Public MustInherit Class BaseDataClass
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        <JsonIgnore> Public Property IsNew As Boolean = True
        <JsonIgnore> Public Property IsDirty As Boolean

        Protected Sub OnPropertyChanged(strName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strName))
        End Sub

        Protected Sub SetValue(Of T)(ByRef field As T, value As T, strName As String)
            If Object.Equals(field, value) Then Return
            field = value
            OnPropertyChanged(strName)
            IsDirty = True
        End Sub
    End Class

    ''' <summary>
    ''' Bindable list that keeps the items removed from it, so a save can delete them remotely.
    ''' </summary>
    Public Class SMSDataSource(Of T)
        Inherits BindingList(Of T)

        Public ReadOnly Property DeletedItems As New List(Of T)

        Public Sub New()
        End Sub

        Public Sub New(objOwner As Object)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            DeletedItems.Add(Me(index))
            MyBase.RemoveItem(index)
        End Sub
    End Class

    <Flags>
    Public Enum DayOfWeekFlags
        None = 0
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
    End Enum

End Namespace
