Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the outside servers the tests talk to: the SMTP server (Debian's python3-aiosmtpd,
''' keeping messages in a maildir) and the OAuth2 sign-in stand-in.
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

    Friend Shared Function StartSignIn(port As Integer, account As String, mailFolder As String) As Process
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OAuth2StandIn.exe")
        Return Start("mono", $"""{exe}"" {port} {account} ""{mailFolder}""", port)
    End Function

End Class
