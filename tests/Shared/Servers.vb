Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the outside servers the tests talk to: the SMTP server (Debian's python3-aiosmtpd,
''' keeping messages in a maildir) and the stand-in programs. Test projects link this file.
''' </summary>
Friend Class Servers

    Friend Shared Function FreePort() As Integer
        Dim tl As New TcpListener(IPAddress.Loopback, 0)
        tl.Start()
        Dim port = DirectCast(tl.LocalEndpoint, IPEndPoint).Port
        tl.Stop()
        Return port
    End Function

    Friend Shared Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "email-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend Shared Function Start(file As String, args As String, port As Integer) As Process
        Dim output As New Text.StringBuilder
        Dim p As New Process With {.StartInfo = New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}}
        AddHandler p.OutputDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
        AddHandler p.ErrorDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
        p.Start()
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                    Return p
                End Using
            Catch ex As SocketException
                If p.HasExited Then Exit For
                Threading.Thread.Sleep(100)
            End Try
        Next
        If Not p.HasExited Then p.Kill()
        Throw New TimeoutException($"{file} {args} did not listen on {port}: {output}")
    End Function

    Private Shared Sub SyncLockAppend(sb As Text.StringBuilder, line As String)
        SyncLock sb
            sb.AppendLine(line)
        End SyncLock
    End Sub

    Friend Shared Function StartSmtp(port As Integer, maildir As String) As Process
        Return Start("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{port} -c aiosmtpd.handlers.Mailbox ""{maildir}""", port)
    End Function

    ''' <summary>The one message the SMTP server has kept in maildir, waiting up to 5 s for it.</summary>
    Friend Shared Function Mail(maildir As String) As String
        Dim folder = Path.Combine(maildir, "new")
        For i = 1 To 50
            If Directory.Exists(folder) AndAlso Directory.GetFiles(folder).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(Directory.GetFiles(folder).Single())
    End Function

    Friend Shared Function StartSignIn(port As Integer, account As String, mailFolder As String) As Process
        Return StartStandIn("OAuth2StandIn.exe", port, $"{account} ""{mailFolder}""")
    End Function

    ''' <summary>Starts a stand-in program built next to the tests under mono, its port the first argument.</summary>
    Friend Shared Function StartStandIn(exe As String, port As Integer, args As String) As Process
        Return Start("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe)}"" {port} {args}", port)
    End Function

End Class
