' Turns check-in data into the shared _jupsuRequest and _jupsuCancelRequest fields of clsGDbroker.
' jrSetting fills _jupsuRequest from an incoming JSON request. When the request has no chart
' number, it finds one from the resident number, syncs phone and address into wj, and sends a
' refusal if no patient is found. ykJupsuOK builds _jupsuRequest from today's reservation in yk,
' lets patientInfoSearch overwrite the patient fields from wj, and then hands off to JupsuRoute.
' jcSetting only copies a cancel request's fields into a new _jupsuCancelRequest.
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports pelnodexModCommon
Partial Public Class clsGDbroker

#Region " 공용모듈 "

    ''' <summary>
    ''' 챠트번호로 환자 기본정보 서치
    ''' </summary>
    ''' <param name="chart"></param>
    Sub patientInfoSearch(chart)
        Dim sql As String
        Dim dt As DataTable
        Dim myArSaup As String = WSREC.ARSaup
        ' Only wj rows whose wj_lymd is no older than the same calendar day one year back,
        ' formatted yyyyMMdd, are read. The decrypted resident number comes back as wjjumin, and
        ' chart is escaped before it goes into the SQL text.
        sql = $" SELECT *, {Decryptsql("wj_jumin", "wjjumin")}, (SELECT CONCAT(bh_yuhyung, '|', IFNULL(bh_jongbl, ''), '|', IFNULL(bh_piboname, '')) FROM cs2002.bh
                 WHERE bh_wjauto = wj_auto AND bh_chart = wj_chart ORDER BY bh_chymd DESC LIMIT 1) bhinfo  FROM wj
                 WHERE wj_lymd >= '{Format(DateAdd(DateInterval.Year, -1, Today), "yyyyMMdd")}' 
                 AND wj_chart = '{SqlEscape(chart)}' 
                 GROUP BY wj_auto ORDER BY wj_lymd "
        dt = My_SELECT(myCon, sql, WSREC.DBDir)
        ' With no rows, _jupsuRequest keeps whatever it already held.
        If dt.Rows.Count <> 0 Then
            For Each row As DataRow In dt.Rows
                ' Rows come ordered by wj_lymd ascending and each pass overwrites the same fields,
                ' so the row with the latest wj_lymd decides the final values.
                With _jupsuRequest
                    .hospitalNo = WKSREC(myArSaup).Yoyangno
                    .patntChartId = chart
                    .endpoint = "A"
                    ' The phone is brought to digits only. "010-1234-5678" and "010.1234.5678"
                    ' lose their separators because the fourth character is one; the length 12 and
                    ' 13 slicing is reached only for other separators, so "010 123 4567" gives
                    ' "0101234567". Any other format leaves cellphone unchanged.
                    If IsNumeric(row("wj_hptel")) Then
                        .cellphone = row("wj_hptel")
                    ElseIf Mid(row("wj_hptel"), 4, 1) = "-" Then
                        .cellphone = Replace(row("wj_hptel"), "-", "")
                    ElseIf Mid(row("wj_hptel"), 4, 1) = "." Then
                        .cellphone = Replace(row("wj_hptel"), ".", "")
                    ElseIf Len(row("wj_hptel")) = 12 Then
                        .cellphone = Left(row("wj_hptel"), 3) & Mid(row("wj_hptel"), 5, 3) & Mid(row("wj_hptel"), 9, 4)
                    ElseIf Len(row("wj_hptel")) = 13 Then
                        .cellphone = Left(row("wj_hptel"), 3) & Mid(row("wj_hptel"), 5, 4) & Mid(row("wj_hptel"), 10, 4)
                    End If
                    ' Only M and F are mapped, to "1" and "2"; any other value leaves sexdstn as
                    ' it was.
                    If row("wj_sex") = "M" Then
                        .sexdstn = "1"
                    ElseIf row("wj_sex") = "F" Then
                        .sexdstn = "2"
                    End If
                    ' Appending an empty string turns a DBNull value into an empty string before
                    ' trimming.
                    .brthdy = Trim(row("wj_birthday") & "")
                    .addr = Trim(row("wj_juso") & "")
                    .addrDetail = Trim(row("wj_bunji") & "")
                    .zip = Trim(row("wj_post") & "")
                    .regNum = row("wjjumin")
                    .name = row("wj_suname")
                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' 예약접수 발생
    ''' </summary>
    ''' <param name="jupsuID">예약ID(임시 ID생성해 진료실 전송 후 응답 재진만 접수시 리턴)</param>
    ''' <remarks>진료실에 전송한 임시ID가 재진만 접수 체크 후 차트번호가 포함된 jupsuID를 리턴하는 경우가 있음</remarks>
    Sub ykJupsuOK(ByVal jupsuID As String, Optional ByVal newjupsuId As String = "")
        ' The first eight characters of jupsuID are the chart number, so "12345678001" gives
        ' "12345678"; the same value becomes patntChartId below.
        Dim chart As String = Left(jupsuID, 8)
        ' Only a reservation dated today, whose yk_etc9 equals jupsuID and whose yk_dc is not '1',
        ' is used; with none, nothing is built or routed.
        Dim sql As String = $" SELECT * FROM yk 
                 WHERE yk_etc9 = '{SqlEscape(jupsuID)}' 
                 AND yk_dc <> '1' 
                 AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') "
        Dim dt As DataTable = My_SELECT(myCon, sql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            ' A fresh request replaces any earlier one, and each purpose array gets exactly one
            ' slot.
            _jupsuRequest = New GDJupsuRequest
            ReDim _jupsuRequest.purpose1(0), _jupsuRequest.purpose2(0), _jupsuRequest.purpose3(0)
            Dim name As String, yymmdd As String
            Dim room As String = dt.Rows(0)("yk_jinchal")
            Dim yktime As String
            ' The doctorInfo text is read as room name, doctor code, doctor name and department
            ' code, and fewer than four fields raises an index error. deptCode is that department
            ' code prefixed with "16", so "01" gives "1601".
            Dim roomInfo() As String = Split(doctorInfo(room), ",")
            _jupsuRequest.deptCode = "16" & roomInfo(3)
            _jupsuRequest.deptNm = KwamokNameSeek(myCon, roomInfo(3))
            _jupsuRequest.doctrCode = roomInfo(1)
            _jupsuRequest.doctrNm = roomInfo(2)
            _jupsuRequest.patntChartId = Left(jupsuID, 8)
            _jupsuRequest.roomCode = dt.Rows(0)("yk_jinchal")
            _jupsuRequest.roomNm = roomInfo(0)
            _jupsuRequest.purpose1(0) = dt.Rows(0)("yk_sayu")
            _jupsuRequest.purpose2(0) = ""
            _jupsuRequest.purpose3(0) = ""
            ' Runs after the department fields are set and fills the patient fields of the same
            ' _jupsuRequest from wj.
            patientInfoSearch(chart)
            name = dt.Rows(0)("yk_suname")
            yymmdd = dt.Rows(0)("yk_ykymd")
            ' The reservation time is combined with the last three characters of jupsuID and is
            ' passed as the last JupsuRoute argument in both branches.
            yktime = dt.Rows(0)("yk_yktime") + Right(jupsuID, 3)
            bhset(chart)
            ' With ARykjupsu "1", newjupsuId goes in the ninth argument and the eighth is empty;
            ' otherwise yktime goes in the eighth and the ninth is empty.
            If WSREC.ARykjupsu = "1" Then
                JupsuRoute(chart, name, room, "", yymmdd, name, _jupsuRequest.deptCode, "", newjupsuId, True, yktime)
            Else
                JupsuRoute(chart, name, room, "", yymmdd, name, _jupsuRequest.deptCode, yktime, "", True, yktime)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Copies the cancel request into a new _jupsuCancelRequest. A key absent from the JSON leaves
    ''' its field Nothing, and text that is not valid JSON makes JObject.Parse throw.
    ''' </summary>
    Sub jcSetting(json As String)
        Dim source As JObject = JObject.Parse(json)
        _jupsuCancelRequest = New GDJupsuCancelRQ
        With _jupsuCancelRequest
            .JobId = source.SelectToken("jobId")
            .hospitalNo = source.SelectToken("hospitalNo")
            .patntChartId = source.SelectToken("patntChartId")
            .message = source.SelectToken("message")
            .chartReceptnResultId1 = source.SelectToken("chartReceptnResultId1")
            .deptCode = source.SelectToken("deptCode")
            .deptNm = source.SelectToken("deptNm")
            .doctrCode = source.SelectToken("doctrCode")
            .roomCode = source.SelectToken("roomCode")
            .roomNm = source.SelectToken("roomNm")
            .receptStatusChangeDttm = source.SelectToken("receptStatusChangeDttm")
        End With
    End Sub

    ''' <summary>
    ''' 접수 요청이 들어 왔을 때 요청 데이터 Setting 및 내소 및 예약
    ''' </summary>
    ''' <returns>처리작업 완료시 True 진행하면서 문제가 있다면 false 값 리턴</returns>
    Function jrSetting(json As String) As Boolean
        Dim source As JObject = JObject.Parse(json)
        Dim reJumin As String = ""
        _jupsuRequest = New GDJupsuRequest
        Dim sql As String
        Dim dt As DataTable
        With _jupsuRequest
            .JobId = source.SelectToken("jobId")
            .hospitalNo = source.SelectToken("hospitalNo")
            .patntChartId = source.SelectToken("patntChartId")
            .endpoint = source.SelectToken("endpoint")
            .cellphone = source.SelectToken("cellphone")
            .regNum = source.SelectToken("regNum")
            .name = source.SelectToken("name")
            .sexdstn = source.SelectToken("sexdstn")
            .brthdy = source.SelectToken("brthdy")
            .addr = source.SelectToken("addr")
            .addrDetail = source.SelectToken("addrDetail")
            .zip = source.SelectToken("zip")
            .path = source.SelectToken("path")
            .roomCode = source.SelectToken("roomCode")
            .roomNm = source.SelectToken("roomNm")
            ' deptCode passes through deptCodeToChart before it is stored, while the other fields
            ' are copied as sent.
            .deptCode = deptCodeToChart(source.SelectToken("deptCode"))
            .deptNm = source.SelectToken("deptNm")
            .doctrCode = source.SelectToken("doctrCode")
            .doctrNm = source.SelectToken("doctrNm")
            .etcPurpose = source.SelectToken("etcPurpose")
            .receptnDttm = source.SelectToken("receptnDttm")
            ' comPurposeList must be present: when it is missing, SelectToken returns Nothing and
            ' the Children call fails.
            .purposeCount = source.SelectToken("comPurposeList").Children().Count

            ' An empty list gives purposeCount 0, and each array is sized to hold no elements.
            ReDim Preserve .purpose1(.purposeCount - 1)
            ReDim Preserve .purpose2(.purposeCount - 1)
            ReDim Preserve .purpose3(.purposeCount - 1)
            For ii As Integer = 0 To source.SelectToken("comPurposeList").Children().Count - 1
                ' The number of properties in each entry decides which purposes are read: one
                ' reads purpose1, two add purpose2, and three read all three. Entries with zero or
                ' more than three properties leave the slot Nothing, and a named key that is
                ' absent also yields Nothing.
                Select Case source.SelectToken("$.comPurposeList[" & ii & "]").Count
                    Case 1 : .purpose1(ii) = source.SelectToken("$.comPurposeList[" & ii & "].purpose1")
                    Case 2 : .purpose1(ii) = source.SelectToken("$.comPurposeList[" & ii & "].purpose1") _
                                           : .purpose2(ii) = source.SelectToken("$.comPurposeList[" & ii & "].purpose2")
                    Case 3 : .purpose1(ii) = source.SelectToken("$.comPurposeList[" & ii & "].purpose1") _
                                           : .purpose2(ii) = source.SelectToken("$.comPurposeList[" & ii & "].purpose2") _
                                           : .purpose3(ii) = source.SelectToken("$.comPurposeList[" & ii & "].purpose3")
                End Select
            Next
            ' The resident-number lookup runs only when no chart id came in, given as empty or the
            ' text "NULL", and a resident number is present.
            If (.patntChartId = "" Or .patntChartId = "NULL") AndAlso (_jupsuRequest.regNum <> "" And _jupsuRequest.regNum <> "NULL") Then
                reJumin = _jupsuRequest.regNum
                Dim rePhone As String = ""
                ' The stored resident number is decrypted in SQL and compared with the escaped
                ' request value; only the first matching row is used.
                sql = $" SELECT wj_chart, wj_hptel, wj_juso, wj_bunji FROM wj WHERE  {Decryptsql("wj_jumin", "")} = '{SqlEscape(reJumin)}'  "
                dt = My_SELECT(myCon, sql, WSREC.DBDir)
                If dt.Rows.Count <> 0 Then
                    .patntChartId = dt.Rows(0)("wj_chart")
                    ' Stored numbers are brought to digits only: 12 characters "010-123-4567"
                    ' gives "0101234567", 13 characters "010-1234-5678" gives "01012345678". Other
                    ' formats leave rePhone empty, so the comparison below always rewrites the
                    ' phone, unless the request sends none.
                    If IsNumeric(dt.Rows(0)("wj_hptel")) Then
                        rePhone = dt.Rows(0)("wj_hptel")
                    ElseIf Len(dt.Rows(0)("wj_hptel")) = 12 Then
                        rePhone = Left(dt.Rows(0)("wj_hptel"), 3) & Mid(dt.Rows(0)("wj_hptel"), 5, 3) & Mid(dt.Rows(0)("wj_hptel"), 9, 4)
                    ElseIf Len(dt.Rows(0)("wj_hptel")) = 13 Then
                        rePhone = Left(dt.Rows(0)("wj_hptel"), 3) & Mid(dt.Rows(0)("wj_hptel"), 5, 4) & Mid(dt.Rows(0)("wj_hptel"), 10, 4)
                    End If
                    If .cellphone <> "" AndAlso .cellphone <> rePhone Then
                        sql = $" UPDATE wj SET wj_hptel = '{SqlEscape(.cellphone)}' WHERE wj_chart = '{SqlEscape(.patntChartId)}' "
                        My_EXECUTE(myCon, sql, WSREC.DBDir)
                    End If
                    ' Both address columns are rewritten together when the request has an address
                    ' and either part differs from wj.
                    If .addr <> "" AndAlso (.addr <> dt.Rows(0)("wj_juso") Or .addrDetail <> dt.Rows(0)("wj_bunji")) Then
                        sql = $" UPDATE wj SET wj_juso = '{SqlEscape(.addr)}', wj_bunji = '{SqlEscape(.addrDetail)}' WHERE wj_chart = '{SqlEscape(.patntChartId)}' "
                        My_EXECUTE(myCon, sql, WSREC.DBDir)
                    End If
                Else
                    ' When no patient has that resident number, the chart id is left empty, which
                    ' leads to the refusal below.
                    .patntChartId = ""
                End If
            End If
        End With

        ' Only an empty chart id triggers the refusal; a "NULL" chart id sent without a resident
        ' number passes through unchanged.
        If _jupsuRequest.patntChartId = "" Then

            Dim jsonobj As New JObject
            Dim patntArray As New JArray
            Dim jsonbody As String
            Dim byteCnt As Integer
            Dim myArSaup As String = WSREC.ARSaup

            ' The refusal is sent as eventId 101 with code 104 and echoes the job id. Its message
            ' says only returning patients can register and tells the patient to ask the hospital.
            jsonobj.Add("eventId", 101)
            jsonobj.Add("jobId", _jupsuRequest.JobId)
            jsonobj.Add("code", 104)
            jsonobj.Add("message", "재진만 접수 가능한 병원입니다. 병원에 문의하세요.")

            Dim strPatntList As New JObject
            strPatntList.Add("hospitalNo", WKSREC(myArSaup).Yoyangno)
            Dim patntJson As New JObject
            ' patntList carries one empty object rather than being an empty array.
            patntArray.Add(patntJson)
            strPatntList.Add("patntList", patntArray)
            jsonobj.Add("result", strPatntList)
            jsonbody = jsonobj.ToString
            ' The length passed on is the byte count under code page 949, not the character count,
            ' because Korean text takes more than one byte per character there.
            byteCnt = Encoding.GetEncoding(949).GetByteCount(jsonbody)
            Dim messagebuffer = New StringBuilder(2048)
            messagebuffer.Append(jsonbody)
            modGDApi.gdl_sendresponse(messagebuffer, byteCnt)
            Return False
        End If

        ' True means _jupsuRequest holds a chart id and no refusal was sent.
        Return True
    End Function


#End Region


End Class
