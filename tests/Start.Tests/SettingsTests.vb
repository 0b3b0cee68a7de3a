Imports System.IO
Imports PelneLor
Imports Valtatia.Logging
Imports Xunit

Public Class SettingsTests

    ''' <summary>
    ''' Each call returns a settings.xml path under a new GUID folder, which this helper does not
    ''' create.
    ''' </summary>
    Private Shared Function TempFile() As String
        Return Path.Combine(Path.GetTempPath(), "start-tests", Guid.NewGuid.ToString, "settings.xml")
    End Function

    <Fact>
    Public Sub SavedSettingsLoadBack()
        Dim strFile = TempFile()
        Dim stSettings As New clsSettings With {.EmailPort = 2525}
        stSettings.WooCommerceStores.Add(New WooCommerceSupplier With {.Name = "Shop", .IXRORIOConnectionString = "Server=127.0.0.1",
                                         .OrderMode = WooCommerceOrderMode.DepositOnly})
        stSettings.WooCommerceStores(0).WooProductPluMetadataFields.Add("plu")
        stSettings.ImportTimes.AddRange({"06:00", "18:30"})
        stSettings.SSLCertificateAcceptOverrides.Add(New SslThumbprint With {.Name = "host", .Thumbprint = "AB12"})

        stSettings.SaveSettings(strFile)
        Dim stLoaded = clsSettings.LoadSettings(strFile)

        ' LogLevel was never set, yet the saved XML holds the name Exception. So the default is
        ' Exception, and the enum is written by name rather than by number.
        Assert.Contains("<LogLevel>Exception</LogLevel>", File.ReadAllText(strFile))
        Assert.Equal(LogLevel.Exception, stLoaded.LogLevel)
        Assert.Equal(2525, stLoaded.EmailPort)
        Dim wsStore = Assert.Single(stLoaded.WooCommerceStores)
        Assert.Equal("Shop", wsStore.Name)
        Assert.Equal("Server=127.0.0.1", wsStore.IXRORIOConnectionString)
        Assert.Equal(WooCommerceOrderMode.DepositOnly, wsStore.OrderMode)
        Assert.Equal({"plu"}, wsStore.WooProductPluMetadataFields)
        Assert.Equal({"06:00", "18:30"}, stLoaded.ImportTimes)
        Assert.Equal("AB12", Assert.Single(stLoaded.SSLCertificateAcceptOverrides).Thumbprint)
        ' Exactly one file in the folder means saving leaves no extra file beside settings.xml.
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(strFile)))
    End Sub

    <Fact>
    Public Sub MissingOrBrokenFileThrowsAndOldFileGetsDefaults()
        Dim strFile = TempFile()
        ' A missing file raises FileNotFoundException and truncated XML raises
        ' InvalidOperationException; neither falls back to defaults.
        Assert.Throws(Of FileNotFoundException)(Sub() clsSettings.LoadSettings(strFile))

        File.WriteAllText(strFile, "<Settings><EmailPort>")
        Assert.Throws(Of InvalidOperationException)(Sub() clsSettings.LoadSettings(strFile))

        ' A file holding only EmailUseSsl set to false loads with no encryption, port 587,
        ' Exception log level and no stores. Absent elements take their defaults, and the
        ' EmailUseSsl element is carried into EmailEncryption.
        File.WriteAllText(strFile, "<Settings><EmailUseSsl>false</EmailUseSsl></Settings>")
        Dim stLoaded = clsSettings.LoadSettings(strFile)
        Assert.Equal(Valtatia.OAuth2.Smtp.EncryptionMethod.None, stLoaded.EmailEncryption)
        Assert.Equal(587, stLoaded.EmailPort)
        Assert.Equal(LogLevel.Exception, stLoaded.LogLevel)
        Assert.Empty(stLoaded.WooCommerceStores)
    End Sub

End Class
