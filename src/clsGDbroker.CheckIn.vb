' Handles check-in work between the chart database and the outside service reached through the
' gdl_ calls: cancelling a receipt and registering a requested check-in. JupsuCancel finds the
' receipt row in jd by chart and receipt id and updates it and the matching yk row. It then either
' answers the service's cancel request or sends the service its own cancel notice. JupsuRequest
' reads the patient row in wj, brings phone, address and insurance data up to date through
' InjukSaveGu or bhset, then hands off to JupsuRoute. All queries use the shared connection myCon
' on database WSREC.DBDir, and request data comes from the shared _jupsuRequest and
' _jupsuCancelRequest objects, which must be filled before these calls.
Option Strict Off
Option Explicit On

Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq
Imports System.Text

Imports selriNia.modGDApi
Imports pelnodexModCommon.modCommon


Partial Public Class clsGDbroker


    ''' <summary>
    ''' Escapes text with MySqlHelper.EscapeString so it can sit inside single quotes in the SQL
    ''' built below; Nothing becomes an empty string instead of failing.
    ''' </summary>
    Private Shared Function SqlEscape(value As String) As String
        Return MySqlHelper.EscapeString(If(value, ""))
    End Function

    ''' <summary>
    ''' Runs sql on the chart database with values bound in order to @p0, @p1, ..., so that text
    ''' from a request stays a value; Nothing is bound as "". Gives the rows sql reads, if any.
    ''' </summary>
    Private Shared Function ChartQuery(sql As String, ParamArray values() As Object) As DataTable
        ' The shared connection is opened on first use and switched to WSREC.DBDir on each call,
        ' so the query runs on the chart database whatever database the connection was last set
        ' to.
        If myCon.State <> ConnectionState.Open Then myCon.Open()
        myCon.ChangeDatabase(WSREC.DBDir)
        Dim table As New DataTable
        Using adapter As New MySqlDataAdapter(sql, myCon)
            For i = 0 To values.Length - 1
                adapter.SelectCommand.Parameters.AddWithValue("@p" & i, If(values(i), ""))
            Next
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Cancels one check-in receipt. With GDjupsu True the cancel came from the service: the
    ''' receipt id is read from _jupsuCancelRequest and an eventId 103 reply is sent back. With
    ''' GDjupsu False the cancel starts here: GDJupsuId must be given in the same chart, "a", date,
    ''' "a", time form, and an eventId 102 notice is sent to the service. rtn starts False, so it
    ''' stays False when no receipt row is found.
    ''' </summary>
    Public Function JupsuCancel(chart As String,
                                GDjupsu As Boolean,
                                Optional CancelSayu As String = "",
                                Optional GDJupsuId As String = "") As Boolean
        Dim rtn As Boolean
        Dim Sql As String
        Dim dt As DataTable
        Dim ykYmd As String
        Dim ykTime As String

        Select Case GDjupsu
            Case True
                ' The receipt id holds chart, date and time joined by "a". With fewer than three
                ' parts, idParts(1) or idParts(2) throws. Only the first six characters of the third part
                ' are used, so "0930001" gives "093000".
                Dim idParts = Split(_jupsuCancelRequest.chartReceptnResultId1, "a")
                If Trim(chart) = "" Then chart = idParts(0)
                ykYmd = idParts(1)
                ykTime = Left(idParts(2), 6)
                GDJupsuId = _jupsuCancelRequest.chartReceptnResultId1
            Case Else
                ' Here GDJupsuId must have at least three "a"-separated parts or idParts(1) and
                ' idParts(2) throw; the chart argument is used as given, not taken from the id.
                Dim idParts = Split(GDJupsuId, "a")
                ykYmd = idParts(1)
                ykTime = Left(idParts(2), 6)
        End Select

        ' The receipt row is matched on both the chart and the full receipt id kept in jd_etc9.
        Sql = String.Format(" SELECT * FROM jd 
                 WHERE jd_chart = '{0}' 
                 AND jd_etc9 = '{1}' ", SqlEscape(chart), SqlEscape(GDJupsuId))
        dt = My_SELECT(myCon, Sql, WSREC.DBDir)

        ' No matching receipt: the service gets a code 6 reply carrying a generic error message,
        ' and rtn stays False. This reply goes out even when GDjupsu is False, using the JobId of
        ' the last cancel request.
        If dt.Rows.Count = 0 Then
            Dim json As JObject = New JObject()
            Dim txt As String = json.ToString
            json.Add("eventId", 103)
            json.Add("jobId", _jupsuCancelRequest.JobId)
            json.Add("code", 6)
            json.Add("message", "알 수 없는 예외가 발생했습니다.")
            txt = json.ToString()

            Dim txtlen As Integer = 0

            ' The length passed to gdl_sendresponse is the byte count in code page 949, not the
            ' character count, so Korean characters in the message count as two bytes each.
            txtlen = System.Text.Encoding.GetEncoding(949).GetByteCount(txt)   ' 2byte
            Dim ResponseData As New StringBuilder(2048)
            ResponseData.Append(txt)
            gdl_sendresponse(ResponseData, txtlen)
        Else
            ' roomCode is taken from the receipt's jd_jinchal only when the request left it blank.
            If _jupsuCancelRequest.roomCode = "" Then _jupsuCancelRequest.roomCode = dt.Rows(0).Item("jd_jinchal")

            ' The jd and yk updates run as separate statements, so if the second throws, the first
            ' change stays in the database.
            Sql = String.Format(" UPDATE jd SET jd_check = '4' 
                 WHERE jd_etc9 = '{0}'
                 AND jd_chart = '{1}' ", SqlEscape(GDJupsuId), SqlEscape(chart))
            My_EXECUTE(myCon, Sql, WSREC.DBDir)

            ' yk is matched by date, chart and time taken from the receipt id, not by the id
            ' itself, so only the first six characters of the time part matter.
            Sql = String.Format(" UPDATE yk SET 
                 yk_canceluser = 'goodoc',
                 yk_dc = '1',
                 yk_canceldate = DATE_FORMAT(now(),'%Y%m%d%H%i%s'),
                 yk_cancelcert = ''
                 WHERE yk_ykymd = '{0}' 
                 AND yk_chart = '{1}'
                 AND yk_yktime = '{2}' ", SqlEscape(ykYmd), SqlEscape(chart), SqlEscape(ykTime))
            My_EXECUTE(myCon, Sql, WSREC.DBDir)

            ' Cancel came from the service: its job is answered with code 200, using the caller's
            ' reason if one is given, else the request's own message.
            If GDjupsu Then
                Dim json As JObject = New JObject()
                json.Add("eventId", 103)
                json.Add("jobId", _jupsuCancelRequest.JobId)
                json.Add("code", 200)
                If Trim(CancelSayu) <> "" Then
                    json.Add("message", CancelSayu)
                Else
                    json.Add("message", _jupsuCancelRequest.message)
                End If
                json.Add("result", New JObject())
                Dim result As String = json.ToString
                Dim resultlen As Integer = 0
                resultlen = System.Text.Encoding.GetEncoding(949).GetByteCount(result)   ' 2byte
                Dim ResponseCancel As New StringBuilder(1024)
                ResponseCancel.Append(result)
                ' Only a return of 200 from gdl_sendresponse counts as success.
                If gdl_sendresponse(ResponseCancel, resultlen) = 200 Then
                    rtn = True
                Else
                    rtn = False
                End If
            Else
                ' Cancel started here: room, department and room name are rebuilt from the
                ' receipt's jd_jinchal before notifying the service, replacing any values already
                ' in _jupsuCancelRequest for those fields; doctrNm and doctrCode are passed to
                ' jinchalMyungSeek2 and then sent as they stand.
                Dim jinchal As String = dt.Rows(0).Item("jd_jinchal")
                _jupsuCancelRequest.deptCode = deptCodeToGoodoc("16" & kwamokSeek(jinchal))
                _jupsuCancelRequest.roomCode = jinchal
                _jupsuCancelRequest.roomNm = pelnodexModCommon.modCommon.jinchalMyungSeek2(jinchal, Date.Now.ToString("yyyyMMdd"), _jupsuCancelRequest.doctrNm, "", _jupsuCancelRequest.doctrCode, "")

                _jupsuCancelRequest.deptNm = KwamokNameSeek(myCon, kwamokSeek(jinchal))

                ' A fresh job id for this notice is written into GDJobId by gdl_getjobid, with 50
                ' given as its length.
                Dim GDJobLen As Integer = 50
                Dim GDJobId = New StringBuilder(2048)
                gdl_getjobid(GDJobId, GDJobLen)
                Dim JobId As String = GDJobId.ToString()

                Dim json As JObject = New JObject()

                json.Add("eventId", 102)
                json.Add("jobId", JobId)
                json.Add("hospitalNo", WKSREC(WSREC.ARSaup).Yoyangno)
                json.Add("patntChartId", chart)
                If Trim(CancelSayu) <> "" Then
                    json.Add("message", CancelSayu)
                Else
                    json.Add("message", "")
                End If
                ' Only the first of the six receipt id slots carries a value; the others are sent
                ' empty.
                json.Add("chartReceptnResultId1", GDJupsuId)
                json.Add("chartReceptnResultId2", "")
                json.Add("chartReceptnResultId3", "")
                json.Add("chartReceptnResultId4", "")
                json.Add("chartReceptnResultId5", "")
                json.Add("chartReceptnResultId6", "")
                json.Add("roomCode", _jupsuCancelRequest.roomCode) ' 진료실코드
                json.Add("roomNm", _jupsuCancelRequest.roomNm)   ' 진료실 명
                json.Add("deptCode", _jupsuCancelRequest.deptCode)
                json.Add("deptNm", _jupsuCancelRequest.deptNm)
                json.Add("doctrCode", _jupsuCancelRequest.doctrCode)  '진료의사코드
                json.Add("doctrNm", _jupsuCancelRequest.doctrNm)  '진료의사명
                ' The current time is converted to UTC and written with a literal T and Z,
                ' milliseconds always .000.
                json.Add("receptStatusChangeDttm", Format(TimeZoneInfo.ConvertTimeToUtc(DateTime.Now), "yyyy-MM-ddTHH:mm:ss.000Z"))     '요청일시

                Dim result As String = json.ToString
                Dim resultlen As Integer = 0
                resultlen = System.Text.Encoding.GetEncoding(949).GetByteCount(result)   ' 2byte

                Dim ResponseData As New StringBuilder(1024)
                ResponseData.Append(result)
                ' Exceptions from the send are caught so a failed notice returns False instead of
                ' propagating after the database has already been changed.
                Try
                    Dim ResponseValue = New StringBuilder(2048)  '리턴메시지 2048
                    Dim value2 As UInt32 = 2048
                    gdl_sendrequestparam(ResponseData, resultlen, ResponseValue, value2)
                    ' rtn shows only that the call did not throw. The reply is not examined.
                    rtn = True
                Catch ex As Exception
                    rtn = False
                End Try
            End If
        End If

        Return rtn


    End Function

    ''' <summary>
    ''' Registers the check-in request held in _jupsuRequest for an existing chart. If wj has no row
    ''' for the chart, nothing is written or routed. Otherwise phone and address are brought up to
    ''' date and JupsuRoute is called with the request's own chart id, the patient name also passed
    ''' as the guardian contact.
    ''' </summary>
    Public Sub JupsuRequest(chart As String)
        Dim ymd As String = Format(Date.Now, "yyyyMMdd")
        Dim Sql As String
        Dim dt As DataTable
        Dim jinryo As String
        Dim ChkPhone As String = ""
        '진료의사명
        jinryo = JinryoSeek(_jupsuRequest.deptCode, _jupsuRequest.doctrCode)

        Sql = String.Format(" SELECT wj_hptel, wj_juso FROM wj
                 WHERE wj_chart = '{0}' ", SqlEscape(chart))
        dt = My_SELECT(myCon, Sql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            ' When either phone or address is blank on file, InjukSaveGu writes whatever the
            ' request supplies and records the wj and bh logs before routing.
            If Trim(dt.Rows(0).Item("wj_hptel") & "") = "" Or Trim(dt.Rows(0).Item("wj_juso") & "") = "" Then
                InjukSaveGu(chart)
                JupsuRoute(_jupsuRequest.patntChartId,
                           _jupsuRequest.name,
                           jinryo,
                           _jupsuRequest.regNum,
                           ymd,
                           _jupsuRequest.name,   '보호자연락처 = 이름
                              _jupsuRequest.deptCode,
                           "",
                           "",
                           False,
                           "")
            Else
                'DB CellPhoneNumber
                If IsNumeric(dt.Rows(0).Item("wj_hptel")) Then
                    ' The stored phone is reduced to digits for comparison: digit-only text is
                    ' kept as is, 12 characters like "000-111-2222" become "0001112222" by
                    ' dropping positions 4 and 8, and 13 characters like "000-1111-2222" become
                    ' "00011112222" by dropping positions 4 and 9; any other form leaves ChkPhone
                    ' empty.
                    ChkPhone = dt.Rows(0).Item("wj_hptel")
                Else
                    If Len(dt.Rows(0).Item("wj_hptel")) = 12 Then
                        ChkPhone = Left(dt.Rows(0).Item("wj_hptel"), 3) & Mid(dt.Rows(0).Item("wj_hptel"), 5, 3) & Mid(dt.Rows(0).Item("wj_hptel"), 9, 4)
                    Else
                        If Len(dt.Rows(0).Item("wj_hptel")) = 13 Then
                            ChkPhone = Left(dt.Rows(0).Item("wj_hptel"), 3) & Mid(dt.Rows(0).Item("wj_hptel"), 5, 4) & Mid(dt.Rows(0).Item("wj_hptel"), 10, 4)
                        End If
                    End If
                End If
                '굿닥 CellPhoneNumber
                If _jupsuRequest.cellphone <> "" AndAlso _jupsuRequest.cellphone <> ChkPhone Then
                    ' A nonempty request phone that differs from the normalised stored one
                    ' replaces wj_hptel; since an unrecognised stored format leaves ChkPhone
                    ' empty, any nonempty request phone replaces it in that case.
                    Sql = String.Format(" UPDATE wj SET wj_hptel = '{0}' WHERE wj_chart = '{1}' ", SqlEscape(_jupsuRequest.cellphone), SqlEscape(chart))
                    My_EXECUTE(myCon, Sql, WSREC.DBDir)

                End If
                ' On this path only BhRecord is loaded; no bh update or log row is written, unlike
                ' the InjukSaveGu path.
                bhset(chart)

                JupsuRoute(_jupsuRequest.patntChartId,
                           _jupsuRequest.name,
                           jinryo,
                           _jupsuRequest.regNum,
                           ymd,
                           _jupsuRequest.name,   '보호자연락처 = 이름
                              _jupsuRequest.deptCode,
                           "",
                           "",
                           False,
                           "")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the request's phone, address and post code into wj for the chart, then records wj and
    ''' bh logs. Returns False only if a log step throws; exceptions from the wj updates are not
    ''' caught and reach the caller.
    ''' </summary>
    Public Function InjukSaveGu(chart As String) As Boolean
        Dim rtn As Boolean
        Dim Sql As String
        '핸드폰 주소
        If Not (Trim(_jupsuRequest.cellphone) = "" And Trim(_jupsuRequest.addr) = "") Then
            Sql = " UPDATE wj SET "
            If Trim(_jupsuRequest.cellphone) <> "" And Trim(_jupsuRequest.addr) <> "" Then      '핸드폰 주소
                Sql = Sql & String.Format(" wj_hptel = '{0}', wj_juso = '{1}', wj_bunji = '{2}' ",
                                                        SqlEscape(_jupsuRequest.cellphone),
                                                        SqlEscape(_jupsuRequest.addr),
                                                        SqlEscape(_jupsuRequest.addrDetail))
            Else
                If Trim(_jupsuRequest.cellphone) <> "" And Trim(_jupsuRequest.addr) = "" Then             '핸드폰 O  주소X
                    Sql = Sql & String.Format(" wj_hptel = '{0}' ", SqlEscape(_jupsuRequest.cellphone))
                Else
                    If Trim(_jupsuRequest.cellphone) = "" And Trim(_jupsuRequest.addr) <> "" Then         '핸드폰 X  주소O
                        Sql = Sql & String.Format(" wj_juso = '{0}', wj_bunji = '{1}' ",
                                                                SqlEscape(_jupsuRequest.addr),
                                                                SqlEscape(_jupsuRequest.addrDetail))
                    End If
                End If
            End If
            Sql = Sql & String.Format(" WHERE wj_chart = '{0}' ", SqlEscape(chart))
            My_EXECUTE(myCon, Sql, WSREC.DBDir)

        End If
        Sql = Nothing

        '우편번호
        If Trim(_jupsuRequest.zip) <> "" Then
            Sql = String.Format(" UPDATE wj SET wj_post = '{0}' WHERE wj_chart = '{1}' ",
                                                        SqlEscape(_jupsuRequest.zip),
                                                        SqlEscape(chart))
            My_EXECUTE(myCon, Sql, WSREC.DBDir)
            Sql = Nothing
        End If

        Dim WjAuto As Integer
        Try
            ' Order matters: the WjAuto value left after wjlogSave0 is stored in bh_wjauto before
            ' bhlogSave0 reads the bh row back, so the bh log row copies that value.
            wjlogSave0(chart, WjAuto)

            Sql = String.Format(" UPDATE bh SET 
                 bh_wjauto = '{0}' 
                 WHERE bh_chart = '{1}' ", WjAuto, SqlEscape(chart))
            My_EXECUTE(myCon, Sql, WSREC.DBDir)

            bhlogSave0(chart, WjAuto)

            rtn = True
        Catch ex As Exception
            rtn = False
        End Try
        Return rtn
    End Function
    ''' <summary>
    ''' Loads the first bh row for the chart into the shared BhRecord, resetting it first so no
    ''' field from an earlier chart survives. With no bh row, BhRecord keeps its earlier contents.
    ''' comname is this computer's name and enctype comes from WSREC.Setup237, not from the row.
    ''' </summary>
    Public Sub bhset(chart As String)
        Dim Sql As String
        Dim dt As DataTable

        Sql = String.Format(" SELECT * FROM bh WHERE bh_chart = '{0}' ", SqlEscape(chart))
        dt = My_SELECT(myCon, Sql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            BhRecord = Nothing
            With BhRecord
                .auto = dt.Rows(0).Item("bh_auto")
                .wjauto = dt.Rows(0).Item("bh_wjauto")
                .chart = chart
                .chymd = dt.Rows(0).Item("bh_chymd")
                .yuhyung = dt.Rows(0).Item("bh_yuhyung")
                .saupkiho = dt.Rows(0).Item("bh_saupkiho")
                .kwange = dt.Rows(0).Item("bh_kwange")
                .piboname = dt.Rows(0).Item("bh_piboname")
                .pibojumin = dt.Rows(0).Item("bh_pibojumin")
                .jungno = dt.Rows(0).Item("bh_jungno")
                .jongbl = dt.Rows(0).Item("bh_jongbl")
                .upchemyung = dt.Rows(0).Item("bh_upchemyung")
                .sungkiho = dt.Rows(0).Item("bh_sungkiho")
                .sagoymd = dt.Rows(0).Item("bh_sagoymd")
                .okymd = dt.Rows(0).Item("bh_okymd")
                .username = dt.Rows(0).Item("bh_username")
                .acceptno = dt.Rows(0).Item("bh_acceptno")
                .vouchno = dt.Rows(0).Item("bh_vouchno")
                .comname = My.Computer.Name
                .enctype = WSREC.Setup237
            End With
        End If
    End Sub


    ''' <summary>
    ''' Copies the chart's current bh row into bhlog: BhRecord is reloaded exactly as in bhset, then
    ''' one row is written with bh_chk 20 and the current time as 14-digit year-to-second text. With
    ''' no bh row nothing is logged.
    ''' </summary>
    Public Sub bhlogSave0(chart As String, wjauto As Integer)
        Dim Sql As String
        Dim dt As DataTable

        Sql = String.Format(" SELECT * FROM bh WHERE bh_chart = '{0}' ", SqlEscape(chart))
        dt = My_SELECT(myCon, Sql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            BhRecord = Nothing
            With BhRecord
                .auto = dt.Rows(0).Item("bh_auto")
                .wjauto = dt.Rows(0).Item("bh_wjauto")
                .chart = chart
                .chymd = dt.Rows(0).Item("bh_chymd")
                .yuhyung = dt.Rows(0).Item("bh_yuhyung")
                .saupkiho = dt.Rows(0).Item("bh_saupkiho")
                .kwange = dt.Rows(0).Item("bh_kwange")
                .piboname = dt.Rows(0).Item("bh_piboname")
                .pibojumin = dt.Rows(0).Item("bh_pibojumin")
                .jungno = dt.Rows(0).Item("bh_jungno")
                .jongbl = dt.Rows(0).Item("bh_jongbl")
                .upchemyung = dt.Rows(0).Item("bh_upchemyung")
                .sungkiho = dt.Rows(0).Item("bh_sungkiho")
                .sagoymd = dt.Rows(0).Item("bh_sagoymd")
                .okymd = dt.Rows(0).Item("bh_okymd")
                .username = dt.Rows(0).Item("bh_username")
                .acceptno = dt.Rows(0).Item("bh_acceptno")
                .vouchno = dt.Rows(0).Item("bh_vouchno")
                .comname = My.Computer.Name
                .enctype = WSREC.Setup237
            End With
            Sql = Nothing
            ' auto and wjauto go in unquoted as numbers, the other row values quoted; REPLACE INTO
            ' removes any existing row that clashes on a unique key before inserting this one.
            Sql = String.Format(" REPLACE INTO bhlog
                        (bh_logauto,  bh_logtime,bh_auto, bh_chk, bh_wjauto, bh_chart, bh_chymd, 
                         bh_yuhyung, bh_saupkiho, bh_kwange, bh_piboname, bh_pibojumin, bh_jungno, 
                         bh_jongbl, bh_upchemyung, bh_sungkiho, bh_sagoymd, bh_okymd, bh_username, 
                         bh_acceptno, bh_vouchno, bh_comname, bh_enctype )
                        VALUES (
                        NULL, DATE_FORMAT(now(),'%Y%m%d%H%i%s'), {0}, 20, {1}, '{2}', '{3}',
                        '{4}', '{5}', '{6}', '{7}', '{8}', '{9}',
                        '{10}', '{11}', '{12}', '{13}', '{14}', '{15}',
                        '{16}', '{17}', '{18}', '{19}' ) ",
                            BhRecord.auto, BhRecord.wjauto, SqlEscape(chart), SqlEscape(BhRecord.chymd),
                              SqlEscape(BhRecord.yuhyung), SqlEscape(BhRecord.saupkiho), SqlEscape(BhRecord.kwange), SqlEscape(BhRecord.piboname), SqlEscape(BhRecord.pibojumin), SqlEscape(BhRecord.jungno), SqlEscape(BhRecord.jongbl), SqlEscape(BhRecord.upchemyung), SqlEscape(BhRecord.sungkiho), SqlEscape(BhRecord.sagoymd),
                              SqlEscape(BhRecord.okymd), SqlEscape(BhRecord.username), SqlEscape(BhRecord.acceptno), SqlEscape(BhRecord.vouchno), BhRecord.comname, BhRecord.enctype)
            My_EXECUTE(myCon, Sql, WSREC.DBDir)

            dt = Nothing
        End If
    End Sub

End Class
