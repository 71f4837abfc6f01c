' Bridges the clinic database and a native messaging library. initSend captures the current
' SynchronizationContext, registers _callback with gdl_init, gets a job id and replies with the
' doctor-room list built by Jinryosilinfo. Library events arrive through gdl_init_CallBack, which
' posts the JSON string to the captured context so GoodocCallBack handles it there and branches on
' the event id. Outgoing messages are queued as gdsenddata rows by Goodoc_DataInput and sent later
' by gdSendDataConfirm, which marks each row once it has been handled. The record fields of the
' class are shared between calls: each event branch reads them right after the matching setting
' call on the same JSON.
Imports selriNia.modGDApi
Imports selriNia.modGDStructure
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon.modCommon

Partial Public Class clsGDbroker

    ''' <summary>
    ''' Set only in initSend, from the thread that calls it; gdl_init_CallBack posts through it, so
    ''' initSend must run on a thread with a context, such as the form's UI thread, or Post fails on
    ''' Nothing.
    ''' </summary>
    Private _currentContext As SynchronizationContext
    Dim g_Index As UInt32 = 0
    Dim cellP As Integer
    Dim patnCellPhone As String
    Public _connection As Object
    Dim _chartRecord As GDChartRecord = New GDChartRecord
    Dim _userRecord As GDuserRecord = New GDuserRecord
    Dim _jiryoInfo As GDJiryoInfo = New GDJiryoInfo
    Dim _jinryoHistory As GDJinryoHistory = New GDJinryoHistory
    Dim _jupsuRequest As GDJupsuRequest = New GDJupsuRequest
    Dim _yeyakRequest As GDYeyakRequest = New GDYeyakRequest
    Dim _yeyakCancel As GDYeyakCancel = New GDYeyakCancel
    Dim _jupsuRequestCtG As GDJupsuRequestCtG = New GDJupsuRequestCtG
    Dim _jupsuCancelRequest As GDJupsuCancelRQ = New GDJupsuCancelRQ
    Dim StatusState As GDSangTae = New GDSangTae
    Dim RoomChangeState As GoodocJinryoChange = New GoodocJinryoChange
    Dim _sequenceChange As GDSequenceChg = New GDSequenceChg
    Dim _newonConfirm As GDnewonConfirm = New GDnewonConfirm
    Dim _untransmittedData() As GDUntransmittedData
    Dim _wjRecord As GoodocWjRecord = New GoodocWjRecord
    Dim BhRecord As BhRecordData = New BhRecordData
    Dim _sendDataList() As GDsendData
    ''' <summary>
    ''' Held in a field so that the delegate handed to gdl_init stays referenced while this object
    ''' lives; a delegate reachable only from native code can be collected while the library still
    ''' calls it.
    ''' </summary>
    Private _callback As GdlCallback = Function(pjson As IntPtr, nlen As UInteger) gdl_init_CallBack(pjson, nlen)

    ''' <summary>
    ''' Created by GDbrokerShow and used by initSend, so GDbrokerShow has to run first.
    ''' </summary>
    Private frmGDbroker As frmGDbroker

    ''' <summary>
    ''' Creates the status form and gives it the user record, the shared connection and the broker
    ''' instance. In both branches the form starts minimized and out of the taskbar; Show is called
    ''' only when DdocdocUsePC is "Y", compared in any letter case through UCase.
    ''' </summary>
    Public Sub GDbrokerShow(ByVal tUsrR As pelnodexVarSetup.clsVarSetup.userRecord, ByVal clsGDbroker As Object)
        frmGDbroker = New frmGDbroker
        With frmGDbroker
            .cUsrR = tUsrR
            .myCon = myCon
            .clsGDbroker = clsGDbroker
            If UCase(WSREC.DdocdocUsePC) = "Y" Then
                .ShowInTaskbar = False
                .WindowState = FormWindowState.Minimized
                .Show()
            Else
                .ShowInTaskbar = False
                .WindowState = FormWindowState.Minimized
            End If
        End With
    End Sub

    ''' <summary>
    ''' Queues one outgoing message as a gdsenddata row with gdsd_sendconfirm '0' for
    ''' gdSendDataConfirm to pick up. Text values go through SqlEscape, while Gubun and yjgubun are
    ''' formatted in as numbers. yjgubun is stored in gdsd_etc1 and SpecificDate in gdsd_etc2, and
    ''' gdsd_etc3 to gdsd_etc5 are left empty.
    ''' </summary>
    Public Sub Goodoc_DataInput(ByVal Gubun As Integer, ByVal JupsuId As String, ByVal Chart As String, ByVal Jinchal As String, ByVal status As String, Optional yjgubun As Integer = 0, Optional ByVal SpecificDate As String = "")
        Dim SQL As String
        Dim jTime As String = ""
        Dim idParts() As String
        Dim yeyakYmd As String = ""

        If JupsuId <> "" Then
            ' JupsuId is split on "a" as chart, ymd, time, like the split in GoodocCallBack. It
            ' needs at least three parts, or idParts(2) throws.
            idParts = Split(JupsuId, "a")
            jTime = Left(idParts(2), 6)
            ' For reservations, gdsd_ymd takes the second part (the booking's yyyyMMdd) and
            ' gdsd_jtime the first six characters of the third. Other kinds store today's date and
            ' the first six characters of the third part as the time.
            If Gubun = 200 Then
                yeyakYmd = idParts(1)
            End If
        End If
        SQL = String.Format(" REPLACE INTO gdsenddata
                 (gdsd_auto, gdsd_gubun, gdsd_jupsuid, gdsd_chart, gdsd_jinchal, gdsd_ymd, gdsd_jtime,
                  gdsd_status, gdsd_sendconfirm, gdsd_etc1, gdsd_etc2, gdsd_etc3, gdsd_etc4, gdsd_etc5)
                 VALUES (
                 NULL, '{0}', '{1}', '{2}', '{3}',", Gubun, SqlEscape(JupsuId), SqlEscape(Chart), SqlEscape(Jinchal))

        ' gdSendDataConfirm selects only rows whose gdsd_ymd equals today, so a reservation row is
        ' picked up only on a day that matches the booking date taken from its id.
        If Gubun = 200 Then
            SQL = SQL & String.Format(" '{0}', '{1}',
                    '{2}', '0', '{3}', '{4}', '', '', '') ", SqlEscape(yeyakYmd), SqlEscape(jTime), SqlEscape(status), yjgubun, SqlEscape(SpecificDate))
        Else
            SQL = SQL & String.Format(" DATE_FORMAT(Now(),'%Y%m%d'), '{0}',
                    '{1}', '0', '{2}', '{3}', '', '', '') ", SqlEscape(jTime), SqlEscape(status), yjgubun, SqlEscape(SpecificDate))
        End If
        My_EXECUTE(myCon, SQL, WSREC.DBDir)

    End Sub

    ''' <summary>
    ''' Loads today's rows that still have gdsd_sendconfirm '0', in ascending gdsd_auto order, and
    ''' calls the request method chosen by gdsd_gubun for each. After the dispatch the row is set to
    ''' '1' whatever the call returns, so each row is attempted once. A gubun that matches no Case
    ''' is marked without any call.
    ''' </summary>
    Public Sub gdSendDataConfirm()
        Dim Gubun As String       '0~101접수등록/1~101접수취소/100~동의서/102~동의서철회
        '   /200~예약/202~예약변경/108~예약변경/109예약변경완료/106~진료중,진료완료처리/110~예약확인됨
        Dim i As Integer
        Dim SQL As String
        Dim Today As String
        Today = Date.Now.ToString("yyyyMMdd")
        Dim idx As Integer = 0
        SQL = String.Format(" SELECT * FROM gdsenddata 
                 WHERE gdsd_ymd = '{0}' 
                 AND gdsd_sendconfirm = '0'
                 order by gdsd_auto asc
                 ", Today)
        Dim SENDDATA As DataTable

        SENDDATA = My_SELECT(myCon, SQL, WSREC.DBDir)
        If SENDDATA.Rows.Count = 0 Then Exit Sub

        ' The array is resized to exactly the row count, and the loop below overwrites every slot
        ' from 0 to Count - 1 field by field.
        ReDim Preserve _sendDataList(SENDDATA.Rows.Count - 1)
        With SENDDATA
            For Each dr As DataRow In .Rows
                With _sendDataList(idx)
                    .GDauto = dr("gdsd_auto")
                    .Gubun = dr("gdsd_gubun")
                    .JupsuId = dr("gdsd_jupsuid")
                    .Chart = dr("gdsd_chart")
                    .Jinchal = dr("gdsd_jinchal")
                    .Ymd = dr("gdsd_ymd")
                    .jTime = dr("gdsd_jtime")
                    .Status = dr("gdsd_status")
                    .SendConfirm = dr("gdsd_sendconfirm")
                    .etc1 = dr("gdsd_etc1")
                    .etc2 = dr("gdsd_etc2")
                    .etc3 = dr("gdsd_etc3")
                    .etc4 = dr("gdsd_etc4")
                    .etc5 = dr("gdsd_etc5")

                End With
                idx = idx + 1
            Next
        End With

        For i = 0 To idx - 1

            Gubun = _sendDataList(i).Gubun
            Select Case Gubun
                Case 0 'QI
                    GDsangtaeChg(_sendDataList(i).Status, _sendDataList(i).JupsuId, 1080, 0, "")
                Case 1 'KJ
                    GDsangtaeChg(_sendDataList(i).Status, _sendDataList(i).JupsuId, 1081, 0, "")
                Case 100 '신규동의서
                    SendNewPatientReception(_sendDataList(i).Chart, _sendDataList(i).Jinchal, _sendDataList(i).etc2)
                Case 102 '접수취소
                    JupsuCancel(_sendDataList(i).Chart, False, "", _sendDataList(i).JupsuId)

                Case 200 '예약 요청
                    ChartYeyakRequest(_sendDataList(i).Chart, _sendDataList(i).Jinchal, _sendDataList(i).Ymd, _sendDataList(i).jTime)
                Case 202
                    YeyakCancelRequest(_sendDataList(i).JupsuId, False, "")
                Case 106
                    SendRoomChange(_sendDataList(i).Status, _sendDataList(i).Chart)
                Case 104
                    GDSequenceChg(_sendDataList(i).Jinchal)
                Case 110
                    ' etc1 holds the yjgubun stored by Goodoc_DataInput. With 1, a confirmation is
                    ' sent with event 110 and type 0, and only on success does ykJupsuOK run,
                    ' given pNC when ARykjupsu is "1" and an empty string otherwise. With 2, type
                    ' 1 is sent. With any other value nothing is sent, but the row is still
                    ' marked.
                    If _sendDataList(i).etc1 = 1 Then
                        Dim pNC As String = ""
                        If GDsangtaeChg(_sendDataList(i).Status, _sendDataList(i).JupsuId, 110, 0, pNC) Then '예약 확인
                            If WSREC.ARykjupsu = "1" Then
                                ykJupsuOK(_sendDataList(i).JupsuId, pNC)
                            Else
                                ykJupsuOK(_sendDataList(i).JupsuId, "")
                            End If
                        End If
                    ElseIf _sendDataList(i).etc1 = 2 Then
                        GDsangtaeChg(_sendDataList(i).Status, _sendDataList(i).JupsuId, 110, 1, "") '예약 정보 변경
                    End If
            End Select

            ' Runs for every dispatched row, including rows whose case sent nothing.
            SQL = String.Format(" UPDATE gdsenddata SET gdsd_sendconfirm = '1'
                     WHERE gdsd_auto = '{0}' ", _sendDataList(i).GDauto)
            My_EXECUTE(myCon, SQL, WSREC.DBDir)
        Next
    End Sub

    ''' <summary>
    ''' The order of steps matters: capture the context, fill _chartRecord through ChartSetting,
    ''' then register with the chart code and hospital id. When gdl_init returns 200, the form shows
    ''' con_o, a job id is read and the room list is sent. Any other return shows con_x1 and brings
    ''' the form up at normal size, in the taskbar and on top.
    ''' </summary>
    Public Sub initSend()
        _currentContext = SynchronizationContext.Current '추가 callback thread운영을 위해 꼭 필요
        ChartSetting()
        Dim nRet As Integer = 0

        Dim hospitalCode As New Text.StringBuilder(1024)
        hospitalCode.Append(_chartRecord.HospitalID)

        nRet = gdl_init(_chartRecord.ChartCode, hospitalCode, 0, _callback)
        If nRet = 200 Then
            frmGDbroker.pb_con.Image = My.Resources.con_o

            Dim jobId As New Text.StringBuilder(1024)

            ' nRet is passed again as gdl_getjobid's second argument, after the init result has
            ' already been tested.
            gdl_getjobid(jobId, nRet)

            Jinryosilinfo(jobId.ToString)

        Else
            With frmGDbroker
                .pb_con.Image = My.Resources.con_x1
                .ShowInTaskbar = True
                .WindowState = FormWindowState.Normal
                .TopMost = True
            End With
        End If

    End Sub

    '초기화할때 고도통신 차트번호 , 병원아이디 설정
    Public Function ChartSetting() As Boolean
        ' ChartCode is a fixed constant. HospitalID comes from the workstation record chosen by
        ' ARSaup and is copied into _userRecord.hospitalNo. The function always returns True.
        _chartRecord.ChartCode = 3280

        _chartRecord.HospitalID = WKSREC(WSREC.ARSaup).Yoyangno
        _userRecord.hospitalNo = _chartRecord.HospitalID
        Return True
    End Function

    ''' <summary>
    ''' Returns True for anything JToken.Parse accepts, which includes arrays and bare values as
    ''' well as objects; any exception gives False.
    ''' </summary>
    Public Function IsValidJson(ByVal jsonStr As String) As Boolean
        Try
            JToken.Parse(jsonStr)  ' JToken.Parse로 유효성 체크
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the captured context for each library event. Text that is not valid JSON is appended
    ''' to a daily gdErrLog_yyyyMMdd.txt under BasePath. Otherwise the value from ReadEventId picks
    ''' the branch, and ids 2 and any id with no Case do nothing.
    ''' </summary>
    Public Sub GoodocCallBack(ByVal sconvert As String)
        Dim eventId As Integer
        Dim jobId As String = ""
        Dim jsonObj As JObject
        Dim pNC As String = ""

        ' The gdErrLog folder is not created here, and StreamWriter needs it to exist. jobId is
        ' still empty at this point, so the log line shows a blank Gubun.
        If Not IsValidJson(sconvert) Then
            Dim basepath As String = pelnodexModCommon.modCommon.BasePath
            Dim errFolder As String = Path.Combine(basepath, "gdErrLog")
            Dim strToday As String = DateTime.Now.ToString("yyyyMMdd")
            Dim errFile As String = String.Format("{0}\gdErrLog_{1}.txt", errFolder, strToday) ' 전체 경로에 날짜 포함한 파일 경로

            ' 파일 append 모드로 열기
            Using sw As StreamWriter = New StreamWriter(errFile, True)
                sw.WriteLine(String.Format("[{0}] - Gubun : {1}", DateTime.Now, jobId) + vbCrLf +
                         String.Format("Request : {0}", sconvert))
            End Using

        Else
            Try
                eventId = ReadEventId(sconvert, jobId)
                ' This is parsed as a JObject even though IsValidJson passed, because valid JSON
                ' such as "[1]" makes JObject.Parse throw; that input lands in the Catch below.
                jsonObj = JObject.Parse(sconvert)
            Catch ex As Exception
                Dim basepath As String = pelnodexModCommon.modCommon.BasePath
                Dim errFolder As String = Path.Combine(basepath, "gdErrLog")
                Dim strToday As String = DateTime.Now.ToString("yyyyMMdd")
                Dim errFile As String = String.Format("{0}\gdErrLog_{1}.txt", errFolder, strToday) ' 전체 경로에 날짜 포함한 파일 경로

                ' 파일 append 모드로 열기
                Using sw As StreamWriter = New StreamWriter(errFile, True)
                    sw.WriteLine(String.Format("[{0}] - Gubun : {1}", DateTime.Now, jobId) + vbCrLf +
                             String.Format("Request : {0}", sconvert))
                End Using
                ' A request that can't be read is only logged.
                Exit Sub
            End Try

            Select Case eventId
                Case 2      'gdRCVtest: receiveEchoTest

                Case 0      'NP : addNewPtntChartId 환자등록
                    ' When cellphone is blank or the text "null", regNum is used instead. This
                    ' local shadows the class field of the same name, and the field is left
                    ' unchanged.
                    Dim patnCellPhone As String
                    _userRecord = New GDuserRecord
                    If Trim(jsonObj.SelectToken("cellphone")) = "" Or Trim(jsonObj.SelectToken("cellphone")) = "null" Then
                        patnCellPhone = jsonObj.SelectToken("regNum")

                    Else
                        patnCellPhone = jsonObj.SelectToken("cellphone")
                    End If
                    patnInfoSearch(patnCellPhone, jobId)

                ' Each branch hands the raw JSON to its setting method and then calls the request
                ' with an id read from the record field that the setting call preceded. Branches
                ' 100 and 200 go on only when their setting method returns True.
                Case 100    'NJ-> addNewJupsuId
                    If jrSetting(sconvert) Then

                        JupsuRequest(_jupsuRequest.patntChartId)
                    End If

                Case 102    'JC -> cancelRcvpt
                    jcSetting(sconvert)

                    ' GDSequenceChg is sent for the cancelled request's roomCode only when
                    ' JupsuCancel succeeds.
                    If JupsuCancel(_jupsuCancelRequest.patntChartId, True, "", "") Then
                        GDSequenceChg(_jupsuCancelRequest.roomCode)
                    End If


                Case 200    'gdyREQUES : requestChartReceptnResult
                    If yrSetting(sconvert) Then
                        If YeyakRequest(_yeyakRequest.patntChartId) Then
                            ' Only after YeyakRequest succeeds is status S03 sent for the first
                            ' result id, with event 200.
                            GDsangtaeChg("S03", _yeyakRequest.chartReceptnResultId1, 200, 0, "")
                        End If
                    End If

                Case 202    'gdyCANCEL : requestChartReceptnCancel
                    ycrSetting(sconvert)
                    YeyakCancelRequest(_yeyakCancel.chartReceptnResultId1, True, "")

                Case 110    'NC : requestNewonConfirm
                    NCSetting(sconvert)
                    ' Each id in chartReceptnResultId1 is paired with type(i) at the same index.
                    ' Type "0" confirms the reservation and may accept the reception; type "1"
                    ' updates the reservation and then resends the sequence for a matching jd row.
                    If GDnewonConfirm(_newonConfirm.chartReceptnResultId1) Then

                        For i = 0 To _newonConfirm.chartReceptnResultId1.Count - 1

                            If _newonConfirm.type(i) = "0" Then
                                If GDsangtaeChg("C06", _newonConfirm.chartReceptnResultId1(i), 110, 0, pNC) Then '예약 확인
                                    If WSREC.ARykjupsu = "1" Then
                                        ykJupsuOK(_newonConfirm.chartReceptnResultId1(i), pNC)

                                    Else
                                        ykJupsuOK(_newonConfirm.chartReceptnResultId1(i), "")
                                    End If
                                End If
                            ElseIf _newonConfirm.type(i) = "1" Then
                                GDsangtaeChg("C06", _newonConfirm.chartReceptnResultId1(i), 110, 1, "") '예약 정보 변경
                                '예약확인이면 진료변경패킷 보내어 응대여부 체크
                                Dim sql As String
                                Dim kd As DataTable
                                Dim idParts() As String

                                ' The id is split on "a" into chart, yyyyMMdd and time, and
                                ' jd_time is compared with the first six characters of the third
                                ' part. For example, "C7aYMDaHHMMSS99" gives chart "C7", ymd "YMD"
                                ' and time "HHMMSS".
                                idParts = Split(_newonConfirm.chartReceptnResultId1(i), "a")
                                sql = String.Format(" SELECT jd_jinchal FROM jd 
                                 WHERE jd_chart = '{0}' 
                                 AND jd_ymd = '{1}'
                                 AND jd_time = '{2}'
                                 AND jd_check = '0' ", SqlEscape(idParts(0)), SqlEscape(idParts(1)), SqlEscape(Left(idParts(2), 6)))
                                kd = My_SELECT(myCon, sql, WSREC.DBDir)
                                ' Only rows with jd_check '0' qualify, and when several match,
                                ' only the first row's jd_jinchal is used.
                                If kd.Rows.Count <> 0 Then
                                    Dim jinchal As String = kd.Rows(0).Item("jd_jinchal")
                                    GDSequenceChg(jinchal)
                                End If

                            End If
                        Next

                    End If

            End Select
        End If


    End Sub

    ''' <summary>
    ''' The library calls this on its own thread. The pointer is turned into a managed string at
    ''' once, and the handling is posted to the captured context; Post does not wait, so 0 is
    ''' returned before GoodocCallBack runs, and errors raised in that handling are not passed back
    ''' here.
    ''' </summary>
    Public Function gdl_init_CallBack(ByVal pjson As IntPtr, nlen As Integer) As Integer
        Dim sconvert As String = ConvertPtrToString(pjson)
        _currentContext.Post(
            New SendOrPostCallback(Sub(s) GoodocCallBack(CType(s, String))),
            sconvert
        )
        Return 0

    End Function

    ''' <summary>
    ''' Sends the room list as an eventId 300 message tagged with jobId and the hospital number.
    ''' Doctors qualify when doctor_kwamok equals characters 3 and 4 of a kt_code that begins with
    ''' '16', doctor_etc3 is not '1', and they are active today. For example, kt_code "1601" matches
    ''' kwamok "01". When no row qualifies, nothing is sent.
    ''' </summary>
    Public Sub Jinryosilinfo(ByVal jobId As String)
        Dim sql As String
        Dim dt As DataTable
        Dim sRESULT As String = ""

        sql = " SELECT a.doctor_code, a.doctor_kwamok, a.doctor_meonheo, a.doctor_myung, a.doctor_name, a.doctor_jungji, a.doctor_etc7, b.kt_code, b.kt_myung 
                FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) and LEFT(kt_code, 2) = '16' 
                AND (( doctor_jungji = '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') ) OR ( doctor_jungji <> '' 
                AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') AND doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d')))
                AND doctor_etc3 <> '1' ORDER BY doctor_code ASC, doctor_ymd DESC "

        dt = My_SELECT(myCon, sql, WSREC.DBDir)

        If dt.Rows.Count <> 0 Then

            Dim jobject As New JObject()
            Dim jop As New JArray()
            'json 객체에 받아 온 데이터 삽입

            With jobject
                .Add("eventId", 300)
                .Add("jobId", jobId)
                .Add("hospitalNo", WKSREC(WSREC.ARSaup).Yoyangno)
                For Each dr As DataRow In dt.Rows
                    Dim jarry As New JObject()
                    ' _jiryoInfo is reused as scratch for each row; only the JObject copies added
                    ' to jop end up in the list.
                    _jiryoInfo.deptCode = deptCodeToGoodoc(dr("kt_code"))
                    _jiryoInfo.deptNm = dr("kt_myung")
                    _jiryoInfo.doctrCode = dr("doctor_meonheo")
                    _jiryoInfo.doctrNm = dr("doctor_name")
                    _jiryoInfo.roomCode = dr("doctor_code")
                    _jiryoInfo.roomNm = dr("doctor_myung")

                    With jarry
                        .Add("roomCode", _jiryoInfo.roomCode)
                        .Add("roomNm", _jiryoInfo.roomNm)
                        .Add("deptCode", _jiryoInfo.deptCode)
                        .Add("deptNm", _jiryoInfo.deptNm)
                        .Add("doctrCode", _jiryoInfo.doctrCode)
                        .Add("doctrNm", _jiryoInfo.doctrNm)

                    End With
                    jop.Add(jarry)

                Next
                .Add("list", jop)
            End With
            sRESULT = jobject.ToString

            ' strlen counts bytes under code page 949, not characters, so for multi-byte text it
            ' can exceed sRESULT.Length; that byte count goes with the buffer.
            Dim strlen As Integer = Text.Encoding.GetEncoding(949).GetByteCount(sRESULT)
            Dim sv As New System.Text.StringBuilder(2048)
            sv.Append(sRESULT)
            Dim sv2 As New System.Text.StringBuilder(2048)
            ' sv2 with pslen 2048 gives the call a second buffer of 2048 capacity together with
            ' its size.
            Dim pslen As UInt32 = 2048
            Try

                gdl_sendrequestparam(sv, strlen, sv2, pslen)
            Catch ex As Exception
                Msg(ex.Message, MessageBoxButtons.OK, 1, "")
            End Try

        End If
    End Sub

End Class
