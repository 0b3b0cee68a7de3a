Imports Newtonsoft.Json.Linq
Imports Valtatia.WooCommerce
Imports WooCommerceStub
Imports Xunit

Public Class WooCommerceApiTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own WooStore on a free port, because xUnit builds a new class instance
    ''' for every test. The store is started in the constructor and disposed afterwards.
    ''' </summary>
    Private ReadOnly _store As WooStore

    Public Sub New()
        _store = New WooStore(Servers.FreePort(), "ck_1", "cs_1", "wpuser", "wppass")
        _store.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _store.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a client for the store using the key and secret the store was created with. The
    ''' access method defaults to the auth header, and the fifth argument is TimeSpan.Zero.
    ''' </summary>
    Private Function Api(Optional access As WooCommerceAccessMethod = WooCommerceAccessMethod.WPJsonWithAuthHeader) As WooCommerceApi
        Return New WooCommerceApi(_store.Prefix, "ck_1", "cs_1", access, TimeSpan.Zero) With {.Timeout = TimeSpan.FromSeconds(10)}
    End Function

    ''' <summary>
    ''' Returns what the store actually holds for the given id in a named collection, so tests check
    ''' the server side rather than the client's own objects.
    ''' </summary>
    Private Function Held(name As String, id As Integer) As JObject
        Return _store.Items(name).Single(Function(o) CInt(o("id")) = id)
    End Function

    <Fact>
    Public Async Function MissingOrderRaisesWooCommerceException() As Task
        ' A 404 from the store becomes a WooCommerceException that carries the store's error code,
        ' status and message.
        Dim ex = Await Assert.ThrowsAsync(Of WooCommerceException)(Function() Api().DownloadOrderAsync(42))
        Assert.Equal("woocommerce_rest_shop_order_invalid_id", ex.Code)
        Assert.Equal(404, ex.StatusCode)
        Assert.StartsWith("Invalid ID", ex.Message)
    End Function

    <Fact>
    Public Async Function OrdersAreReadOverAllPagesAfterTheLastId() As Task
        ' Seeds six orders; all are on-hold except id 4, which is processing.
        _store.Seed("{""orders"":[" & String.Join(",", Enumerable.Range(1, 6).Select(Function(i) $"{{""id"":{i},""status"":""{If(i = 4, "processing", "on-hold")}""}}")) & "]}")
        Dim api = Me.Api(WooCommerceAccessMethod.WPJsonWithQueryAuth)
        api.OrderDownloadChunkSize = 2
        ' With arguments -1 and 1, the on-hold orders after id 1 come back across pages of 2: 2,
        ' 3, 5 and 6 (4 is processing). Passing 3 instead of -1 stops after three orders: 2, 3 and
        ' 5.
        Dim orders = Await api.DownloadOrdersAsync(-1, 1, Nothing, "on-hold")
        Assert.Equal({2, 3, 5, 6}, orders.Select(Function(o) o.ID))
        Assert.Equal({2, 3, 5}, (Await api.DownloadOrdersAsync(3, 1, Nothing, "on-hold")).Select(Function(o) o.ID))
    End Function

    <Fact>
    Public Sub SetOrderStatusChangesTheStoredOrder()
        _store.Seed("{""orders"":[{""id"":7,""status"":""on-hold""}]}")
        Api().SetOrderStatus(7, "completed")
        Assert.Equal("completed", CStr(Held("orders", 7)("status")))
    End Sub

    <Fact>
    Public Sub UpdateOrderLinesSendsTotalsAndDeletesDroppedFees()
        _store.Seed("{""orders"":[{""id"":8,""status"":""processing"",""line_items"":[{""id"":1,""quantity"":2,""total"":""10.00""}]," &
                    """fee_lines"":[{""id"":5,""name"":""Card fee"",""total"":""1.50"",""tax_class"":""""},{""id"":6,""name"":""Packing"",""total"":""2.00"",""tax_class"":""""}]}]}")
        Dim api = Me.Api()
        Dim order = api.DownloadOrder(8)
        ' The line total is lowered to 7.5 and the Card fee is dropped locally. UpdateOrderLines
        ' must then send the new total and delete fee 5 on the store, leaving only fee 6.
        order.LineItems(0).LineTotalEx = 7.5D
        order.FeeLines.RemoveAll(Function(f) f.Name = "Card fee")
        api.UpdateOrderLines(order)
        Dim stored = Held("orders", 8)
        ' The total is sent as "7.5", not padded to two decimals.
        Assert.Equal("7.5", CStr(stored("line_items")(0)("total")))
        Assert.Equal({6}, stored("fee_lines").Select(Function(f) CInt(f("id"))))
    End Sub

    <Fact>
    Public Async Function VariationBatchCreatesUpdatesAndDeletes() As Task
        _store.Seed("{""products"":[{""id"":20,""type"":""variable"",""status"":""publish"",""variations"":[21,22]}]," &
                    """variations"":[{""id"":21,""parent_id"":20,""sku"":""A"",""regular_price"":""1.00""},{""id"":22,""parent_id"":20,""sku"":""B"",""regular_price"":""2.00""}]}")
        Dim api = Me.Api()
        ' Variation A is downloaded and repriced to 1.25. In a single sync call it is sent as an
        ' update, C is created and 22 (B) is deleted.
        Dim existing = (Await api.DownloadProductVariationsAsync(20)).Single(Function(v) v.Code = "A")
        existing.RegularPrice = 1.25D
        ' The lists are, in order, variations to create, variations to update and ids to delete.
        Dim result = Await api.SyncProductVariationAsync(20, New List(Of WooCommerceProductVariation) From {New WooCommerceProductVariation With {.Code = "C", .RegularPrice = 3D}},
                                                         New List(Of WooCommerceProductVariation) From {existing}, New List(Of Integer) From {22})
        Dim newId = result.Created.Single().ID.Value
        Dim after = Await api.DownloadProductVariationsAsync(20)
        Assert.Equal({"A", "C"}, after.OrderBy(Function(v) v.Code).Select(Function(v) v.Code))
        Assert.Equal(1.25D, after.Single(Function(v) v.Code = "A").RegularPrice)
        Assert.All(after, Sub(v) Assert.Equal(20, v.ParentID))
        ' The parent's variations list must end as 21 followed by the new id, so 22 is dropped and
        ' the created variation is appended.
        Assert.Equal({21, newId}, Held("products", 20)("variations").Select(Function(i) CInt(i)))
    End Function

    <Fact>
    Public Async Function VariationBatchItemErrorIsRaised() As Task
        _store.Seed("{""products"":[{""id"":30,""type"":""variable"",""variations"":[]}]}")
        ' Deleting id 99, which does not exist, makes the batch report an item error. That error
        ' is raised as a WooCommerceException with the item's code, while Nothing is passed for
        ' the create and update lists.
        Dim ex = Await Assert.ThrowsAsync(Of WooCommerceException)(Function() Api().SyncProductVariationAsync(30, Nothing, Nothing, New List(Of Integer) From {99}))
        Assert.Equal("woocommerce_rest_product_variation_invalid_id", ex.Code)
    End Function

End Class
