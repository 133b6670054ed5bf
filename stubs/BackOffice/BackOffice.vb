' Stand-in for the shop's back office (POS), which can't be had here. It answers the request files
' that AlreLor writes into the work folder, from a few rooms, coupons and items held in memory:
' mono BackOffice.exe <work folder>
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq

Module BackOffice

    ' Result codes as AlreLorService defines them.
    Const ERROR_ROOM_UNAVAILABLE As Integer = 2
    Const ERROR_COUPON_ERROR As Integer = 6
    Const ERROR_ORDER_INVALID_DETAIL As Integer = 30

    Private ReadOnly RequestName As New Regex("^(ccp|cic|cij|col|gri|gim)(\d{3})\.xml$", RegexOptions.IgnoreCase)
    Private ReadOnly SJIS As Encoding = Encoding.GetEncoding("shift_jis")

    Private Class Room
        Public Status As Integer
        Public EntryTime As Date
        Public UsageMinutes As Integer
        Public Numbers(3) As Integer
        Public Course As Integer
    End Class

    Private ReadOnly Rooms As New SortedDictionary(Of Integer, Room) From {{1, New Room}, {2, New Room}, {3, New Room}, {4, New Room}, {5, New Room}}

    Private ReadOnly Coupons As New Dictionary(Of String, Tuple(Of Integer, String)) From {
        {"QR-HALF", Tuple.Create(5, "半額クーポン")},
        {"QR-100", Tuple.Create(1, "100円引きクーポン")},
        {"QR-DRINK", Tuple.Create(7, "ドリンク1杯無料")}
    }

    Private ReadOnly Items As New Dictionary(Of String, Tuple(Of String, Integer)) From {
        {"4901", Tuple.Create("コーラ", 180)},
        {"4902", Tuple.Create("烏龍茶", 150)},
        {"4903", Tuple.Create("フライドポテト", 380)}
    }

    Private WorkPath As String

    Sub Main(args As String())
        WorkPath = If(args.Length > 0, args(0), "Work")
        Directory.CreateDirectory(WorkPath)
        Console.WriteLine("Back office stand-in on {0}", Path.GetFullPath(WorkPath))
        Do
            For Each file In Directory.GetFiles(WorkPath, "*.xml")
                Dim match = RequestName.Match(Path.GetFileName(file))
                If match.Success Then
                    Try
                        Answer(file, match.Groups(1).Value.ToLower(), match.Groups(2).Value)
                    Catch ex As IOException
                        Console.WriteLine("{0}: {1}", Path.GetFileName(file), ex.Message)
                    End Try
                End If
            Next
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Consumes one request, accepts it with the .acc file and writes the ret###.xml reply.
    ''' </summary>
    Private Sub Answer(file As String, kind As String, terminal As String)
        Dim request = XElement.Load(file)
        IO.File.Delete(file)
        Dim value = Function(name As String) CStr(request.Element(name))
        Dim code As Integer = 0
        Dim description As String = "正常終了"
        Dim data As New XElement("Data")

        Select Case kind
            Case "ccp"
                Dim coupon As Tuple(Of Integer, String) = Nothing
                If Coupons.TryGetValue(value("CouponQR"), coupon) Then
                    data.Add(New XElement("CouponCode", coupon.Item1), New XElement("CouponName", coupon.Item2))
                Else
                    code = ERROR_COUPON_ERROR : description = "このクーポンは使用できません"
                End If
            Case "gim"
                Dim item As Tuple(Of String, Integer) = Nothing
                If Items.TryGetValue(value("ItemCode"), item) Then
                    data.Add(New XElement("ItemCode", value("ItemCode")), New XElement("ItemName", item.Item1), New XElement("Price", item.Item2))
                Else
                    code = ERROR_ORDER_INVALID_DETAIL : description = "商品が登録されていません"
                End If
            Case "gri"
                Dim number As Integer
                If value("RoomNumber") = "" Then
                    For Each pair In Rooms
                        data.Add(New XElement("Room" & pair.Key.ToString("D4"), RoomFields(pair.Value)))
                    Next
                ElseIf Integer.TryParse(value("RoomNumber"), number) AndAlso Rooms.ContainsKey(number) Then
                    data.Add(RoomFields(Rooms(number)))
                Else
                    code = ERROR_ROOM_UNAVAILABLE : description = "部屋が登録されていません"
                End If
            Case Else
                Dim number As Integer
                Dim room As Room = Nothing
                Integer.TryParse(value("RoomNumber"), number)
                Rooms.TryGetValue(number, room)
                Dim numbers = {CInt(value("Type1Number")), CInt(value("Type2Number")), CInt(value("Type3Number")), CInt(value("Type4Number"))}
                If room Is Nothing OrElse (room.Status = 0) <> (kind = "cic") Then
                    code = ERROR_ROOM_UNAVAILABLE
                    description = If(room Is Nothing, "部屋が登録されていません", If(kind = "cic", "この部屋は使用中です", "この部屋は空室です"))
                ElseIf kind = "col" Then
                    For i = 0 To 3
                        room.Numbers(i) = Math.Max(0, room.Numbers(i) - numbers(i))
                    Next
                    If room.Numbers.Sum() = 0 Then Rooms(number) = New Room
                Else
                    If kind = "cic" Then
                        room.Status = 1
                        room.EntryTime = Date.Now
                        room.UsageMinutes = CInt(value("UsageMinutes"))
                        room.Course = CInt(value("Course"))
                    End If
                    For i = 0 To 3
                        room.Numbers(i) += numbers(i)
                    Next
                    data.Add(New XElement("ReceptionQR", $"{number:D4}{Date.Now:yyyyMMddHHmmss}"))
                    WriteReceipt(1, terminal, $"受付票{vbCrLf}部屋 {number:D4}{vbCrLf}入室 {room.EntryTime:yyyy/MM/dd HH:mm}{vbCrLf}人数 {String.Join("/", room.Numbers)}{vbCrLf}")
                    WriteReceipt(2, terminal, $"退室予定 {room.EntryTime.AddMinutes(room.UsageMinutes):yyyy/MM/dd HH:mm}{vbCrLf}ご利用ありがとうございます{vbCrLf}")
                End If
        End Select

        IO.File.WriteAllText(Path.Combine(WorkPath, $"{kind}{terminal}.acc"), "")
        Dim reply As New XElement("OrderResult",
            New XElement("ResultCode", code),
            New XElement("Description", description),
            New XElement("ProcessedTime", Date.Now.ToString("yyyyMMddHHmmss")),
            New XElement("ProcessedFile", Path.GetFileName(file)),
            data)
        Dim temp = Path.Combine(WorkPath, $"ret{terminal}.tmp")
        Dim target = Path.Combine(WorkPath, $"ret{terminal}.xml")
        reply.Save(temp)
        IO.File.Delete(target)
        IO.File.Move(temp, target)
        Console.WriteLine("{0} -> {1} {2}", Path.GetFileName(file), code, description)
    End Sub

    Private Function RoomFields(room As Room) As XElement()
        Dim occupied = room.Status <> 0
        Return {
            New XElement("Status", room.Status),
            New XElement("EntryTime", If(occupied, room.EntryTime.ToString("yyyyMMddHHmm"), "")),
            New XElement("UsageMinutes", room.UsageMinutes),
            New XElement("ExitTime", If(occupied, room.EntryTime.AddMinutes(room.UsageMinutes).ToString("yyyyMMddHHmm"), "")),
            New XElement("Type1Number", room.Numbers(0)),
            New XElement("Type2Number", room.Numbers(1)),
            New XElement("Type3Number", room.Numbers(2)),
            New XElement("Type4Number", room.Numbers(3)),
            New XElement("Course", room.Course)
        }
    End Function

    Private Sub WriteReceipt(index As Integer, terminal As String, text As String)
        IO.File.WriteAllText(Path.Combine(WorkPath, $"ReceptionReceipt{index}_{terminal}.txt"), text, SJIS)
    End Sub
End Module
