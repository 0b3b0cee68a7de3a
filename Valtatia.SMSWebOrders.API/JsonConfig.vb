' Builds Json.NET settings that leave default and null values out when serializing.
Imports Newtonsoft.Json

Friend NotInheritable Class JsonConfig
    Public Shared Function GetSettings() As JsonSerializerSettings
        ' DefaultValueHandling.Ignore drops an Integer 0 or a Boolean False as well as Nothing.
        Return New JsonSerializerSettings With
                        {
                            .DefaultValueHandling = DefaultValueHandling.Ignore,
                            .NullValueHandling = NullValueHandling.Ignore
                        }
    End Function
End Class
