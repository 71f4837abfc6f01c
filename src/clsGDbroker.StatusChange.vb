' Builds JSON events for an external broker from today's MySQL rows and sends them with
' gdl_sendrequestparam. Each send first gets a job id from gdl_getjobid, then counts the JSON's
' bytes in code page 949 and passes that count with the text. SendRoomChange sends event 106 only
' when it finds a row for the chart. GDsangtaeChg sends event 108 for a reception id and can mark
' the source row as handled. initGDSC calls GDSequenceChg for each active doctor row.
Option Strict Off
Imports MySql.Data
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms
Imports pelnodexModCommon.modCommon

Partial Public Class clsGDbroker

    ''' <summary>
    ''' The status argument is copied into the payload unchanged. The method sends nothing when
    ''' today's query finds no row. Send errors appear in a message box, and the method returns no
    ''' result.
    ''' </summary>
    Public Sub SendRoomChange(status As String, chart As String)

        Dim sql As String
        Dim jdDt As DataTable
        Dim kt_dt As DataTable
        Dim retJson As String

        Dim jobId As Text.StringBuilder = New Text.StringBuilder(1024)
        ' The job id is fetched before the query, so one is taken even when no row is found and
        ' nothing is sent.
        gdl_getjobid(jobId, 200)
        RoomChangeState.JobId = jobId.ToString

        ' The hospital number comes from the WKSREC entry at index WSREC.ARSaup, the same source
        ' GDsangtaeChg uses.
        RoomChangeState.hospitalNo = WKSREC(WSREC.ARSaup).Yoyangno

        '금일 동일차트로 예약이 있는지를 point로 체크 
        sql = " SELECT a.*, b.doctor_code, b.doctor_myung, b.doctor_meonheo, b.doctor_name FROM jd a, doctor b 
                 WHERE a.jd_jinchal = b.doctor_code AND (( b.doctor_jungji = '' AND b.doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') ) OR
                 ( b.doctor_jungji <> '' AND b.doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') AND  b.doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d')))
                 and b.doctor_etc3 <> '1' AND jd_chart = '{0}' AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') 
                 AND jd_check <> '4' ORDER BY jd_time desc "
        ' The chart goes into the {0} slot after SqlEscape. The doctor filter keeps a doctor whose
        ' start date (doctor_ymd) is on or before today and whose doctor_jungji is either empty or
        ' on or after today, and drops doctor_etc3 '1'. The rows are sorted by jd_time descending,
        ' so row 0 is today's latest jd row for the chart.
        sql = String.Format(sql, SqlEscape(chart))


        jdDt = My_SELECT(myCon, sql, WSREC.DBDir)

        If jdDt.Rows.Count <> 0 Then

            RoomChangeState.patntChartId = jdDt.Rows(0).Item("jd_chart")
            RoomChangeState.roomCode = jdDt.Rows(0).Item("jd_jinchal")
            RoomChangeState.roomNm = jdDt.Rows(0).Item("doctor_myung")
            ' The department code is "16" followed by jd_etc1. For example, jd_etc1 "01" gives
            ' "1601", which goes to deptCodeToGoodoc. The next query uses the same value as an
            ' unquoted kt_code literal.
            RoomChangeState.deptCode = deptCodeToGoodoc("16" & jdDt.Rows(0).Item("jd_etc1"))

            sql = " SELECT kt_myung FROM kt where kt_code = 16" & jdDt.Rows(0).Item("jd_etc1") & ""
            kt_dt = My_SELECT(myCon, sql, WSREC.DBDir)
            ' With no kt row, deptNm is empty.
            If kt_dt.Rows.Count <> 0 Then
                RoomChangeState.deptNm = kt_dt.Rows(0).Item("kt_myung")
            Else
                RoomChangeState.deptNm = ""
            End If

            RoomChangeState.doctrCode = jdDt.Rows(0).Item("doctor_meonheo")
            RoomChangeState.doctrNm = jdDt.Rows(0).Item("doctor_name")
            RoomChangeState.status = status

            ' Local time is converted to UTC. The format writes T and Z as literal text and fixes
            ' the milliseconds at ".000".
            RoomChangeState.roomChangeDttm = Format(TimeZoneInfo.ConvertTimeToUtc(DateTime.Now), "yyyy-MM-ddTHH:mm:ss.000Z")

            ' The trimmed jd_etc9 is used when it is not blank. Otherwise the id is jd_ymd
            ' followed by jd_etc17; for example, a blank jd_etc9 with jd_etc17 "0005" gives
            ' today's eight-digit date followed by "0005".
            If Trim(jdDt.Rows(0).Item("jd_etc9") & "") <> "" Then
                RoomChangeState.chartReceptnResultId1 = Trim(jdDt.Rows(0).Item("jd_etc9") & "")
            Else
                RoomChangeState.chartReceptnResultId1 = jdDt.Rows(0).Item("jd_ymd") & jdDt.Rows(0).Item("jd_etc17")

            End If

            Dim joT = New JObject From {
                    {"eventId", 106},
                    {"jobId", RoomChangeState.JobId},
                    {"hospitalNo", RoomChangeState.hospitalNo}
                    }

            '접수Ddto
            Dim joReceipUpdateDto As New JObject
            joReceipUpdateDto.Add("chartReceptnResultId1", RoomChangeState.chartReceptnResultId1)
            ' Only the first receipt id slot carries a value. Slots 2 to 6 are always sent as
            ' empty strings.
            joReceipUpdateDto.Add("chartReceptnResultId2", "")
            joReceipUpdateDto.Add("chartReceptnResultId3", "")
            joReceipUpdateDto.Add("chartReceptnResultId4", "")
            joReceipUpdateDto.Add("chartReceptnResultId5", "")
            joReceipUpdateDto.Add("chartReceptnResultId6", "")
            joReceipUpdateDto.Add("deptCode", RoomChangeState.deptCode)
            joReceipUpdateDto.Add("deptNm", RoomChangeState.deptNm)   '문서에 부서명존재함
            joReceipUpdateDto.Add("doctrCode", RoomChangeState.doctrCode) '문서에 의사선생님 코드 존재함
            joReceipUpdateDto.Add("doctrNm", RoomChangeState.doctrNm)  '문서에 의사선생님 이름 존재함
            joReceipUpdateDto.Add("memo", "")
            joReceipUpdateDto.Add("roomCode", RoomChangeState.roomCode)  '문서에 방 코드 존재함
            joReceipUpdateDto.Add("roomNm", RoomChangeState.roomNm)  '문서에 방 명 존재함
            joReceipUpdateDto.Add("patntChartId", RoomChangeState.patntChartId)
            joReceipUpdateDto.Add("status", RoomChangeState.status)

            joT.Add("receptionUpdateDto", joReceipUpdateDto)

            joT.Add("roomChangeDttm", RoomChangeState.roomChangeDttm)

            retJson = joT.ToString()

            Dim ByteSizeJson As Integer = 0 'Json 길이(Byte)계산
            ' The byte length is counted in code page 949, not in characters. ASCII characters
            ' count one byte each and Hangul characters two, so a 40-character JSON with three
            ' Hangul characters is 43 bytes.
            ByteSizeJson = Text.Encoding.GetEncoding(949).GetByteCount(retJson)

            Dim psSend As Text.StringBuilder = New Text.StringBuilder(2048)
            psSend.Append(retJson)

            Dim psRecv As Text.StringBuilder = New Text.StringBuilder(2048)
            ' pnRecv matches the capacity of psRecv. The reply in psRecv is not read after the
            ' call.
            Dim pnRecv As UInt32 = 2048
            Try
                gdl_sendrequestparam(psSend, ByteSizeJson, psRecv, pnRecv)
            Catch ex As Exception
                Msg(ex.Message, MessageBoxButtons.OK, 1, "")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The type argument picks the record source. 200 copies _yeyakRequest, 110 reads yk or jd
    ''' depending on YJgubun, and 1080 and 1081 read jd rows with jd_check '3' or '2'. StatusState
    ''' starts empty on each call, so when no case matches or the query finds no row, the event is
    ''' still sent, without room, doctor or department. Returns True when gdl_sendrequestparam
    ''' returns 200; the reply does not affect the result.
    ''' </summary>
    Public Function GDsangtaeChg(status As String, JupsuId As String, type As Integer, Optional YJgubun As Integer = 0, Optional ByRef newJupsuId As String = "") As Boolean
        Dim sql As String
        Dim dt As DataTable

        Dim retJson As String

        Dim jobId As Text.StringBuilder = New Text.StringBuilder(1024)
        gdl_getjobid(jobId, 200)
        StatusState = New GDSangTae
        StatusState.JobId = jobId.ToString

        ' The type 200 case copies the fields that _yeyakRequest already holds, so that object
        ' must be filled before the call. Only the department code goes through deptCodeToGoodoc
        ' here.
        Select Case type
            Case 200 'YAKGOU 200
                StatusState.deptCode = deptCodeToGoodoc(_yeyakRequest.deptCode)
                StatusState.deptNm = _yeyakRequest.deptNm '문서에 부서명 존재함
                StatusState.doctrCode = _yeyakRequest.doctrCode '문서에 의사선생님 코드 존재함
                StatusState.doctrNm = _yeyakRequest.doctrNm  '문서에 의사선생님 이름 존재함
                StatusState.patntChartId = _yeyakRequest.patntChartId
                StatusState.roomCode = _yeyakRequest.roomCode  '문서에 방 코드 존재함
                StatusState.roomNm = _yeyakRequest.roomNm  '문서에 방 명 존재함

            Case 110  'BOGYUN 110
                ' YJgubun is an Integer compared against the strings "0" and "1", which works
                ' because Option Strict is Off. The default 0 takes the "0" branch, and any other
                ' value leaves the fields empty.
                Select Case YJgubun
                    Case "0" '예약 데스크에서 바로 접수 했을 경우 

                        ' This reads the yk row for today's date linked to JupsuId, with yk_etc6
                        ' '1' and yk_dc not '1'.
                        sql = String.Format(" SELECT * FROM yk 
                                 WHERE yk_etc9 = '{0}'
                                 AND yk_etc6 = '1'
                                 AND yk_dc <> '1'
                                 AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') ", SqlEscape(JupsuId))

                        dt = My_SELECT(myCon, sql, WSREC.DBDir)
                        If dt.Rows.Count <> 0 Then
                            ' The doctorInfo list is read as room name, doctor code, doctor name,
                            ' then department code.
                            Dim roomInfo = Split(doctorInfo(dt.Rows(0).Item("yk_jinchal")), ",")

                            ' roomInfo must have at least four comma-separated parts, or the index
                            ' 3 read throws.
                            StatusState.deptCode = deptCodeToGoodoc("16" & roomInfo(3))
                            StatusState.deptNm = KwamokNameSeek(myCon, roomInfo(3))  '문서에 부서명존재함
                            StatusState.doctrCode = roomInfo(1)  '문서에 의사선생님 코드 존재함
                            StatusState.doctrNm = roomInfo(2)   '문서에 의사선생님 이름 존재함
                            ' The chart id is the first eight characters of JupsuId. For example,
                            ' "1234567801" gives "12345678", and a shorter id is used whole.
                            StatusState.patntChartId = Left(JupsuId, 8)
                            StatusState.roomCode = dt.Rows(0).Item("yk_jinchal")  '문서에 방 코드 존재함
                            StatusState.roomNm = roomInfo(0)   '문서에 방 명 존재함

                            ' Every yk row with this yk_etc9 is flagged, with no date filter. The
                            ' flag is written before the send, so it stays set even when the send
                            ' fails.
                            sql = String.Format(" UPDATE yk SET yk_etc7 = '1' WHERE yk_etc9 = '{0}' ", SqlEscape(JupsuId))
                            My_EXECUTE(myCon, sql, WSREC.DBDir)
                        End If


                    Case "1"

                        sql = String.Format(" SELECT * FROM jd 
                                 WHERE jd_etc9 = '{0}'
                                 AND jd_etc6 = '1'
                                 AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", SqlEscape(JupsuId))

                        dt = My_SELECT(myCon, sql, WSREC.DBDir)
                        If dt.Rows.Count <> 0 Then
                            ' Unlike the yk branch, this branch takes the department from jd_etc1
                            ' rather than from roomInfo(3). roomInfo is used only for the room and
                            ' doctor fields.
                            Dim roomInfo = Split(doctorInfo(dt.Rows(0).Item("jd_jinchal")), ",")
                            StatusState.deptCode = deptCodeToGoodoc("16" & dt.Rows(0).Item("jd_etc1"))
                            StatusState.deptNm = KwamokNameSeek(myCon, dt.Rows(0).Item("jd_etc1"))  '문서에 부서명존재함
                            StatusState.doctrCode = roomInfo(1)  '문서에 의사선생님 코드 존재함
                            StatusState.doctrNm = roomInfo(2)   '문서에 의사선생님 이름 존재함
                            StatusState.patntChartId = Left(JupsuId, 8)
                            StatusState.roomCode = dt.Rows(0).Item("jd_jinchal")  '문서에 방 코드 존재함
                            StatusState.roomNm = roomInfo(0)   '문서에 방 명 존재함

                            ' jd_etc12 = '1' is written before the send, just as yk_etc7 is in the
                            ' yk branch.
                            sql = String.Format(" UPDATE jd SET jd_etc12 = '1' WHERE jd_etc9 = '{0}' ", SqlEscape(JupsuId))
                            My_EXECUTE(myCon, sql, WSREC.DBDir)
                        End If

                End Select

            ' Types 1080 and 1081 differ only in the jd_check value they require ('3' or '2').
            ' Neither writes any flag back to the table.
            Case 1080 '복수상태
                sql = String.Format(" SELECT * FROM jd
                         WHERE jd_etc9 = '{0}'
                         AND jd_etc6 = '1'
                         AND jd_check= '3'
                         AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", SqlEscape(JupsuId))

                dt = My_SELECT(myCon, sql, WSREC.DBDir)
                If dt.Rows.Count <> 0 Then
                    Dim roomInfo = Split(doctorInfo(dt.Rows(0).Item("jd_jinchal")), ",")

                    StatusState.deptCode = deptCodeToGoodoc("16" & dt.Rows(0).Item("jd_etc1"))
                    StatusState.deptNm = KwamokNameSeek(myCon, dt.Rows(0).Item("jd_etc1"))  '문서에 부서명존재함
                    StatusState.doctrCode = roomInfo(1)  '문서에 의사선생님 코드 존재함
                    StatusState.doctrNm = roomInfo(2)   '문서에 의사선생님 이름 존재함
                    StatusState.patntChartId = Left(JupsuId, 8)
                    StatusState.roomCode = dt.Rows(0).Item("jd_jinchal")  '문서에 방 코드 존재함
                    StatusState.roomNm = roomInfo(0)   '문서에 방 명 존재함
                End If

            Case 1081 '예약중
                sql = String.Format(" SELECT * FROM jd
                         WHERE jd_etc9 = '{0}'
                         AND jd_etc6 = '1'
                         AND jd_check= '2'
                         AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", SqlEscape(JupsuId))

                dt = My_SELECT(myCon, sql, WSREC.DBDir)
                If dt.Rows.Count <> 0 Then
                    Dim roomInfo = Split(doctorInfo(dt.Rows(0).Item("jd_jinchal")), ",")

                    StatusState.deptCode = deptCodeToGoodoc("16" & dt.Rows(0).Item("jd_etc1"))
                    StatusState.deptNm = KwamokNameSeek(myCon, dt.Rows(0).Item("jd_etc1"))  '문서에 부서명존재함
                    StatusState.doctrCode = roomInfo(1)  '문서에 의사선생님 코드 존재함
                    StatusState.doctrNm = roomInfo(2)   '문서에 의사선생님 이름 존재함
                    StatusState.patntChartId = Left(JupsuId, 8)
                    StatusState.roomCode = dt.Rows(0).Item("jd_jinchal")  '문서에 방 코드 존재함
                    StatusState.roomNm = roomInfo(0)   '문서에 방 명 존재함
                End If

        End Select

        ' The hospital number is set after the Select, so every type fills it, including one that
        ' matches no case.
        StatusState.hospitalNo = WKSREC(WSREC.ARSaup).Yoyangno
        Dim joT = New JObject From {
                {"eventId", 108},
                {"jobId", StatusState.JobId},
                {"hospitalNo", StatusState.hospitalNo}
                }

        '접수완료dto
        Dim joReceipUpdateDto As New JObject
        ' The receipt id is JupsuId as passed, not a value read from a row, so the event names the
        ' reception even when its other fields are empty.
        joReceipUpdateDto.Add("chartReceptnResultId1", JupsuId)
        joReceipUpdateDto.Add("chartReceptnResultId2", "")
        joReceipUpdateDto.Add("chartReceptnResultId3", "")
        joReceipUpdateDto.Add("chartReceptnResultId4", "")
        joReceipUpdateDto.Add("chartReceptnResultId5", "")
        joReceipUpdateDto.Add("chartReceptnResultId6", "")
        joReceipUpdateDto.Add("deptCode", StatusState.deptCode)
        joReceipUpdateDto.Add("deptNm", StatusState.deptNm)
        joReceipUpdateDto.Add("doctrCode", StatusState.doctrCode)
        joReceipUpdateDto.Add("doctrNm", StatusState.doctrNm)
        joReceipUpdateDto.Add("patntChartId", StatusState.patntChartId)
        joReceipUpdateDto.Add("roomCode", StatusState.roomCode)
        joReceipUpdateDto.Add("roomNm", StatusState.roomNm)
        joReceipUpdateDto.Add("status", status)

        joT.Add("receptionUpdateDto", joReceipUpdateDto)

        ' The ByRef output and the first new-id slot are both JupsuId, so the new ids always
        ' repeat the current one.
        newJupsuId = JupsuId
        joT.Add("newChartReceptnResultId1", JupsuId)
        joT.Add("newChartReceptnResultId2", "")
        joT.Add("newChartReceptnResultId3", "")
        joT.Add("newChartReceptnResultId4", "")
        joT.Add("newChartReceptnResultId5", "")
        joT.Add("newChartReceptnResultId6", "")

        joT.Add("receptStatusChangeDttm", Format(TimeZoneInfo.ConvertTimeToUtc(DateTime.Now), "yyyy-MM-ddTHH:mm:ss.000Z"))

        retJson = joT.ToString()

        Dim ByteSizeJson As Integer = 0 'Json 길이(Byte)계산
        ByteSizeJson = Text.Encoding.GetEncoding(949).GetByteCount(retJson)

        Dim psSend As Text.StringBuilder = New Text.StringBuilder(2048)
        psSend.Append(retJson)

        Try
            'psRecv 버퍼 크기가 부족할 경우 Insufficient buffer error  -4 에러가 반환된다.
            Dim psRecv As Text.StringBuilder = New Text.StringBuilder(2048)
            Dim pnRecv As UInt32 = 2048
            ' The result is True only when the returned value's ToInt32 is 200. The reply text is
            ' never read.
            GDsangtaeChg = gdl_sendrequestparam(psSend, ByteSizeJson, psRecv, pnRecv).ToInt32() = 200
        Catch ex As Exception
            Msg(ex.Message, MessageBoxButtons.OK, 1, "")
            GDsangtaeChg = False
        End Try

    End Function
    ''' <summary>
    ''' Uses the same active-doctor filter as SendRoomChange. A doctor code with several active rows
    ''' appears once per row, so GDSequenceChg runs once for each row, grouped by code.
    ''' </summary>
    Public Sub initGDSC()
        Dim sSql = "  SELECT doctor_code FROM doctor 
                 WHERE (( doctor_jungji = '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') ) 
                 Or (doctor_jungji <> '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') 
                 AND doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d')))
                 And doctor_etc3 <> '1' ORDER BY doctor_code ASC, doctor_ymd DESC "

        Dim dt = My_SELECT(myCon, sSql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            For Each dr As DataRow In dt.Rows
                GDSequenceChg(dr("doctor_code"))
            Next
        End If
    End Sub
End Class
