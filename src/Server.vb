Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Public Class Server
    ''' <summary>
    ''' The listener is created by Start and stopped by Stop; OnRequested works on the listener
    ''' handed to it through AsyncState instead of reading this field.
    ''' </summary>
    Private listener As HttpListener
    ''' <summary>
    ''' Start, Stop and the whole handling of one request run under this lock, so requests are
    ''' processed one at a time. This also keeps the shared status fields below from being
    ''' overwritten by another request while one is being answered.
    ''' </summary>
    Private ReadOnly lockObj As Object = New Object
    Private GHService As GH_Service.AlreLorService = New GH_Service.AlreLorService
    ''' <summary>
    ''' HttpStatusCode and HttpStatusMessage hold the status for the request in progress.
    ''' OnRequested sets 200 before dispatch, a Proc function may change it to 400 (bad parameters)
    ''' or 500 (service timeout), and OnRequested copies it onto the response.
    ''' </summary>
    Dim HttpStatusCode As Integer = 0
    Dim HttpStatusMessage As String = ""
    ' Methods
    Public Sub Start()
        ' A fresh service object is made on every Start, replacing the one created with the field.
        GHService = New GH_Service.AlreLorService
        SyncLock lockObj
            Try
                Me.listener = New HttpListener()

                Dim port As String = My.Settings.StanbyPort
                If port = "80" Then
                    port = ""
                Else
                    port = ":" + port
                End If
                Me.listener.Prefixes.Add("http://*" + port + "/")
                Me.listener.Start()
                ' Only one accept is outstanding at a time. Each completion runs OnRequested,
                ' which starts the next accept, so requests are received in a chain.
                Me.listener.BeginGetContext(AddressOf Me.OnRequested, Me.listener)
            Catch exception As Exception
                ' Startup errors are only logged, not rethrown, so the caller gets no sign that
                ' the server is not listening.
                Logger.WriteTrace("ERR", "HTTPサーバーの起動に失敗しました:{0}", exception.ToString())
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stop needs Start to have created the listener first. Stopping completes the pending accept,
    ''' and OnRequested then sees IsListening as False and ends the chain.
    ''' </summary>
    Public Sub [Stop]()
        SyncLock lockObj
            Me.listener.Stop()
            Me.listener.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' This is the completion callback for BeginGetContext. It holds the lock across reading the
    ''' body, calling the service and writing the reply, then starts the next accept before
    ''' releasing it.
    ''' </summary>
    Public Sub OnRequested(ByVal result As IAsyncResult)
        SyncLock lockObj

            Debug.Assert(result IsNot Nothing, "result is not null.")

            Dim activeListener As HttpListener = CType(result.AsyncState, HttpListener)

            ' After Stop the callback still fires once. Returning here without calling
            ' BeginGetContext is what ends the accept chain.
            If (Not activeListener.IsListening) Then
                Logger.WriteTrace("DEBUG", "listening finished.")
                Return
            End If


            Logger.WriteTrace("DEBUG", "OnRequested start.")
            Logger.WriteTrace("DEBUG", "OnRequested result.IsCompleted:" & result.IsCompleted)
            Logger.WriteTrace("DEBUG", "OnRequested result.CompletedSynchronously:" & result.CompletedSynchronously)
            Logger.WriteTrace("DEBUG", "OnRequested listener.IsListening:" & activeListener.IsListening)

            ' These are declared outside the Try so the Catch can set a status and the Finally can
            ' close whatever was opened.
            Dim request As HttpListenerRequest = Nothing
            Dim response As HttpListenerResponse = Nothing

            Dim isr As System.IO.StreamReader = Nothing
            Dim osw As System.IO.StreamWriter = Nothing

            Dim operationName As String = ""
            Try
                Dim context As HttpListenerContext = activeListener.EndGetContext(result)
                Dim clientIP As String = Nothing

                request = context.Request
                response = context.Response
                clientIP = request.RemoteEndPoint.Address.ToString()
                Logger.WriteTrace("DEBUG", "clientIP[{0}]", clientIP)

                Logger.WriteTrace("DEBUG", "Headers:{0}", ToNameValueString(request.Headers))
                Logger.WriteTrace("DEBUG", "HeaderCnt:{0}", request.Headers.Count)
                If request.Headers.Count > 0 Then
                    For i As Integer = 0 To request.Headers.Count - 1
                        Logger.WriteTrace("DEBUG", "Header:{0}", request.Headers.Item(i))
                    Next
                End If
                'requestは入り口と同じもの

                '20190808 request Bodyを追加
                isr = New IO.StreamReader(request.InputStream)
                Logger.WriteTrace("DEBUG", "url:" & request.RawUrl)
                If request.RawUrl <> "" Then
                    ' The operation name is the text after the last slash. For "/api/checkIn",
                    ' LastIndexOf gives 4, so si is 5 and Substring(5, 7) yields "checkIn". A
                    ' query string stays part of the name, and a trailing slash yields "".
                    Dim si As Integer = request.RawUrl.LastIndexOf("/") + 1
                    Try
                        operationName = request.RawUrl.Substring(si, request.RawUrl.Length - si)
                    Catch ex As Exception
                        Logger.WriteTrace("ERR", "error:{0}", ex)
                    End Try
                End If

                Logger.WriteTrace("DEBUG", "url:{0}", operationName)
                ' The body is read as text through StreamReader's default encoding. It is read
                ' before the status reset and the dispatch, because every operation parses it.
                Dim body As String = isr.ReadToEnd()
                Logger.WriteTrace("DEBUG", "Request Body[{0}]", body)
                '20190808 Request Bodyの読み込みを追加
                'ログ書き出し

                Dim json As JObject = JsonConvert.DeserializeObject(body)
                'paramに正常値を設定しておく
                HttpStatusCode = 200
                ' The status fields keep their values from the previous request, so both are reset
                ' here. Without this, a 400 left over from an earlier call would make every Proc
                ' function return early with an empty body.
                HttpStatusMessage = ""
                Logger.WriteTrace("DEBUG", "req.HttpMethod:{0}", request.HttpMethod)

                ' procFlg goes False only for an unknown operation name. Then only 404 is set, no
                ' headers or body are written, and the Finally closes the response empty.
                Dim procFlg As Boolean = True
                ' An empty body skips dispatch and answers 400 with an empty body. A CORS
                ' preflight OPTIONS request normally has no body, so it also takes this branch and
                ' then gets 204 below. Operations are chosen by name only, whatever the HTTP
                ' method.
                If body <> "" Then
                    ' Names are matched case-sensitively. Each Proc function returns the response
                    ' JSON and may change the shared status fields.
                    Select Case operationName
                        Case "validateCoupon"
                            body = ProcValidateCoupon(json)
                        Case "checkIn"
                            body = ProcCheckIn(json)
                        Case "join"
                            body = ProcJoin(json)
                        Case "leave"
                            body = ProcLeave(json)
                        Case "getRoomStatus"
                            body = ProcGetRoomStatus(json)
                        Case "getItem"
                            body = ProcGetItem(json)
                        Case Else
                            procFlg = False
                            response.StatusCode = 404
                    End Select
                Else
                    'JSONの解析はしないが後処理の実施は行うため、再設定
                    HttpStatusCode = 400
                    HttpStatusMessage = "parameter error.パラメータエラー"
                End If
                'bodyにレスポンスを入れる

                If procFlg Then
                    ' Tabs and line breaks are stripped from the whole text, including inside
                    ' string values.
                    body = adjustText(body)
                    ' Passing False means no byte order mark is written before the JSON.
                    Dim responseEncoding As Encoding = New UTF8Encoding(False)
                    response.AddHeader("Content-Type", "application/json")
                    response.AddHeader("Access-Control-Allow-Origin", "*")
                    response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, OPTIONS")
                    ' HTTPヘッダのAccess_Control_Allow_Originキーに、この要求が有効なドメインを設定
                    response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept, Accept-Langage, Content-Langage, Authorization, X-Requested-With, X-Custom-Header")
                    ' ブラウザでContent-Typeヘッダーをjsonとして扱うことを許可する場合、Access-Control-Allow-Headersヘッダを設定する


                    If request.HttpMethod = "OPTIONS" Then
                        ' OPTIONS gets 204 with the CORS headers and no body, whatever status an
                        ' operation set.
                        response.StatusCode = 204
                        response.StatusDescription = ""
                    Else
                        ' The status is 200, or 400 from a parameter check (sent with an empty
                        ' body), or 500 when the service reported a timeout (sent together with
                        ' the result JSON).
                        response.StatusCode = HttpStatusCode
                        response.StatusDescription = HttpStatusMessage
                        ' The writer exists only once output has started. The Catch relies on this
                        ' to decide whether a status can still be set.
                        osw = New IO.StreamWriter(response.OutputStream, responseEncoding)
                        osw.Write(body)
                        osw.Flush()
                        Logger.WriteTrace("DEBUG", "Response Body[{0}]", body)
                    End If

                End If

            Catch ex As Exception
                Logger.WriteTrace("ERR", ex.ToString())
                ' The status is changed only if nothing has been written yet. Malformed body text
                ' raises a JsonException subtype, and valid JSON that is not an object, such as
                ' "[1]", fails the cast to JObject with InvalidCastException. Both give 400;
                ' anything else, including a throwing service call, gives 500.
                If osw Is Nothing AndAlso response IsNot Nothing Then response.StatusCode = If(TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidCastException, 400, 500)
            Finally
                Try
                    ' The writer is closed before the response so its buffered text reaches the
                    ' output stream. Close errors are only logged, so the next accept below is
                    ' still started.
                    If osw IsNot Nothing Then osw.Close()
                    If isr IsNot Nothing Then isr.Close()
                    If response IsNot Nothing Then response.Close()
                Catch ex As Exception
                    Logger.WriteTrace("ERR", ex.ToString())
                End Try
            End Try

            ' The next accept is started after every handled request, successful or not, so one
            ' failed request does not stop the server.
            activeListener.BeginGetContext(AddressOf Me.OnRequested, activeListener)

        End SyncLock
        Logger.WriteTrace("DEBUG", "OnRequested end")
    End Sub

    ''' <summary>
    ''' Same steps as the other Proc functions: convert the fields, treat any conversion error or
    ''' missing key as 400 and return "", otherwise call the service and build the JSON by hand.
    ''' String fields are assigned from tokens without conversion, so a missing key is caught by the
    ''' ContainsKey check, not only by an exception.
    ''' </summary>
    Private Function ProcValidateCoupon(ByVal json As JObject) As String
        Dim responseJson As String = ""

        Dim couponInfo As New GH_Service.CouponInfo
        Dim rtn As New GH_Service.CouponResult
        '暗黙の型変換などができなのがつらい
        Try
            couponInfo.TerminalID = CInt(json("terminalID"))
            couponInfo.CouponQR = json("couponQR")
            couponInfo.MemberCode = json("memberCode")
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcValidateCoupon Read json Error:{0}", ex.ToString)
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        If json.ContainsKey("terminalID") = False OrElse
           json.ContainsKey("couponQR") = False OrElse
           json.ContainsKey("memberCode") = False Then
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        ' An empty return together with 400 tells OnRequested to send a parameter error without
        ' contacting the service.
        If HttpStatusCode = 400 Then Return ""
        rtn = GHService.CheckCoupon(couponInfo)

        ' Numbers are inserted unquoted and strings inside quotes. ErrorCode 0, ErrorMessage "",
        ' CouponCode 12 and CouponName "A" give
        ' {"errorCode":0,"errorMessage":"","couponCode":12,"couponName":"A"}.
        responseJson = "{"
        Try
            responseJson += """errorCode"":" & rtn.ErrorCode & ","
            responseJson += """errorMessage"":""" & rtn.ErrorMessage & ""","
            responseJson += """couponCode"":" & rtn.CouponCode & ","
            responseJson += """couponName"":""" & rtn.CouponName & """"
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcValidateCoupon Write json Error:{0}", ex.ToString)
        End Try
        ' The closing brace is added even if building the fields threw, keeping whatever was
        ' appended before the exception.
        responseJson += "}"

        ' A timeout changes only the status. The JSON built above is still returned and sent with
        ' 500.
        If rtn.ErrorCode = GH_Service.AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        Return responseJson
    End Function

    ''' <summary>
    ''' Twelve keys are required. The coupon, reservation and Aycd fields after them are optional
    ''' and only logged as a warning when unreadable.
    ''' </summary>
    Private Function ProcCheckIn(ByVal json As JObject) As String
        Dim responseJson As String = ""

        Dim checkinInfo As New GH_Service.CheckinInfo
        Dim rtn As New GH_Service.CheckinResult
        '暗黙の型変換などができなのがつらい
        Try
            checkinInfo.TerminalID = CInt(json("terminalID"))
            checkinInfo.RoomNumber = CInt(json("roomNumber"))
            checkinInfo.MemberCode = json("memberCode")
            checkinInfo.MemberName = json("memberName")
            checkinInfo.MemberType = CInt(json("memberType"))
            checkinInfo.Underage = CInt(json("underage"))
            checkinInfo.UsageMinutes = json("usageMinutes")
            checkinInfo.Type1Number = CInt(json("type1Number"))
            checkinInfo.Type2Number = CInt(json("type2Number"))
            checkinInfo.Type3Number = CInt(json("type3Number"))
            checkinInfo.Type4Number = CInt(json("type4Number"))
            checkinInfo.Course = CInt(json("course"))
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcCheckIn:Read json Error:{0}", ex.ToString)
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        If json.ContainsKey("terminalID") = False OrElse
           json.ContainsKey("roomNumber") = False OrElse
           json.ContainsKey("memberCode") = False OrElse
           json.ContainsKey("memberName") = False OrElse
           json.ContainsKey("memberType") = False OrElse
           json.ContainsKey("underage") = False OrElse
           json.ContainsKey("usageMinutes") = False OrElse
           json.ContainsKey("type1Number") = False OrElse
           json.ContainsKey("type2Number") = False OrElse
           json.ContainsKey("type3Number") = False OrElse
           json.ContainsKey("type4Number") = False OrElse
           json.ContainsKey("course") = False Then
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        ' One Try covers all five optional fields, so a conversion failure on one skips every
        ' assignment after it. The status is left unchanged.
        Try
            checkinInfo.CouponCode = CInt(json("couponCode"))
            checkinInfo.CouponID = json("couponID")
            checkinInfo.AycdItemCode = json("aycdItemCode")
            checkinInfo.AycdNumber = CInt(json("aycdNumber"))
            checkinInfo.ReservationID = json("reservationID")
        Catch ex As Exception
            Logger.WriteTrace("WNG", "ProcCheckIn:Read parameter Warning:{0}", ex.ToString)
        End Try

        If HttpStatusCode = 400 Then Return ""
        ' The service is reached only when all twelve required keys are present and converted.
        rtn = GHService.Checkin(checkinInfo)

        responseJson = "{"
        Try
            responseJson += """errorCode"":" & rtn.ErrorCode & ","
            responseJson += """errorMessage"":""" & rtn.ErrorMessage & ""","
            ' The print data and QR values are written as quoted strings.
            responseJson += """receptionPrePrintData"":""" & rtn.ReceptionPrePrintData & ""","
            responseJson += """receptionAfterPrintData"":""" & rtn.ReceptionAfterPrintData & ""","
            responseJson += """receptionQR"":""" & rtn.ReceptionQR & """"
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcCheckIn:Write json Error:{0}", ex.ToString)
        End Try
        responseJson += "}"

        If rtn.ErrorCode = GH_Service.AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        Return responseJson
    End Function

    ''' <summary>
    ''' Six numeric keys are required. AycdItemCode and AycdNumber are optional, and any error
    ''' reading them is ignored without logging.
    ''' </summary>
    Private Function ProcJoin(ByVal json As JObject) As String
        Dim responseJson As String = ""

        Dim joinCheckinInfo As New GH_Service.JoinCheckinInfo
        Dim rtn As New GH_Service.JoinCheckinResult
        '暗黙の型変換などができなのがつらい
        Try
            joinCheckinInfo.TerminalID = CInt(json("terminalID"))
            joinCheckinInfo.RoomNumber = CInt(json("roomNumber"))
            joinCheckinInfo.Type1Number = CInt(json("type1Number"))
            joinCheckinInfo.Type2Number = CInt(json("type2Number"))
            joinCheckinInfo.Type3Number = CInt(json("type3Number"))
            joinCheckinInfo.Type4Number = CInt(json("type4Number"))
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcJoin:Read Json Error:{0}", ex.ToString)
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        If json.ContainsKey("terminalID") = False OrElse
           json.ContainsKey("roomNumber") = False OrElse
           json.ContainsKey("type1Number") = False OrElse
           json.ContainsKey("type2Number") = False OrElse
           json.ContainsKey("type3Number") = False OrElse
           json.ContainsKey("type4Number") = False Then
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        Try
            joinCheckinInfo.AycdItemCode = json("aycdItemCode")
            joinCheckinInfo.AycdNumber = json("aycdNumber")
        Catch ex As Exception
        End Try

        If HttpStatusCode = 400 Then Return ""
        ' The response has the same shape as the check-in response.
        rtn = GHService.JoinCheckin(joinCheckinInfo)

        responseJson = "{"
        Try
            responseJson += """errorCode"":" & rtn.ErrorCode & ","
            responseJson += """errorMessage"":""" & rtn.ErrorMessage & ""","
            responseJson += """receptionPrePrintData"":""" & rtn.ReceptionPrePrintData & ""","
            responseJson += """receptionAfterPrintData"":""" & rtn.ReceptionAfterPrintData & ""","
            responseJson += """receptionQR"":""" & rtn.ReceptionQR & """"
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcJoin:Write Json Error:{0}", ex.ToString)
        End Try
        responseJson += "}"

        If rtn.ErrorCode = GH_Service.AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        Return responseJson
    End Function

    ''' <summary>
    ''' Requires the same six keys as ProcJoin but has no optional fields. Its response carries only
    ''' errorCode and errorMessage.
    ''' </summary>
    Private Function ProcLeave(ByVal json As JObject) As String
        Dim responseJson As String = ""

        Dim leaveCheckoutInfo As New GH_Service.LeaveCheckoutInfo
        Dim rtn As New GH_Service.LeaveCheckoutResult
        '暗黙の型変換などができなのがつらい
        Try
            leaveCheckoutInfo.TerminalID = CInt(json("terminalID"))
            leaveCheckoutInfo.RoomNumber = CInt(json("roomNumber"))
            leaveCheckoutInfo.Type1Number = CInt(json("type1Number"))
            leaveCheckoutInfo.Type2Number = CInt(json("type2Number"))
            leaveCheckoutInfo.Type3Number = CInt(json("type3Number"))
            leaveCheckoutInfo.Type4Number = CInt(json("type4Number"))
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcLeave:Read Json Error:{0}", ex.ToString)
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        If json.ContainsKey("terminalID") = False OrElse
           json.ContainsKey("roomNumber") = False OrElse
           json.ContainsKey("type1Number") = False OrElse
           json.ContainsKey("type2Number") = False OrElse
           json.ContainsKey("type3Number") = False OrElse
           json.ContainsKey("type4Number") = False Then
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        If HttpStatusCode = 400 Then Return ""
        rtn = GHService.LeaveCheckout(leaveCheckoutInfo)

        responseJson = "{"
        Try
            responseJson += """errorCode"":" & rtn.ErrorCode & ","
            responseJson += """errorMessage"":""" & rtn.ErrorMessage & """"
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcLeave:Write Json Error:{0}", ex.ToString)
        End Try
        responseJson += "}"

        If rtn.ErrorCode = GH_Service.AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        Return responseJson
    End Function

    ''' <summary>
    ''' Only terminalID is required. roomNumber is optional and stays as the new RoomInfo set it
    ''' when it is absent or unreadable.
    ''' </summary>
    Private Function ProcGetRoomStatus(ByVal json As JObject) As String
        Dim responseJson As String = ""

        Dim roomInfo As New GH_Service.RoomInfo
        Dim rtn As New GH_Service.RoomInfoList
        '暗黙の型変換などができなのがつらい
        Try
            roomInfo.TerminalID = CInt(json("terminalID"))
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcGetRoomStatus:Read json Error:{0}", ex.ToString)
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        If json.ContainsKey("terminalID") = False Then
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        Try
            roomInfo.RoomNumber = json("roomNumber")
        Catch ex As Exception
        End Try

        If HttpStatusCode = 400 Then Return ""
        rtn = GHService.GetRoomInfo(roomInfo)

        responseJson = "{"
        Dim i As Integer
        Try
            responseJson += """errorCode"":" & rtn.ErrorCode & ","
            responseJson += """errorMessage"":""" & rtn.ErrorMessage & ""","
            responseJson += """roomStatus"": ["
            ' Room entries are listed only when ErrorCode is 0. Otherwise the reply holds
            ' "roomStatus": [].
            If rtn.ErrorCode = 0 Then
                i = 0
                For Each roomInfoResult As GH_Service.RoomInfoResult In rtn.RoomInfos
                    ' i counts the entries already written, so commas go between entries and never
                    ' before the first one.
                    If i > 0 Then
                        responseJson += ","
                    End If
                    i += 1
                    ' Room numbers are zero-padded to four digits as a string, so 12 becomes
                    ' "0012".
                    responseJson += "{""roomNumber"":""" & CInt(roomInfoResult.RoomNumber).ToString("D4") & ""","
                    responseJson += """status"":" & roomInfoResult.Status & ","
                    responseJson += """entryTime"": """ & roomInfoResult.EntryTime & ""","
                    responseJson += """usageMinutes"":" & roomInfoResult.UsageMinutes & ","
                    responseJson += """exitTime"": """ & roomInfoResult.ExitTime & ""","
                    responseJson += """type1Number"":" & roomInfoResult.Type1Number & ","
                    responseJson += """type2Number"":" & roomInfoResult.Type2Number & ","
                    responseJson += """type3Number"":" & roomInfoResult.Type3Number & ","
                    responseJson += """type4Number"":" & roomInfoResult.Type4Number & ","
                    responseJson += """course"":" & roomInfoResult.Course & ","
                    responseJson += """aycdType"":""" & roomInfoResult.AycdType & ""","
                    responseJson += """aycdEndTime"":""" & roomInfoResult.AycdEndTime & """}"
                Next
            End If
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcGetRoomStatus:Write json Error:{0}", ex.ToString)
        End Try
        ' The array and object are always closed, even after an exception in the loop.
        responseJson += "]}"

        If rtn.ErrorCode = GH_Service.AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        Return responseJson
    End Function

    Private Function ProcGetItem(ByVal json As JObject) As String
        Dim responseJson As String = ""

        Dim itemInfo As New GH_Service.ItemInfo
        Dim rtn As New GH_Service.ItemResult
        '暗黙の型変換などができなのがつらい
        Try
            ' These placeholders are overwritten when conversion succeeds. If a conversion throws,
            ' the status becomes 400 and the item is never sent to the service.
            itemInfo.TerminalID = 0
            itemInfo.TerminalID = CInt(json("terminalID"))
            itemInfo.ItemCode = "000000000000"
            itemInfo.ItemCode = CStr(json("itemCode"))
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcGetItem:Read json Error:{0}", ex.ToString)
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        If json.ContainsKey("terminalID") = False OrElse
           json.ContainsKey("itemCode") = False Then
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If


        If HttpStatusCode = 400 Then Return ""
        rtn = GHService.GetItem(itemInfo)

        responseJson = "{"
        Try
            responseJson += """errorCode"":" & rtn.ErrorCode & ","
            responseJson += """errorMessage"":""" & rtn.ErrorMessage & ""","
            responseJson += """itemCode"":""" & rtn.ItemCode & ""","
            responseJson += """itemName"":""" & rtn.ItemName & ""","
            ' price is written unquoted, as a number.
            responseJson += """price"":" & rtn.Price
        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcGetItem:Write json Error:{0}", ex.ToString)
        End Try
        responseJson += "}"

        If rtn.ErrorCode = GH_Service.AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        Return responseJson
    End Function

    ''' <summary>
    ''' The CrLf pair is removed before a lone CR, so
    ''' "a&lt;tab&gt;b&lt;CR&gt;&lt;LF&gt;c&lt;CR&gt;d" becomes "abcd". A lone LF is kept.
    ''' </summary>
    Private Function adjustText(ByVal text As String) As String
        text = Replace(text, vbTab, String.Empty)
        text = Replace(text, vbCrLf, String.Empty)
        text = Replace(text, vbCr, String.Empty)
        Return text
    End Function

    ''' <summary>
    ''' Produces text such as "Host:x, Accept:y" for logging. A key with several values shows them
    ''' comma-joined, as NameValueCollection.Item returns them.
    ''' </summary>
    Private Function ToNameValueString(ByVal nvc As Specialized.NameValueCollection) As String
        Return String.Join(", ", Array.ConvertAll(Of String, String)(nvc.AllKeys, _
            Function(key) [String].Format("{0}:{1}", key, nvc.Item(key))))
    End Function
End Class
