Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Valtatia.WooCommerce
Imports Xunit

Public Class MetaDataValueConverterTests

    <Fact>
    Public Sub PlainValuesReadAsStringsAndObjectsAsTokens()
        ' One list covers a string, a number, an object and a null value.
        Dim entries = JsonConvert.DeserializeObject(Of List(Of WooCommerceOrderMetaDataEntry))(
            "[{""id"":1,""key"":""_sms_downloaded"",""value"":""yes""},{""id"":2,""key"":""qty"",""value"":12.5}," &
            "{""id"":3,""key"":""pack"",""value"":{""size"":6}},{""id"":4,""key"":""none"",""value"":null}]")

        Assert.Equal("yes", entries(0).Value)
        ' A numeric value is read back as its text, so 12.5 becomes "12.5". An object stays a
        ' JObject and null stays Nothing.
        Assert.Equal("12.5", entries(1).Value)
        Assert.IsType(Of JObject)(entries(2).Value)
        Assert.Equal(6, CInt(CType(entries(2).Value, JObject)("size")))
        Assert.Null(entries(3).Value)
    End Sub

    <Fact>
    Public Sub ValuesAreWrittenBackAsTheyCame()
        Dim json = JsonConvert.SerializeObject(New List(Of WooCommerceOrderMetaDataEntry) From {
            New WooCommerceOrderMetaDataEntry("_sms_downloaded", "yes"),
            New WooCommerceOrderMetaDataEntry("pack", JObject.Parse("{""size"":6}"))})

        ' No id is written for entries built without one. The string and the JObject are written
        ' back in their original JSON shapes.
        Assert.Equal("[{""key"":""_sms_downloaded"",""value"":""yes""},{""key"":""pack"",""value"":{""size"":6}}]", json)
    End Sub

End Class
