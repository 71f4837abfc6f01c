Imports System.Globalization
Imports selriNia.modGDApi

''' <summary>
''' The clinic's events: queued by the chart program through Goodoc_DataInput, pushed by the timer's
''' gdSendDataConfirm; and the chart program's other public calls.
''' </summary>
Public Class ClinicEventTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so every test gets its own broker
    ''' and its own run of the constructor.
    ''' </summary>
    Private ReadOnly broker As New clsGDbroker

    Public Sub New()
        ' Reset and GDsendDataCreate run before every fact, so no queued row or sent message
        ' carries over from one test into the next.
        Reset()
        GDsendDataCreate()
    End Sub

    ''' <summary>The local time yyyyMMddHHmm as the service is sent it, in UTC.</summary>
    Private Shared Function Utc(localTime As String) As String
        ' ParseExact with the invariant culture gives a DateTime of unspecified kind, which
        ' ConvertTimeToUtc treats as local. In a UTC+9 zone, 202701101430 becomes
        ' 2027-01-10T05:30:00.000Z. The quoted .000 and Z in the format make the milliseconds
        ' always zero.
        Dim local = DateTime.ParseExact(localTime, "yyyyMMddHHmm", CultureInfo.InvariantCulture)
        Return TimeZoneInfo.ConvertTimeToUtc(local).ToString("yyyy-MM-dd'T'HH:mm:ss.000'Z'")
    End Function

    <Fact>
    Public Sub StatusChangesAreSentOnceAndRowsOfAnotherDayWait()
        ' The row dated 20200101 with status OLD has the same id as inRoom. It gets gdsd_auto 1,
        ' so the three rows queued below get 2 to 4.
        Dim inRoom = Chart & "a" & Today & "a090000111", booked = Chart & "a" & Today & "a100000222"
        Row("jd", "jd_ymd", Today, "jd_time", "090000", "jd_chart", Chart, "jd_jinchal", "01", "jd_check", "3", "jd_etc1", "01", "jd_etc6", "1", "jd_etc9", inRoom)
        Row("jd", "jd_ymd", Today, "jd_time", "100000", "jd_chart", Chart, "jd_jinchal", "02", "jd_check", "2", "jd_etc1", "05", "jd_etc6", "1", "jd_etc9", booked)
        Row("gdsenddata", "gdsd_gubun", "0", "gdsd_jupsuid", inRoom, "gdsd_chart", Chart, "gdsd_jinchal", "01", "gdsd_ymd", "20200101",
            "gdsd_jtime", "090000", "gdsd_status", "OLD", "gdsd_etc1", "", "gdsd_etc2", "", "gdsd_etc3", "", "gdsd_etc4", "", "gdsd_etc5", "")
        broker.Goodoc_DataInput(0, inRoom, Chart, "01", "Q01")
        broker.Goodoc_DataInput(1, booked, Chart, "02", "K01")
        broker.Goodoc_DataInput(0, Chart & "a" & Today & "a120000333", Chart, "01", "Q02")
        ' The second call must push nothing new: the test expects exactly three 108 messages after
        ' both calls.
        broker.gdSendDataConfirm()
        broker.gdSendDataConfirm()
        ' Codes 0 and 1 both come out as 108 messages. The third id has no jd row, so its room and
        ' department are empty ("Q02//"). The status is the code passed in, not jd_check.
        Assert.Equal({inRoom & "/Q01/01/7", booked & "/K01/02/11", Chart & "a" & Today & "a120000333/Q02//"}, Sent(108).Select(Function(j) j("receptionUpdateDto")).
                     Select(Function(d) $"{d("chartReceptnResultId1")}/{d("status")}/{d("roomCode")}/{d("deptCode")}"))
        ' Auto 1, the row of another day, must keep gdsd_sendconfirm 0. Auto 2 and 3, queued
        ' today, must be marked 1.
        Assert.Equal({"0", "1", "1"}, Enumerable.Range(1, 3).Select(Function(i) Value("SELECT gdsd_sendconfirm FROM gdsenddata WHERE gdsd_auto = @p0", i)))
    End Sub

    <Fact>
    Public Sub NewReceptionIsSentForTheJdRowOfTheGivenDate()
        Row("jd", "jd_ymd", "20261201", "jd_time", "101500", "jd_chart", Chart, "jd_jinchal", "01", "jd_check", "0", "jd_etc17", "0007")
        ' With code 100 and no id, the date argument picks the jd row. chartReceptnResultId1 is
        ' that date followed by jd_etc17: 20261201 and 0007 give 202612010007.
        broker.Goodoc_DataInput(100, "", Chart, "01", "", 0, "20261201")
        broker.gdSendDataConfirm()
        ' receptnDttm is jd_time 101500 written with a Z but not converted by Utc, unlike
        ' reserveDttm further on. Room 01's name, department and doctor are the values the fixture
        ' gives it.
        Assert.Equal({"00000001", "202612010007", "2026-12-01T10:15:00.000Z", "01", "내과1", "7", "내과", "11111", "김의사"},
                     Picked(SentOne(100), "patntChartId", "chartReceptnResultId1", "receptnDttm", "roomCode", "roomNm", "deptCode", "deptNm", "doctrCode", "doctrNm"))
    End Sub

    <Fact>
    Public Sub ClinicCancelOfACheckInCancelsItAndItsBookingAndTellsTheService()
        Dim receipt = Chart & "a" & Today & "a093000123"
        Row("jd", "jd_ymd", Today, "jd_time", "093000", "jd_chart", Chart, "jd_jinchal", "01", "jd_check", "0", "jd_etc9", receipt)
        Row("yk", "yk_chart", Chart, "yk_ykymd", Today, "yk_yktime", "093000", "yk_jinchal", "01", "yk_etc9", receipt)
        broker.Goodoc_DataInput(102, receipt, Chart, "01", "")
        broker.gdSendDataConfirm()
        ' Code 102 must set the reception's jd_check to 4 and yk_dc to 1 on the yk row that shares
        ' its id in yk_etc9.
        Assert.Equal("4", Value("SELECT jd_check FROM jd"))
        Assert.Equal("1", Value("SELECT yk_dc FROM yk"))
        Assert.Equal({Chart, receipt, "01", "내과1", "7", "내과", "11111", "김의사"},
                     Picked(SentOne(102), "patntChartId", "chartReceptnResultId1", "roomCode", "roomNm", "deptCode", "deptNm", "doctrCode", "doctrNm"))
    End Sub

    <Fact>
    Public Sub BookingMadeAtTheDeskIsPushedWithThePatientAndTheTimeInUtc()
        Dim bookingId = Chart & "a" & Today & "a153000"
        Row("yk", "yk_chart", Chart, "yk_ykymd", Today, "yk_yktime", "153000", "yk_jinchal", "01", "yk_suname", "홍길동", "yk_etc9", bookingId)
        broker.Goodoc_DataInput(200, bookingId, Chart, "01", "")
        broker.gdSendDataConfirm()
        ' The phone, sex, birth date and address are not in the yk row, so they must come from the
        ' patient record. The booking time 1530 today is sent through Utc.
        Assert.Equal({Chart, bookingId, "홍길동", "010-1234-5678", "1", "19900101", "서울", "01", "7", "11111", Utc(Today & "1530")},
                     Picked(SentOne(200), "patntChartId", "chartReceptnResultId1", "name", "cellphone", "sexdstn", "brthdy", "addr", "roomCode", "deptCode", "doctrCode", "reserveDttm"))
        Assert.Equal("1", Value("SELECT gdsd_sendconfirm FROM gdsenddata"))
    End Sub

    <Fact>
    Public Sub ClinicCancelOfABookingCancelsItAndTellsTheService()
        Dim bookingId = Chart & "a20270106a053000123"
        Row("yk", "yk_chart", Chart, "yk_ykymd", "20270106", "yk_yktime", "053000", "yk_jinchal", "01", "yk_check", "0", "yk_etc9", bookingId)
        broker.Goodoc_DataInput(202, bookingId, Chart, "01", "")
        broker.gdSendDataConfirm()
        ' The booking cancelled with code 202 is marked with yk_dc 1 and the cancelling user
        ' goodoc.
        Assert.Equal({"1", "goodoc"}, Fields("SELECT yk_dc, yk_canceluser FROM yk"))
        Assert.Equal({bookingId, "01", "7", "11111"}, Picked(SentOne(202), "chartReceptnResultId1", "roomCode", "deptCode", "doctrCode"))
    End Sub

    <Fact>
    Public Sub QueueOrderOfARoomAndTheRoomChangeOfThePatientsLatestReception()
        Patient("00000002", "01099998888", "9202022345678", "wj_suname", "김영희")
        Dim first = "00000002a" & Today & "a090000111", earlier = Chart & "a" & Today & "a080000222", latest = Chart & "a" & Today & "a110000333"
        Row("jd", "jd_ymd", Today, "jd_time", "090000", "jd_chart", "00000002", "jd_jinchal", "01", "jd_check", "0", "jd_etc1", "01", "jd_etc9", first)
        Row("jd", "jd_ymd", Today, "jd_time", "080000", "jd_chart", Chart, "jd_jinchal", "01", "jd_check", "0", "jd_etc1", "01", "jd_etc9", earlier)
        Row("jd", "jd_ymd", Today, "jd_time", "110000", "jd_chart", Chart, "jd_jinchal", "02", "jd_check", "0", "jd_etc1", "05", "jd_etc9", latest)
        Row("jd", "jd_ymd", Today, "jd_time", "120000", "jd_chart", "00000002", "jd_jinchal", "03", "jd_check", "0", "jd_etc1", "01", "jd_etc9", "noDoctor")
        ' The queue of room 01 lists both patients' receptions. Room 03 has a reception but no
        ' doctor.
        broker.Goodoc_DataInput(104, "", "", "01", "")
        broker.Goodoc_DataInput(104, "", "", "03", "")
        broker.Goodoc_DataInput(106, "", Chart, "", "진료중")
        broker.gdSendDataConfirm()
        Dim queues = Sent(104)
        Assert.Equal({"01", "7", "11111"}, Picked(queues(0), "roomCode", "deptCode", "doctrCode"))
        ' Within a room the list is in time order across patients: 080000 before 090000.
        Assert.Equal({earlier, first}, queues(0)("patntReceptnList").Select(Function(p) CStr(p("chartReceptnResultId1"))))
        ' A room with no doctor still sends its department name, with an empty doctor code.
        Assert.Equal({"03", "", "내과", "noDoctor"}, Picked(queues(1), "roomCode", "doctrCode", "deptNm").Append(CStr(queues(1)("patntReceptnList")(0)("chartReceptnResultId1"))))
        ' Code 106 with only a chart number must pick that patient's latest reception, 110000 in
        ' room 02, over the 080000 one in room 01.
        Assert.Equal({latest, "02", "정형1", "11", "정형외과", "22222", "진료중"},
                     Picked(SentOne(106)("receptionUpdateDto"), "chartReceptnResultId1", "roomCode", "roomNm", "deptCode", "deptNm", "doctrCode", "status"))
    End Sub

    <Fact>
    Public Sub ConfirmedBookingBecomesAReceptionAndAnInformationChangeIsSent()
        Dim booked = Chart & "a" & Today & "a100000123", received = Chart & "a" & Today & "a090000456"
        Row("yk", "yk_chart", Chart, "yk_ykymd", Today, "yk_yktime", "100000", "yk_jinchal", "01", "yk_suname", "홍길동",
            "yk_sayu", "허리", "yk_check", "0", "yk_etc6", "1", "yk_etc9", booked)
        Row("jd", "jd_ymd", Today, "jd_time", "090000", "jd_chart", Chart, "jd_jinchal", "02", "jd_check", "0",
            "jd_yuhyung", "01", "jd_etc1", "05", "jd_etc6", "1", "jd_etc9", received)
        ' The first call passes 1 with the booking's id, the second 2 with the reception's id.
        broker.Goodoc_DataInput(110, booked, Chart, "01", "C06", 1)
        broker.Goodoc_DataInput(110, received, Chart, "02", "C06", 2)
        broker.gdSendDataConfirm()
        Assert.Equal({booked & "/01", received & "/02"}, Sent(108).Select(Function(j) j("receptionUpdateDto")).
                     Select(Function(d) $"{d("chartReceptnResultId1")}/{d("roomCode")}"))
        ' The confirmed booking must become a jd row in its booking's room 01, with jd_check 0 and
        ' jd_etc12 1. Its yk row gets both yk_check and yk_dc set to 1.
        Assert.Equal({"01", "0", "1"}, Fields("SELECT jd_jinchal, jd_check, jd_etc12 FROM jd WHERE jd_etc9 = @p0", booked))
        Assert.Equal({"1", "1"}, Fields("SELECT yk_check, yk_dc FROM yk"))
        Assert.Equal("1", Value("SELECT jd_etc12 FROM jd WHERE jd_etc9 = @p0", received))
        ' Only room 01's queue is sent, and it holds just the new reception from the booking.
        Assert.Equal({booked}, SentOne(104)("patntReceptnList").Select(Function(p) CStr(p("chartReceptnResultId1"))))
    End Sub

    <Fact>
    Public Sub BookingTimeChangeIsSentInUtc()
        Dim bookingId = Chart & "a20270106a053000123"
        ' The new time is given as yyyyMMdd/HHmm. It must come back in the 206 message through
        ' Utc, with the hospital number added.
        Assert.True(broker.YeyakChangeRequest(bookingId, "20270110/1430", "01"))
        Assert.Equal({bookingId, "12345678", Utc("202701101430")}, Picked(SentOne(206), "chartReceptnResultId1", "hospitalNo", "reserveDttm"))
    End Sub

    <Fact>
    Public Sub AutoPayIsOnOnlyWhenTheServiceSaysActive()
        Dim reply = Path.Combine(Bridge, "reply", "310.json")
        Directory.CreateDirectory(Path.GetDirectoryName(reply))
        Dim amount = 0
        ' The reply file stands in for the service's answer to a 310 request.
        File.WriteAllText(reply, "{""active"":""True"",""priceAmt"":3000}")
        Assert.True(broker.AutoPayHospital(amount))
        Assert.Equal(3000, amount)
        File.WriteAllText(reply, "{""active"":""False"",""priceAmt"":5}")
        Assert.False(broker.AutoPayHospital(amount))
        File.Delete(reply)
        Assert.False(broker.AutoPayHospital(amount))
        ' After both False calls, amount is still 3000, not the inactive reply's 5.
        Assert.Equal(3000, amount)
        Assert.Equal("12345678", CStr(Sent(310).First()("hospitalNo")))
    End Sub
End Class
