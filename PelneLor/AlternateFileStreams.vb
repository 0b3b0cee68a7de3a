Imports System.IO

''' <summary>
''' Named streams beside a file's data. Windows keeps them as NTFS alternate data streams
''' ("file:name"); on other systems the same name is a file of its own beside the file.
''' </summary>
Public NotInheritable Class AlternateFileStreams

    Private Sub New()
    End Sub

    Public Shared Function GetFileStreamNames(strPath As String) As List(Of String)
        Dim strFolder = Path.GetDirectoryName(Path.GetFullPath(strPath))
        Dim strPrefix = Path.GetFileName(strPath) & ":"
        Return Directory.GetFiles(strFolder, strPrefix & "*").Select(Function(f) Path.GetFileName(f).Substring(strPrefix.Length)).ToList()
    End Function

    Public Shared Function CreateAlternateFileStream(strPath As String, strStreamName As String, fmMode As FileMode, faAccess As FileAccess, fsShare As FileShare) As FileStream
        Return New FileStream(strPath & ":" & strStreamName, fmMode, faAccess, fsShare)
    End Function

End Class
