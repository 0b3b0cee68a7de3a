Public Module EnvironmentHelper
    ''' <summary>
    ''' True in a Debug build.
    ''' </summary>
    Public ReadOnly Property IsDebug As Boolean
        Get
#If DEBUG Then
            Return True
#Else
            Return False
#End If
        End Get
    End Property
End Module
