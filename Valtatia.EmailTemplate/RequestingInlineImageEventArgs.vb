''' <summary>
''' Asks the host for the bytes of an image that the template places inline; the host fills Bytes.
''' </summary>
Public Class RequestingInlineImageEventArgs
    Inherits EventArgs

    Public Sub New(ByVal strFileName As String)
        FileName = strFileName
    End Sub

    Public ReadOnly Property FileName As String

    Public Property Bytes As Byte()

End Class
