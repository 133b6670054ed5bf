Imports System.Text
Imports Newtonsoft.Json.Linq

<Collection("Program")>
Public Class RuleTests

    ''' <summary>
    ''' Always room 5 with two people. Only the terminal varies, so each test has its own request
    ''' and reply files.
    ''' </summary>
    Private Shared Function CheckinJson(terminalID As Integer) As String
        Return "{""terminalID"":" & terminalID & ",""roomNumber"":5,""memberCode"":""M002"",""memberName"":""Hanako"",""memberType"":1,""underage"":0,""usageMinutes"":90,""type1Number"":1,""type2Number"":1,""type3Number"":0,""type4Number"":0,""course"":2}"
    End Function

    <Fact>
    Public Sub UnacceptedRequestAnswersPosTimeoutAndTheNextRequestStillGoesThrough()
        ' Nobody answers terminal 21. The test waits out the server's own timeout, which gives
        ' status 500, reason "POS timeout" and errorCode 3.
        Dim response = ProgramFixture.Post("getItem", "{""terminalID"":21,""itemCode"":""1""}")
        Assert.Equal(500, CInt(response.Result.StatusCode))
        Assert.StartsWith("POS timeout", response.Result.ReasonPhrase)
        Assert.Equal(3, CInt(ProgramFixture.Body(response)("errorCode")))

        ' The unanswered request file is cleared when the terminal asks again.
        response = ProgramFixture.Post("getItem", "{""terminalID"":21,""itemCode"":""2""}")
        ' Only the second request is answered. A reply of 120 shows the stale first file did not
        ' block it.
        ProgramFixture.Answer("gim", 21, 0, "OK", "<ItemCode>2</ItemCode><ItemName>Tea</ItemName><Price>120</Price>")
        Assert.Equal(120, CInt(ProgramFixture.Body(response)("price")))
    End Sub

    <Fact>
    Public Sub NonZeroResultCodeAndDescriptionReachTheTerminal()
        Dim response = ProgramFixture.Post("checkIn", CheckinJson(22))
        ' Result code 2 with a description. Both must pass through unchanged.
        ProgramFixture.Answer("cic", 22, 2, "満室です", "")
        Dim body = ProgramFixture.Body(response)
        Assert.Equal(2, CInt(body("errorCode")))
        Assert.Equal("満室です", CStr(body("errorMessage")))
    End Sub

    ''' <summary>
    ''' Rows in order: empty body, no roomNumber, non-numeric type1Number, no type4Number, no
    ''' memberCode, no terminalID, and no itemCode. The last argument is the file pattern that must
    ''' stay empty; the first row has no terminal, so it checks every cic file.
    ''' </summary>
    <Theory>
    <InlineData("checkIn", "", "cic*")>
    <InlineData("checkIn", "{""terminalID"":31,""memberCode"":""M"",""memberName"":""N"",""memberType"":1,""underage"":0,""usageMinutes"":60,""type1Number"":1,""type2Number"":0,""type3Number"":0,""type4Number"":0,""course"":1}", "*cic031*")>
    <InlineData("join", "{""terminalID"":32,""roomNumber"":3,""type1Number"":""one"",""type2Number"":0,""type3Number"":0,""type4Number"":0}", "*cij032*")>
    <InlineData("leave", "{""terminalID"":33,""roomNumber"":3,""type1Number"":1,""type2Number"":0,""type3Number"":0}", "*col033*")>
    <InlineData("validateCoupon", "{""terminalID"":34,""couponQR"":""QR-5""}", "*ccp034*")>
    <InlineData("getRoomStatus", "{""roomNumber"":""3""}", "*gri000*")>
    <InlineData("getItem", "{""terminalID"":36}", "*gim036*")>
    Public Sub MissingOrMalformedParameterIsRejectedWithoutARequestFile(path As String, json As String, requestFiles As String)
        Dim response = ProgramFixture.Post(path, json)
        Assert.Equal(400, CInt(response.Result.StatusCode))
        Assert.StartsWith("parameter error", response.Result.ReasonPhrase)
        ' The folder is shared by the whole collection, so the pattern is limited to this test's
        ' terminal.
        Assert.Empty(Directory.GetFiles(ProgramFixture.WorkPath, requestFiles))
    End Sub

    <Fact>
    Public Sub RoomStatusListsOneEntryARoomElement()
        ' An empty roomNumber asks for every room.
        Dim response = ProgramFixture.Post("getRoomStatus", "{""terminalID"":23,""roomNumber"":""""}")
        ' Two Room#### elements give two entries, numbered 0003 and 0012 from the element names.
        ProgramFixture.Answer("gri", 23, 0, "OK", "<Room0003><Status>1</Status><EntryTime>202612151030</EntryTime></Room0003><Room0012><Status>0</Status></Room0012>")
        Dim rooms = ProgramFixture.Body(response)("roomStatus")
        Assert.Equal({"0003", "0012"}, rooms.Select(Function(room) CStr(room("roomNumber"))))
        ' The twelve-digit yyyyMMddHHmm value becomes ISO text ending in Z.
        Assert.Equal("2026-12-15T10:30:00Z", CStr(rooms(0)("entryTime")))
        ' Room0012 has no EntryTime, so it shows the minimum date.
        Assert.Equal("0001-01-01T00:00:00Z", CStr(rooms(1)("entryTime")))
        Assert.Equal(1, CInt(rooms(0)("status")))
    End Sub

    <Fact>
    Public Sub CheckinReceiptsArePassedOnAsBase64OfShiftJis()
        Dim response = ProgramFixture.Post("checkIn", CheckinJson(24))
        ' The two receipt texts become ReceptionReceipt1_024.txt and ReceptionReceipt2_024.txt.
        ProgramFixture.Answer("cic", 24, 0, "OK", "<ReceptionQR>R5</ReceptionQR>", "受付票 5号室", "ご利用ありがとうございました")
        Dim body = ProgramFixture.Body(response)
        Dim sjis = Encoding.GetEncoding("shift_jis")
        Assert.Equal("R5", CStr(body("receptionQR")))
        ' The first receipt becomes receptionPrePrintData, and the second receptionAfterPrintData.
        Assert.Equal(Convert.ToBase64String(sjis.GetBytes("受付票 5号室")), CStr(body("receptionPrePrintData")))
        Assert.Equal(Convert.ToBase64String(sjis.GetBytes("ご利用ありがとうございました")), CStr(body("receptionAfterPrintData")))
        ' The receipt files are deleted after they are read.
        Assert.Empty(Directory.GetFiles(ProgramFixture.WorkPath, "ReceptionReceipt*_024.txt"))
    End Sub

    <Fact>
    Public Sub NonNumericPriceIsAnInternalError()
        Dim response = ProgramFixture.Post("getItem", "{""terminalID"":25,""itemCode"":""3""}")
        ' Price "free" is not an integer.
        ProgramFixture.Answer("gim", 25, 0, "OK", "<ItemCode>3</ItemCode><ItemName>Tea</ItemName><Price>free</Price>")
        Dim body = ProgramFixture.Body(response)
        ' Gives errorCode 100, with an errorMessage that names the host.
        Assert.Equal(100, CInt(body("errorCode")))
        Assert.Contains(MainWindow.HOST_NAME, CStr(body("errorMessage")))
    End Sub
End Class
