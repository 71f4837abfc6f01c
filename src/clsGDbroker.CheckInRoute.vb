' Copies a patient's wj row into the wjlog table and routes a check-in request from _jupsuRequest
' into JupsuOK. wjlogSave0 loads the wj row for a chart into the shared _wjRecord field, escapes
' every string value and writes one wjlog row through My_EXECUTE. JupsuRoute first calls
' ibwonIngSeek and, on a hit, sends a JSON refusal through gdl_sendresponse. Otherwise it builds
' an endpoint text from the request's purpose fields, optional reservation time and BhRecord
' values, then calls JupsuOK. On success it calls GDSequenceChg and returns True.
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon

Partial Public Class clsGDbroker

    ''' <summary>
    ''' Looks up the wj row for the chart and copies it into wjlog, then passes wj_auto back through
    ''' wjAuto. When no row matches, it returns at once: wjAuto keeps the caller's value and
    ''' _wjRecord is left as it was.
    ''' </summary>
    Public Sub wjlogSave0(ByVal chart As String, ByRef wjAuto As Integer)
        Dim qry As String = String.Format(" SELECT * FROM wj where wj_chart = '{0}'", SqlEscape(chart))
        Dim dt1 As DataTable = My_SELECT(myCon, qry, WSREC.DBDir)

        If dt1.Rows.Count = 0 Then
            Return
        End If

        ' Replaces the class-level _wjRecord, so after this call other members see this chart's
        ' record. Only the first row of the result is read when several match.
        _wjRecord = New modGDStructure.GoodocWjRecord
        With _wjRecord
            ' CStr throws on a DBNull column value, so any NULL in these wj columns aborts the
            ' method before anything is logged.
            .wj_auto = CInt(dt1.Rows(0)("wj_auto"))
            .wj_chart = chart
            .wj_suname = CStr(dt1.Rows(0)("wj_suname"))
            .wj_csuname = CStr(dt1.Rows(0)("wj_csuname"))
            .wj_jumin = CStr(dt1.Rows(0)("wj_jumin"))
            .wj_tel = CStr(dt1.Rows(0)("wj_tel"))
            .wj_post = CStr(dt1.Rows(0)("wj_post"))
            .wj_bunji = CStr(dt1.Rows(0)("wj_bunji"))

            .wj_gongje = CStr(dt1.Rows(0)("wj_gongje"))
            .wj_fymd = CStr(dt1.Rows(0)("wj_fymd"))
            .wj_lymd = CStr(dt1.Rows(0)("wj_lymd"))
            .wj_chamgo = CStr(dt1.Rows(0)("wj_chamgo"))
            .wj_kwamok = CStr(dt1.Rows(0)("wj_kwamok"))
            .wj_jinchal = CStr(dt1.Rows(0)("wj_jinchal"))
            .wj_xray = CStr(dt1.Rows(0)("wj_xray"))
            .wj_ibdc = CStr(dt1.Rows(0)("wj_ibdc"))
            .wj_wedc = CStr(dt1.Rows(0)("wj_wedc"))
            .wj_mansung = CStr(dt1.Rows(0)("wj_mansung"))
            .wj_username = CStr(dt1.Rows(0)("wj_username"))
            .wj_hptel = CStr(dt1.Rows(0)("wj_hptel"))
            .wj_email = CStr(dt1.Rows(0)("wj_email"))
            .wj_hanbang = CStr(dt1.Rows(0)("wj_hanbang"))


            .wj_etc1 = CStr(dt1.Rows(0)("wj_etc1"))
            .wj_etc2 = CStr(dt1.Rows(0)("wj_etc2"))
            .wj_etc3 = CStr(dt1.Rows(0)("wj_etc3"))
            .wj_um = CStr(dt1.Rows(0)("wj_um"))
            .wj_black = CStr(dt1.Rows(0)("wj_black"))
            .wj_memo = CStr(dt1.Rows(0)("wj_memo"))
            .wj_wekuk = CStr(dt1.Rows(0)("wj_wekuk"))
            .wj_birthday = CStr(dt1.Rows(0)("wj_birthday"))
            .wj_etc4 = CStr(dt1.Rows(0)("wj_etc4"))
            .wj_etc5 = CStr(dt1.Rows(0)("wj_etc5"))
            .wj_etc6 = CStr(dt1.Rows(0)("wj_etc6"))
            .wj_etc7 = CStr(dt1.Rows(0)("wj_etc7"))
            .wj_etc8 = CStr(dt1.Rows(0)("wj_etc8"))
            .wj_juso = CStr(dt1.Rows(0)("wj_juso"))
            .wj_ptseq = CStr(dt1.Rows(0)("wj_ptseq"))
            .wj_etc9 = CStr(dt1.Rows(0)("wj_etc9"))
            .wj_etc10 = CStr(dt1.Rows(0)("wj_etc10"))
            .wj_etc15 = CStr(dt1.Rows(0)("wj_etc15"))
            .wj_enctype = CStr(dt1.Rows(0)("wj_enctype"))
            .wj_sex = CStr(dt1.Rows(0)("wj_sex"))

            .wj_etc14 = CStr(dt1.Rows(0)("wj_etc14"))

            ' wj_comname is not read from wj. It records the machine that wrote the log row.
            .wj_comname = My.Computer.Name
        End With

        ' The array order must match the numbered placeholders below. wj_auto is {0}, wj_comname
        ' is {37} and wj_etc15 is {43}, so adding or moving a column means shifting every later
        ' index.
        Dim logArgs() As Object = {_wjRecord.wj_auto,
                                            _wjRecord.wj_chart, _wjRecord.wj_suname, _wjRecord.wj_csuname, _wjRecord.wj_jumin, _wjRecord.wj_tel,
                                            _wjRecord.wj_post, _wjRecord.wj_bunji, _wjRecord.wj_gongje, _wjRecord.wj_fymd,
                                            _wjRecord.wj_lymd, _wjRecord.wj_chamgo, _wjRecord.wj_kwamok, _wjRecord.wj_jinchal,
                                            _wjRecord.wj_xray, _wjRecord.wj_ibdc, _wjRecord.wj_wedc, _wjRecord.wj_mansung,
                                            _wjRecord.wj_username, _wjRecord.wj_hptel, _wjRecord.wj_email, _wjRecord.wj_hanbang,
                                            _wjRecord.wj_etc1, _wjRecord.wj_etc2, _wjRecord.wj_etc3, _wjRecord.wj_um, _wjRecord.wj_black,
                                            _wjRecord.wj_memo, _wjRecord.wj_wekuk, _wjRecord.wj_birthday,
                                            _wjRecord.wj_etc4, _wjRecord.wj_etc5, _wjRecord.wj_etc6, _wjRecord.wj_etc7, _wjRecord.wj_etc8,
                                            _wjRecord.wj_juso, _wjRecord.wj_ptseq, _wjRecord.wj_comname, _wjRecord.wj_etc9, _wjRecord.wj_etc10,
                                            _wjRecord.wj_enctype, _wjRecord.wj_sex,
                                            _wjRecord.wj_etc14, _wjRecord.wj_etc15}
        ' Only String elements are escaped. wj_auto is an Integer, so it stays unescaped and is
        ' inserted unquoted as {0}.
        For k As Integer = 0 To logArgs.Length - 1
            If TypeOf logArgs(k) Is String Then logArgs(k) = SqlEscape(logArgs(k))
        Next

        qry = Nothing
        ' wj_logauto is given NULL, wj_logtime a 14-digit year-to-second string from the server
        ' clock, and wj_chk the fixed value 20. All other values come from logArgs.
        qry = String.Format(" REPLACE INTO wjlog
                    (wj_logauto,  wj_logtime,  wj_auto, wj_chk, wj_chart, wj_suname, wj_csuname,  wj_jumin, wj_tel, 
                     wj_post, wj_bunji, wj_gongje, wj_fymd, wj_lymd, wj_chamgo, wj_kwamok, wj_jinchal, 
                     wj_xray, wj_ibdc, wj_wedc, wj_mansung, wj_username, wj_hptel, wj_email, wj_hanbang, 
                     wj_etc1, wj_etc2, wj_etc3, wj_um, wj_black, wj_memo, wj_wekuk, wj_birthday, 
                     wj_etc4, wj_etc5, wj_etc6, wj_etc7, wj_etc8, wj_juso, wj_ptseq, wj_comname, wj_etc9 , wj_etc10, 
                     wj_enctype, wj_sex, wj_etc14, wj_etc15 )
                     VALUES (
                     NULL, DATE_FORMAT(now(),'%Y%m%d%H%i%s'), 
                     {0}, 20, '{1}', '{2}', '{3}', '{4}', '{5}',
                     '{6}', '{7}', '{8}', '{9}', '{10}', '{11}', '{12}', '{13}',
                     '{14}', '{15}', '{16}', '{17}', '{18}', '{19}', '{20}', '{21}',
                     '{22}', '{23}', '{24}', '{25}', '{26}', '{27}', '{28}', '{29}',
                     '{30}', '{31}', '{32}', '{33}', '{34}', '{35}', '{36}', '{37}', 
                     '{38}', '{39}', '{40}', '{41}', '{42}', '{43}') ", logArgs)
        My_EXECUTE(myCon, qry, WSREC.DBDir)
        ' wjAuto is written only after the log statement has been executed.
        wjAuto = _wjRecord.wj_auto

        dt1 = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when JupsuOK accepts the check-in. It returns False in two cases: when
    ''' ibwonIngSeek reports a hit, or when JupsuOK fails. The Jumin argument is replaced by
    ''' _jupsuRequest.regNum, so the value passed in is never used.
    ''' </summary>
    Public Function JupsuRoute(ByVal Chart As String, ByVal cSuname As String,
                               ByVal Jinchal As String, ByVal Jumin As String,
                               ByVal Ymd As String, ByVal Suname As String, ByVal Kwamok As String,
                               Optional ByVal jupsuTime As String = "", Optional ByVal newjupsuId As String = "",
                               Optional ByVal ykDirect As Boolean = False,
                               Optional ByVal ykTime As String = "") As Boolean

        Dim Yuhyung As String = ""
        Dim purposeArray() As String
        Dim endpoint As String = ""
        Dim chymd As String = ""


        ' On a hit, a JSON reply with eventId 101, code 107 and the request's JobId is sent back,
        ' and no check-in is attempted.
        If ibwonIngSeek(Chart, Ymd, Yuhyung) = True Then
            Dim sendData As String = (New JObject From {
                                {"eventId", 101},
                                {"jobId", _jupsuRequest.JobId},
                                {"code", 107},
                                {"message", "재원 중인 환자입니다."}
                        }).ToString

            Dim bsize As Integer = 0
            ' The size passed with the reply is the byte length in code page 949, not the
            ' character count. Korean text takes more bytes than characters there.
            bsize = System.Text.Encoding.GetEncoding(949).GetByteCount(sendData)

            Dim vSb As StringBuilder = New StringBuilder(2048)
            vSb.Append(sendData)

            gdl_sendresponse(vSb, bsize)

            Return False
        Else

            Jumin = _jupsuRequest.regNum

            chymd = BhRecord.chymd

            ' Yuhyung and chymd come from BhRecord, whatever ibwonIngSeek did with Yuhyung.
            Yuhyung = BhRecord.yuhyung

            ' Normally the array gets one slot per purpose. A purposeCount of 0 gives an empty
            ' array, and the loop is skipped. With ykDirect, one slot is made, and the count is
            ' forced to 1 only when the first purpose1 is non-empty. Otherwise the count is left
            ' as received.
            If ykDirect = False Then
                ReDim purposeArray(_jupsuRequest.purposeCount - 1)
            Else
                ReDim purposeArray(0)

                If _jupsuRequest.purpose1(0) <> "" Then
                    _jupsuRequest.purposeCount = 1
                End If

            End If


            Dim i As Integer

            For i = 0 To _jupsuRequest.purposeCount - 1
                ' A blank purpose1 uses etcPurpose alone. Otherwise the non-blank
                ' purpose1..purpose3 parts are joined with " | ", and etcPurpose, when set, is
                ' appended to each purpose after the Korean label. If purpose1 and purpose3 are
                ' set but purpose2 is blank, no branch matches and the slot stays Nothing.
                If Trim(_jupsuRequest.purpose1(i)) = "" Then
                    purposeArray(i) = _jupsuRequest.etcPurpose
                ElseIf Trim(_jupsuRequest.purpose1(i)) <> "" AndAlso Trim(_jupsuRequest.purpose2(i)) = "" AndAlso Trim(_jupsuRequest.purpose3(i)) = "" Then

                    If _jupsuRequest.etcPurpose <> "" Then
                        purposeArray(i) = _jupsuRequest.purpose1(i) + "// 내원경로 : " + _jupsuRequest.etcPurpose
                    Else
                        purposeArray(i) = _jupsuRequest.purpose1(i)
                    End If

                ElseIf Trim(_jupsuRequest.purpose1(i)) <> "" AndAlso Trim(_jupsuRequest.purpose2(i)) <> "" AndAlso Trim(_jupsuRequest.purpose3(i)) = "" Then


                    If _jupsuRequest.etcPurpose <> "" Then
                        purposeArray(i) = _jupsuRequest.purpose1(i) + " | " + _jupsuRequest.purpose2(i) + "// 내원경로 : " + _jupsuRequest.etcPurpose
                    Else
                        purposeArray(i) = _jupsuRequest.purpose1(i) + " | " + _jupsuRequest.purpose2(i)
                    End If

                ElseIf Trim(_jupsuRequest.purpose1(i)) <> "" AndAlso Trim(_jupsuRequest.purpose2(i)) <> "" AndAlso Trim(_jupsuRequest.purpose3(i)) <> "" Then

                    If _jupsuRequest.etcPurpose <> "" Then
                        purposeArray(i) = _jupsuRequest.purpose1(i) + " | " + _jupsuRequest.purpose2(i) + " | " + _jupsuRequest.purpose3(i) + "// 내원경로 : " + _jupsuRequest.etcPurpose
                    Else
                        purposeArray(i) = _jupsuRequest.purpose1(i) + " | " + _jupsuRequest.purpose2(i) + " | " + _jupsuRequest.purpose3(i)
                    End If
                End If
                ' Joins the purposes with ", " and no trailing separator. For "A","B","C" the
                ' endpoint grows "A, " then "A, B, " then "A, B, C". A single purpose gives just
                ' "A".
                If i = 0 And _jupsuRequest.purposeCount - 1 = i Then
                    endpoint = purposeArray(i)
                ElseIf i = 0 And _jupsuRequest.purposeCount - 1 <> i Then
                    endpoint = endpoint + purposeArray(i) + ", "
                ElseIf i <> 0 And _jupsuRequest.purposeCount - 1 <> i Then
                    endpoint = endpoint + purposeArray(i) + ", "
                ElseIf i <> 0 And _jupsuRequest.purposeCount - 1 = i Then
                    endpoint = endpoint + purposeArray(i)
                End If
            Next

            ' A non-empty endpoint is prefixed with _jupsuRequest.endpoint and, when ykTime is
            ' set, with its first four characters as hours:minutes ("0930" gives "09:30"). An
            ' empty endpoint stays empty, so the request's endpoint is dropped too.
            If ykTime <> "" Then
                If endpoint <> "" Then
                    endpoint = _jupsuRequest.endpoint + " / 예약시간 : " + Left(ykTime, 2) + ":" + Mid(ykTime, 3, 2) + " / " + endpoint
                End If
            Else
                If endpoint <> "" Then
                    endpoint = _jupsuRequest.endpoint + " / " + endpoint

                End If
            End If

            Dim fatherName As String = "", motherName As String = ""
            Dim jupsuSex As String = "", jupsuAge As String = ""
            Dim jupsuSatus As String = "", jupsuTime2 As String = ""


            ' A check-in time without a new id passes the time. A new id without a time passes the
            ' id. Both or neither fall to the last branch, which passes empty values for both. The
            ' name, sex, age and status locals start empty for each branch.
            If jupsuTime <> "" And newjupsuId = "" Then

                If JupsuOK(Chart, cSuname, Jinchal, endpoint, Jumin, Yuhyung,
                                Suname, chymd,
                            jupsuTime,
                            Kwamok,
                            fatherName, motherName, jupsuSex,
                            jupsuAge, jupsuSatus, jupsuTime2, "", ykDirect) Then

                    ' GDSequenceChg runs only after JupsuOK succeeds, with the same Jinchal value.
                    GDSequenceChg(Jinchal)

                    Return True

                End If


            ElseIf jupsuTime = "" And newjupsuId <> "" Then

                If JupsuOK(Chart, cSuname, Jinchal, endpoint, Jumin, Yuhyung,
                        Suname, chymd,
                    jupsuTime, Kwamok,
                    fatherName, motherName, jupsuSex,
                    jupsuAge, jupsuSatus, jupsuTime2,
                        newjupsuId, ykDirect) Then
                    GDSequenceChg(Jinchal)

                    Return True
                End If
            Else


                If JupsuOK(Chart, cSuname, Jinchal, endpoint, Jumin, Yuhyung,
                        Suname, chymd,
                    "",
                    Kwamok,
                    fatherName, motherName, jupsuSex,
                    jupsuAge, jupsuSatus, jupsuTime2, "", ykDirect) Then
                    GDSequenceChg(Jinchal)

                    Return True
                End If
            End If


        End If


        ' Reached when any JupsuOK call fails. No reply is sent from this method in that case.
        Return False

    End Function
End Class
