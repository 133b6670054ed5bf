' Exposes kiosk operations (coupon check, check-in, join, leave, room status, item lookup) as a
' WCF service, and carries each one out by exchanging files with the back office in
' My.Settings.WorkPath. Every file-based operation runs the same three steps in order: WriteXml
' drops a request named {fid}{terminal:000}.xml, WaitForAccept waits for the matching .acc file,
' and ReadResult waits for ret{terminal:000}.xml, parses it and deletes it. File names carry the
' three-digit terminal ID, so calls from different terminals use separate files, while calls from
' one terminal share names. A zero result code fills the typed result, and any other code is
' passed through with its message.
Imports System.ServiceModel
Imports System.Xml

Namespace GH_Service
''' <summary>
''' Calls are not marshalled onto the window's UI thread, so the blocking waits inside each operation do
''' not freeze the window.
''' </summary>
<ServiceBehavior(UseSynchronizationContext:=False, IncludeExceptionDetailInFaults:=True)>
Public Class AlreLorService
    Implements IGHHostService

    Private _MasterDate As DateTime

    Private _Occupied As Boolean

    '-----------------------------------------------------------------------------------
    'コマンド結果定数
    '-----------------------------------------------------------------------------------
    Const ERROR_UNREGISTERED_CARD As Integer = 1
    Const ERROR_ROOM_UNAVAILABLE As Integer = 2
    ''' <summary>
    ''' Public while the other codes are private. Every operation here returns this code when either
    ''' the accept wait or the reply wait fails.
    ''' </summary>
    Public Const ERROR_OPERATION_TIMEOUT As Integer = 3
    Const ERROR_INVALID_CARD As Integer = 4
    Const ERROR_OES_ERROR As Integer = 5
    Const ERROR_COUPON_ERROR As Integer = 6
    Const ERROR_LOCKED As Integer = 7
    Const ERROR_BAD_CARD As Integer = 8
    Const ERROR_BAD_SESSION As Integer = 9
    Const ERROR_RENTALITEM_EXISTS As Integer = 11
    Const ERROR_REQUIRED As Integer = 12
    Const ERROR_MEMBER_ALREADY As Integer = 20
    Const ERROR_ORDER_INVALID_DETAIL As Integer = 30
    Const ERROR_UNREGISTERED_TABLE As Integer = 31
    ''' <summary>
    ''' This value also serves as the code for internal exceptions.
    ''' </summary>
    Const ERROR_FILE_UNDEFINED As Integer = 100
    Const ERROR_FILE_UNAVAILABLE As Integer = 101

#Region "uaid (Update Action ID"
    ''' <summary>
    ''' Each ID is the file-name prefix for one request type. With FID_CHECKIN and terminal 7,
    ''' WriteXml produces cic007.xml and WaitForAccept looks for cic007.acc.
    ''' </summary>
    Const FID_COUPON As String = "ccp"
    Const FID_CHECKIN As String = "cic"
    Const FID_JOINCI As String = "cij"
    Const FID_CHECKOUT As String = "coc"
    Const FID_LEAVECO As String = "col"
    Const FID_GETROOMINFO As String = "gri"
    Const FID_GETITEM As String = "gim"
    ''' <summary>
    ''' These are the three-letter prefixes that DeleteResultFile removes. The file name's first three
    ''' characters are searched for in this space-joined string. Only prefixes listed here are
    ''' cleaned up.
    ''' </summary>
    Private Shared AllTypes As String = String.Join(" ", {FID_COUPON, FID_CHECKIN, FID_CHECKOUT, FID_JOINCI, FID_GETITEM, FID_LEAVECO, FID_GETROOMINFO, "ret"})
#End Region
    ''' <summary>
    ''' Polls every 100 ms for up to 30 s for the .acc file that appears once the request has been
    ''' taken up. On timeout it clears this terminal's reply, .acc and receipt files before
    ''' returning False, and callers then report ERROR_OPERATION_TIMEOUT with the "did not respond"
    ''' message.
    ''' </summary>
    Private Function WaitForAccept(cmd As String, terminalID As Integer) As Boolean
        Debug.WriteLine("WaitForAccept")
        ' The deadline is fixed once as local-time ticks. The time check comes before each 100 ms
        ' sleep, so the last poll can land up to about 100 ms after the 30 s mark.
        Dim endT As Long = Date.Now.AddSeconds(30).Ticks
        Do Until Date.Now.Ticks > endT
            'ACCファイルが作成されたかチェック
            If System.IO.File.Exists(IO.Path.Combine(My.Settings.WorkPath, $"{cmd}{terminalID:000}.acc")) Then
                Return True
            End If
            System.Threading.Thread.Sleep(100)
        Loop
        Logger.WriteTrace("DEBUG", "WaitForAccept({0}, {1}) timeout", terminalID, cmd)
        DeleteResultFile(terminalID)
        DeleteReceiptFile(terminalID)
        Return False
    End Function

    ''' <summary>
    ''' 処理結果を読み込み
    ''' </summary>
    ''' <param name="status">結果ステータス</param>
    ''' <param name="msg">結果内容</param>
    ''' <param name="data">結果内部データ</param>
    Private Function ReadResult(ByRef status As Integer, ByRef msg As String, terminalID As Integer, ByRef data As Dictionary(Of String, String), Optional ByRef datalist As List(Of Dictionary(Of String, String)) = Nothing, Optional roomNo As String = "") As Boolean
        ' Waits for the reply file and fills status and msg, plus data for a plain reply or
        ' datalist for a multi-room one. It returns True only after a file was found and parsed.
        ' It returns False with status 8000 when no file appeared, and 9000 when the root
        ' selection gave nothing. Every caller maps a False return to ERROR_OPERATION_TIMEOUT, so
        ' 8000 and 9000 never leave this class.
        Logger.WriteTrace("DEBUG", "ReadResult")
        'RET***.XMLが作成されたかチェック
        ' The reply gets 60 s, counted separately from the 30 s accept wait, so one request can
        ' block its WCF call for about 90 s plus retries.
        Dim endT As Long = Date.Now.AddSeconds(60).Ticks
        Dim retExists As Boolean
        Dim retPath As String = IO.Path.Combine(My.Settings.WorkPath, $"ret{terminalID:000}.xml")
        Do Until Date.Now.Ticks > endT
            If System.IO.File.Exists(retPath) Then
                retExists = True
                Exit Do
            End If
            System.Threading.Thread.Sleep(100)
        Loop
        If retExists Then
            'RET***.xmlを読む
            Dim xml As New XmlDocument()
            Dim retry = 20
            ' The reply file can exist before the back office has finished writing it, so a failed
            ' load is retried up to 20 times, 200 ms apart, about 4 s in all. On the last pass the
            ' exception goes to the caller.
            For pass = 1 To retry
                Try
                    '0:ファイル読込が可能になるまで待つ
                    ' RET***.xmlファイルをロック無しで開く
                    Using fs As New System.IO.FileStream(
                                retPath, System.IO.FileMode.Open,
                                System.IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        'XMLファイルを読み込む
                        xml.Load(fs)
                        'ファイルを閉じる
                    End Using
                    Logger.WriteTrace("GCATCOMM", "response XML[{0}]", xml.OuterXml)
                    If pass > 1 Then
                        Logger.WriteTrace("DEBUG", "Retried ReadResult({0}/{1}) {2}", pass, retry, retPath)
                    End If
                    Exit For
                Catch ex As Exception
                    ' Only on the first failed load, the processes returned by
                    ' RestartManager.EnumerateProcessesUsingFiles for the reply file are logged by
                    ' name and PID, and each is disposed. A failure of that lookup is only logged,
                    ' and the retries continue.
                    If pass = 1 Then
                        Try
                            For Each p In RestartManager.EnumerateProcessesUsingFiles(New String() {retPath})
                                If p IsNot Nothing Then
                                    Logger.WriteTrace("DEBUG", "{0} is using by {1}(PID:{2})", retPath, p.ProcessName, p.Id)
                                    p.Dispose()
                                End If
                            Next
                        Catch exp As Exception
                            Logger.WriteTrace("ERR", exp.Message)
                        End Try
                    End If
                    If pass = retry Then
                        Throw ex
                    End If
                    System.Threading.Thread.Sleep(200)
                End Try
            Next

            ' ResultCode and Description must both be present. A missing element makes .InnerText
            ' throw, and a non-numeric code makes Integer.Parse throw. Such exceptions skip the
            ' deletes below, so the leftover files stay until the next WriteXml for the terminal
            ' clears them. GetRoomInfo and GetItem catch them, while the other operations let them
            ' reach WCF.
            Dim dataNode As XmlNode = xml.SelectSingleNode("/")
            If dataNode IsNot Nothing Then
                status = Integer.Parse(xml.SelectSingleNode("/OrderResult/ResultCode").InnerText)
                msg = xml.SelectSingleNode("/OrderResult/Description").InnerText.Trim()

                Dim processedTime As XmlNode = xml.SelectSingleNode("/OrderResult/ProcessedTime")
                Dim processedFile As XmlNode = xml.SelectSingleNode("/OrderResult/ProcessedFile")
                ' The longer log form is used when ProcessedFile exists, and that form also reads
                ' ProcessedTime.
                If processedFile IsNot Nothing Then
                    Logger.WriteTrace("DEBUG", "ReadResult({0}, {1}, {2}, data={3}:{4})",
                                         terminalID, processedTime.InnerText.Trim(),
                                         processedFile.InnerText.Trim(),
                                         status, msg)
                Else
                    Logger.WriteTrace("DEBUG", "ReadResult({0}, data={1}:{2})",
                                         terminalID, status, msg)
                End If
                ' A reply counts as multi-room if any element Room0001 to Room9999 exists under
                ' Data. The scan stops at the first hit, but a plain reply runs all 9999 XPath
                ' queries before falling through.
                Dim multiRoom As Boolean = False
                For roomIndex = 1 To 9999
                    Dim roomNode As XmlNode = xml.SelectSingleNode("/OrderResult/Data/Room" + roomIndex.ToString("D4"))
                    If roomNode IsNot Nothing Then multiRoom = True : Exit For
                Next
                If multiRoom = True Then
                    datalist = New List(Of Dictionary(Of String, String))
                    ' Gaps are skipped, so a reply with Room0001 and Room0005 yields two
                    ' dictionaries in that order. Each dictionary gets RoomNumber from the element
                    ' name ("0005") before the child values, so a child element also named
                    ' RoomNumber would make Add throw on the duplicate key.
                    For roomIndex = 1 To 9999
                        Dim roomNode As XmlNode = xml.SelectSingleNode("/OrderResult/Data/Room" + roomIndex.ToString("D4"))
                        If roomNode Is Nothing Then
                            Continue For
                        End If

                        ' data is replaced for each room, so after the loop it holds the last
                        ' room's entries. Those are the entries the ReceptionQR checks below
                        ' inspect.
                        data = New Dictionary(Of String, String)
                        If roomNode IsNot Nothing Then
                            data.Add("RoomNumber", roomIndex.ToString("D4"))
                            For Each dataChild As XmlNode In roomNode.ChildNodes
                                data.Add(dataChild.Name, dataChild.InnerText)
                            Next
                        End If
                        datalist.Add(data)
                    Next
                Else
                    ' Each child of Data becomes one key, and repeated element names make Add
                    ' throw. With no Data element, data is an empty dictionary rather than
                    ' Nothing. datalist is not touched here, so GetRoomInfo's empty list still has
                    ' Count = 0 afterwards.
                    Dim dataNode1 As XmlNode = xml.SelectSingleNode("/OrderResult/Data")
                    data = New Dictionary(Of String, String)
                    If dataNode1 IsNot Nothing Then
                        For Each dataChild As XmlNode In dataNode1.ChildNodes
                            data.Add(dataChild.Name, dataChild.InnerText)
                        Next
                    End If
                End If
                ' A ReceptionQR in the reply means the receipt texts
                ' ReceptionReceipt1_/2_{terminal:000}.txt are read as Shift_JIS, and the same
                ' Shift_JIS bytes are then Base64-encoded. For example, the text "ABC" gives bytes
                ' 41 42 43 and the string "QUJD". If a file is missing or unreadable, only an
                ' error is logged, the key stays absent, and callers return an empty string for
                ' it.
                If data.ContainsKey("ReceptionQR") Then
                    Try
                        Dim stream As New IO.StreamReader(My.Settings.WorkPath & "\ReceptionReceipt1_" & terminalID.ToString("D3") & ".txt",
                                                          System.Text.Encoding.GetEncoding("shift_jis"))
                        Dim result As String = stream.ReadToEnd()
                        stream.Close()
                        data("ReceptionPrePrintData") = Convert.ToBase64String(System.Text.Encoding.GetEncoding("shift_jis").GetBytes(result))
                    Catch ex As Exception
                        Logger.WriteTrace("ERR", "ReceptionPrePrintData set error:{0}", ex)
                    End Try
                End If
                ' The second receipt has its own Try, so a failure on the first file does not stop
                ' the second from being read.
                If data.ContainsKey("ReceptionQR") Then
                    Try
                        Dim stream As New IO.StreamReader(My.Settings.WorkPath & "\ReceptionReceipt2_" & terminalID.ToString("D3") & ".txt",
                                                      System.Text.Encoding.GetEncoding("shift_jis"))
                        Dim result As String = stream.ReadToEnd()
                        stream.Close()
                        data("ReceptionAfterPrintData") = Convert.ToBase64String(System.Text.Encoding.GetEncoding("shift_jis").GetBytes(result))
                    Catch ex As Exception
                        Logger.WriteTrace("ERR", "ReceptionAfterPrintData set error:{0}", ex)
                    End Try
                End If
                ' Deleting comes only after both receipts have been read, because
                ' DeleteReceiptFile removes the very .txt files those values are built from.
                DeleteResultFile(terminalID)
                DeleteReceiptFile(terminalID)

                Return True
            Else
                status = 9000
                msg = "処理結果を取得できません。"
                data = Nothing

                DeleteResultFile(terminalID)
                DeleteReceiptFile(terminalID)

                Return False
            End If
        Else
            ' Nothing is deleted on this path; data keeps whatever the caller passed in.
            status = 8000
            msg = "処理が時間内に完了しませんでした。"
            Return False
        End If

    End Function

    ''' <summary>
    ''' Xml名と指定されたデータテーブルをもとにXMLファイル作成
    ''' </summary>
    ''' <param name="filename">Xml名</param>
    ''' <param name="data">パラメータ</param>
    Private Sub WriteXml(filename As String, rootname As String, data As Dictionary(Of String, String))
        ' Writes the request as <rootname><key>value</key>…</rootname>, with elements in the
        ' dictionary's insertion order, and a Nothing value yields an empty element. The file is
        ' written under a leading underscore and renamed only after it has been closed. For
        ' example, "gri" and terminal 12 give _gri012.xml, which is then renamed to gri012.xml.
        Dim xtw As XmlTextWriter = Nothing
        Dim terminalID As Integer = 0
        Try
            ' If TerminalID is missing or not numeric, the error is logged and terminal 0 is used,
            ' so the files become names like ccp000.xml.
            terminalID = CInt(data("TerminalID"))
        Catch ex As Exception
            Logger.WriteTrace("ERR", "WriteXml terminalID error:{0}", ex)
        End Try
        ' Clearing the terminal's earlier replies, .acc files, pending requests and receipts first
        ' means the waits that follow only see files made after this point. Each matching file
        ' costs a 200 ms pause.
        DeleteResultFile(terminalID)
        DeleteReceiptFile(terminalID)

        Try
            ' The same name is rebuilt for the Move below, so both expressions must stay
            ' identical.
            xtw = New XmlTextWriter(IO.Path.Combine(My.Settings.WorkPath, $"_{filename}{terminalID:000}.xml"), System.Text.Encoding.UTF8)
            xtw.WriteStartDocument()
            xtw.WriteStartElement(rootname)
            For Each key In data.Keys
                xtw.WriteStartElement(key)
                xtw.WriteString(data(key))
                xtw.WriteEndElement()
            Next
            xtw.WriteEndElement()
        Finally
            If xtw IsNot Nothing Then xtw.Close()
        End Try
        ' File.Move fails if the target already exists. The DeleteResultFile call above normally
        ' removes such a file, because every request prefix is listed in AllTypes.
        System.IO.File.Move(IO.Path.Combine(My.Settings.WorkPath, $"_{filename}{terminalID:000}.xml"), IO.Path.Combine(My.Settings.WorkPath, $"{filename}{terminalID:000}.xml"))
    End Sub

    ''' <summary>
    ''' 応答XMLファイルを削除
    ''' </summary>
    Private Sub DeleteResultFile(terminalID As Integer)
        ' Scans the whole work folder and deletes each .xml or .acc file whose first three letters
        ' appear in AllTypes and whose next three characters equal the terminal ID. ret012.xml,
        ' cic012.acc and gri012.xml all match terminal 12. WriteXml's temporary files never match,
        ' because "_" does not occur in AllTypes.
        For Each f As IO.FileInfo In New System.IO.DirectoryInfo(My.Settings.WorkPath).GetFiles
            If (f.Extension.ToLower() = ".xml" OrElse f.Extension.ToLower() = ".acc") AndAlso AllTypes.IndexOf(f.Name.Substring(0, 3).ToLower) >= 0 Then
                ' CInt throws if those three characters are not a number, for example on a file
                ' named ret.xml. That exception leaves the scan and reaches the caller.
                If CInt(f.Name.Substring(3, 3)) = terminalID Then
                    Dim i As Integer
                    ' Up to five delete attempts are made, and the 200 ms pause comes before every
                    ' attempt, the first one included.
                    For i = 1 To 5
                        Try
                            Threading.Thread.Sleep(TimeSpan.FromMilliseconds(200))
                            f.Delete()
                            If i > 1 Then
                                Logger.WriteTrace("DEBUG", "  Retry Success")
                            End If
                        Catch ex As Exception
                            Logger.WriteTrace("DEBUG", "DeleteResultFile({0}, {1}/{2}, {3})", f.Name, i, 5, ex.Message)
                            Continue For
                        End Try
                        Exit For
                    Next
                    ' i is 6 only when all five attempts threw, because Exit For leaves i at the
                    ' number of the attempt that succeeded.
                    If i > 5 Then
                        Logger.WriteTrace("DEBUG", "  Retry Error")
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' レシートファイルを削除
    ''' </summary>
    Private Sub DeleteReceiptFile(terminalID As Integer)
        ' Deletes ReceptionReceipt*_{terminal:000}.txt files, matched without regard to case,
        ' using the same five-try, 200 ms loop as DeleteResultFile. Terminal 3 matches both
        ' receptionreceipt1_003.txt and ReceptionReceipt2_003.TXT.
        For Each f As IO.FileInfo In New System.IO.DirectoryInfo(My.Settings.WorkPath).GetFiles
            If (f.Extension.ToLower() = ".txt") AndAlso f.Name.ToLower().StartsWith("receptionreceipt") Then
                If f.Name.ToLower().EndsWith($"_{terminalID:000}.txt") Then
                    Dim i As Integer
                    For i = 1 To 5
                        Try
                            Threading.Thread.Sleep(TimeSpan.FromMilliseconds(200))
                            f.Delete()
                            If i > 1 Then
                                Logger.WriteTrace("DEBUG", "  Retry Success")
                            End If
                        Catch ex As Exception
                            Logger.WriteTrace("DEBUG", "DeleteResultFile({0}, {1}/{2}, {3})", f.Name, i, 5, ex.Message)
                            Continue For
                        End Try
                        Exit For
                    Next
                    If i > 5 Then
                        Logger.WriteTrace("DEBUG", "  Retry Error")
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' クーポン確認
    ''' </summary>
    ''' <param name="info">クーポン情報</param>
    ''' <returns>結果</returns>
    Public Function CheckCoupon(info As CouponInfo) As CouponResult Implements IGHHostService.CheckCoupon
        ' Sends ValidateCoupon with the terminal, coupon QR text and member code. On result 0 it
        ' returns CouponCode and CouponName from the reply, and missing keys give 0 and an empty
        ' name.
        Dim couponResult As New CouponResult
        Dim coupondic As New Dictionary(Of String, String) From {
            {"TerminalID", CStr(info.TerminalID)},
            {"CouponQR", info.CouponQR},
            {"MemberCode", info.MemberCode}
        }
        WriteXml(FID_COUPON, "ValidateCoupon", coupondic)

        Logger.WriteTrace("DEBUG", "Checkin MemberCode[{0}]", info.MemberCode)

        ' Two failures share ERROR_OPERATION_TIMEOUT but carry different messages: no .acc file
        ' within 30 s here, or no usable reply in ReadResult below.
        If Not WaitForAccept(FID_COUPON, info.TerminalID) Then
            couponResult.ErrorCode = ERROR_OPERATION_TIMEOUT
            couponResult.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim result As Integer
            Dim message As String = ""
            Dim data As Dictionary(Of String, String) = Nothing
            Dim datalist As List(Of Dictionary(Of String, String)) = Nothing


            If ReadResult(result, message, info.TerminalID, data, datalist) Then
                If result = 0 Then
                    Dim value As Integer = 0
                    Dim value2 As String = ""
                    couponResult.ErrorCode = 0
                    couponResult.ErrorMessage = ""
                    ' value is an Integer while the dictionary holds strings, so VB copies the
                    ' ByRef argument back with a conversion. The text "15" becomes 15, a missing
                    ' key becomes 0, and non-numeric text throws InvalidCastException, which is
                    ' not caught in this method.
                    couponResult.CouponCode = If(data.TryGetValue("CouponCode", value), value, 0)
                    couponResult.CouponName = If(data.TryGetValue("CouponName", value2), value2, "")

                Else
                    couponResult.ErrorCode = result
                    couponResult.ErrorMessage = message
                End If
            Else
                couponResult.ErrorCode = ERROR_OPERATION_TIMEOUT
                couponResult.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", couponResult.ErrorCode, couponResult.ErrorMessage)
        Return couponResult
    End Function

    ''' <summary>
    ''' チェックイン
    ''' </summary>
    ''' <param name="info">チェックイン情報</param>
    ''' <returns>結果</returns>
    Public Function Checkin(info As CheckinInfo) As CheckinResult Implements IGHHostService.Checkin
        ' Sends every CheckinInfo field as text under the CheckIn root. On success it returns the
        ' QR value and the two Base64 receipt strings that ReadResult built, each empty when the
        ' reply or the receipt file lacked it.
        Dim checkinResult As New CheckinResult
        Dim checkindic As New Dictionary(Of String, String) From {
            {"TerminalID", info.TerminalID.ToString},
            {"RoomNumber", info.RoomNumber.ToString},
            {"MemberCode", info.MemberCode},
            {"UsageMinutes", info.UsageMinutes.ToString},
            {"Type1Number", info.Type1Number.ToString},
            {"Type2Number", info.Type2Number.ToString},
            {"Type3Number", info.Type3Number.ToString},
            {"Type4Number", info.Type4Number.ToString},
            {"Course", info.Course.ToString},
            {"CouponCode", CStr(info.CouponCode)},
            {"CouponID", info.CouponID},
            {"AycdItemCode", info.AycdItemCode},
            {"AycdNumber", info.AycdNumber.ToString},
            {"ReservationID", info.ReservationID}
        }
        WriteXml(FID_CHECKIN, "CheckIn", checkindic)

        Logger.WriteTrace("DEBUG", "Checkin RoomNumber[{0}]", info.RoomNumber)

        If Not WaitForAccept(FID_CHECKIN, info.TerminalID) Then
            checkinResult.ErrorCode = ERROR_OPERATION_TIMEOUT
            checkinResult.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim result As Integer
            Dim message As String = ""
            Dim data As Dictionary(Of String, String) = Nothing
            Dim datalist As List(Of Dictionary(Of String, String)) = Nothing


            ' ReadResult has already deleted the receipt files when it returns True, so the print
            ' data can only be taken from data, not read from disk.
            If ReadResult(result, message, info.TerminalID, data, datalist) Then
                If result = 0 Then
                    Dim value As String = ""
                    checkinResult.ErrorCode = 0
                    checkinResult.ErrorMessage = ""
                    ' value is reused for all three lookups. A missing key sets it to Nothing, but
                    ' the If then returns "", so no Nothing reaches the result.
                    checkinResult.ReceptionPrePrintData = If(data.TryGetValue("ReceptionPrePrintData", value), value, "")
                    checkinResult.ReceptionAfterPrintData = If(data.TryGetValue("ReceptionAfterPrintData", value), value, "")
                    checkinResult.ReceptionQR = If(data.TryGetValue("ReceptionQR", value), value, "")

                Else
                    checkinResult.ErrorCode = result
                    checkinResult.ErrorMessage = message
                End If
            Else
                checkinResult.ErrorCode = ERROR_OPERATION_TIMEOUT
                checkinResult.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", checkinResult.ErrorCode, checkinResult.ErrorMessage)
        Return checkinResult
    End Function

    ''' <summary>
    ''' 追加チェックイン
    ''' </summary>
    ''' <param name="info">追加イン情報</param>
    Public Function JoinCheckin(info As JoinCheckinInfo) As JoinCheckinResult Implements IGHHostService.JoinCheckin
        ' Same exchange as Checkin under the Join root, with only the room, the four type counts
        ' and the Aycd fields sent. The reply is mapped the same way.
        Dim joincheckinResult As New JoinCheckinResult
        Dim joincheckindic As New Dictionary(Of String, String) From {
            {"TerminalID", info.TerminalID.ToString},
            {"RoomNumber", info.RoomNumber.ToString},
            {"Type1Number", info.Type1Number.ToString},
            {"Type2Number", info.Type2Number.ToString},
            {"Type3Number", info.Type3Number.ToString},
            {"Type4Number", info.Type4Number.ToString},
            {"AycdItemCode", info.AycdItemCode},
            {"AycdNumber", info.AycdNumber.ToString}
        }
        WriteXml(FID_JOINCI, "Join", joincheckindic)

        Logger.WriteTrace("DEBUG", "JoinCheckin RoomNumber[{0}]", info.RoomNumber)

        If Not WaitForAccept(FID_JOINCI, info.TerminalID) Then
            joincheckinResult.ErrorCode = ERROR_OPERATION_TIMEOUT
            joincheckinResult.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim result As Integer
            Dim message As String = ""
            Dim data As Dictionary(Of String, String) = Nothing
            Dim datalist As List(Of Dictionary(Of String, String)) = Nothing


            If ReadResult(result, message, info.TerminalID, data, datalist) Then
                If result = 0 Then
                    Dim value As String = ""
                    joincheckinResult.ErrorCode = 0
                    joincheckinResult.ErrorMessage = ""
                    joincheckinResult.ReceptionPrePrintData = If(data.TryGetValue("ReceptionPrePrintData", value), value, "")
                    joincheckinResult.ReceptionAfterPrintData = If(data.TryGetValue("ReceptionAfterPrintData", value), value, "")
                    joincheckinResult.ReceptionQR = If(data.TryGetValue("ReceptionQR", value), value, "")

                Else
                    joincheckinResult.ErrorCode = result
                    joincheckinResult.ErrorMessage = message
                End If
            Else
                joincheckinResult.ErrorCode = ERROR_OPERATION_TIMEOUT
                joincheckinResult.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", joincheckinResult.ErrorCode, joincheckinResult.ErrorMessage)
        Return joincheckinResult
    End Function

    ''' <summary>
    ''' チェックアウト
    ''' </summary>
    ''' <param name="info">チェックアウト情報</param>
    Public Function LeaveCheckout(info As LeaveCheckoutInfo) As LeaveCheckoutResult Implements IGHHostService.LeaveCheckout
        ' Sends the Leave root with the room and four type counts. Only the result code and
        ' message are returned, and any Data in the reply is ignored.
        Dim leavecheckoutResult As New LeaveCheckoutResult
        Dim leavecheckoutdic As New Dictionary(Of String, String) From {
            {"TerminalID", info.TerminalID.ToString},
            {"RoomNumber", info.RoomNumber.ToString},
            {"Type1Number", info.Type1Number.ToString},
            {"Type2Number", info.Type2Number.ToString},
            {"Type3Number", info.Type3Number.ToString},
            {"Type4Number", info.Type4Number.ToString}
        }
        WriteXml(FID_LEAVECO, "Leave", leavecheckoutdic)
        Logger.WriteTrace("DEBUG", "LeaveCheckout RoomNumber[{0}]", info.RoomNumber)
        If Not WaitForAccept(FID_LEAVECO, info.TerminalID) Then
            leavecheckoutResult.ErrorCode = ERROR_OPERATION_TIMEOUT
            leavecheckoutResult.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim result As Integer
            Dim message As String = ""
            Dim data As Dictionary(Of String, String) = Nothing
            Dim datalist As List(Of Dictionary(Of String, String)) = Nothing


            If ReadResult(result, message, info.TerminalID, data, datalist) Then
                If result = 0 Then
                    leavecheckoutResult.ErrorCode = 0
                    leavecheckoutResult.ErrorMessage = ""

                Else
                    leavecheckoutResult.ErrorCode = result
                    leavecheckoutResult.ErrorMessage = message
                End If
            Else
                leavecheckoutResult.ErrorCode = ERROR_OPERATION_TIMEOUT
                leavecheckoutResult.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", leavecheckoutResult.ErrorCode, leavecheckoutResult.ErrorMessage)
        Return leavecheckoutResult
    End Function

    ''' <summary>
    ''' 現在時刻を取得
    ''' </summary>
    Public Function GetCurrentTime() As Date Implements IGHHostService.GetCurrentTime
        ' Returns the host's local clock directly, with no file exchange and no waits.
        Return Date.Now
    End Function

    ''' <summary>
    ''' 部屋情報取得
    ''' </summary>
    ''' <param name="info">部屋情報取得情報</param>
    Public Function GetRoomInfo(info As RoomInfo) As RoomInfoList Implements IGHHostService.GetRoomInfo
        ' Asks for GetRoomStatus for info.RoomNumber and turns the reply into RoomInfoResult
        ' items: one item from data for a plain reply, or one per RoomNNNN element from datalist.
        ' Any exception, including XML and conversion failures, is logged and returned as
        ' ERROR_FILE_UNDEFINED with the host name and an internal-exception message instead of a
        ' fault.
        Dim roomInfoList As New RoomInfoList
        roomInfoList.RoomInfos = New List(Of RoomInfoResult)
        Try

            Dim getRoomInfodic As New Dictionary(Of String, String) From {
                {"TerminalID", CStr(info.TerminalID)},
                {"RoomNumber", info.RoomNumber}
            }
            WriteXml(FID_GETROOMINFO, "GetRoomStatus", getRoomInfodic)

            Logger.WriteTrace("DEBUG", "GetRoomInfo RoomNumber[{0}]", info.RoomNumber)

            If Not WaitForAccept(FID_GETROOMINFO, info.TerminalID) Then
                roomInfoList.ErrorCode = ERROR_OPERATION_TIMEOUT
                roomInfoList.ErrorMessage = "時間内に応答しませんでした。"
            Else
                Dim result As Integer
                Dim message As String = ""
                Dim data As Dictionary(Of String, String) = Nothing
                ' Created empty rather than left as Nothing. ReadResult replaces it only for
                ' multi-room replies, so Count = 0 below selects the single-room form.
                Dim datalist As New List(Of Dictionary(Of String, String))

                If ReadResult(result, message, info.TerminalID, data, datalist, info.RoomNumber) Then
                    If result = 0 Then

                        ' Status, UsageMinutes, the type counts and Course pass through this
                        ' Integer, so their text is converted on copy-back. Non-numeric text
                        ' throws InvalidCastException, which is caught below.
                        Dim value As Integer = 0
                        Dim value2 As String = ""
                        roomInfoList.ErrorCode = 0
                        roomInfoList.ErrorMessage = ""

                        If datalist.Count = 0 Then
                            Dim roomResult As New RoomInfoResult
                            ' The plain form does not report a room number of its own, so the
                            ' requested one is echoed back.
                            roomResult.RoomNumber = info.RoomNumber
                            roomResult.Status = If(data.TryGetValue("Status", value), value, 0)
                            ' StrToDate needs 14 characters, so appending "00" seconds makes only
                            ' a 12-character yyyyMMddHHmm value into a timestamp; any other length
                            ' gives the default. A missing key gives the same 0001-01-01T00:00:00Z
                            ' string that StrToDate returns for bad input.
                            roomResult.EntryTime = If(data.TryGetValue("EntryTime", value2), StrToDate(value2 & "00"), "0001-01-01T00:00:00Z")
                            roomResult.UsageMinutes = If(data.TryGetValue("UsageMinutes", value), value, 0)
                            roomResult.ExitTime = If(data.TryGetValue("ExitTime", value2), StrToDate(value2 & "00"), "0001-01-01T00:00:00Z")
                            roomResult.Type1Number = If(data.TryGetValue("Type1Number", value), value, 0)
                            roomResult.Type2Number = If(data.TryGetValue("Type2Number", value), value, 0)
                            roomResult.Type3Number = If(data.TryGetValue("Type3Number", value), value, 0)
                            roomResult.Type4Number = If(data.TryGetValue("Type4Number", value), value, 0)
                            roomResult.Course = If(data.TryGetValue("Course", value), value, 0)
                            roomResult.AycdType = If(data.TryGetValue("AycdType", value2), value2, 0)
                            If data.TryGetValue("AycdEndTime", value2) Then
                                roomResult.AycdEndTime = StrToDate(value2 & "00")
                            Else
                                roomResult.AycdEndTime = "0001-01-01T00:00:00Z"
                            End If

                            roomInfoList.RoomInfos.Add(roomResult)
                        Else
                            For Each dic In datalist
                                Dim room As New RoomInfoResult
                                ' The room number comes from the element name, so Room0012 is
                                ' reported as "0012". "0000" is only a fallback for a dictionary
                                ' without that key.
                                room.RoomNumber = If(dic.TryGetValue("RoomNumber", value2), value2, "0000")
                                room.Status = If(dic.TryGetValue("Status", value), value, 0)
                                room.EntryTime = If(dic.TryGetValue("EntryTime", value2), StrToDate(value2 & "00"), "0001-01-01T00:00:00Z")
                                room.UsageMinutes = If(dic.TryGetValue("UsageMinutes", value), value, 0)
                                room.ExitTime = If(dic.TryGetValue("ExitTime", value2), StrToDate(value2 & "00"), "0001-01-01T00:00:00Z")
                                room.Type1Number = If(dic.TryGetValue("Type1Number", value), value, 0)
                                room.Type2Number = If(dic.TryGetValue("Type2Number", value), value, 0)
                                room.Type3Number = If(dic.TryGetValue("Type3Number", value), value, 0)
                                room.Type4Number = If(dic.TryGetValue("Type4Number", value), value, 0)
                                room.Course = If(dic.TryGetValue("Course", value), value, 0)
                                room.AycdType = If(dic.TryGetValue("AycdType", value2), value2, 0)
                                If dic.TryGetValue("AycdEndTime", value2) Then
                                    room.AycdEndTime = StrToDate(value2 & "00")
                                Else
                                    room.AycdEndTime = "0001-01-01T00:00:00Z"
                                End If
                                roomInfoList.RoomInfos.Add(room)
                            Next
                        End If
                    Else
                        roomInfoList.ErrorCode = result
                        roomInfoList.ErrorMessage = message
                    End If
                Else
                    roomInfoList.ErrorCode = ERROR_OPERATION_TIMEOUT
                    roomInfoList.ErrorMessage = "時間内に処理が完了しませんでした。"
                End If
            End If
            Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", roomInfoList.ErrorCode, roomInfoList.ErrorMessage)

        Catch ex As Exception
            Logger.WriteTrace("ERR", ex.ToString)
            Logger.WriteTrace("ERR", "  Result=({0}, {1})", ERROR_FILE_UNDEFINED, MainWindow.HOST_NAME & "内部例外")
            Return New RoomInfoList With {
                .ErrorCode = ERROR_FILE_UNDEFINED,
                .ErrorMessage = MainWindow.HOST_NAME & "内部例外"
            }
        End Try
        Return roomInfoList
    End Function

    ''' <summary>
    ''' 文字列⇒日付
    ''' </summary>
    Function StrToDate(value As String) As String
        ' 長さチェック
        If value.Length <> 14 Then
            ' Any length other than 14 characters, and an input of all zeros below, gives the
            ' default 0001-01-01T00:00:00Z string instead of a sliced one.
            Return "0001-01-01T00:00:00Z"
        End If

        ' データチェック
        If value = "00000000000000" Then
            Return "0001-01-01T00:00:00Z"
        End If

        '戻り値を作成
        Dim ret As String
        ' Slices fixed positions without checking digits or ranges, and appends Z without
        ' converting the time zone. For example, "12345678901234" becomes "1234-56-78T90:12:34Z".
        ret = value.Substring(0, 4) & "-" & value.Substring(4, 2) & "-" & value.Substring(6, 2) & "T" & value.Substring(8, 2) & ":" & value.Substring(10, 2) & ":" & value.Substring(12, 2) & "Z"
        Return ret
    End Function
    ''' <summary>
    ''' 項目情報取得
    ''' </summary>
    ''' <param name="info">項目情報取得情報</param>
    Public Function GetItem(info As ItemInfo) As ItemResult Implements IGHHostService.GetItem
        ' Requests one item by ItemCode and returns its code, name and Price. Like GetRoomInfo, it
        ' turns any exception into ERROR_FILE_UNDEFINED with the host name and an
        ' internal-exception message. No datalist is passed, so only the plain Data form of the
        ' reply is read into the result.
        Dim itemResult As New ItemResult
        Try

            Dim getitemdic As New Dictionary(Of String, String) From {
                {"TerminalID", CStr(info.TerminalID)},
                {"ItemCode", info.ItemCode}
            }
            WriteXml(FID_GETITEM, "GetItem", getitemdic)

            Logger.WriteTrace("DEBUG", "GetItem ItemCode[{0}]", info.ItemCode)

            If Not WaitForAccept(FID_GETITEM, info.TerminalID) Then
                itemResult.ErrorCode = ERROR_OPERATION_TIMEOUT
                itemResult.ErrorMessage = "時間内に応答しませんでした。"
            Else
                Dim result As Integer
                Dim message As String = ""
                Dim data As Dictionary(Of String, String) = Nothing

                If ReadResult(result, message, info.TerminalID, data) Then
                    If result = 0 Then

                        Dim value As Integer = 0
                        Dim value2 As String = ""
                        itemResult.ErrorCode = 0
                        itemResult.ErrorMessage = ""
                        itemResult.ItemCode = If(data.TryGetValue("ItemCode", value2), value2, 0)
                        itemResult.ItemName = If(data.TryGetValue("ItemName", value2), value2, 0)
                        ' Price passes through the Integer value, so its text is converted to a
                        ' number on copy-back. A missing key gives 0, and non-numeric text throws
                        ' an exception that the Catch below handles.
                        itemResult.Price = If(data.TryGetValue("Price", value), value, 0)

                    Else
                        itemResult.ErrorCode = result
                        itemResult.ErrorMessage = message
                    End If
                Else
                    itemResult.ErrorCode = ERROR_OPERATION_TIMEOUT
                    itemResult.ErrorMessage = "時間内に処理が完了しませんでした。"
                End If
            End If
            Logger.WriteTrace("DEBUG", "GetItem  Result=({0}, {1})", itemResult.ErrorCode, itemResult.ErrorMessage)

        Catch ex As Exception
            Logger.WriteTrace("ERR", "GetItem:" & ex.ToString)
            Logger.WriteTrace("ERR", "  Result=({0}, {1})", ERROR_FILE_UNDEFINED, MainWindow.HOST_NAME & "内部例外")
            Return New ItemResult With {
                .ErrorCode = ERROR_FILE_UNDEFINED,
                .ErrorMessage = MainWindow.HOST_NAME & "内部例外"
            }
        End Try
        Return itemResult
    End Function

#Region "バージョン確認"
    ''' <summary>
    ''' バージョン情報取得
    ''' </summary>
    ''' <returns>結果</returns>
    Public Function GetVersion() As VersionInfo Implements IGHHostService.GetVersion
        ' Delegates to MainWindow.GetVersion, with no file exchange.
        Return MainWindow.GetVersion()
    End Function
#End Region
End Class
End Namespace
