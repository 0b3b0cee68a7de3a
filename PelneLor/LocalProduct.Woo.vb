Partial Public Class LocalProduct

    ''' <summary>
    ''' The name of the variant attribute of the grouped product: the grouping value itself.
    ''' </summary>
    Public ReadOnly Property WooGroupingName As String
        Get
            Return _WooGrouping
        End Get
    End Property

End Class
