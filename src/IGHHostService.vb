Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace GH_Service

    ''' <summary>
    ''' 受付端末向けサービス契約
    ''' </summary>
    <ServiceContract()>
    Public Interface IGHHostService
        ''' <summary>
        ''' Over HTTP the matching job validateCoupon writes a ccp request file named with the
        ''' terminal in three digits. TerminalID 11 gives ccp011.xml, and CouponCode and CouponName
        ''' are then taken from the back office reply.
        ''' </summary>
        <OperationContract()> Function CheckCoupon(info As CouponInfo) As CouponResult
        ''' <summary>
        ''' The HTTP job checkIn sends this data as a cic request file. The tests show that a body
        ''' without roomNumber is rejected before any file is written, and that the reply's
        ''' ReceptionQR and two receipt texts come back.
        ''' </summary>
        <OperationContract()> Function Checkin(info As CheckinInfo) As CheckinResult
        ''' <summary>
        ''' Travels as a cij request file. Over HTTP a non-numeric type count is rejected with no
        ''' file written.
        ''' </summary>
        <OperationContract()> Function JoinCheckin(info As JoinCheckinInfo) As JoinCheckinResult
        ''' <summary>
        ''' Travels as a col request file. Over HTTP all four type counts must be present, or the
        ''' request is rejected.
        ''' </summary>
        <OperationContract()> Function LeaveCheckout(info As LeaveCheckoutInfo) As LeaveCheckoutResult
        ''' <summary>
        ''' Answered locally. The tests expect a time within a minute of the test machine's clock.
        ''' </summary>
        <OperationContract()> Function GetCurrentTime() As Date
        ''' <summary>
        ''' An empty RoomInfo.RoomNumber asks for every room. Over HTTP a body without terminalID is
        ''' rejected, and the test checks that no gri000 file appears.
        ''' </summary>
        <OperationContract()> Function GetRoomInfo(info As RoomInfo) As RoomInfoList
        ''' <summary>
        ''' Returns only after the back office writes the reply for the terminal. The WCF test
        ''' writes gim017.xml for terminal 17 and waits for ret017.xml.
        ''' </summary>
        <OperationContract()> Function GetItem(info As ItemInfo) As ItemResult
        ''' <summary>
        ''' Answered locally, with MainWindow.HOST_NAME as HostName, as the WCF test checks.
        ''' </summary>
        <OperationContract()> Function GetVersion() As VersionInfo
    End Interface

    ''' <summary>
    ''' Data member names default to the property names, so renaming any property here changes the
    ''' wire format that existing terminals send and read.
    ''' </summary>
    <DataContract()>
    Public Class CouponInfo
        ''' <summary>
        ''' The terminal number becomes the three-digit suffix of the request and reply file names,
        ''' so each terminal has its own exchange in the work folder.
        ''' </summary>
        <DataMember()> Public Property TerminalID As Integer
        ''' <summary>
        ''' Copied into the CouponQR element of the request file, as the coupon test row checks.
        ''' </summary>
        <DataMember()> Public Property CouponQR As String
        ''' <summary>
        ''' Over HTTP a body without memberCode is rejected.
        ''' </summary>
        <DataMember()> Public Property MemberCode As String
    End Class

    <DataContract()>
    Public Class CouponResult
        ''' <summary>
        ''' Zero means success. Per the tests, a nonzero back office ResultCode and its Description
        ''' arrive as ErrorCode and ErrorMessage, 3 means the request was never answered, and 100
        ''' means a reply value could not be read.
        ''' </summary>
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        <DataMember()> Public Property CouponCode As Integer
        <DataMember()> Public Property CouponName As String
    End Class

    <DataContract()>
    Public Class CheckinInfo
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property RoomNumber As Integer
        <DataMember()> Public Property MemberCode As String
        <DataMember()> Public Property MemberName As String
        <DataMember()> Public Property MemberType As Integer
        <DataMember()> Public Property Underage As Integer
        <DataMember()> Public Property UsageMinutes As Integer
        ''' <summary>
        ''' Type1Number to Type4Number are four separate counts, each copied to a request element of
        ''' the same name.
        ''' </summary>
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
        <DataMember()> Public Property Course As Integer
        <DataMember()> Public Property CouponCode As Integer
        <DataMember()> Public Property CouponID As String
        <DataMember()> Public Property AycdItemCode As String
        <DataMember()> Public Property AycdNumber As Integer
        <DataMember()> Public Property ReservationID As String
    End Class

    <DataContract()>
    Public Class CheckinResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        ''' <summary>
        ''' In the HTTP response this is the first receipt file as Base64 of its Shift_JIS bytes,
        ''' and ReceptionAfterPrintData is the second. Both files are deleted once read.
        ''' </summary>
        <DataMember()> Public Property ReceptionPrePrintData As String
        <DataMember()> Public Property ReceptionAfterPrintData As String
        ''' <summary>
        ''' Taken from the ReceptionQR element of the reply.
        ''' </summary>
        <DataMember()> Public Property ReceptionQR As String
    End Class

    <DataContract()>
    Public Class JoinCheckinInfo
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property RoomNumber As Integer
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
        <DataMember()> Public Property AycdItemCode As String
        <DataMember()> Public Property AycdNumber As Integer
    End Class

    <DataContract()>
    Public Class JoinCheckinResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        <DataMember()> Public Property ReceptionPrePrintData As String
        <DataMember()> Public Property ReceptionAfterPrintData As String
        <DataMember()> Public Property ReceptionQR As String
    End Class

    <DataContract()>
    Public Class LeaveCheckoutInfo
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property RoomNumber As Integer
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
    End Class

    <DataContract()>
    Public Class LeaveCheckoutResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
    End Class

    <DataContract()>
    Public Class RoomInfo
        <DataMember()> Public Property TerminalID As Integer
        ''' <summary>
        ''' A string so that empty can mean all rooms. "3" asks for room 3, whose RoomNumber comes
        ''' back as "0003".
        ''' </summary>
        <DataMember()> Public Property RoomNumber As String
    End Class

    <DataContract()>
    Public Class RoomInfoList
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        ''' <summary>
        ''' One entry for each Room#### element of the reply, in the order the elements appear.
        ''' </summary>
        <DataMember()> Public Property RoomInfos As List(Of RoomInfoResult)
    End Class

    <DataContract()>
    Public Class RoomInfoResult
        ''' <summary>
        ''' Four digits taken from the element name, so Room0012 gives "0012".
        ''' </summary>
        <DataMember()> Public Property RoomNumber As String
        <DataMember()> Public Property Status As Integer
        ''' <summary>
        ''' The reply carries yyyyMMddHHmm. The HTTP response shows it as ISO text ending in Z, and
        ''' a room without EntryTime shows the minimum date.
        ''' </summary>
        <DataMember()> Public Property EntryTime As String
        <DataMember()> Public Property UsageMinutes As Integer
        <DataMember()> Public Property ExitTime As String
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
        <DataMember()> Public Property Course As Integer
        <DataMember()> Public Property AycdType As String
        <DataMember()> Public Property AycdEndTime As String
    End Class

    <DataContract()>
    Public Class ItemInfo
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property ItemCode As String
    End Class

    <DataContract()>
    Public Class ItemResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        <DataMember()> Public Property ItemCode As String
        <DataMember()> Public Property ItemName As String
        ''' <summary>
        ''' A non-numeric Price in the reply turns the whole answer into error 100.
        ''' </summary>
        <DataMember()> Public Property Price As Integer
    End Class

    ''' <summary>
    ''' バージョン情報
    ''' </summary>
    <DataContract()>
    Public Class VersionInfo
        <DataMember()> Public Property HostName As String
        <DataMember()> Public Property Version As String
    End Class

End Namespace
