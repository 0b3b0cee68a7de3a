' Notifies bound listeners through PropertyChanged when a product property changes.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web

#End Region

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Call with the property's name after its value is set.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub
End Class
