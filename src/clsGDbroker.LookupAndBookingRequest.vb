Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports pelnodexModCommon.modCommon
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class clsGDbroker

    ''' <summary>
    ''' Searches patients by phone number or resident number among records visited in the last five
    ''' years. It builds an event 1 response with one patntList entry per matching row and sends it
    ''' through gdl_sendresponse. It returns True only when that call returns 200. Each row is first
    ''' staged in the shared _userRecord fields and then copied into JSON, so after the loop those
    ''' fields hold the last row's values.
    ''' </summary>
    Function patnInfoSearch(patinfo As String, jobId As String) As Boolean
        Dim jsonResult As JObject = New JObject()
        Dim patntList As JArray = New JArray
        Dim todayStr As String = Date.Now.ToString("yyyyMMdd")
        Dim result As String
        ' ARSaup is the key into WKSREC that supplies hospitalNo in both the match and no-match
        ' responses.
        Dim ARSaup As String = WSREC.ARSaup
        ' The scalar subquery attaches each patient's newest bh row, by bh_chymd, as
        ' "yuhyung|jongbl|piboname", with NULL parts turned into empty text; wj_lymd limits the
        ' search to the last five years.
        Dim query = " SELECT *, " & Decryptsql("wj_jumin", "wjjumin") & ", (SELECT CONCAT(bh_yuhyung, '|', IFNULL(bh_jongbl, ''), '|', IFNULL(bh_piboname, '')) FROM cs2002.bh
                 WHERE bh_wjauto = wj_auto AND bh_chart = wj_chart ORDER BY bh_chymd DESC LIMIT 1) bhinfo  FROM wj
                 WHERE wj_lymd >= '" & Format(DateAdd(DateInterval.Year, -5, Today), "yyyyMMdd") & "' 
                 AND ( "
        ' The input is escaped once, and that single value fills every placeholder below.
        Dim safeInfo As String = SqlEscape(patinfo)
        'patinfo -> 전화번호 or 주민번호
        If patinfo.Length <= 11 Then ' 전화번호
            ' Input of 11 characters or fewer is matched against wj_tel or wj_hptel, either as
            ' stored or re-dashed; for example "0212345678" is also tried as "021-234-5678", and
            ' "01012345678" as "010-1234-5678".
            query = query & String.Format(" (wj_tel = '{0}' 
                      OR wj_tel = CONCAT(left('{1}', 3),'-',SUBSTRING('{2}', 4, 3),'-',SUBSTRING('{3}', 7, 4)) 
                      OR wj_tel = CONCAT(left('{4}', 3),'-',SUBSTRING('{5}', 4, 4),'-',SUBSTRING('{6}', 8, 4))) 
                      OR (wj_hptel = '{7}' 
                      OR wj_hptel = CONCAT(left('{8}', 3),'-',SUBSTRING('{9}', 4, 3),'-',SUBSTRING('{10}', 7, 4))
                      OR wj_hptel = CONCAT(left('{11}', 3),'-',SUBSTRING('{12}', 4, 4),'-',SUBSTRING('{13}', 8, 4)))  ", safeInfo, safeInfo, safeInfo, safeInfo,
                         safeInfo, safeInfo, safeInfo, safeInfo, safeInfo, safeInfo, safeInfo, safeInfo, safeInfo, safeInfo)
        Else '주민번호
            ' Longer input is compared with the decrypted wj_jumin expression that Decryptsql
            ' produces.
            query = query & String.Format(" {0} = '{1}' ", Decryptsql("wj_jumin", ""), safeInfo)
        End If
        ' Groups to one row per wj_auto and lists the oldest wj_lymd first, which is the order of
        ' patntList.
        query = query & " ) GROUP BY wj_auto ORDER BY wj_lymd"
        Dim dt As DataTable = My_SELECT(myCon, query, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            With jsonResult
                .Add("eventId", 1)
                .Add("jobId", jobId)
                .Add("code", 200)
                .Add("message", "")
                Dim resultJson As JObject = New JObject
                With resultJson
                    .Add("hospitalNo", WKSREC(ARSaup).Yoyangno)

                    For Each dr As DataRow In dt.Rows
                        ' Keeps the first two characters of bhinfo, which is the bh_yuhyung part;
                        ' a patient without a bh row gets "", because DBNull & "" concatenates to
                        ' empty.
                        _userRecord.yuhyung = Microsoft.VisualBasic.Left(dr("bhinfo") & "", 2)
                        _userRecord.patntChartID = dr("wj_chart")
                        _userRecord.patnName = dr("wj_suname")
                        _userRecord.patnRegNum = dr("wjjumin")
                        ' The cellphone is reduced to digits: an all-numeric wj_hptel is kept as
                        ' is; otherwise a dash or dot at position 4 is removed; otherwise 12- or
                        ' 13-character values drop their 4th and 8th or 4th and 9th characters, so
                        ' "010 1234 5678" becomes "01012345678".
                        If IsNumeric(dr("wj_hptel")) = True Then
                            _userRecord.patnCellphone = dr("wj_hptel")
                        ElseIf Trim(dr("wj_hptel") & "") <> "" Then
                            If Mid(dr("wj_hptel"), 4, 1) = "-" Then
                                _userRecord.patnCellphone = Replace(dr("wj_hptel"), "-", "")
                            ElseIf Mid(dr("wj_hptel"), 4, 1) = "." Then
                                _userRecord.patnCellphone = Replace(dr("wj_hptel"), ".", "")
                            ElseIf Len(dr("wj_hptel")) = 12 Then
                                _userRecord.patnCellphone = Microsoft.VisualBasic.Left(dr("wj_hptel"), 3) & Mid(dr("wj_hptel"), 5, 3) & Mid(dr("wj_hptel"), 9, 4)
                            ElseIf Len(dr("wj_hptel")) = 13 Then
                                _userRecord.patnCellphone = Microsoft.VisualBasic.Left(dr("wj_hptel"), 3) & Mid(dr("wj_hptel"), 5, 4) & Mid(dr("wj_hptel"), 10, 4)
                            End If
                        ElseIf Trim(dr("wj_tel") & "") <> "" Then
                            If Microsoft.VisualBasic.Left(dr("wj_tel"), 3) = "010" Then
                                If IsNumeric(dr("wj_tel")) = True Then
                                    _userRecord.patnCellphone = Trim(dr("wj_tel") & "")
                                ElseIf Mid(dr("wj_tel"), 4, 1) = "-" Then
                                    _userRecord.patnCellphone = Replace(dr("wj_tel"), "-", "")
                                ElseIf Mid(dr("wj_tel"), 4, 1) = "." Then
                                    _userRecord.patnCellphone = Replace(dr("wj_tel"), ".", "")
                                ElseIf Len(dr("wj_tel")) = 12 Then
                                    _userRecord.patnCellphone = Microsoft.VisualBasic.Left(dr("wj_tel"), 3) & Mid(dr("wj_tel"), 5, 3) & Mid(dr("wj_tel"), 9, 4)
                                ElseIf Len(dr("wj_tel")) = 13 Then
                                    _userRecord.patnCellphone = Microsoft.VisualBasic.Left(dr("wj_tel"), 3) & Mid(dr("wj_tel"), 5, 4) & Mid(dr("wj_tel"), 10, 4)
                                End If
                            Else
                                _userRecord.patnCellphone = ""
                            End If
                        Else
                            _userRecord.patnCellphone = ""
                        End If
                        ' wj_sex "M" is sent as "1" and "F" as "2"; any other value is sent as "".
                        If dr("wj_sex") = "M" Then : _userRecord.sexdstn = "1"
                        ElseIf dr("wj_sex") = "F" Then : _userRecord.sexdstn = "2"
                        Else : _userRecord.sexdstn = "" : End If
                        _userRecord.brtdy = Trim(dr("wj_birthday") & "")
                        _userRecord.addr = Trim(dr("wj_juso") & "")
                        _userRecord.addrDetail = Trim(dr("wj_bunji") & "")
                        _userRecord.zip = Trim(dr("wj_post") & "")
                        Dim patnt As JObject = New JObject
                        With patnt
                            .Add("patntChartId", _userRecord.patntChartID)
                            .Add("name", _userRecord.patnName)
                            ' The value selected as wjjumin is passed through DecryptValue with an
                            ' empty second argument before it is placed in regNum.
                            .Add("regNum", DecryptValue(_userRecord.patnRegNum, "")) 'DB 에서 처리하게해서 암호화
                            .Add("cellphone", _userRecord.patnCellphone)
                            .Add("addr", _userRecord.addr)
                            .Add("addrDetail", _userRecord.addrDetail)
                            .Add("zip", _userRecord.zip)
                            .Add("brthdy", _userRecord.brtdy)
                            .Add("sexdstn", _userRecord.sexdstn)
                        End With
                        patntList.Add(patnt)
                    Next
                    .Add("patntList", patntList)
                End With
                .Add("result", resultJson)

            End With

            result = jsonResult.ToString()

            ' gdl_sendresponse is given the length in code page 949 bytes, not the .NET character
            ' count.
            Dim byteCnt As Integer = System.Text.Encoding.GetEncoding(949).GetByteCount(result)
            Dim jsonStr As StringBuilder = New StringBuilder(2048)
            jsonStr.Append(result)
            Dim res As UInteger = gdl_sendresponse(jsonStr, byteCnt)
            ' A native return of 200 is the only success; any other code makes the method return
            ' False after the response was attempted.
            If res = 200 Then
                Return True
            Else
                Return False
            End If
        Else
            ' With no match, the response keeps the same shape and code 200, with an empty
            ' patntList, so the caller sees an empty list rather than an error code.
            With jsonResult
                .Add("eventId", 1)
                .Add("jobId", jobId)
                .Add("code", 200)
                .Add("message", "")
                .Add("result",
                    New JObject From {
                    {"hospitalNo", WKSREC(ARSaup).Yoyangno},
                    {"patntList", patntList}
                    })
            End With
            result = jsonResult.ToString()

            Dim byteCnt As Integer = System.Text.Encoding.GetEncoding(949).GetByteCount(result)
            Dim jsonStr As StringBuilder = New StringBuilder(2048)
            jsonStr.Append(result)
            Dim res As UInteger = gdl_sendresponse(jsonStr, byteCnt)
            If res = 200 Then
                Return True
            Else
                Return False

            End If
        End If
    End Function

    ''' <summary>
    ''' Parses a cancel notice into the shared _yeyakCancel, copying same-named top-level tokens;
    ''' only deptCode is converted, through deptCodeToChart.
    ''' </summary>
    Sub ycrSetting(json As String)

        Dim detail As JObject = JObject.Parse(json)
        ' Reset first so that no field from an earlier notice survives into this one.
        _yeyakCancel = Nothing
        With _yeyakCancel
            .eventId = detail.SelectToken("eventId")
            .JobId = detail.SelectToken("jobId")
            .hospitalNo = detail.SelectToken("hospitalNo")
            .message = detail.SelectToken("message")
            .chartReceptnResultId1 = detail.SelectToken("chartReceptnResultId1")
            .deptCode = deptCodeToChart(detail.SelectToken("deptCode"))
            .deptNm = detail.SelectToken("deptNm")
            .doctrCode = detail.SelectToken("doctrCode")
            .doctrNm = detail.SelectToken("doctrNm")
            .roomCode = detail.SelectToken("roomCode")
            .roomNm = detail.SelectToken("roomNm")
            .receptStatusChangeDttm = detail.SelectToken("receptStatusChangeDttm")

        End With

    End Sub
    ''' <summary>
    ''' Fills _yeyakRequest from a booking request and, when it has no chart id, resolves one from
    ''' regNum. It returns True when a chart id is known; otherwise it sends an event 201 rejection
    ''' and returns False. Callers must read _yeyakRequest only after a True result.
    ''' </summary>
    Function yrSetting(json As String) As Boolean

        Dim detail As JObject = JObject.Parse(json)
        With _yeyakRequest
            Dim regnumber As String = ""
            ' Clears the previous request so that tokens absent from this JSON do not keep old
            ' values.
            _yeyakRequest = Nothing
            .eventId = detail.SelectToken("eventId")
            .JobId = detail.SelectToken("jobId")
            .hospitalNo = detail.SelectToken("hospitalNo")
            .patntChartId = detail.SelectToken("patntChartId")
            .endpoint = detail.SelectToken("endpoint")
            .cellphone = detail.SelectToken("cellphone")
            .regNum = detail.SelectToken("regNum")
            .name = detail.SelectToken("name")
            .sexdstn = detail.SelectToken("sexdstn")
            .brthdy = detail.SelectToken("brthdy")
            .addr = detail.SelectToken("addr")
            .addrDetail = detail.SelectToken("addrDetail")
            .zip = detail.SelectToken("zip")
            .path = detail.SelectToken("path")
            .roomCode = detail.SelectToken("roomCode")
            .roomNm = detail.SelectToken("roomNm")
            ' Department codes arrive in the sender's scheme and are converted to chart codes
            ' before they are stored.
            .deptCode = deptCodeToChart(detail.SelectToken("deptCode")) ' 과코드 변환 coloris -> chart
            .deptNm = detail.SelectToken("deptNm")
            .doctrCode = detail.SelectToken("doctrCode")
            .doctrNm = detail.SelectToken("doctrNm")
            .etcPurpose = detail.SelectToken("etcPurpose")
            .reserveDttm = detail.SelectToken("reserveDttm")
            .receptnDttm = detail.SelectToken("receptnDttm")

            ' purposeCount sizes the three purpose arrays to the list length; an empty
            ' comPurposeList gives ReDim to -1, which means empty arrays.
            .purposeCount = detail.SelectToken("comPurposeList").Children.Count
            ReDim Preserve .purpose1(.purposeCount - 1), .purpose2(.purposeCount - 1), .purpose3(.purposeCount - 1)

            For i As Integer = 0 To detail.SelectToken("comPurposeList").Children.Count - 1
                ' The number of properties in each entry decides how many purposes are read; for
                ' example, an entry with two properties fills purpose1(i) and purpose2(i) and
                ' leaves purpose3(i) unset, while entries with none or more than three are
                ' skipped.
                Select Case detail.SelectToken($"$.comPurposeList[{i}]").Count
                    Case 1
                        .purpose1(i) = detail.SelectToken($"$.comPurposeList[{i}].purpose1")
                    Case 2
                        .purpose1(i) = detail.SelectToken($"$.comPurposeList[{i}].purpose1")
                        .purpose2(i) = detail.SelectToken($"$.comPurposeList[{i}].purpose2")
                    Case 3
                        .purpose1(i) = detail.SelectToken($"$.comPurposeList[{i}].purpose1")
                        .purpose2(i) = detail.SelectToken($"$.comPurposeList[{i}].purpose2")
                        .purpose3(i) = detail.SelectToken($"$.comPurposeList[{i}].purpose3")
                End Select
            Next i

            ' A chart id of "" or the literal text "NULL" triggers a lookup by regNum, provided
            ' regNum is itself neither empty nor "NULL".
            If .patntChartId = "" Or .patntChartId = "NULL" Then
                If .regNum <> "" And .regNum <> "NULL" Then
                    regnumber = .regNum
                    Dim pNumber As String = ""
                    ' Matches the decrypted wj_jumin against the escaped resident number; if
                    ' several rows match, the first one returned supplies the chart id.
                    Dim query = $" SELECT wj_chart, wj_hptel FROM wj WHERE  {Decryptsql("wj_jumin", "")} = '{SqlEscape(regnumber)}'  "
                    Dim dt As DataTable = My_SELECT(myCon, query, WSREC.DBDir)
                    If dt.Rows.Count <> 0 Then
                        .patntChartId = dt.Rows(0)("wj_chart")

                        ' The stored wj_hptel is reduced to digits for comparison, like in
                        ' patnInfoSearch but without the dash or dot checks, so other formats
                        ' leave pNumber empty.
                        If IsNumeric(dt.Rows(0)("wj_hptel")) = True Then
                            pNumber = dt.Rows(0)("wj_hptel")
                        ElseIf Len(dt.Rows(0)("wj_hptel")) = 12 Then
                            pNumber = Microsoft.VisualBasic.Left(dt.Rows(0)("wj_hptel"), 3) & Mid(dt.Rows(0)("wj_hptel"), 5, 3) & Mid(dt.Rows(0)("wj_hptel"), 9, 4)
                        ElseIf Len(dt.Rows(0)("wj_hptel")) = 13 Then
                            pNumber = Microsoft.VisualBasic.Left(dt.Rows(0)("wj_hptel"), 3) & Mid(dt.Rows(0)("wj_hptel"), 5, 4) & Mid(dt.Rows(0)("wj_hptel"), 10, 4)
                        End If

                        ' A non-empty request cellphone that differs from the stored digits
                        ' overwrites wj_hptel for that chart, so the chart keeps the number from
                        ' the latest booking.
                        If .cellphone <> "" AndAlso .cellphone <> pNumber Then
                            query = String.Format(" UPDATE wj SET wj_hptel = '{0}' WHERE wj_chart = '{1}' ", SqlEscape(.cellphone), SqlEscape(.patntChartId))
                            My_EXECUTE(myCon, query, WSREC.DBDir)
                        End If
                    Else
                        ' No matching resident number clears the chart id, which makes the check
                        ' below reject the booking.
                        .patntChartId = ""
                    End If
                End If

            End If

            ' The rejection carries event 201, code 205, and a patntList holding one empty object;
            ' gdl_sendresponse's return value is not checked, and False is returned regardless.
            If _yeyakRequest.patntChartId = "" Then
                Dim jsonResult As JObject = New JObject()
                Dim patntList As JArray = New JArray
                Dim ARSaup As String = WSREC.ARSaup
                With jsonResult
                    .Add("eventId", 201)
                    .Add("jobId", _yeyakRequest.JobId)
                    .Add("code", 205)
                    .Add("message", "재진만 예약 가능한 병원입니다. 데스크에 문의 하세요.")
                    Dim resultJson As JObject = New JObject()
                    With resultJson
                        .Add("hospitalNo", WKSREC(ARSaup).Yoyangno)
                        Dim patnt As JObject = New JObject()
                        patntList.Add(patnt)
                        .Add("patntList", patntList)
                    End With
                    .Add("result", resultJson)
                End With
                Dim result As String = jsonResult.ToString()
                Dim byteCnt As Integer = System.Text.Encoding.GetEncoding(949).GetByteCount(result)
                Dim jsonStr As StringBuilder = New StringBuilder(2048)
                jsonStr.Append(result)
                gdl_sendresponse(jsonStr, byteCnt)
                Return False

            Else
                Return True
            End If
        End With

    End Function

End Class
