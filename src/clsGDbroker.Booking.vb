' Exchanges booking events between the local yk booking table and an external service reached
' through the gdl_ native calls. Each method fills a shared structure, _yeyakRequest or
' _yeyakCancel. It then builds a Newtonsoft JObject with a numeric eventId and measures it in code
' page 949 bytes. From there it either sends a new request under a fresh job id from gdl_getjobid,
' or answers an incoming job through gdl_sendresponse using the job id already held in the
' structure. Bookings are linked across methods by an id made of chart, "a", date, "a" and time;
' YeyakRequest stores it in yk_etc9 and YeyakCancelRequest splits it back apart. Outgoing times
' are written as UTC, and incoming booking times are converted from UTC to Korea Standard Time
' before they are stored.
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports pelnodexModCommon.modCommon
Imports pelnodexModCommon.modSeverSet
Imports selriNia.modGDApi
Imports System.Data
Imports selriNia.modGDStructure

Partial Public Class clsGDbroker

    ''' <summary>
    ''' Sends a request with eventId 206 that moves an existing booking to a new time. ChgYeyakYmd
    ''' must hold a yyyyMMdd date and a time beginning HHmm, separated by "/". Without the "/",
    ''' indexing yeyakYmd(1) throws outside the Try, so the exception reaches the caller instead of
    ''' becoming False. The date part also selects the business unit whose Yoyangno is sent as
    ''' hospitalNo.
    ''' </summary>
    Public Function YeyakChangeRequest(ByVal yeyakId As String, ByVal ChgYeyakYmd As String, ByVal ykJinchal As String) As Boolean

        Dim yeyakYmd() As String
        yeyakYmd = Split(ChgYeyakYmd, "/")
        Dim ykJinchalSaup As String
        ykJinchalSaup = JinchalSaupSeek(ykJinchal, yeyakYmd(0))
        Dim reserveTime As Date

        With _yeyakRequest
            Dim jobIdBuffer As New StringBuilder(1024)
            Dim jobIdLength As UInt32 = 200
            ' Each outgoing request takes a fresh job id, kept in _yeyakRequest.JobId;
            ' ChartYeyakRequest overwrites the same field and YeyakRequest reads it for its
            ' answers.
            gdl_getjobid(jobIdBuffer, jobIdLength)
            .JobId = jobIdBuffer.ToString()

            .hospitalNo = WKSREC(ykJinchalSaup).Yoyangno

            .chartReceptnResultId1 = yeyakId

            ' Reassembles the parts as "yyyy-MM-dd HH:mm" from the first four time digits only, so
            ' seconds are dropped; a time part of "0930" or "093000" both give "09:30".
            .reserveDttm = Left(yeyakYmd(0), 4) & "-" & Mid(yeyakYmd(0), 5, 2) & "-" & Mid(yeyakYmd(0), 7, 2) &
                " " & Left(yeyakYmd(1), 2) & ":" & Mid(yeyakYmd(1), 3, 2)

            ' ParseExact with the invariant culture throws when the parts are not a real date and
            ' time, and this also happens before the Try.
            reserveTime = DateTime.ParseExact(_yeyakRequest.reserveDttm, "yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)

        End With

        Dim jsonReturn As String
        Dim myJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()

        myJson.Add("eventId", 206)
        myJson.Add("jobId", _yeyakRequest.JobId)
        myJson.Add("hospitalNo", _yeyakRequest.hospitalNo)
        myJson.Add("chartReceptnResultId1", _yeyakRequest.chartReceptnResultId1)
        myJson.Add("chartReceptnResultId2", "")
        myJson.Add("chartReceptnResultId3", "")
        myJson.Add("chartReceptnResultId4", "")
        myJson.Add("chartReceptnResultId5", "")
        myJson.Add("chartReceptnResultId6", "")
        ' reserveTime has no time zone of its own, so ConvertTimeToUtc treats it as this machine's
        ' local time. The milliseconds are always written as ".000".
        myJson.Add("reserveDttm", Format(TimeZoneInfo.ConvertTimeToUtc(reserveTime), "yyyy-MM-ddTHH:mm:ss.000Z")) 'UTC


        jsonReturn = myJson.ToString
        ' length is the byte count of the JSON in code page 949, not its character count; the two
        ' differ whenever the payload carries Korean text such as names or messages.
        Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(jsonReturn)
        Dim ustrRequestParam As New StringBuilder(2048)
        ustrRequestParam.Append(jsonReturn)

        Try
            Dim ustrResultJson As New StringBuilder(2048)
            Dim uiResultJsonSize As UInt32 = 2048
            ' The reply written into ustrResultJson is never read: the method returns True
            ' whenever this call returns without throwing, and False only on an exception.
            gdl_sendrequestparam(ustrRequestParam, length, ustrResultJson, uiResultJsonSize)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Cancels the booking identified by yeyakId. With GDyeyak set, the cancel came from the
    ''' service and is answered with eventId 203 on the job id already in _yeyakCancel.JobId.
    ''' Otherwise the cancel is local and is reported as a new request with eventId 202, carrying
    ''' CancelSayu as its message.
    ''' </summary>
    Public Function YeyakCancelRequest(ByVal yeyakId As String, ByVal GDyeyak As Boolean, Optional CancelSayu As String = "") As Boolean

        Dim Yekeys() As String
        ' yeyakId is expected as chart, date and time joined by "a". An id with fewer than three
        ' parts makes the indexing below throw, and a chart number containing "a" would shift the
        ' parts.
        Yekeys = Split(yeyakId, "a")
        Dim chart, ykYmd, ykTime As String
        chart = Yekeys(0)
        ykYmd = Yekeys(1)
        ' Only the first six time digits are kept because yk_yktime holds HHmmss. Ids built by
        ' YeyakRequest carry three extra millisecond digits, while ids from ChartYeyakRequest
        ' already have six.
        ykTime = Left(Yekeys(2), 6)

        Dim Query As String

        ' The lookup matches the whole id in yk_etc9 rather than the date and time, and skips rows
        ' whose yk_check is '1'.
        Query = String.Format(" SELECT * FROM yk
                 WHERE yk_chart = '{0}' 
                 AND yk_etc9 = '{1}' 
                 AND yk_check <> '1' ", SqlEscape(chart), SqlEscape(yeyakId))

        Dim yeyakTable As DataTable
        yeyakTable = My_SELECT(myCon, Query, WSREC.DBDir)

        ' With no matching row, the pending job is answered with code 6 and False is returned
        ' without touching the table; code 6 matches the unknown-exception entry in the error
        ' table at the end of this function.
        If yeyakTable.Rows.Count = 0 Then
            Dim jsonReturn As String
            Dim myJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()
            myJson.Add("eventId", 203)
            myJson.Add("jobId", _yeyakCancel.JobId)
            myJson.Add("code", 6)
            myJson.Add("message", "알 수 없는 예외가 발생했습니다.")
            jsonReturn = myJson.ToString

            Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(jsonReturn)
            Dim ustrRequestParam As New StringBuilder(2048)
            ustrRequestParam.Append(jsonReturn)

            gdl_sendresponse(ustrRequestParam, length)
            Return False
        Else
            ' The cancel matches on date, chart, 6-digit time and yk_etc9, so only the booking found
            ' above is marked yk_dc = '1'. The booking queries skip rows with yk_dc = '1'.
            Query = String.Format(" UPDATE yk SET 
                 yk_canceluser = 'goodoc',
                 yk_dc = '1',
                 yk_canceldate = DATE_FORMAT(now(),'%Y%m%d%H%i%s'),
                 yk_cancelcert = ''
                 WHERE yk_ykymd = '{0}' 
                 AND yk_chart = '{1}'
                 AND yk_yktime = '{2}'
                 AND yk_etc9 = '{3}' ", SqlEscape(ykYmd), SqlEscape(chart), SqlEscape(ykTime), SqlEscape(yeyakId))
            ' The row is marked cancelled before anything is sent. A later send failure therefore
            ' returns False but leaves the cancellation in place.
            My_EXECUTE(myCon, Query, WSREC.DBDir)

            If GDyeyak Then
                Dim myJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()
                myJson.Add("eventId", 203)
                myJson.Add("jobId", _yeyakCancel.JobId)
                myJson.Add("code", 200)
                myJson.Add("message", _yeyakCancel.message)

                Dim jsonReturn As String
                jsonReturn = myJson.ToString

                Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(jsonReturn)
                Dim ustrRequestParam As New StringBuilder(1024)
                ustrRequestParam.Append(jsonReturn)

                ' The result depends on gdl_sendresponse returning 200; any other status returns
                ' False even though the update above has already run.
                If gdl_sendresponse(ustrRequestParam, length) = 200 Then
                    Return True
                Else
                    Return False
                End If

            Else
                ' For a local cancel, the room is read from the first matching row. Department,
                ' room name and doctor are then derived from it into _yeyakCancel before the
                ' request is built.
                Dim ykJinchal As String
                ykJinchal = yeyakTable.Rows(0).Item("yk_jinchal")

                ' The room's department code gets the "16" prefix before deptCodeToGoodoc maps it,
                ' the same way ChartYeyakRequest fills deptCode.
                _yeyakCancel.deptCode = deptCodeToGoodoc("16" & kwamokSeek(ykJinchal))
                _yeyakCancel.roomCode = ykJinchal
                ' The room name is looked up for today's date rather than the booking date. The
                ' doctor fields sent below are whatever _yeyakCancel.doctrNm and doctrCode hold
                ' after this call.
                _yeyakCancel.roomNm = jinchalMyungSeek2(ykJinchal, Date.Now.ToString("yyyyMMdd"), _yeyakCancel.doctrNm, "", _yeyakCancel.doctrCode, "")
                _yeyakCancel.deptNm = KwamokNameSeek(myCon, kwamokSeek(ykJinchal))

                Dim jobIdLength As Int32

                Dim jobIdBuffer As New StringBuilder(2048)
                jobIdLength = 50
                gdl_getjobid(jobIdBuffer, jobIdLength)
                Dim JobId As String
                JobId = jobIdBuffer.ToString

                Dim myJson As New JObject()
                With myJson
                    .Add("eventId", 202)
                    .Add("jobId", JobId)
                    ' hospitalNo comes from the ARSaup business unit here, while the other
                    ' requests use the unit found from the room and date.
                    .Add("hospitalNo", WKSREC(WSREC.ARSaup).Yoyangno)
                    If Not CancelSayu = "" Then
                        .Add("message", CancelSayu)
                    Else
                        .Add("message", "")
                    End If
                    .Add("chartReceptnResultId1", yeyakId)
                    .Add("chartReceptnResultId2", "")
                    .Add("chartReceptnResultId3", "")
                    .Add("chartReceptnResultId4", "")
                    .Add("chartReceptnResultId5", "")
                    .Add("chartReceptnResultId6", "")
                    .Add("roomCode", _yeyakCancel.roomCode)
                    .Add("roomNm", _yeyakCancel.roomNm)
                    .Add("deptCode", _yeyakCancel.deptCode)
                    .Add("deptNm", _yeyakCancel.deptNm)
                    .Add("doctrCode", _yeyakCancel.doctrCode)
                    .Add("doctrNm", _yeyakCancel.doctrNm)
                    ' The change time is the moment of cancelling, read as local time and written
                    ' as UTC with ".000" milliseconds.
                    .Add("receptStatusChangeDttm", Format(TimeZoneInfo.ConvertTimeToUtc(DateTime.Now), "yyyy-MM-ddTHH:mm:ss.000Z"))

                End With

                Dim jsonReturn As String
                jsonReturn = myJson.ToString
                Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(jsonReturn)
                Dim ustrRequestParam As New StringBuilder(2048)
                ustrRequestParam.Append(jsonReturn)

                Try
                    Dim ustrResultJson As New StringBuilder(2048)
                    Dim uiResultJsonSize As UInt32 = 2048
                    ' As in the change request, the reply is ignored and only an exception from
                    ' the call yields False.
                    gdl_sendrequestparam(ustrRequestParam, length, ustrResultJson, uiResultJsonSize)

                Catch ex As Exception
                    Return False
                End Try

            End If

        End If

        Return True


        '2.4.3	에러코드
        '순번	메세지	코드	응답 데이터셋
        '예약현황변경시 에러코드 
        '1	예약이 존재하지 않습니다.	1	grhalth-002
        '2	환자 식별자 정보가 존재하지 않습니다.	11	grhalth-004
        '3	데스크에 문의하세요.	13	grhalth-006
        '4	의료기관 식별자가 존재하지 않습니다.	14	grhalth-007
        '5	알 수 없는 예외가 발생했습니다.	6	grhalth-008
        '6	권한설정이 되지 않았습니다.	20	grhalth-009

    End Function


    ''' <summary>
    ''' Sends an existing local booking to the service as a new booking with eventId 200. The
    ''' booking must be active (yk_dc not '1') for the given chart, room, date and time, and must
    ''' join to a wj patient row. If not, False is returned before any job id is taken.
    ''' </summary>
    Public Function ChartYeyakRequest(ByVal chart As String, ByVal ykJinchal As String, ykYmd As String, ykTime As String) As Boolean

        Dim Query As String
        Dim ykJinchalSaup As String
        ykJinchalSaup = JinchalSaupSeek(ykJinchal, ykYmd)

        Query = String.Format(" SELECT a.*, b.wj_hptel, b.wj_sex, b.wj_birthday, b.wj_juso, b.wj_bunji, b.wj_post FROM yk a, wj b  
                 WHERE a.yk_chart = b.wj_chart 
                 AND a.yk_ykymd = '{0}'
                 AND a.yk_yktime = '{1}'
                 AND a.yk_jinchal = '{2}'
                 AND a.yk_chart = '{3}'
                 AND a.yk_dc <> '1' ", SqlEscape(ykYmd), SqlEscape(ykTime), SqlEscape(ykJinchal), SqlEscape(chart))

        Dim yeyakTable As DataTable
        yeyakTable = My_SELECT(myCon, Query, WSREC.DBDir)
        If yeyakTable.Rows.Count = 0 Then Return False

        With _yeyakRequest

            Dim jobIdBuffer As New StringBuilder(1024)
            Dim jobIdLength As UInt32 = 200
            gdl_getjobid(jobIdBuffer, jobIdLength)
            .JobId = jobIdBuffer.ToString()

            .hospitalNo = WKSREC(ykJinchalSaup).Yoyangno

            .patntChartId = chart
            ' Sex is mapped from the wj code: "M" becomes "1", "F" becomes "2", and any other
            ' value is sent as an empty string.
            Select Case yeyakTable.Rows(0).Item("wj_sex")
                Case "M"
                    .sexdstn = "1"
                Case "F"
                    .sexdstn = "2"
                Case Else
                    .sexdstn = ""
            End Select
            .brthdy = yeyakTable.Rows(0).Item("wj_birthday")
            .addr = yeyakTable.Rows(0).Item("wj_juso")
            .addrDetail = yeyakTable.Rows(0).Item("wj_bunji")
            .zip = yeyakTable.Rows(0).Item("wj_post")

            ' ykTime here equals the six-digit yk_yktime, so the id can be split directly by
            ' YeyakCancelRequest.
            .chartReceptnResultId1 = .patntChartId & "a" & ykYmd & "a" & ykTime

            .roomCode = ykJinchal

            Dim roomInfo() As String
            ' doctorInfo returns a comma-separated record for the room. Fields 1, 2 and 3 are used
            ' as doctor code, doctor name and department code, so a record with fewer than four
            ' fields makes the indexing throw.
            roomInfo = Split(doctorInfo(ykJinchal), ",")

            ' .doctrNm and .doctrCode are passed in here but are assigned from roomInfo just
            ' below, so the doctor sent always comes from doctorInfo.
            .roomNm = jinchalMyungSeek2(ykJinchal, Date.Now.ToString("yyyyMMdd"), .doctrNm, "", .doctrCode, "")

            .deptCode = deptCodeToGoodoc("16" & kwamokSeek(ykJinchal))

            ' deptNm is named from doctorInfo's department field, while deptCode above comes from
            ' kwamokSeek.
            .deptNm = KwamokNameSeek(myCon, roomInfo(3))

            .doctrCode = roomInfo(1)
            .doctrNm = roomInfo(2)

            ' Same reformatting as the change request: ykTime "093000" becomes "09:30".
            .reserveDttm = Left(ykYmd, 4) & "-" & Mid(ykYmd, 5, 2) & "-" & Mid(ykYmd, 7, 2) &
                " " & Left(ykTime, 2) & ":" & Mid(ykTime, 3, 2)
            .receptionAccept = 1

            .name = yeyakTable.Rows(0).Item("yk_suname")
            .cellphone = yeyakTable.Rows(0).Item("wj_hptel")

            ' A booking without a mobile number is not sent and returns False, although a job id
            ' has already been taken.
            If _yeyakRequest.cellphone = "" Then
                Return False
            End If

            Dim reserveTime As Date = DateTime.ParseExact(_yeyakRequest.reserveDttm, "yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)

            Dim jsonReturn As String
            Dim myJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()

            myJson.Add("eventId", 200)
            myJson.Add("jobId", _yeyakRequest.JobId)
            myJson.Add("hospitalNo", _yeyakRequest.hospitalNo)
            myJson.Add("patntChartId", _yeyakRequest.patntChartId)
            myJson.Add("sexdstn", _yeyakRequest.sexdstn)
            myJson.Add("brthdy", _yeyakRequest.brthdy)
            myJson.Add("addr", _yeyakRequest.addr)
            myJson.Add("addrDetail", _yeyakRequest.addrDetail)
            myJson.Add("zip", _yeyakRequest.zip)
            myJson.Add("chartReceptnResultId1", _yeyakRequest.chartReceptnResultId1)
            myJson.Add("chartReceptnResultId2", "")
            myJson.Add("chartReceptnResultId3", "")
            myJson.Add("chartReceptnResultId4", "")
            myJson.Add("chartReceptnResultId5", "")
            myJson.Add("chartReceptnResultId6", "")
            myJson.Add("roomCode", _yeyakRequest.roomCode)
            myJson.Add("roomNm", _yeyakRequest.roomNm)
            myJson.Add("deptCode", _yeyakRequest.deptCode)
            myJson.Add("deptNm", _yeyakRequest.deptNm)
            myJson.Add("doctrCode", _yeyakRequest.doctrCode)
            myJson.Add("doctrNm", _yeyakRequest.doctrNm)
            myJson.Add("reserveDttm", Format(TimeZoneInfo.ConvertTimeToUtc(reserveTime), "yyyy-MM-ddTHH:mm:ss.000Z")) 'UTC
            myJson.Add("receptionAccept", _yeyakRequest.receptionAccept)
            myJson.Add("name", _yeyakRequest.name)
            myJson.Add("cellphone", _yeyakRequest.cellphone)

            jsonReturn = myJson.ToString
            Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(jsonReturn)
            Dim ustrRequestParam As New StringBuilder(2048)
            ustrRequestParam.Append(jsonReturn)

            Try
                Dim ustrResultJson As New StringBuilder(2048)
                Dim uiResultJsonSize As UInt32 = 2048
                gdl_sendrequestparam(ustrRequestParam, length, ustrResultJson, uiResultJsonSize)

            Catch ex As Exception
                Return False
            End Try

        End With

        Return True

    End Function

    ''' <summary>
    ''' Answers an incoming booking with eventId 201 by writing it into yk. It relies on
    ''' _yeyakRequest being filled beforehand with the job id, purposes, UTC reserveDttm, chart id,
    ''' room, name, and the room, department and doctor details echoed back. chart is used only to
    ''' look up the patient type code. True is returned only when the success answer gets status
    ''' 200.
    ''' </summary>
    Public Function YeyakRequest(ByVal chart As String) As Boolean

        Dim Query As String

        With _yeyakRequest

            ' With a purposeCount of 0 the array is empty, the loop does not run, and
            ' purposeConcat stays Nothing.
            Dim purpose(.purposeCount - 1) As String
            Dim purposeConcat As String

            ' Each purpose joins up to three levels with " | ", and etcPurpose is appended after
            ' "// " and the label when it is not empty. For purpose1 "A", purpose2 "B", an empty
            ' purpose3 and etcPurpose "X", the entry is "A | B" followed by that suffix. A blank
            ' purpose1 uses etcPurpose alone.
            For d = 0 To .purposeCount - 1
                If Trim(_yeyakRequest.purpose1(d)) = "" Then
                    purpose(d) = _yeyakRequest.etcPurpose
                ElseIf Trim(_yeyakRequest.purpose1(d)) <> "" AndAlso Trim(_yeyakRequest.purpose2(d)) = "" AndAlso Trim(_yeyakRequest.purpose3(d)) = "" Then
                    If Not _yeyakRequest.etcPurpose = "" Then
                        purpose(d) = _yeyakRequest.purpose1(d) & "// " & "내원경로 : " & _yeyakRequest.etcPurpose
                    Else
                        purpose(d) = _yeyakRequest.purpose1(d)
                    End If
                ElseIf Trim(_yeyakRequest.purpose1(d)) <> "" AndAlso Trim(_yeyakRequest.purpose2(d)) <> "" AndAlso Trim(_yeyakRequest.purpose3(d)) = "" Then
                    If Not _yeyakRequest.etcPurpose = "" Then
                        purpose(d) = _yeyakRequest.purpose1(d) & " | " & _yeyakRequest.purpose2(d) & "// " & "내원경로 : " & _yeyakRequest.etcPurpose
                    Else
                        purpose(d) = _yeyakRequest.purpose1(d) & " | " & _yeyakRequest.purpose2(d)
                    End If
                ElseIf Trim(_yeyakRequest.purpose1(d)) <> "" AndAlso Trim(_yeyakRequest.purpose2(d)) <> "" AndAlso Trim(_yeyakRequest.purpose3(d)) <> "" Then
                    If Not _yeyakRequest.etcPurpose = "" Then
                        purpose(d) = _yeyakRequest.purpose1(d) & " | " & _yeyakRequest.purpose2(d) & " | " & _yeyakRequest.purpose3(d) & "// " & "내원경로 : " & _yeyakRequest.etcPurpose
                    Else
                        purpose(d) = _yeyakRequest.purpose1(d) & " | " & _yeyakRequest.purpose2(d) & " | " & _yeyakRequest.purpose3(d)
                    End If
                End If

                ' Entries are joined with ", " and no trailing separator: three entries give "P0,
                ' P1, P2", and a single entry is used as it is.
                If d = 0 And _yeyakRequest.purposeCount - 1 = d Then
                    purposeConcat = purpose(d)
                ElseIf d = 0 And Not _yeyakRequest.purposeCount - 1 = d Then
                    purposeConcat = purposeConcat & purpose(d) & ", "
                ElseIf d <> 0 And Not _yeyakRequest.purposeCount - 1 = d Then
                    purposeConcat = purposeConcat & purpose(d) & ", "
                ElseIf d <> 0 And _yeyakRequest.purposeCount - 1 = d Then
                    purposeConcat = purposeConcat & purpose(d)
                End If

            Next

            Dim yukaCode As String
            Dim ykTime, ykYmd, yektime As String
            '예약시간 KST 로 변환
            Dim KTIME As TimeZoneInfo
            'UTC to KST

            yukaCode = yuhyungSeek(chart)

            KTIME = TimeZoneInfo.FindSystemTimeZoneById("Korea Standard Time")
            ' reserveDttm is read as UTC and converted to Korea Standard Time, so the stored date
            ' and time are in that zone.
            Dim kor_time As Date = TimeZoneInfo.ConvertTimeFromUtc(DateTime.Parse(_yeyakRequest.reserveDttm), KTIME)

            ykYmd = Format(kor_time, "yyyyMMdd")
            ' Three digits from the current milliseconds are appended: a booking at 09:30:00 made
            ' when the milliseconds read 456 gives "093000456". All nine digits go into the id,
            ' while yk_yktime receives only the first six.
            ykTime = Format(kor_time, "HHmmss") & Right(Format(Date.Now, "HHmmssfff"), 3)

            _yeyakRequest.chartReceptnResultId1 = _yeyakRequest.patntChartId & "a" & ykYmd & "a" & ykTime

            yektime = Left(ykTime, 6)

            ' Any active booking for the same chart, room and date blocks the new one, whatever
            ' its time.
            Query = String.Format(" SELECT * FROM yk
                 WHERE yk_ykymd = '{0}'
                 AND yk_jinchal = '{1}'
                 AND yk_chart = '{2}'
                 AND yk_dc <> '1' ", SqlEscape(ykYmd), SqlEscape(.roomCode), SqlEscape(_yeyakRequest.patntChartId))
            Dim yekTable As DataTable
            yekTable = My_SELECT(myCon, Query, WSREC.DBDir)
            ' The refusal answers with code 201 and a message to contact the desk, and nothing is
            ' written to yk.
            If Not yekTable.Rows.Count = 0 Then
                Dim failReturn As String
                Dim myFailJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()

                myFailJson.Add("eventId", 201)
                myFailJson.Add("jobId", _yeyakRequest.JobId)
                myFailJson.Add("code", 201)
                myFailJson.Add("message", "이미 동일한 진료실에 예약된 환자입니다. 데스크에 문의하세요.")

                failReturn = myFailJson.ToString
                Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(failReturn)
                Dim ustrRequestParam As New StringBuilder(2048)
                ustrRequestParam.Append(failReturn)

                Try
                    gdl_sendresponse(ustrRequestParam, length)
                Catch ex As Exception
                    Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                    Return False
                End Try

                Return False
            Else

                ' REPLACE adds a row with yk_auto left to the database. yk_check '0', yk_username
                ' 'goodoc' and yk_etc6 '1' are fixed values, and yk_etc9 gets the full id that
                ' YeyakCancelRequest later searches on.
                Query = String.Format(" REPLACE INTO yk
                     (yk_auto, yk_gubun, yk_chart, yk_yuhyung, yk_ykymd, yk_yktime, yk_suname, 
                      yk_jumin, yk_dymd, yk_dtime, yk_jinchal, 
                      yk_ykname, yk_sayucode, yk_sayu, yk_check, yk_username, yk_sayugubun, 
                      yk_etc1, yk_etc2, yk_etc3, yk_etc6, yk_etc9 )
                     VALUES (
                      NULL, '', '{0}', '{1}', '{2}', '{3}', '{4}', 
                      '', DATE_FORMAT(now(),'%Y%m%d'), DATE_FORMAT(now(),'%H%i%s'), '{5}',
                      '', '', '{6}', '0', 'goodoc', '', '', '', '', '1', '{7}' ) ",
                      SqlEscape(_yeyakRequest.patntChartId), SqlEscape(yukaCode),
                      SqlEscape(ykYmd), SqlEscape(yektime), SqlEscape(_yeyakRequest.name),
                      SqlEscape(.roomCode), SqlEscape(purposeConcat),
                      SqlEscape(_yeyakRequest.chartReceptnResultId1))
                My_EXECUTE(myCon, Query, WSREC.DBDir)

                Dim jsonReturn As String
                Dim myJson As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()

                Dim resultMessage As String = ""
                ' The success answer carries code 200, an empty message, and the booking echoed
                ' back with its new id in the nested result object.
                myJson.Add("eventId", 201)
                myJson.Add("jobId", _yeyakRequest.JobId)
                myJson.Add("code", 200)
                myJson.Add("message", resultMessage)
                Dim resultJson As New JObject()

                resultJson.Add("hospitalNo", _yeyakRequest.hospitalNo)
                resultJson.Add("patntChartId", _yeyakRequest.patntChartId)
                resultJson.Add("regNum", _yeyakRequest.regNum)

                resultJson.Add("chartReceptnResultId1", _yeyakRequest.chartReceptnResultId1)

                resultJson.Add("chartReceptnResultId2", "")
                resultJson.Add("chartReceptnResultId3", "")
                resultJson.Add("chartReceptnResultId4", "")
                resultJson.Add("chartReceptnResultId5", "")
                resultJson.Add("chartReceptnResultId6", "")
                resultJson.Add("roomCode", .roomCode)
                resultJson.Add("roomNm", .roomNm)
                ' Here .deptCode is mapped through deptCodeToGoodoc at send time, whereas
                ' ChartYeyakRequest and YeyakCancelRequest store the code already mapped.
                resultJson.Add("deptCode", deptCodeToGoodoc(.deptCode))
                resultJson.Add("deptNm", .deptNm)
                resultJson.Add("doctrCode", .doctrCode)
                resultJson.Add("doctrNm", .doctrNm)

                myJson.Add("result", resultJson)

                jsonReturn = myJson.ToString
                Dim length As Integer = Encoding.GetEncoding(949).GetByteCount(jsonReturn)
                Dim ustrRequestParam As New StringBuilder(2048)
                ustrRequestParam.Append(jsonReturn)

                Try
                    ' Only status 200 returns True; any other status falls through to the final
                    ' False, with the row already written.
                    If 200 = gdl_sendresponse(ustrRequestParam, length) Then
                        Return True
                    End If
                Catch ex As Exception
                    Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                    Return False
                End Try

            End If

        End With

        Return False
    End Function

End Class
