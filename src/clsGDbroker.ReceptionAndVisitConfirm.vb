Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports pelnodexModCommon.modCommon

Partial Public Class clsGDbroker

    ''' <summary>
    ''' Registers a reception for a chart and room, then reports it back. It first looks for a live
    ''' jd row today with the same chart, room and type. If there is none, it reconciles today's yk
    ''' bookings, writes the jd row with REPLACE INTO, and sends an eventId 101 success response
    ''' unless ykDirect is set. If there is one, it sends code 101 with a refusal message and
    ''' returns False. The result id is left in _jupsuRequest.chartReceptnResultId1.
    ''' </summary>
    Public Function JupsuOK(ByVal Chart As String, ByVal cSuname As String, ByVal jinchal As String, ByVal Sayu As String _
                            , ByVal Jumin As String, ByVal Yuhyung As String, ByVal Suname As String _
                            , ByVal Chymd As String, ByRef YkTime As String, ByRef Kwamok As String _
                            , Optional ByRef ErChk As String = "", Optional ByRef Chojae As String = "" _
                            , Optional ByRef Gongsang As String = "", Optional ByRef Yewe As String = "", Optional ByRef ykAuto As String = "" _
                            , Optional ByRef examIndex As String = "", Optional newjupsuId As String = "", Optional ykDirect As Boolean = False) As Boolean

        Dim sql As String
        Dim dJd As DataTable
        Dim dYk As DataTable
        Dim Jinchal_HIS As String = ""
        Dim Kwamok_Code, jinchal_Code, Kwamok2 As String
        Dim ykchange As Integer
        Dim ykymd, yktime16, yksaup, yktime14 As String
        Dim age As String
        Dim sex As String

        Dim postdata As String

        age = ""
        sex = ""

        ' Takes characters 3 and 4 of Kwamok, so a Kwamok of "1605" gives "05". The value is bound
        ' as @p14, which lands in jd_etc1.
        Kwamok2 = Mid(Kwamok, 3, 2)

        ' Despite its name, yktime16 holds nine digits (HHmmssfff). A clock reading of
        ' 14:03:27.045 gives "140327045", which can become the tail of a generated reception id.
        ykymd = Format(Date.Now, "yyyyMMdd")
        yktime16 = Format(Date.Now, "HHmmssfff") 'yk 생성 시간

        ' yktime14 is always six HHmmss digits and is written to jd_time as @p0. When YkTime is
        ' given, its first six characters are used; otherwise the current time is used. The two
        ' ways of getting the current time differ only in when the clock is read.
        If YkTime = "" Then
            If WSREC.ARykjupsu = "1" Then
                yktime14 = Format(Date.Now, "HHmmss")
            Else
                yktime14 = Left(yktime16, 6)
            End If
        Else
            yktime14 = Left(YkTime, 6) 'yk에서 생성 된 time14
        End If

        ' With no room, the business code defaults to "01"; otherwise it is looked up for the room
        ' and today. The value becomes jd_saup.
        If jinchal = "" Then
            yksaup = "01"
        Else
            yksaup = JinchalSaupSeek(jinchal, ykymd)
        End If

        sql = " SELECT wj_etc14 FROM wj WHERE wj_chart = @p0 "
        dJd = ChartQuery(sql, Chart)

        ' grandParent is True only when the chart's wj_etc14 is "1". A missing wj row counts as
        ' False. The flag only matters for the jd_qualify choice below.
        Dim grandParent As Boolean

        If dJd.Rows.Count <> 0 Then
            If dJd.Rows(0)("wj_etc14") = "1" Then
                grandParent = True
            Else
                grandParent = False
            End If
        Else
            grandParent = False
        End If


        dJd = Nothing

        ' This is the duplicate check. jd_check is compared as text, so only values below '4'
        ' other than '2' count as a live reception. Any row found sends the code 101 refusal in
        ' the Else branch at the end.
        Sql = " SELECT * FROM jd 
                 WHERE jd_chart = @p0
                 AND jd_jinchal = @p1
                 AND jd_yuhyung = @p2
                 AND jd_check < '4' 
                 AND jd_check <> '2'
                 AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') "
        dJd = ChartQuery(Sql, Chart, jinchal, Yuhyung)
        If dJd.Rows.Count = 0 Then
            ' These are today's yk bookings for the chart that are neither discontinued (yk_dc)
            ' nor already checked (yk_check).
            Sql = " SELECT * FROM yk
                     WHERE yk_ykymd =  DATE_FORMAT(now(), '%Y%m%d') 
                     AND yk_chart = @p0
                     AND yk_dc <> '1'
                     AND yk_check <> '1' "
            dYk = ChartQuery(Sql, Chart)
            If dYk.Rows.Count <> 0 Then
                ' The booking in this room, else the first one, gives the reception id below.
                Dim ykRow As DataRow = dYk.Rows(0)
                ' After the loop, Jinchal_HIS is jinchal when some booking is in this room.
                ' Otherwise it is the room of the first booking.
                For i = 0 To dYk.Rows.Count - 1
                    If (jinchal = dYk.Rows(i)("yk_jinchal")) = True Then
                        ykRow = dYk.Rows(i)
                        Jinchal_HIS = jinchal
                        If yktime14 = "" Then
                            yktime14 = dYk.Rows(i)("yk_yktime")
                            Exit For
                        Else
                            Exit For
                        End If
                    Else
                        Jinchal_HIS = dYk.Rows(0)("yk_jinchal")
                    End If
                Next i
                Kwamok_Code = kwamokSeek(Jinchal_HIS)
                jinchal_Code = kwamokSeek(jinchal)

                ' There are three outcomes. Same room and same department marks that room's
                ' bookings as checked and discontinued. A different room in the same department
                ' marks the booked room's rows and moves this reception into that room. A
                ' different department updates nothing and keeps the requested room.
                If Jinchal_HIS = jinchal And jinchal_Code = Kwamok_Code Then
                    '**<과  ,   진찰실   모두 동일 >**
                    '--------yk에 있는 항목 체크 1 로 해야 한다. 
                    Sql = " UPDATE yk SET yk_check = '1', yk_dc = '1'
                             WHERE yk_chart = @p0
                             AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') 
                             AND yk_jinchal = @p1 "
                    ChartQuery(Sql, Chart, jinchal)
                    ykchange = 0
                ElseIf Jinchal_HIS <> jinchal And jinchal_Code = Kwamok_Code Then
                    '**<과  모두  동일      , 진찰실  이동 >**   HIS우선  수용
                    Sql = " UPDATE yk SET yk_check = '1', yk_dc = '1' 
                             WHERE yk_chart = @p0
                             AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') 
                             AND yk_jinchal = @p1 "
                    ChartQuery(Sql, Chart, Jinchal_HIS)
                    ' Reassigning jinchal makes the jd row below (@p2) go into the booked room.
                    ' The JSON response still echoes _jupsuRequest.roomCode.
                    jinchal = Jinchal_HIS
                    ykchange = 1

                ElseIf Jinchal_HIS <> jinchal And jinchal_Code <> Kwamok_Code Then
                    '**<과 HIS 진찰실        ,   이동       >**  HIS우선  수용
                    ykchange = 2
                End If

                ' Reception id priority when a booking exists: the booking's yk_etc9, then
                ' newjupsuId, then a generated id. The generated id is patntChartId + "a" +
                ' today's yyyyMMdd + "a" + YkTime, or + yktime16 when YkTime is empty. For
                ' example, chart C with YkTime "093015" gives C, "a", the date, then "a093015".
                If Trim(newjupsuId) <> "" Then
                    If Trim(ykRow("yk_etc9") & "") <> "" Then
                        _jupsuRequest.chartReceptnResultId1 = Trim(ykRow("yk_etc9") & "")
                    Else
                        _jupsuRequest.chartReceptnResultId1 = newjupsuId
                    End If
                Else
                    If Trim(ykRow("yk_etc9") & "") <> "" Then
                        _jupsuRequest.chartReceptnResultId1 = Trim(ykRow("yk_etc9") & "")
                    Else
                        If YkTime <> "" Then
                            _jupsuRequest.chartReceptnResultId1 = _jupsuRequest.patntChartId + "a" + ykymd + "a" + YkTime
                        Else
                            _jupsuRequest.chartReceptnResultId1 = _jupsuRequest.patntChartId + "a" + ykymd + "a" + yktime16
                        End If
                    End If
                End If
            Else
                ' Without a booking there is no yk_etc9, so newjupsuId wins when it is given.
                ' Otherwise the same generated form is used.
                If Trim(newjupsuId) <> "" Then
                    _jupsuRequest.chartReceptnResultId1 = newjupsuId
                Else
                    If YkTime <> "" Then
                        _jupsuRequest.chartReceptnResultId1 = _jupsuRequest.patntChartId + "a" + ykymd + "a" + YkTime
                    Else
                        _jupsuRequest.chartReceptnResultId1 = _jupsuRequest.patntChartId + "a" + ykymd + "a" + yktime16
                    End If
                End If
            End If

            ' Age comes from the resident number and today's date, with spaces stripped. sex
            ' starts empty, is handed to NaiGaesan2, and is then bound as @p5. jd_jumin itself is
            ' written as an empty string.
            age = Replace(NaiGaesan2(Format(Date.Now, "yyyyMMdd"), Jumin, sex), " ", "")
            ' The values are bound at the end: @p0 to @p13 here, @p14 to @p17 below.
            sql = " REPLACE INTO jd
                         (jd_ymd, jd_time, jd_chart, jd_jinchal, jd_saup, jd_check, jd_suname, 
                          jd_jumin, jd_sex, jd_nai, jd_boryu, jd_yuhyung, jd_chymd, jd_sayu, jd_username,
                          jd_er, jd_chojae, jd_gongsang, jd_yewe, jd_qualify, jd_revisit, 
                          jd_etc1, jd_etc2, jd_etc3, jd_etc4, jd_etc6, jd_etc9, jd_etc10, jd_etc12 )
                         VALUES ( 
                          DATE_FORMAT(now(), '%Y%m%d'), @p0, @p1, @p2, @p3, '0', @p4,
                          '', @p5, @p6, '0', @p7, @p8, @p9, 'goodoc', 
                          @p10, @p11, @p12, @p13, "


            'TODAY에서 접수 시 조제구분는 WSREC.Setup61 에서 Y이면  Setup20 에서 처방요청YH//ZH 진찰실과 같으면 'N'으로 
            '           접수                           Y보다 크던가..다르면 'Y'로 해서 한다.. 
            If UCase(WSREC.Setup61) = "Y" Then
                ' This sets jd_qualify. When Setup61 is "Y", a Yuhyung of "05" or a grandParent
                ' chart gives 'N' and everything else gives 'Y'. When Setup61 is not "Y", the
                ' value is always 'Y'.
                If Yuhyung = "05" Or grandParent = True Then
                    sql = sql & " 'N', "
                ElseIf Yuhyung <> "05" And grandParent = False Then
                    sql = sql & " 'Y', "
                End If
            Else
                sql = sql & " 'Y', "
            End If

            ' These fill jd_revisit 'Y', jd_etc1 (Kwamok2), jd_etc3 (examIndex), jd_etc6 '1',
            ' jd_etc9 (reception id) and jd_etc10 (endpoint), in column order.
            sql = sql & " 'Y', @p14, '', @p15, '', '1', @p16, @p17, "
            ' This sets jd_etc12, the last column. Endpoint "A" without ykDirect writes '0'; every
            ' other case writes '1'. GDsangtaeChg type 110 with YJgubun 1 later sets jd_etc12 to
            ' '1' for the row's jd_etc9.
            If _jupsuRequest.endpoint = "A" Then    '--구글AI에서 접수를 올 경우
                If ykDirect Then        '-- yk_ins 모듈을 통해서 바로 접수 처리가 된 경우  HIS에서 수동접수비처리한다.
                    sql = sql & " '1') "
                Else
                    sql = sql & " '0') "
                End If
            Else   '--일반 GD접
                sql = sql & " '1') "
            End If
            ' Argument order must match @p0 to @p17 exactly. In MySQL, REPLACE INTO overwrites a
            ' row that collides on a unique key instead of failing.
            ChartQuery(sql, yktime14, Chart, jinchal, yksaup, Suname, sex, age, Yuhyung, Chymd, Sayu, ErChk, Chojae, Gongsang, Yewe,
                       Kwamok2, examIndex, _jupsuRequest.chartReceptnResultId1, _jupsuRequest.endpoint)

            ' With ykDirect, no response is sent and the result is True as soon as the row is
            ' written.
            If ykDirect = True Then
                JupsuOK = True
            Else
                Dim resData As JObject
                resData = New JObject
                With resData
                    .Add("eventId", 101)
                    ' The request's jobId is reused when present. Otherwise gdl_getjobid fills a
                    ' fresh one into the buffer.
                    If _jupsuRequest.JobId <> "" Then
                        .Add("jobId", _jupsuRequest.JobId)
                    Else
                        Dim length As Integer = 50
                        Dim jobid As New StringBuilder(1024 * 2)
                        gdl_getjobid(jobid, length)
                        Dim jobId2 As String = jobid.ToString()    '--jobid
                        .Add("jobId", jobId2)
                    End If
                    .Add("code", 200)
                    .Add("message", "")
                    Dim result As JObject
                    result = New JObject
                    result.Add("hospitalNo", _jupsuRequest.hospitalNo)
                    result.Add("patntChartId", _jupsuRequest.patntChartId)
                    result.Add("chartReceptnResultId1", _jupsuRequest.chartReceptnResultId1)
                    result.Add("chartReceptnResultId2", "")
                    result.Add("chartReceptnResultId3", "")
                    result.Add("chartReceptnResultId4", "")
                    result.Add("chartReceptnResultId5", "")
                    result.Add("chartReceptnResultId6", "")
                    result.Add("roomCode", _jupsuRequest.roomCode)
                    result.Add("roomNm", _jupsuRequest.roomNm)
                    ' Only deptCode goes through deptCodeToGoodoc; the other fields are echoed
                    ' unchanged from the incoming request.
                    result.Add("deptCode", deptCodeToGoodoc(_jupsuRequest.deptCode))
                    result.Add("deptNm", _jupsuRequest.deptNm)
                    result.Add("doctrCode", _jupsuRequest.doctrCode)
                    result.Add("doctrNm", _jupsuRequest.doctrNm)
                    result.Add("regNum", _jupsuRequest.regNum)

                    .Add("result", result)
                End With
                postdata = resData.ToString
                Dim jsonLen As Integer = 0
                ' The length sent is the byte count in code page 949, not the character count.
                jsonLen = System.Text.Encoding.GetEncoding(949).GetByteCount(postdata)
                Dim data1 As StringBuilder = New StringBuilder(1024 * 2)
                data1.Append(postdata)

                ' The jd row is already written at this point. A non-200 send only changes the
                ' return value to False.
                If gdl_sendresponse(data1, jsonLen) = 200 Then
                    JupsuOK = True
                Else
                    JupsuOK = False
                End If
            End If
        Else
            ' The refusal says the patient is already registered in the same room and should ask
            ' the hospital. The send result is ignored and the function returns False.
            postdata = New JObject(New JProperty("eventId", 101), New JProperty("jobId", _jupsuRequest.JobId), New JProperty("code", 101), New JProperty("message", "이미 동일한 진료실에 접수된 환자입니다. 병원에 문의하세요.")).ToString
            Dim jsonLen As Integer = 0
            jsonLen = System.Text.Encoding.GetEncoding(949).GetByteCount(postdata)
            Dim data1 As StringBuilder = New StringBuilder(1024 * 2)
            data1.Append(postdata)
            gdl_sendresponse(data1, jsonLen)
            JupsuOK = False
        End If

    End Function

    ''' <summary>
    ''' Announces an existing reception as eventId 100. It uses the jd row for this chart, room and
    ''' date with the highest jd_etc17, and rebuilds _jupsuRequest from that row and the room's
    ''' doctor data. Nothing is sent when no row matches.
    ''' </summary>
    Public Sub SendNewPatientReception(ByVal chart As String, ByVal jinchal As String, ByVal gdymd As String)

        Dim ymd1, ymd2, time1 As String
        Dim jupsuId As String
        Dim resData As JObject
        Dim postdata As String

        Dim jd As DataTable
        Dim sql As String

        sql = String.Format(" SELECT jd_jinchal, jd_ymd, jd_time, jd_etc17 FROM jd 
                 WHERE jd_chart = '{0}' and jd_jinchal = '{1}' 
                 AND jd_ymd = '{2}'
                 ORDER BY jd_etc17 DESC ", chart, jinchal, gdymd)
        jd = My_SELECT(myCon, sql, WSREC.DBDir)

        If jd.Rows.Count <> 0 Then
            ' The id is jd_ymd followed by jd_etc17, the same fallback SendRoomChange uses when
            ' jd_etc9 is empty.
            jupsuId = jd.Rows(0)("jd_ymd") & jd.Rows(0)("jd_etc17")
            ' jd_ymd and jd_time are reshaped into ISO form. For example, jd_time "093015" becomes
            ' "09:30:15", giving "yyyy-MM-ddT09:30:15.000Z".
            ymd1 = Left(jd.Rows(0)("jd_ymd"), 4) & "-" & Mid(jd.Rows(0)("jd_ymd"), 5, 2) & "-" & Right(jd.Rows(0)("jd_ymd"), 2)
            time1 = Left(jd.Rows(0)("jd_time"), 2) & ":" & Mid(jd.Rows(0)("jd_time"), 3, 2) & ":" & Right(jd.Rows(0)("jd_time"), 2)
            ymd2 = ymd1 & "T" & time1 & ".000Z"


            Dim roomInfo() As String
            ' The doctorInfo fields are read by position: room name, doctor code, doctor name,
            ' then department code. The department code is prefixed with "16" before conversion.
            roomInfo = Split(doctorInfo(jinchal), ",")

            ' Replacing _jupsuRequest discards any earlier request state, including JobId, so
            ' later JupsuOK calls see these values.
            _jupsuRequest = New modGDStructure.GDJupsuRequest
            With _jupsuRequest
                .deptCode = deptCodeToGoodoc("16" & roomInfo(3))
                .deptNm = KwamokNameSeek(myCon, roomInfo(3))

                .doctrCode = roomInfo(1)
                .doctrNm = roomInfo(2)
                .patntChartId = chart
                .roomCode = jd.Rows(0)("jd_jinchal") 'receptnRoomCode
                .roomNm = roomInfo(0)
                .hospitalNo = WKSREC(WSREC.ARSaup).Yoyangno
            End With

            resData = New JObject
            With resData
                .Add("eventId", 100)
                If _jupsuRequest.JobId <> "" Then
                    .Add("jobId", _jupsuRequest.JobId)
                Else
                    Dim length As Integer = 50
                    Dim jobid As New StringBuilder(1024 * 2)
                    gdl_getjobid(jobid, length)
                    Dim jobId2 As String = jobid.ToString()    '--jobid
                    .Add("jobId", jobId2)
                End If

                .Add("addr", "")
                .Add("addrDetail", "")
                .Add("brthdy", "")

                .Add("deptCode", _jupsuRequest.deptCode)
                .Add("deptNm", _jupsuRequest.deptNm)
                .Add("doctrCode", _jupsuRequest.doctrCode)
                .Add("doctrNm", _jupsuRequest.doctrNm)
                .Add("hospitalNo", _jupsuRequest.hospitalNo)
                .Add("patntChartId", _jupsuRequest.patntChartId)
                .Add("receptnDttm", ymd2)
                .Add("roomCode", _jupsuRequest.roomCode)
                .Add("roomNm", _jupsuRequest.roomNm)
                .Add("sexdstn", "")
                .Add("chartReceptnResultId1", jupsuId)

                .Add("chartReceptnResultId2", "")
                .Add("chartReceptnResultId3", "")
                .Add("chartReceptnResultId4", "")
                .Add("chartReceptnResultId5", "")
                .Add("chartReceptnResultId6", "")
                .Add("zip", "")

            End With
            postdata = resData.ToString
            Dim jsonLen As Integer = 0
            jsonLen = System.Text.Encoding.GetEncoding(949).GetByteCount(postdata)
            Dim data1 As StringBuilder = New StringBuilder(1024 * 2)
            data1.Append(postdata)
            Dim response As New StringBuilder(1024 * 2)
            Dim repLen As UInteger = 1024 * 2
            ' The reply buffer is not read. A failure only shows a message, and the Sub returns
            ' normally.
            Try
                gdl_sendrequestparam(data1, jsonLen, response, repLen)

            Catch ex As Exception
                Msg(ex.Message)
            End Try
        End If

    End Sub

    '--------- 구글 후속 프로세스 구현
    '구글 후속 프로세지의 시작은 드러가게 치료실수납 확정을 js경중으로 json에 담겨온다.  이 함수는 json분석을 하여 내부구조영역에 정리한다.
    Public Sub NCSetting(ByVal json As String)
        '--jason데이터를 순수하게 분해만 한다.
        '  후속처리에 대한 분기는 호출부터 상위 모듈에서 처리한다.
        Dim jobj As JObject = JObject.Parse(json)

        ' Fills _newonConfirm with the jobId, hospitalNo and reclnicOnly fields plus three
        ' parallel arrays, one slot per confirmList entry. GDnewonConfirm later reads these arrays
        ' by index. An empty confirmList gives ReDim to -1, which leaves empty arrays and skips
        ' the loop.
        _newonConfirm = New modGDStructure.GDnewonConfirm
        With _newonConfirm
            ' 요청 정보
            .JobId = jobj.SelectToken("jobId")
            .hospitalNo = jobj.SelectToken("hospitalNo")
            .reclnicOnly = jobj.SelectToken("reclnicOnly")
            ReDim Preserve .chartReceptnResultId1(jobj.SelectToken("$.confirmList").Count - 1)
            ReDim Preserve .receptnResveId(jobj.SelectToken("$.confirmList").Count - 1)
            ReDim Preserve .type(jobj.SelectToken("$.confirmList").Count - 1)
            For i = 0 To jobj.SelectToken("$.confirmList").Count - 1
                .chartReceptnResultId1(i) = jobj.SelectToken("$.confirmList[" & i & "].chartReceptnResultId1")
                .receptnResveId(i) = jobj.SelectToken("$.confirmList[" & i & "].receptnResveId")
                .type(i) = jobj.SelectToken("$.confirmList[" & i & "].type")
            Next
        End With

    End Sub
    ''' <summary>
    ''' Answers a confirm request as eventId 111 with confirmResult 1 and isFirst 0 for each entry.
    ''' Returns True only when gdl_sendresponse returns 200.
    ''' </summary>
    Public Function GDnewonConfirm(JupsuID() As String) As Boolean
        Dim json As String

        Dim jObj As JObject
        jObj = New JObject

        Dim confirmArray As JArray
        confirmArray = New JArray

        With jObj
            .Add("eventId", 111)
            .Add("jobId", _newonConfirm.JobId)
            .Add("code", 200)
            .Add("message", "")
            Dim result As JObject
            result = New JObject
            result.Add("hospitalNo", _newonConfirm.hospitalNo)
            result.Add("isFirst", 0)
            '--확정목록수만큼 json을 만든다.
            For i = 0 To JupsuID.Count - 1
                Dim fromArray As JObject
                fromArray = New JObject
                fromArray.Add("chartReceptnResultId1", _newonConfirm.chartReceptnResultId1(i))
                fromArray.Add("chartReceptnResultId2", "")
                fromArray.Add("chartReceptnResultId3", "")
                fromArray.Add("chartReceptnResultId4", "")
                fromArray.Add("chartReceptnResultId5", "")
                fromArray.Add("chartReceptnResultId6", "")
                fromArray.Add("receptnResveId", _newonConfirm.receptnResveId(i))
                fromArray.Add("type", _newonConfirm.type(i))
                fromArray.Add("confirmResult", 1)
                confirmArray.Add(fromArray)
            Next
            result.Add("confirmResultList", confirmArray)
            .Add("result", result)

        End With

        json = jObj.ToString
        Dim jsonLen As Integer = 0
        jsonLen = System.Text.Encoding.GetEncoding(949).GetByteCount(json)
        Dim data1 As StringBuilder = New StringBuilder(1024 * 2)
        data1.Append(json)

        If gdl_sendresponse(data1, jsonLen) = 200 Then
            GDnewonConfirm = True
        Else
            GDnewonConfirm = False
        End If

    End Function

End Class
