Imports System.IO

''' <summary>
''' Writes each entry's full text to the console, exception details included, on the calling thread
''' and without locking.
''' </summary>
Public Class ConsoleLogListener
    Implements ILogListener

    Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    Public Sub New(llLevel As LogLevel)
        MinLogLevel = llLevel
    End Sub

    Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
        Console.WriteLine(leEntry.ToString)
    End Sub
End Class

''' <summary>
''' Appends to one file a day, named prefix_yyyy-MM-dd.log, in the given folder.
''' </summary>
Public Class FileLogListener
    Implements ILogListener

    Private ReadOnly m_strFolder As String
    Private ReadOnly m_strPrefix As String

    Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    Public Sub New(llLevel As LogLevel, strFolder As String, strPrefix As String)
        MinLogLevel = llLevel
        m_strFolder = strFolder
        m_strPrefix = strPrefix
    End Sub

    Private ReadOnly Property FileName(dtDay As Date) As String
        Get
            ' Uses the entry's own local Time, so an entry made just before midnight goes to that
            ' day's file even if written after it; prefix "app" gives app_yyyy-MM-dd.log.
            Return Path.Combine(m_strFolder, $"{m_strPrefix}_{dtDay:yyyy-MM-dd}.log")
        End Get
    End Property

    Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
        ' Locking the instance serializes appends from threads that share this listener.
        SyncLock Me
            ' Does nothing when the folder exists, and recreates it if it was removed.
            Directory.CreateDirectory(m_strFolder)
            File.AppendAllText(FileName(leEntry.Time), leEntry.ToString & Environment.NewLine)
        End SyncLock
    End Sub
End Class
