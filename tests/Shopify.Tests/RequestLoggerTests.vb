Imports System.Net
Imports Valtatia.Shopify
Imports Xunit

Public Class RequestLoggerTests

    <Fact>
    Public Sub SubmitLogRaisesRequestProcessedOnEveryLiveLogger()
        Dim lstFirst As New List(Of ProcessedRequest), lstSecond As New List(Of ProcessedRequest)
        Dim uriOrder As New Uri("http://127.0.0.1:8080/admin/api/2023-10/orders/5.json")

        Using rlFirst As New RequestLogger, rlSecond As New RequestLogger, rlFailing As New RequestLogger
            AddHandler rlFailing.RequestProcessed, Sub(s, e) Throw New InvalidOperationException
            AddHandler rlFirst.RequestProcessed, Sub(s, e) lstFirst.Add(e.Data)
            AddHandler rlSecond.RequestProcessed, Sub(s, e) lstSecond.Add(e.Data)

            RequestLogger.SubmitLog("PUT", uriOrder, "{""order"":{}}", HttpStatusCode.NotFound, "{""errors"":""Not Found""}")
            rlSecond.Dispose()
            RequestLogger.SubmitLog("GET", uriOrder, Nothing, HttpStatusCode.OK, "{}")
        End Using

        Assert.Equal(2, lstFirst.Count)
        Assert.Single(lstSecond)
        Dim prRequest = lstSecond(0)
        Assert.Equal("PUT", prRequest.RequestMethod)
        Assert.Equal(uriOrder, prRequest.RequestUri)
        Assert.Equal("{""order"":{}}", prRequest.RequestBody)
        Assert.Equal(HttpStatusCode.NotFound, prRequest.ResponseCode)
        Assert.Equal("{""errors"":""Not Found""}", prRequest.ResponseBody)
        Assert.Equal("GET", lstFirst(1).RequestMethod)
    End Sub

End Class
