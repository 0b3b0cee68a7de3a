Imports Newtonsoft.Json
Imports Valtatia.Shopify.ApiVersion2023_10
Imports Xunit

Public Class EnumConverterTests

    <Fact>
    Public Sub ReadsJsonTextMemberNamesAndNull()
        Dim soOrder = JsonConvert.DeserializeObject(Of ShopifyOrder)(
            "{""id"":5,""financial_status"":""partially_paid"",""fulfillment_status"":null,""line_items"":[{""id"":1,""fulfillment_status"":""not_eligible""}]}")
        Dim sotTransaction = JsonConvert.DeserializeObject(Of ShopifyOrderTransaction)(
            "{""kind"":""CAPTURE"",""status"":""success"",""error_code"":""card_declined""}")
        Dim sfoOrder = JsonConvert.DeserializeObject(Of ShopifyFulfillmentOrder)(
            "{""id"":7,""status"":""in_progress"",""delivery_method"":{""id"":1,""delivery_method"":""pick_up""}}")

        Assert.Equal(ShopifyOrderFinancialStatusEnum.PartiallyPaid, soOrder.FinancialStatus)
        Assert.Equal(ShopifyOrderFulfillmentStatusEnum.None, soOrder.FulfillmentStatus)
        Assert.Equal(ShopifyOrderLineItemFulfillmentStatusEnum.NotEligible, soOrder.LineItems(0).FulfillmentStatus)
        Assert.Equal(ShopifyOrderTransactionKindEnum.Capture, sotTransaction.Kind)
        Assert.Equal(ShopifyOrderTransactionStatusEnum.Success, sotTransaction.Status)
        Assert.Equal(ShopifyOrderTransactionErrorCodeEnum.CardDeclined, sotTransaction.ErrorCode)
        Assert.Equal(ShopifyFulfillmentOrderStatusEnum.In_Progress, sfoOrder.Status)
        Assert.Equal(ShopifyFulfillmentOrderDeliveryMethodTypeEnum.PickUp, sfoOrder.DeliveryMethod.DeliveryMethod)
    End Sub

    <Fact>
    Public Sub UnknownTextReadsAsTheFallbackOrFails()
        Assert.Equal(ShopifyOrderTransactionErrorCodeEnum.UnknownError,
                     JsonConvert.DeserializeObject(Of ShopifyOrderTransaction)("{""kind"":""sale"",""error_code"":""new_code""}").ErrorCode)
        Assert.Equal(ShopifyOrderTransactionErrorCodeEnum.None,
                     JsonConvert.DeserializeObject(Of ShopifyOrderTransaction)("{""kind"":""sale"",""error_code"":null}").ErrorCode)
        Assert.Throws(Of JsonSerializationException)(
            Function() JsonConvert.DeserializeObject(Of ShopifyOrderTransaction)("{""kind"":""payout""}"))
    End Sub

    <Fact>
    Public Sub WritesJsonTextLowerCaseNamesAndNullForNone()
        Dim strJson = JsonConvert.SerializeObject(New ShopifyOrderTransaction With {
            .Kind = ShopifyOrderTransactionKindEnum.Capture, .Status = ShopifyOrderTransactionStatusEnum.Success})
        Dim strDeclined = JsonConvert.SerializeObject(New ShopifyOrderTransaction With {.ErrorCode = ShopifyOrderTransactionErrorCodeEnum.CardDeclined})
        Dim strOrder = JsonConvert.SerializeObject(New ShopifyOrder With {.FinancialStatus = ShopifyOrderFinancialStatusEnum.PartiallyRefunded})

        Assert.Contains("""kind"":""capture""", strJson)
        Assert.Contains("""status"":""success""", strJson)
        Assert.Contains("""error_code"":null", strJson)
        Assert.Contains("""error_code"":""card_declined""", strDeclined)
        Assert.Contains("""financial_status"":""partially_refunded""", strOrder)
        Assert.Contains("""fulfillment_status"":null", strOrder)
    End Sub

End Class
