' Holds a customer read from JSON, with the default address nested as a contact record.
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace ApiVersion2021_10
Public Class ShopifyOrderCustomer

    <JsonProperty("id")>
    Public Property ID As Long


    <JsonProperty("email")>
    Public Property EMail As String


    <JsonProperty("first_name")>
    Public Property FirstName As String


    <JsonProperty("last_name")>
    Public Property LastName As String


    <JsonProperty("phone")>
    Public Property Phone As String


    ''' <summary>
    ''' The TypeConverter attribute is read by component-model tools, not by JSON serialisation.
    ''' </summary>
    <JsonProperty("default_address")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public Property DefaultAddress As ShopifyOrderContact

End Class

End Namespace
