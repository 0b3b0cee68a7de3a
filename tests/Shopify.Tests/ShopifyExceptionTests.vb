Imports Valtatia.Shopify
Imports Valtatia.Shopify.ApiVersion2023_10
Imports Xunit

Public Class ShopifyExceptionTests

    <Fact>
    Public Sub ErrorStatusRaisesShopifyExceptionWithTheErrors()
        Using ssStore As New ShopifyStandIn
            Dim ex = Assert.Throws(Of ShopifyException)(Function() New ShopifyApi(ssStore.ApiUrl, ShopifyStandIn.ApiKey, ShopifyStandIn.ApiPassword).DownloadOrder(42))
            Assert.Equal(404, ex.HttpCode)
            Assert.Equal({"Not Found"}, ex.Errors)
        End Using
    End Sub

End Class
