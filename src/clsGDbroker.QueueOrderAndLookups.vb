' Builds JSON requests for an external service, sends them through the native calls in modGDApi,
' and looks up doctor, department, inpatient and patient-type data in the local database.
' GDSequenceChg gathers today's waiting rows for one exam room and fills the shared
' _sequenceChange fields. It gets room, doctor and department names from doctorInfo and
' ktNameConv, then sends one event 104 request. AutoPayHospital sends event 310 and reads "active"
' and "priceAmt" from the reply. Each request fetches a job id with gdl_getjobid before calling
' gdl_sendrequestparam, and each send passes its request length in code page 949 bytes.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Windows.Forms

Imports System.Runtime.InteropServices

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon


Partial Public Class clsGDbroker

    ''' <summary>
    ''' Sends the current queue of one exam room: the room's unchecked rows for today in date and
    ''' time order, or, when there are none, the room's doctor details with an empty patient list.
    ''' </summary>
    Sub GDSequenceChg(Ejinchal As String)



        Dim query As String
        Dim dtjd1 As DataTable

        Dim SendData1 As String

        Dim JSONtoSND As New JObject()
        Dim patntReceptnJsonArray As New JArray()

        Dim JobIdSB As New StringBuilder(1024)

        ' A fresh job id is fetched on every call, so every request, with or without patients,
        ' carries its own id.
        modGDApi.gdl_getjobid(JobIdSB, 200)

        _sequenceChange.JobId = JobIdSB.ToString

        Dim dataSize As Integer

        ' The index throws if ARSaup is not numeric; in the branch with patients, this happens
        ' outside any Try.
        _sequenceChange.hospitalNo = modCommon.WKSREC(modCommon.WSREC.ARSaup).Yoyangno


        ' jd_ymd is compared with the database server's date as yyyyMMdd text. Ordering by jd_ymd
        ' then jd_time makes patntReceptnList follow the queue order.
        query = String.Format(" SELECT jd.*, wj.wj_etc13 FROM jd, wj  WHERE jd_chart = wj_chart  
                 AND jd_check = '0'
                 AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') 
                 AND jd_jinchal = '{0}' 
                 ORDER BY jd_ymd, jd_time ", SqlEscape(Ejinchal))

        dtjd1 = modCommon.My_SELECT(modCommon.myCon, query, modCommon.WSREC.DBDir)

        If dtjd1.Rows.Count <> 0 Then
            With JSONtoSND
                .Add("eventId", 104)
                .Add("jobId", _sequenceChange.JobId)
                .Add("hospitalNo", _sequenceChange.hospitalNo)

                ' All rows share the requested jd_jinchal, so the first row gives the room code
                ' for the whole message.
                _sequenceChange.roomCode = dtjd1.Rows(0)("jd_jinchal")

                '전송용 진찰실 코드는 진료실 정보 앞에 16을 넣어 16xxyyy 로 넣어준다. 

                Dim resDoctr1 As String = doctorInfo(_sequenceChange.roomCode)
                ' doctorInfo returns "room,license,name,dept", or ",,," when no doctor matches, so
                ' the split has four entries and indexes 0 to 3 do not throw.
                Dim tempDoctorInfo As String() = Split(resDoctr1, ",")

                _sequenceChange.roomNm = tempDoctorInfo(0)
                _sequenceChange.doctrCode = tempDoctorInfo(1)
                _sequenceChange.doctrNm = tempDoctorInfo(2)
                ' The department code sent is "16" plus the first row's jd_etc1, e.g. "01" becomes
                ' "1601". This is the same kt_code form that ktNameConv and JinryoSeek use.
                _sequenceChange.deptCode = deptCodeToGoodoc("16" & dtjd1.Rows(0)("jd_etc1"))
                ' The department name comes from the row's jd_etc1 first. When kt has no such
                ' code, it falls back to the doctor's own doctor_kwamok.
                If ktNameConv(dtjd1.Rows(0)("jd_etc1")) = "" Then
                    _sequenceChange.deptNm = ktNameConv(tempDoctorInfo(3))
                Else
                    _sequenceChange.deptNm = ktNameConv(dtjd1.Rows(0)("jd_etc1"))
                End If

                .Add("deptCode", _sequenceChange.deptCode)
                .Add("deptNm", _sequenceChange.deptNm)
                .Add("doctrCode", _sequenceChange.doctrCode)
                .Add("doctrNm", _sequenceChange.doctrNm)
                .Add("roomCode", _sequenceChange.roomCode)
                .Add("roomNm", _sequenceChange.roomNm)
                ' One list entry is added per row. _sequenceChange.chartReceptnResultId1 is
                ' overwritten each pass and ends holding the last row's id.
                For Each row As DataRow In dtjd1.Rows
                    Dim patntReceptnJson As New JObject()
                    With patntReceptnJson
                        ' A blank or null jd_etc9 falls back to jd_ymd followed directly by
                        ' jd_etc17, with no separator.
                        If Trim(row("jd_etc9") & "") = "" Then
                            _sequenceChange.chartReceptnResultId1 = row("jd_ymd") & row("jd_etc17")
                        Else
                            _sequenceChange.chartReceptnResultId1 = Trim(row("jd_etc9") & "")
                        End If


                        .Add("chartReceptnResultId1", _sequenceChange.chartReceptnResultId1)
                        ' Only the first id slot carries data; slots 2 to 6 are always sent empty.
                        .Add("chartReceptnResultId2", "")
                        .Add("chartReceptnResultId3", "")
                        .Add("chartReceptnResultId4", "")
                        .Add("chartReceptnResultId5", "")
                        .Add("chartReceptnResultId6", "")
                    End With
                    patntReceptnJsonArray.Add(patntReceptnJson)
                Next
                .Add("patntReceptnList", patntReceptnJsonArray)
            End With

            SendData1 = JSONtoSND.ToString

            ' The native call takes a byte length, so the count uses code page 949, where each
            ' Hangul character takes two bytes: "진료" is 2 characters but 4 bytes.
            dataSize = Encoding.GetEncoding(949).GetByteCount(SendData1)
            Dim SendData As New StringBuilder(2048)
            SendData.Append(SendData1)

            ' The response buffer and its 2048 size are passed, but the reply is not read in this
            ' method.
            Dim RspnData As New StringBuilder(2048)
            Dim DataSize1 As Integer = 2048

            Try

                modGDApi.gdl_sendrequestparam(SendData, dataSize, RspnData, DataSize1)

            Catch ex As Exception
                modCommon.Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                Exit Sub
            End Try

        Else
            ' This branch runs when the room has no waiting rows today. The outer Try ignores
            ' errors from the lookups, while send errors are shown by the inner Try.
            Try


                '2024.02.28 비우는 것이 아니라 맨 첫 진료실 으로 넣어 보냄
                JSONtoSND.Add("eventId", 104)
                JSONtoSND.Add("jobId", _sequenceChange.JobId)
                JSONtoSND.Add("hospitalNo", _sequenceChange.hospitalNo)
                With JSONtoSND

                    ' The room comes from the argument here. An empty argument blanks every room,
                    ' doctor and department field instead of querying.
                    _sequenceChange.roomCode = Ejinchal
                    If (_sequenceChange.roomCode <> "") Then
                        Dim resDoctr1 As String = doctorInfo(_sequenceChange.roomCode)
                        Dim tempDoctorInfo As String() = Split(resDoctr1, ",")
                        _sequenceChange.roomNm = tempDoctorInfo(0)
                        _sequenceChange.doctrCode = tempDoctorInfo(1)
                        _sequenceChange.doctrNm = tempDoctorInfo(2)
                        ' With no rows, both department code and name come from the doctor's
                        ' doctor_kwamok, again with the "16" prefix.
                        _sequenceChange.deptCode = deptCodeToGoodoc("16" & tempDoctorInfo(3))
                        _sequenceChange.deptNm = ktNameConv(tempDoctorInfo(3))
                    Else
                        _sequenceChange.roomCode = ""
                        _sequenceChange.roomNm = ""
                        _sequenceChange.doctrCode = ""
                        _sequenceChange.doctrNm = ""
                        _sequenceChange.deptCode = ""
                        _sequenceChange.deptNm = ""
                    End If


                    .Add("deptCode", _sequenceChange.deptCode)
                    .Add("deptNm", _sequenceChange.deptNm)
                    .Add("doctrCode", _sequenceChange.doctrCode)
                    .Add("doctrNm", _sequenceChange.doctrNm)
                    .Add("roomCode", _sequenceChange.roomCode)
                    .Add("roomNm", _sequenceChange.roomNm)
                    ' The empty array still goes out, so the message reports a room with zero
                    ' patients.
                    .Add("patntReceptnList", patntReceptnJsonArray)

                End With

                SendData1 = JSONtoSND.ToString

                dataSize = Encoding.GetEncoding(949).GetByteCount(SendData1)
                Dim SendData As New StringBuilder(2048)
                SendData.Append(SendData1)

                Dim RspnData As New StringBuilder(2048)
                Dim DataSize1 As Integer = 2048

                Try

                    modGDApi.gdl_sendrequestparam(SendData, dataSize, RspnData, DataSize1)

                Catch ex As Exception
                    modCommon.Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                    Exit Sub
                End Try


            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' 자동수납대상 확인
    ''' </summary>
    ''' <param name="priceAmt"></param>
    ''' <returns></returns>
    Function AutoPayHospital(ByRef priceAmt As Integer) As Boolean
        ' 50 is the buffer size given to gdl_getjobid. The same variable is reused below for the
        ' request's byte length.
        Dim dataSize As Integer = 50
        Dim dataSB As New StringBuilder(2048)
        Dim JobId As String


        modGDApi.gdl_getjobid(dataSB, dataSize)

        JobId = dataSB.ToString


        ' The request holds only the event id, job id and hospital number.
        Dim SendData1 As String = New JObject From {
                {"eventId", 310},
                {"jobId", JobId},
                {"hospitalNo", modCommon.WKSREC(modCommon.WSREC.ARSaup).Yoyangno}
                }.ToString()

        dataSize = Encoding.GetEncoding(949).GetByteCount(SendData1)


        Dim SendData As New StringBuilder(2048)

        SendData.Append(SendData1)

        Dim RspnData As New StringBuilder(2048)
        Dim DataSize1 As Integer = 2048


        Try
            modGDApi.gdl_sendrequestparam(SendData, dataSize, RspnData, DataSize1)
            ' A failed send, a reply that is not valid JSON or a priceAmt that does not convert to
            ' Integer all end in the Catch and return False.
            Dim resJson As JObject = JObject.Parse(RspnData.ToString)

            ' The token is converted to text and compared with "True", so a JSON boolean true
            ' passes. A missing "active" token gives False.
            If resJson.SelectToken("active") = "True" Then
                ' priceAmt is changed only on this path, so on a False result the caller's value
                ' stays as it was.
                priceAmt = resJson.SelectToken("priceAmt")
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Decodes the bytes as UTF-16 little-endian.
    ''' </summary>
    Function UnicodeBytesToString(ByVal bytes As Byte()) As String
        Return Encoding.Unicode.GetString(bytes)
    End Function

    ''' <summary>
    ''' Reads a zero-terminated byte string from native memory and decodes it as EUC-KR.
    ''' </summary>
    Public Function ConvertPtrToString(native As IntPtr) As String

        Dim count As Integer = 0

        ' Counts bytes up to the terminating zero. If the first byte is zero, count stays 0, the
        ' array below is empty and the result is "".
        While Marshal.ReadByte(native, count) <> 0
            count += 1
        End While

        Dim bytes As Byte() = New Byte(count - 1) {}

        Marshal.Copy(native, bytes, 0, count)

        Return System.Text.Encoding.GetEncoding("EUC-KR").GetString(bytes)

    End Function

    ''' <summary>
    ''' Returns doctor_kwamok for a doctor code, or "" when none is valid today.
    ''' </summary>
    Function kwamokSeek(jinchal As String) As String

        Dim query As String
        Dim dtDoctor As DataTable

        ' A row is valid when it started on or before today and either has no stop date (empty
        ' doctor_jungji) or stops today or later. Newest doctor_ymd first means the latest valid
        ' entry is used.
        query = String.Format(" SELECT doctor_kwamok FROM doctor 
                 WHERE doctor_code = '{0}' 
                 AND (( doctor_jungji = '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') )
                 OR ( doctor_jungji <> '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') 
                 AND doctor_jungji >=  DATE_FORMAT(now(), '%Y%m%d') )) 
                 ORDER BY doctor_ymd DESC ", SqlEscape(jinchal))
        dtDoctor = modCommon.My_SELECT(modCommon.myCon, query, modCommon.WSREC.DBDir)

        If dtDoctor.Rows.Count <> 0 Then
            kwamokSeek = dtDoctor.Rows(0)("doctor_kwamok")
        Else
            kwamokSeek = ""
        End If

    End Function

    ''' <summary>
    ''' Same validity filter as kwamokSeek, returning the trimmed doctor_saup or "01" when no valid
    ''' row exists.
    ''' </summary>
    Function JinchalSaupSeek(ByVal Jinchal As String, ByVal Ymd As String) As String
        Dim query As String
        Dim dtDoctor As DataTable

        query = String.Format(" SELECT doctor_saup FROM doctor 
                 WHERE doctor_code = '{0}'
                 AND (( doctor_jungji = '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') ) 
                 OR ( doctor_jungji <> '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d')
                 AND doctor_jungji >=  DATE_FORMAT(now(), '%Y%m%d')))
                 ORDER BY doctor_ymd DESC ", SqlEscape(Jinchal))

        dtDoctor = modCommon.My_SELECT(modCommon.myCon, query, modCommon.WSREC.DBDir)

        If dtDoctor.Rows.Count = 0 Then
            JinchalSaupSeek = "01"
        Else
            JinchalSaupSeek = Trim(dtDoctor.Rows(0)("doctor_saup"))
        End If
    End Function

    ''' <summary>
    ''' Returns True when the chart has an admission begun on or before Ymd that is either not of
    ''' gubun "2" or has it_teymd on or after Ymd. Ibymd is written only when True.
    ''' </summary>
    Function ibwonIngSeek(ByVal Chart As String, ByVal Ymd As String, ByRef Ibymd As String) As Boolean
        Dim myQuery As String
        Dim Dt_IT As DataTable

        ' Dates are compared as text, which orders correctly only for fixed-width yyyyMMdd values.
        myQuery = String.Format(" SELECT it_ibymd FROM it
                 WHERE it_chart = '{0}' 
                 AND it_ibymd <= '{1}' 
                 and (it_gubun <> '2' OR (it_gubun = '2' AND it_teymd >= '{2}' ))", SqlEscape(Chart), SqlEscape(Ymd), SqlEscape(Ymd))

        Dt_IT = modCommon.My_SELECT(modCommon.myCon, myQuery, modCommon.WSREC.DBDir)
        If Dt_IT.Rows.Count = 0 Then
            ibwonIngSeek = False
        Else
            Ibymd = Trim(Dt_IT.Rows(0)("it_ibymd") & "")
            ibwonIngSeek = True
        End If
    End Function
    ''' <summary>
    ''' Finds a doctor_code from a full department code and a license number, the same license value
    ''' doctorInfo returns as its second field.
    ''' </summary>
    Function JinryoSeek(deptCode As String, doctorCode As String)
        Dim date1 As String
        Dim Dt_Seek As DataTable
        Dim myQuery As String

        date1 = Format(DateTime.Now, "yyyyMMdd")

        myQuery = " SELECT a.doctor_code, a.doctor_kwamok, a.doctor_meonheo, a.doctor_myung, a.doctor_name, a.doctor_jungji, a.doctor_etc7, b.kt_code, b.kt_myung "

        ' doctor_kwamok is matched to characters 3 and 4 of kt_code, so deptCode "1601" matches
        ' doctors with kwamok "01". Only codes beginning with "16" qualify.
        myQuery = myQuery & " FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) and LEFT(kt_code, 2) = '16' AND kt_code = '" & SqlEscape(deptCode) & "' AND doctor_meonheo = '" & SqlEscape(doctorCode) & "' "

        myQuery = myQuery & " AND (( doctor_jungji = '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') ) OR ( doctor_jungji <> '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') AND doctor_jungji >=  DATE_FORMAT(now(), '%Y%m%d')))"

        ' Doctors with doctor_etc3 of '1' are excluded. Among several matches, the lowest
        ' doctor_code is returned.
        myQuery = myQuery & " AND doctor_etc3 <> '1' ORDER BY doctor_code ASC, doctor_ymd DESC "

        Dt_Seek = modCommon.My_SELECT(modCommon.myCon, myQuery, modCommon.WSREC.DBDir)

        If Dt_Seek.Rows.Count <> 0 Then
            JinryoSeek = Dt_Seek.Rows(0)("doctor_code")
            Return JinryoSeek
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the bh_yuhyung of the chart's row with the latest bh_chymd, or "" when there is none
    ''' or it is null.
    ''' </summary>
    Function yuhyungSeek(chart As String) As String
        Dim myQuery As String
        Dim Dt_Seek As DataTable

        myQuery = String.Format(" SELECT bh_yuhyung FROM bh 
                 WHERE bh_chart = '{0}'
                 ORDER BY bh_chymd DESC LIMIT 1", SqlEscape(chart))

        Dt_Seek = modCommon.My_SELECT(modCommon.myCon, myQuery, modCommon.WSREC.DBDir)

        If Dt_Seek.Rows.Count <> 0 Then
            yuhyungSeek = Trim(Dt_Seek.Rows(0)("bh_yuhyung") & "")
        Else
            yuhyungSeek = ""
        End If

    End Function

    ''' <summary>
    ''' Prefixes "16" to the argument before lookup, so "01" searches kt_code "1601". Returns ""
    ''' when no row matches.
    ''' </summary>
    Function ktNameConv(jdetc1 As String) As String
        Dim myQuery As String
        Dim Dt_Seek As DataTable

        myQuery = String.Format(" SELECT kt_myung FROM kt where kt_code = '16{0}'", SqlEscape(jdetc1))

        Dt_Seek = modCommon.My_SELECT(modCommon.myCon, myQuery, modCommon.WSREC.DBDir)

        If Dt_Seek.Rows.Count <> 0 Then
            ktNameConv = Dt_Seek.Rows(0)("kt_myung")
        Else
            ktNameConv = ""
        End If

    End Function
    ''' <summary>
    ''' Packs four fields of the doctor valid today into one comma-joined string that GDSequenceChg
    ''' splits by position: room name, license, doctor name, department.
    ''' </summary>
    Function doctorInfo(doctorCode As String) As String
        Dim myQuery As String
        Dim Dt_Seek As DataTable

        myQuery = String.Format(" SELECT doctor_myung, doctor_meonheo, doctor_name, doctor_kwamok FROM doctor 
                WHERE ((doctor_jungji = '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d')) 
                OR (doctor_jungji <> '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') 
                AND doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d'))) 
                AND doctor_etc3 <> '1'
                AND doctor_code = '{0}'
                order by doctor_code ", SqlEscape(doctorCode))

        Dt_Seek = modCommon.My_SELECT(modCommon.myCon, myQuery, modCommon.WSREC.DBDir)

        If Dt_Seek.Rows.Count <> 0 Then
            Dim roomNm As String = Dt_Seek.Rows(0)("doctor_myung")
            Dim licenseNo As String = Dt_Seek.Rows(0)("doctor_meonheo")
            Dim doctorNm As String = Dt_Seek.Rows(0)("doctor_name")
            Dim deptCode As String = Dt_Seek.Rows(0)("doctor_kwamok")
            doctorInfo = roomNm & "," & licenseNo & "," & doctorNm & "," & deptCode
        Else
            ' The same four fields, empty, so that callers may read each of them.
            doctorInfo = ",,,"
        End If

    End Function



End Class
