' Holds one mail attachment as a file name, a MIME type and a byte array, which Email.Send turns
' into a mail attachment. The loaders read a file or stream fully into memory and keep only the
' name part of the given path. They then derive the MIME type from that name's extension. The
' async loaders follow the same path as the synchronous ones.
Imports System.IO
Imports System.Web

Public Class EmailAttachment


    ' -------------------------------------------------------------------------------------
    '   Property FileName
    ' -------------------------------------------------------------------------------------
    Public ReadOnly Property FileName As String

    ' -------------------------------------------------------------------------------------
    '   Property MimeType
    ' -------------------------------------------------------------------------------------
    Public ReadOnly Property MimeType As String

    ' -------------------------------------------------------------------------------------
    '   Property Contents
    ' -------------------------------------------------------------------------------------
    Public ReadOnly Property Contents() As Byte()


    ''' <summary>
    ''' Stores the array as given, not a copy, so later changes to it show in the attachment.
    ''' </summary>
    Public Sub New(ByVal strFileName As String, ByVal strMimeType As String, ByVal abytContents() As Byte)
        FileName = strFileName
        MimeType = strMimeType
        Contents = abytContents
    End Sub

    Public Sub New(ByVal strFileName As String, ByVal abytContents() As Byte)
        FileName = strFileName
        ' The MIME type is derived from the file extension. For example, "report.pdf" gives
        ' "application/pdf", and an unknown extension gives "application/octet-stream".
        MimeType = MimeMapping.GetMimeMapping(strFileName)
        Contents = abytContents
    End Sub


    Public Shared Function FromFile(ByVal strFileName As String) As EmailAttachment

        ' The full path is passed on, and FromStream reduces it to the bare file name.
        Using fsFile As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return FromStream(strFileName, fsFile)
        End Using

    End Function

    Public Shared Function FromStream(ByVal strFileName As String, ByVal sStream As Stream) As EmailAttachment

        Using mstMemStream As New MemoryStream

            ' Copies from the stream's current position to its end, so a stream that has already
            ' been partly read yields only the remainder.
            sStream.CopyTo(mstMemStream)

            ' For example, "C:\docs\report.pdf" becomes FileName "report.pdf" with MIME type
            ' "application/pdf".
            Return New EmailAttachment(Path.GetFileName(strFileName), mstMemStream.ToArray)

        End Using

    End Function

    Public Shared Async Function FromFileAsync(ByVal strFileName As String) As Threading.Tasks.Task(Of EmailAttachment)

        Using fsFile As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read)

            ' Awaiting inside the Using block keeps the file open until the copy finishes.
            Return Await FromStreamAsync(strFileName, fsFile)

        End Using

    End Function

    Public Shared Async Function FromStreamAsync(ByVal strFileName As String, ByVal sStream As Stream) As Threading.Tasks.Task(Of EmailAttachment)

        Using mstMemStream As New MemoryStream

            ' As in FromStream, only the bytes from the current position onward are copied.
            Await sStream.CopyToAsync(mstMemStream)

            Return New EmailAttachment(Path.GetFileName(strFileName), mstMemStream.ToArray)

        End Using

    End Function

End Class
