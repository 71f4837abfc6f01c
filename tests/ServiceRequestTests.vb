''' <summary>The booking service's requests, each through the handler the bridge's callback posts to.</summary>
Public Class ServiceRequestTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so every test gets its own
    ''' broker, while the database and bridge folder are shared and emptied by Reset.
    ''' </summary>
    Private ReadOnly broker As New clsGDbroker

    ''' <summary>
    ''' Lists the replies of one event as "jobId/code" in the order the bridge received them,
    ''' because Sent sorts the out folder by file name.
    ''' </summary>
    Private Shared Function Codes(eventId As Integer) As String()
        Return Sent(eventId).Select(Function(j) $"{j("jobId")}/{j("code")}").ToArray()
    End Function

    <Fact>
    Public Sub LookupFindsPatientsByCellphoneInEitherFormOrByResidentNumber()
        ' The second patient's cellphone is stored without dashes and has no insurance row, so the
        ' lookup must match both phone forms and must not depend on bh.
        Reset()
        Patient("00000002", "01012345678", "9202022345678", "wj_suname", "김영희", "wj_sex", "F")
        Exec("DELETE FROM bh WHERE bh_chart = @p0", "00000002")
        ' "01012345678" must match the first patient's stored "010-1234-5678" and the second
        ' patient's plain form, so the first reply lists both.
        broker.GoodocCallBack(Request(0, "jobId", "p1", "cellphone", "01012345678"))
        ' The cellphone is the text "null", so only the resident number can pick the patient, and
        ' the reply lists the second patient alone.
        broker.GoodocCallBack(Request(0, "jobId", "p2", "cellphone", "null", "regNum", "9202022345678"))
        broker.GoodocCallBack(Request(0, "jobId", "p3", "cellphone", "01099999999"))
        Dim replies = Sent(1)
        Assert.Equal({"p1/200", "p2/200", "p3/200"}, Codes(1))
        ' The patients are sorted by chart number before the check, so the test does not depend on
        ' the order the reply uses.
        Dim both = replies(0)("result")("patntList").OrderBy(Function(p) CStr(p("patntChartId"))).ToList()
        Assert.Equal({Chart, "00000002"}, both.Select(Function(p) CStr(p("patntChartId"))))
        ' The reply shows the resident number decrypted, the phone without dashes, and "1" for sex
        ' "M".
        Assert.Equal({Jumin, "01012345678", "1", "홍길동"}, Picked(both(0), "regNum", "cellphone", "sexdstn", "name"))
        Assert.Equal({"00000002"}, replies(1)("result")("patntList").Select(Function(p) CStr(p("patntChartId"))))
        ' An unmatched phone still gets code 200 and an empty list, and the hospital number is in
        ' the reply although p3 did not send one.
        Assert.Equal("12345678", CStr(replies(2)("result")("hospitalNo")))
        Assert.Empty(replies(2)("result")("patntList"))
    End Sub

    Private Shared Function CheckIn(jobId As String, chartNo As String, residentNo As String, Optional cellphone As String = "01055556666") As String
        Return Request(100, "jobId", jobId, "hospitalNo", "12345678", "patntChartId", chartNo, "endpoint", "G",
                       "cellphone", cellphone, "regNum", residentNo, "name", "홍길동", "addr", "부산", "addrDetail", "1층",
                       "zip", "54321", "roomCode", "01", "roomNm", "내과1", "deptCode", "7", "deptNm", "내과",
                       "doctrCode", "11111", "doctrNm", "김의사", "etcPurpose", "",
                       "comPurposeList", New JArray(New JObject From {{"purpose1", "어제부터 '감기'"}}))
    End Function

    <Fact>
    Public Sub CheckInMakesAReceptionInTheRoomOfTheDoctorAndLogsTheNewContactData()
        Reset()
        Exec("UPDATE wj SET wj_juso = '' WHERE wj_chart = @p0", Chart)
        broker.GoodocCallBack(CheckIn("c1", Chart, Jumin))
        Dim reply = SentOne(101)
        Assert.Equal({"c1/200"}, Codes(101))
        Dim receipt = CStr(reply("result")("chartReceptnResultId1"))
        ' A receipt id is the chart number, "a", today's date, "a" and a tail the test does not
        ' check. Later tests build ids in the same form by hand.
        Assert.StartsWith(Chart & "a" & Today & "a", receipt)
        Assert.Equal({"7", "01"}, {CStr(reply("result")("deptCode")), CStr(reply("result")("roomCode"))})
        Assert.Equal({"01", "0", "01", "G / 어제부터 '감기'", "M"}, Fields("SELECT jd_jinchal, jd_check, jd_yuhyung, jd_sayu, jd_sex FROM jd WHERE jd_etc9 = @p0", receipt))
        Assert.Equal({receipt}, SentOne(104)("patntReceptnList").Select(Function(p) CStr(p("chartReceptnResultId1"))))
        Assert.Equal({"01055556666", "부산", "1층", "54321"}, Fields("SELECT wj_hptel, wj_juso, wj_bunji, wj_post FROM wj WHERE wj_chart = @p0", Chart))
        ' Each contact change leaves exactly one row in wjlog and one in bhlog.
        Assert.Equal({"1", "1"}, {Value("SELECT COUNT(*) FROM wjlog"), Value("SELECT COUNT(*) FROM bhlog")})
    End Sub

    <Fact>
    Public Sub CheckInRefusesAnUnknownPatientASecondCheckInAndAnAdmittedPatient()
        Reset()
        ' The cases run in order against shared state. An unknown resident number gets 104. c2
        ' finds the patient by resident number and gets 200, and its empty cellphone leaves the
        ' stored phone alone. c3 is a second check-in the same day and gets 101.
        broker.GoodocCallBack(CheckIn("c1", "", "0000000000000"))
        broker.GoodocCallBack(CheckIn("c2", "", Jumin, ""))
        Assert.Equal("010-1234-5678", Value("SELECT wj_hptel FROM wj"))
        broker.GoodocCallBack(CheckIn("c3", Chart, ""))
        ' Once the reception is removed, only today's admission row in it can refuse c4 (107), and
        ' no reception is left behind.
        Exec("DELETE FROM jd")
        Row("it", "it_chart", Chart, "it_ibymd", Today, "it_gubun", "1")
        broker.GoodocCallBack(CheckIn("c4", Chart, ""))
        Assert.Equal({"c1/104", "c2/200", "c3/101", "c4/107"}, Codes(101))
        Assert.Equal("0", Value("SELECT COUNT(*) FROM jd"))
    End Sub

    <Fact>
    Public Sub CheckInCancelCancelsTheReceptionAndItsBookingButNotAnUnknownOne()
        Reset()
        ' The receipt is seeded with a matching booking in yk, so the cancel can be seen reaching
        ' both tables.
        Dim receipt = Chart & "a" & Today & "a093000123"
        Row("jd", "jd_ymd", Today, "jd_time", "093000", "jd_chart", Chart, "jd_jinchal", "01", "jd_check", "0", "jd_etc9", receipt)
        Row("yk", "yk_chart", Chart, "yk_ykymd", Today, "yk_yktime", "093000", "yk_jinchal", "01", "yk_etc9", receipt)
        ' The id differs from the stored one only in its tail, so it is unknown. It gets code 6
        ' and jd_check stays "0".
        broker.GoodocCallBack(Request(102, "jobId", "x0", "patntChartId", Chart, "chartReceptnResultId1", Chart & "a" & Today & "a100000", "roomCode", "01"))
        Assert.Equal("0", Value("SELECT jd_check FROM jd"))
        broker.GoodocCallBack(Request(102, "jobId", "x1", "patntChartId", Chart, "chartReceptnResultId1", receipt, "roomCode", "01", "message", ""))
        Assert.Equal({"x0/6", "x1/200"}, Codes(103))
        ' A matched cancel sets jd_check to "4", marks the booking cancelled by "goodoc", and
        ' resends room 01's queue with no entries.
        Assert.Equal("4", Value("SELECT jd_check FROM jd"))
        Assert.Equal({"1", "goodoc"}, Fields("SELECT yk_dc, yk_canceluser FROM yk"))
        Dim queue = SentOne(104)
        Assert.Equal("01", CStr(queue("roomCode")))
        Assert.Empty(queue("patntReceptnList"))
    End Sub

    ''' <summary>
    ''' The purposes show how yk_sayu is built. Purposes inside one entry are joined by " | ", each
    ''' entry gets "// 내원경로 : " plus etcPurpose, and entries are joined by ", ". The result is "A |
    ''' B// 내원경로 : 지인, C// 내원경로 : 지인".
    ''' </summary>
    Private Shared Function Booking(jobId As String, chartNo As String, residentNo As String, reserveDttm As String) As String
        Return Request(200, "jobId", jobId, "hospitalNo", "12345678", "patntChartId", chartNo,
                       "regNum", residentNo, "name", "홍길동", "roomCode", "01", "roomNm", "내과1", "deptCode", "7",
                       "deptNm", "내과", "doctrCode", "11111", "doctrNm", "김의사", "etcPurpose", "지인", "reserveDttm", reserveDttm,
                       "comPurposeList", New JArray(New JObject From {{"purpose1", "A"}, {"purpose2", "B"}}, New JObject From {{"purpose1", "C"}}))
    End Function

    <Fact>
    Public Sub BookingInUtcIsStoredOnTheKoreanDateAndTimeAndConfirmed()
        Reset()
        ' Adding nine hours to 2027-01-05 20:30 UTC gives 2027-01-06 05:30, which is why both the
        ' id and the yk row carry 20270106 and 053000.
        broker.GoodocCallBack(Booking("b1", Chart, "", "2027-01-05T20:30:00.000Z"))
        Dim reply = SentOne(201)
        Assert.Equal({"b1/200"}, Codes(201))
        Dim bookingId = CStr(reply("result")("chartReceptnResultId1"))
        Assert.StartsWith(Chart & "a20270106a053000", bookingId)
        Assert.Equal({"20270106", "053000", "01", "A | B// 내원경로 : 지인, C// 내원경로 : 지인", "0", "1"},
                     Fields("SELECT yk_ykymd, yk_yktime, yk_jinchal, yk_sayu, yk_check, yk_etc6 FROM yk WHERE yk_etc9 = @p0", bookingId))
        Dim status = SentOne(108)("receptionUpdateDto")
        ' A stored booking is confirmed with status S03 on event 108, carrying the service
        ' department and room codes.
        Assert.Equal({bookingId, "S03", "7", "01"}, Picked(status, "chartReceptnResultId1", "status", "deptCode", "roomCode"))
    End Sub

    <Fact>
    Public Sub BookingRefusesAnUnknownPatientAndASecondBookingInTheRoomThatDay()
        Reset()
        broker.GoodocCallBack(Booking("b1", "", "0000000000000", "2027-01-05T20:30:00.000Z"))
        broker.GoodocCallBack(Booking("b2", "", Jumin, "2027-01-05T20:30:00.000Z"))
        Assert.Equal("010-1234-5678", Value("SELECT wj_hptel FROM wj"))
        ' 01:00 UTC is 10:00 on 20270106, the same day and room as b2's booking, so b3 is refused
        ' with 201 and yk keeps one row.
        broker.GoodocCallBack(Booking("b3", Chart, "", "2027-01-06T01:00:00.000Z"))
        Assert.Equal({"b1/205", "b2/200", "b3/201"}, Codes(201))
        Assert.Equal("1", Value("SELECT COUNT(*) FROM yk"))
    End Sub

    <Fact>
    Public Sub BookingCancelCancelsTheBookingAndAnswersAnUnknownOneWithItsOwnJob()
        Reset()
        Dim bookingId = Chart & "a20270106a053000123"
        Row("yk", "yk_chart", Chart, "yk_ykymd", "20270106", "yk_yktime", "053000", "yk_jinchal", "01", "yk_check", "0", "yk_etc9", bookingId)
        ' The id is unknown, so the reply keeps its own job y0 with code 6 and yk_dc stays empty.
        broker.GoodocCallBack(Request(202, "jobId", "y0", "chartReceptnResultId1", Chart & "a20270106a060000000", "deptCode", "7", "message", ""))
        Assert.Equal("", Value("SELECT yk_dc FROM yk"))
        broker.GoodocCallBack(Request(202, "jobId", "y1", "chartReceptnResultId1", bookingId, "deptCode", "7", "message", ""))
        Assert.Equal({"y0/6", "y1/200"}, Codes(203))
        Assert.Equal("1", Value("SELECT yk_dc FROM yk"))
    End Sub

    <Fact>
    Public Sub VisitConfirmTurnsTodaysBookingIntoAReceptionAndResendsTheOpenOnesQueue()
        Reset()
        ' A booking in room 02 that is not in confirmList stays open and must not appear as the
        ' confirmed entry.
        Row("yk", "yk_chart", Chart, "yk_ykymd", Today, "yk_yktime", "080000", "yk_jinchal", "02", "yk_check", "0", "yk_etc9", Chart & "a" & Today & "a080000789")
        Dim booked = Chart & "a" & Today & "a100000123"
        Row("yk", "yk_chart", Chart, "yk_ykymd", Today, "yk_yktime", "100000", "yk_jinchal", "01", "yk_suname", "홍길동",
            "yk_sayu", "허리", "yk_check", "0", "yk_etc6", "1", "yk_etc9", booked)
        Dim waiting = Chart & "a" & Today & "a090000456"
        Row("jd", "jd_ymd", Today, "jd_time", "090000", "jd_chart", Chart, "jd_jinchal", "02", "jd_check", "0",
            "jd_yuhyung", "01", "jd_etc1", "05", "jd_etc6", "1", "jd_etc9", waiting)
        ' Type 0 confirms a booking and type 1 confirms a waiting reception. The two are in
        ' different rooms, so each room's queue is resent.
        broker.GoodocCallBack(Request(110, "jobId", "v1", "hospitalNo", "12345678", "reclnicOnly", "N", "confirmList", New JArray(
            New JObject From {{"chartReceptnResultId1", booked}, {"receptnResveId", "r0"}, {"type", 0}},
            New JObject From {{"chartReceptnResultId1", waiting}, {"receptnResveId", "r1"}, {"type", 1}})))
        Assert.Equal({"v1/200"}, Codes(111))
        Assert.Equal({"r0", "r1"}, SentOne(111)("result")("confirmResultList").Select(Function(c) CStr(c("receptnResveId"))))
        Assert.Equal({booked & "/C06/01", waiting & "/C06/02"}, Sent(108).Select(Function(j) j("receptionUpdateDto")).
                     Select(Function(d) $"{d("chartReceptnResultId1")}/{d("status")}/{d("roomCode")}"))
        ' The booking becomes a reception in room 01 with jd_etc12 "1", and the yk row is checked,
        ' closed and flagged in yk_etc7.
        Assert.Equal({"01", "0", "1"}, Fields("SELECT jd_jinchal, jd_check, jd_etc12 FROM jd WHERE jd_etc9 = @p0", booked))
        Assert.Equal({"1", "1", "1"}, Fields("SELECT yk_check, yk_dc, yk_etc7 FROM yk WHERE yk_etc9 = @p0", booked))
        Assert.Equal("1", Value("SELECT jd_etc12 FROM jd WHERE jd_etc9 = @p0", waiting))
        ' One queue goes out per confirmed room, and each lists the confirmed entry first.
        Assert.Equal({"01:" & booked, "02:" & waiting}, Sent(104).Select(Function(j) $"{j("roomCode")}:{j("patntReceptnList")(0)("chartReceptnResultId1")}"))
    End Sub

    <Fact>
    Public Sub EchoDoesNothingAndARequestThatCannotBeReadIsLogged()
        Reset()
        Dim log = Path.Combine(pelnodexModCommon.modCommon.BasePath, "gdErrLog", "gdErrLog_" & Today & ".txt")
        File.Delete(log)
        ' Event 2 is an echo. It sends nothing and writes no log, so the dated log file must not
        ' exist yet.
        broker.GoodocCallBack(Request(2, "jobId", "e1"))
        Assert.Empty(Sent())
        Assert.False(File.Exists(log))
        broker.GoodocCallBack("보내기 실패")
        Assert.Contains("Request : 보내기 실패", File.ReadAllText(log))
        ' Valid JSON whose eventId is not a number is logged like text that cannot be parsed.
        broker.GoodocCallBack("{""eventId"":""x""}")
        Assert.Contains("Request : {""eventId"":""x""}", File.ReadAllText(log))
    End Sub
End Class
