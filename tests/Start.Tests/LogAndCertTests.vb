Imports System.IO
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports PelneLor
Imports Valtatia.Logging
Imports Xunit

''' <summary>
''' Each test writes through the logging calls and checks only the text that a listener produced.
''' </summary>
Public Class LogTests

    ''' <summary>
    ''' Writes one entry at each of four levels through the shared Log and then reads the listener's
    ''' daily file. Only the warning and error entries may appear, so the listener drops anything
    ''' below its own level.
    ''' </summary>
    <Fact>
    Public Sub FileListenerWritesEntriesAtOrAboveItsLevel()
        ' A new GUID folder for each run keeps this test's log file apart from other runs that
        ' share the temp directory.
        Dim strFolder = Path.Combine(Path.GetTempPath(), "start-tests", Guid.NewGuid.ToString)
        Dim fllWarning As New FileLogListener(LogLevel.lvFrffWarning, strFolder, "Log")
        Log.AddListener(fllWarning)

        Log.LogDebug("debug-line")
        Log("info-line")
        Log.LogWarning("warning-line")
        ' LogError takes a location and an exception. The assertions below expect the text "Where:
        ' broken" and the exception's type name in the written entry.
        Log.LogError("Where", New InvalidOperationException("broken"))

        ' The file name is the prefix given to the listener, an underscore, today's date as
        ' yyyy-MM-dd and the .log extension. The file is read straight after the log calls, so the
        ' entries must already be on disk at that point.
        Dim strText = File.ReadAllText(Path.Combine(strFolder, $"Log_{Date.Now:yyyy-MM-dd}.log"))
        Assert.DoesNotContain("debug-line", strText)
        Assert.DoesNotContain("info-line", strText)
        Assert.Contains("warning-line", strText)
        Assert.Contains("Where: broken", strText)
        Assert.Contains("System.InvalidOperationException", strText)
    End Sub

    <Fact>
    Public Sub ExceptionLevelPassesOnlyErrorsAndDebugPassesAll()
        ' The listeners below are attached to this new Logger instance, not to the shared Log used
        ' in the test above.
        Dim lgLogger As New Logger
        Dim swOut As New StringWriter
        Dim twOld = Console.Out
        ' Console output goes to a StringWriter so the listeners' text can be checked. The Finally
        ' block puts the previous writer back even if a log call throws.
        Console.SetOut(swOut)
        Try
            lgLogger.AddListener(New ConsoleLogListener(LogLevel.Exception))
            lgLogger.LogWarning("warn-to-console")
            lgLogger.LogError("err-to-console", New Exception("x"))
            ' The DEBUG listener is added only after the warning and error calls. The warning
            ' therefore met only the Exception-level listener, and its absence shows that level
            ' drops warnings.
            lgLogger.AddListener(New ConsoleLogListener(LogLevel.DEBUG))
            lgLogger.LogDebug("debug-to-console")
        Finally
            Console.SetOut(twOld)
        End Try
        Assert.DoesNotContain("warn-to-console", swOut.ToString)
        Assert.Contains("err-to-console", swOut.ToString)
        Assert.Contains("debug-to-console", swOut.ToString)
    End Sub

End Class

Public Class CertificateCheckTests

    Private Const DerA As String = "MIICADCCAWmgAwIBAgIUYRe8aKYWcjvC59qVVrIMnsbi3G0wDQYJKoZIhvcNAQELBQAwETEPMA0GA1UEAwwGYS50ZXN0MCAXDTI2MTIxNTAyMDIzNloYDzIxMjYxMTIxMDIwMjM2WjARMQ8wDQYDVQQDDAZhLnRlc3QwgZ8wDQYJKoZIhvcNAQEBBQADgY0AMIGJAoGBAK50ZL5d9uihI0JmEandqyyxtbmxVVez1YS23F9T76RaaLpu34TuTz3I2308HXzycoO74NnQpe3gcUXMSjgNZN4VQRU+Er84U8lVM1GbvxO2Vi6tYQ86jaBDIwRWyuiAkLzRAoC0Wy+YHPxywfqhc+VVT4gYKhp+r1veQHmc+/h5AgMBAAGjUzBRMB0GA1UdDgQWBBQJGsDpIWepL/X1iObuUnonU/BuVzAfBgNVHSMEGDAWgBQJGsDpIWepL/X1iObuUnonU/BuVzAPBgNVHRMBAf8EBTADAQH/MA0GCSqGSIb3DQEBCwUAA4GBAKnKzZOuSX8EcCIV/22KYuCHZAZ/uhSxLQ0LOJiFfjp36b4yqilJMwc/DjUep1wMivSV3AP5Eb9u2b98UXZ+26oGrdKjOAoKcd7ASchTaMR20YzjZb3+eeaZUAd5zTKBcdII1sspq+nCVR8NXXdW2PZBdyFl0Eoqci7ftTgRZStg"
    Private Const DerB As String = "MIICADCCAWmgAwIBAgIUL5zZy578lRYxDaymclji1ioIjK0wDQYJKoZIhvcNAQELBQAwETEPMA0GA1UEAwwGYi50ZXN0MCAXDTI2MTIxNTAyMDIzNloYDzIxMjYxMTIxMDIwMjM2WjARMQ8wDQYDVQQDDAZiLnRlc3QwgZ8wDQYJKoZIhvcNAQEBBQADgY0AMIGJAoGBAKi3Mu7RzXX/lmV/cRBBA5EXJAUz4ZwoW5EEFm+/sLEjtAWfCQIa2Qqw5XYE4G+l9nLUxFgqDVS0dcEaG1/JoyhLS4EXEph4w3Uer2QiWnrOqr2ojPgqdwvohVziEO/CQtg5yKuYIfBnO9TmDs/tMyYaWrEW03N5ILID6MRHcsDFAgMBAAGjUzBRMB0GA1UdDgQWBBS1/RqBLihnao3jaZF6PCHXWd2DsjAfBgNVHSMEGDAWgBS1/RqBLihnao3jaZF6PCHXWd2DsjAPBgNVHRMBAf8EBTADAQH/MA0GCSqGSIb3DQEBCwUAA4GBAAi07CdX2URU8wc+hLMCKVEevucqAYan2O6Tbh74wzgFGvW/c/OQybj5asD0Lcbf+yhRGaA9xSuWij1dHajhO6XIwqxiF2vjkhuqLyVZpNDy7GfA/qL1XGVN1WEKwXFMnTOJAV6rSB4g1OIVykMevMA2j9ULP7aYlJvby1QwgLMp"

    ''' <summary>
    ''' Calls the non-public static CertValidationCallback in PelneLor.modMain through reflection.
    ''' It passes Nothing as the first and third arguments, the certificate second and the policy
    ''' errors fourth, and returns the Boolean result.
    ''' </summary>
    Private Shared Function Check(cert As X509Certificate, errors As SslPolicyErrors) As Boolean
        Dim miCheck = GetType(clsSettings).Assembly.GetType("PelneLor.modMain").GetMethod("CertValidationCallback", BindingFlags.NonPublic Or BindingFlags.Static)
        Return CBool(miCheck.Invoke(Nothing, {Nothing, cert, Nothing, errors}))
    End Function

    <Fact>
    Public Sub ListedThumbprintIsAcceptedAndAnotherRefused()
        Dim certA As New X509Certificate(Convert.FromBase64String(DerA))
        Dim certB As New X509Certificate(Convert.FromBase64String(DerB))
        Settings = New clsSettings
        ' Settings is replaced with a new clsSettings whose override list holds only certA's hash
        ' string, so certB is not listed.
        Settings.SSLCertificateAcceptOverrides.Add(New SslThumbprint With {.Name = "a.test", .Thumbprint = certA.GetCertHashString})

        ' A listed thumbprint is accepted even with a name mismatch and chain errors. An unlisted
        ' certificate with chain errors is refused, while one with no policy errors passes
        ' whatever the list holds.
        Assert.True(Check(certA, SslPolicyErrors.RemoteCertificateNameMismatch Or SslPolicyErrors.RemoteCertificateChainErrors))
        Assert.False(Check(certB, SslPolicyErrors.RemoteCertificateChainErrors))
        Assert.True(Check(certB, SslPolicyErrors.None))
    End Sub

End Class
