Imports System.ServiceModel
Imports System.Threading.Tasks
Imports AlreLor.GH_Service
Imports Newtonsoft.Json.Linq

''' <summary>
''' Shares one ProgramFixture with RuleTests. xUnit runs the tests of one collection one after
''' another, so they never race on the shared work folder.
''' </summary>
<Collection("Program")>
Public Class JobTests

    Private ReadOnly Program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        Me.Program = program
    End Sub

    ''' <summary>
    ''' Each row gives the HTTP path, the request file prefix, the body, one element expected in the
    ''' request file, the reply Data, and a JSON path with its expected text. In the getRoomStatus
    ''' row the reply has no room number, so "0003" must come from the request's "3", padded to four
    ''' digits.
    ''' </summary>
    <Theory>
    <InlineData("validateCoupon", "ccp", "{""terminalID"":11,""couponQR"":""QR-5"",""memberCode"":""M001""}", "CouponQR", "QR-5", "<CouponCode>5</CouponCode><CouponName>Half</CouponName>", "couponCode", "5")>
    <InlineData("checkIn", "cic", "{""terminalID"":12,""roomNumber"":3,""memberCode"":""M001"",""memberName"":""Taro"",""memberType"":1,""underage"":0,""usageMinutes"":60,""type1Number"":2,""type2Number"":0,""type3Number"":0,""type4Number"":0,""course"":1}", "UsageMinutes", "60", "<ReceptionQR>Q3</ReceptionQR>", "receptionQR", "Q3")>
    <InlineData("join", "cij", "{""terminalID"":13,""roomNumber"":3,""type1Number"":1,""type2Number"":0,""type3Number"":0,""type4Number"":0}", "Type1Number", "1", "<ReceptionQR>Q4</ReceptionQR>", "receptionQR", "Q4")>
    <InlineData("leave", "col", "{""terminalID"":14,""roomNumber"":3,""type1Number"":3,""type2Number"":0,""type3Number"":0,""type4Number"":0}", "Type1Number", "3", "", "errorCode", "0")>
    <InlineData("getRoomStatus", "gri", "{""terminalID"":15,""roomNumber"":""3""}", "RoomNumber", "3", "<Status>1</Status>", "roomStatus[0].roomNumber", "0003")>
    <InlineData("getItem", "gim", "{""terminalID"":16,""itemCode"":""4901""}", "ItemCode", "4901", "<ItemCode>4901</ItemCode><ItemName>Cola</ItemName><Price>180</Price>", "price", "180")>
    Public Sub HttpPathAnswersWithTheBackOfficeReply(path As String, prefix As String, json As String, requestKey As String, requestValue As String, replyData As String, jsonPath As String, expected As String)
        ' Not awaited. The server holds the call until a reply file exists, so Answer has to run
        ' while the post is still pending.
        Dim response = ProgramFixture.Post(path, json)
        ' The terminal is read from the same JSON, so Answer waits for the right file: terminal 11
        ' gives ccp011.xml.
        Dim request = ProgramFixture.Answer(prefix, CInt(JObject.Parse(json)("terminalID")), 0, "OK", replyData)

        Assert.Equal(requestValue, request.Element(requestKey).Value)
        Assert.Equal(200, CInt(response.Result.StatusCode))
        Assert.Equal(expected, ProgramFixture.Body(response).SelectToken(jsonPath).ToString())
    End Sub

    <Fact>
    Public Sub WcfContractAnswersThroughTheConfiguredEndpoint()
        ' Uses the endpoint that App.config gave the fixture's host, so the client has the same
        ' binding and address as a terminal.
        Dim endpoint = Program.Host.Description.Endpoints(0)
        Dim factory As New ChannelFactory(Of IGHHostService)(endpoint.Binding, endpoint.Address)
        Dim channel = factory.CreateChannel()

        Assert.Equal(MainWindow.HOST_NAME, channel.GetVersion().HostName)
        Assert.InRange(channel.GetCurrentTime(), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        ' GetItem blocks until ret017.xml exists, so it runs on another thread while this thread
        ' plays the back office.
        Dim item = Task.Run(Function() channel.GetItem(New ItemInfo With {.TerminalID = 17, .ItemCode = "100"}))
        ProgramFixture.Answer("gim", 17, 0, "OK", "<ItemCode>100</ItemCode><ItemName>Tea</ItemName><Price>120</Price>")
        Assert.Equal("Tea", item.Result.ItemName)
        Assert.Equal(120, item.Result.Price)
        factory.Close()
    End Sub
End Class
