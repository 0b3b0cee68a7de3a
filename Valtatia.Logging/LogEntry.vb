''' <summary>
''' Holds one log record. ToString turns it into a millisecond timestamp, then the level with
''' "lvFrff" removed, upper-cased and padded to eight characters (for example "WARNING "), then the
''' text, with the exception's full text on following lines.
''' </summary>
Public Class LogEntry
    Public Property Time As Date = Date.Now
    Public Property Level As LogLevel
    Public Property Text As String
    Public Property Exception As Exception
    Public Property CustomProperties As Dictionary(Of String, String)

    Public Overrides Function ToString() As String
        Dim strLine = $"{Time:yyyy-MM-dd HH:mm:ss.fff} {Level.ToString.Replace("lvFrff", "").ToUpper,-8} {Text}"
        If Exception IsNot Nothing Then strLine &= Environment.NewLine & Exception.ToString
        Return strLine
    End Function
End Class

Public Interface ILogListener
    ReadOnly Property MinLogLevel As LogLevel
    Sub WriteLog(leEntry As LogEntry)
End Interface
