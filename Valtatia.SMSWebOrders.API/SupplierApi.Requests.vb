' Defines the private JSON payload shapes that SupplierApi exchanges with its service for
' products, companies, orders, order templates and specials. Most request classes pair a
' SessionKey with the IDs or entities for one operation. Every response class inherits ApiResponse
' and adds its result under a named property. The paged requests send LimitCount and LastID, and
' their responses return a LastID of the same name and type alongside the list. Because the
' classes are nested and Private, only SupplierApi code can build or read them.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Partial Public Class SupplierApi
    Implements IDisposable


#Region "Requests and responses"
    ' Used for PUT of a single product
    Partial Private Class SupplierProductPutRequest
        ''' <summary>
        ''' Unlike the other request classes in this region, this one declares no SessionKey, so the
        ''' serialized body holds the Product key and nothing else.
        ''' </summary>
        Public Property Product As Supplier_Product
    End Class

    ' Used for PUT of multiple products
    Private Class SupplierProductPutAllRequest
        ''' <summary>
        ''' Newtonsoft.Json writes property names such as SessionKey and Products as the JSON keys
        ''' by default, so renaming a property changes the payload the service receives.
        ''' </summary>
        Public Property SessionKey As String
        Public Property Products As List(Of Supplier_Product)
    End Class

    ' Used for GET of a single product given the ProductID
    Private Class SupplierProductGetRequest
        Public Property SessionKey As String
        Public Property ProductID As Integer
        ''' <summary>
        ''' A Boolean always has a value, so a request built without setting this flag still sends
        ''' false. Only the three product read requests carry this flag.
        ''' </summary>
        Public Property IncludeImage As Boolean
    End Class
    ' The Message JSON-property contains either the exception message if an exception occurred,
    ' or the JSON-string for the Product-object if the operation is successful
    Private Class SupplierProductGetResponse
        Inherits ApiResponse

        ''' <summary>
        ''' If the response has no Product key, deserialization leaves this property as Nothing, so
        ''' read it only after checking the result and the fields inherited from ApiResponse.
        ''' </summary>
        Public Property Product As Supplier_Product
    End Class

    ' Used for GET of the number of products available to the user
    Private Class SupplierProductGetAllCountRequest
        Public Property SessionKey As String
    End Class
    ' The Message JSON-property contains either the exception message if an exception occurred,
    ' or the JSON-string of the integer if the operation is successful
    Private Class SupplierProductGetAllCountResponse
        Inherits ApiResponse

        ''' <summary>
        ''' If the Count key is absent, this keeps the Integer default of 0, which looks the same as
        ''' a real count of zero.
        ''' </summary>
        Public Property Count As Integer
    End Class

    ' Used for GET of the products available to the user
    Private Class SupplierProductGetAllRequest
        Public Property SessionKey As String
        Public Property IncludeImage As Boolean
    End Class
    ' The Message JSON-property contains either the exception message if an exception occurred,
    ' or the JSON-string of the array of product JSON-objects if the operation is successful
    Private Class SupplierProductGetAllResponse
        Inherits ApiResponse

        Public Property Products As List(Of Supplier_Product)
    End Class
    ''' <summary>
    ''' LimitCount and LastID are plain Integers. If either is left unset, it is sent as 0.
    ''' </summary>
    Private Class SupplierProductGetAllLimitRequest
        Public Property SessionKey As String
        Public Property LimitCount As Integer
        Public Property LastID As Integer
        Public Property IncludeImage As Boolean
    End Class

    Private Class SupplierProductGetAllLimitResponse
        Inherits ApiResponse

        ''' <summary>
        ''' This has the same name and Integer type as the request's LastID, so a value returned
        ''' here can be copied into the next SupplierProductGetAllLimitRequest.
        ''' </summary>
        Public Property LastID As Integer
        Public Property Products As List(Of Supplier_Product)
    End Class

    ' Used for REMOVE of a single product given the ProductID
    Private Class SupplierProductRemoveRequest
        Public Property SessionKey As String
        Public Property ProductID As Integer
    End Class

    ' Used for REMOVE of multiple products given the ProductIDs
    Private Class SupplierProductRemoveListRequest
        Public Property SessionKey As String
        ''' <summary>
        ''' The list is serialized as a JSON array of integers. If it is left as Nothing, it is
        ''' written as null rather than an empty array, and duplicate IDs are sent exactly as given.
        ''' </summary>
        Public Property ProductIDs As List(Of Integer)
    End Class

    Private Class SupplierCompanyPutRequest
        Public Property SessionKey As String
        ''' <summary>
        ''' Company payloads carry no IncludeImage flag, so a company read request sends only the
        ''' session key and, where needed, an ID.
        ''' </summary>
        Public Property Company As Supplier_Company
    End Class

    Private Class SupplierCompanyPutAllRequest
        Public Property SessionKey As String
        Public Property Companies As List(Of Supplier_Company)
    End Class

    Private Class SupplierCompanyGetRequest
        Public Property SessionKey As String
        Public Property CompanyID As Integer
    End Class
    Private Class SupplierCompanyGetResponse
        Inherits ApiResponse

        Public Property Company As Supplier_Company
    End Class

    Private Class SupplierCompanyGetAllCountRequest
        Public Property SessionKey As String
    End Class
    Private Class SupplierCompanyGetAllCountResponse
        Inherits ApiResponse

        Public Property Count As Integer
    End Class

    Private Class SupplierCompanyGetAllRequest
        Public Property SessionKey As String
    End Class
    Private Class SupplierCompanyGetAllResponse
        Inherits ApiResponse

        Public Property Companies As List(Of Supplier_Company)
    End Class

    ''' <summary>
    ''' This mirrors the product paging request except that it has no IncludeImage flag. An unset
    ''' LimitCount or LastID is sent as 0.
    ''' </summary>
    Private Class SupplierCompanyGetAllLimitRequest
        Public Property SessionKey As String
        Public Property LimitCount As Integer
        Public Property LastID As Integer
    End Class
    Private Class SupplierCompanyGetAllLimitResponse
        Inherits ApiResponse

        ''' <summary>
        ''' This matches the request's LastID by name and type, so it can be fed into the next
        ''' SupplierCompanyGetAllLimitRequest.
        ''' </summary>
        Public Property LastID As Integer
        Public Property Companies As List(Of Supplier_Company)
    End Class

    Private Class SupplierCompanyRemoveRequest
        Public Property SessionKey As String
        Public Property CompanyID As Integer
    End Class

    Private Class SupplierCompanyRemoveListRequest
        Public Property SessionKey As String
        Public Property CompanyIDs As List(Of Integer)
    End Class
    Private Class SupplierOrderGetNewRequest
        Public Property SessionKey As String
    End Class

    Private Class SupplierOrderGetNewResponse
        Inherits ApiResponse
        ''' <summary>
        ''' Unlike the other collection results, which use List, orders arrive as an
        ''' SMSDataSource(Of Supplier_Order), so their JSON shape depends on how that type
        ''' deserializes.
        ''' </summary>
        Public Property Orders As SMSDataSource(Of Supplier_Order)
    End Class

    Private Class SupplierOrderRemoveRequest
        Public Property SessionKey As String
        Public Property OrderID As Integer
    End Class
    Private Class SupplierOrderRemoveListRequest
        Public Property SessionKey As String
        ''' <summary>
        ''' This takes the same form as the product and company removal lists: a null list is
        ''' written as null, and repeated IDs are not merged.
        ''' </summary>
        Public Property OrderIDs As List(Of Integer)
    End Class

    Private Class SupplierOrderTemplatePutRequest
        Public Property SessionKey As String
        ''' <summary>
        ''' A single template is sent under the OrderTemplate key, while the put-all variant below
        ''' sends a list under OrderTemplates.
        ''' </summary>
        Public Property OrderTemplate As Supplier_OrderTemplate
    End Class

    Private Class SupplierOrderTemplatePutAllRequest
        Public Property SessionKey As String
        Public Property OrderTemplates As List(Of Supplier_OrderTemplate)
    End Class

    Private Class SupplierOrderTemplateGetRequest
        Public Property SessionKey As String
        Public Property OrderTemplateID As Integer
    End Class
    Private Class SupplierOrderTemplateGetResponse
        Inherits ApiResponse

        Public Property OrderTemplate As Supplier_OrderTemplate
    End Class

    Private Class SupplierOrderTemplateGetAllRequest
        Public Property SessionKey As String
    End Class
    Private Class SupplierOrderTemplateGetAllResponse
        Inherits ApiResponse

        Public Property OrderTemplates As List(Of Supplier_OrderTemplate)
    End Class

    Private Class SupplierOrderTemplateRemoveRequest
        Public Property SessionKey As String
        Public Property OrderTemplateID As Integer
    End Class

    Private Class SupplierOrderTemplateRemoveListRequest
        Public Property SessionKey As String
        Public Property OrderTemplateIDs As List(Of Integer)
    End Class

    ''' <summary>
    ''' Specials follow the same put, get, get-all and remove pattern as order templates. In this
    ''' region neither has a count or paged variant.
    ''' </summary>
    Private Class SupplierSpecialPutRequest
        Public Property SessionKey As String
        Public Property Special As Supplier_Special
    End Class

    Private Class SupplierSpecialPutAllRequest
        Public Property SessionKey As String
        Public Property Specials As List(Of Supplier_Special)
    End Class

    Private Class SupplierSpecialGetRequest
        Public Property SessionKey As String
        Public Property SpecialID As Integer
    End Class
    Private Class SupplierSpecialGetResponse
        Inherits ApiResponse

        ''' <summary>
        ''' If the Special key is missing from the response, this stays Nothing.
        ''' </summary>
        Public Property Special As Supplier_Special
    End Class

    Private Class SupplierSpecialGetAllRequest
        Public Property SessionKey As String
    End Class
    Private Class SupplierSpecialGetAllResponse
        Inherits ApiResponse

        Public Property Specials As List(Of Supplier_Special)
    End Class

    Private Class SupplierSpecialRemoveRequest
        Public Property SessionKey As String
        Public Property SpecialID As Integer
    End Class

    Private Class SupplierSpecialRemoveListRequest
        Public Property SessionKey As String
        ''' <summary>
        ''' A list left as Nothing is written as null, and duplicate IDs pass through unchanged.
        ''' </summary>
        Public Property SpecialIDs As List(Of Integer)
    End Class
#End Region


End Class
