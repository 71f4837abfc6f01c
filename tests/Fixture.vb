Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Newtonsoft.Json
Imports pelnodexModCommon.modCommon
Imports pelnodexVarSetup.clsVarSetup

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the chart database and the bridge folder, emptied before each test and
''' laid with a small clinic, and what the bridge was handed to send.
''' </summary>
Module Fixture
    Public ReadOnly Bridge As String = Path.Combine(Environment.CurrentDirectory, "gdbridge")
    Public ReadOnly Today As String = Date.Now.ToString("yyyyMMdd")
    Public Const Chart As String = "00000001"
    Public Const Jumin As String = "9001011234567"

    ''' <summary>
    ''' Empties the tables and the bridge folder, then lays two active rooms (01 내과 of department
    ''' 1601, 02 정형외과 of 1605) and patient 00000001 with an insurance row.
    ''' </summary>
    Sub Reset(Optional makeBridge As Boolean = True)
        If Directory.Exists(Bridge) Then Directory.Delete(Bridge, True)
        If makeBridge Then Directory.CreateDirectory(Bridge)
        Directory.CreateDirectory(Path.Combine(BasePath, "gdErrLog"))
        For Each table In {"wj", "wjlog", "bh", "bhlog", "jd", "yk", "it", "doctor", "kt"}
            Exec("DELETE FROM " & table)
        Next
        Exec("DROP TABLE IF EXISTS gdsenddata")
        Row("kt", "kt_code", "1601", "kt_myung", "내과")
        Row("kt", "kt_code", "1605", "kt_myung", "정형외과")
        Row("doctor", "doctor_code", "01", "doctor_kwamok", "01", "doctor_meonheo", "11111", "doctor_myung", "내과1",
            "doctor_name", "김의사", "doctor_ymd", "20200101", "doctor_saup", "01")
        Row("doctor", "doctor_code", "02", "doctor_kwamok", "05", "doctor_meonheo", "22222", "doctor_myung", "정형1",
            "doctor_name", "이의사", "doctor_ymd", "20200101", "doctor_saup", "01")
        Patient(Chart, "010-1234-5678", Jumin, "wj_suname", "홍길동", "wj_sex", "M", "wj_birthday", "19900101", "wj_juso", "서울")
    End Sub

    ''' <summary>
    ''' A patient seen today, with the resident number encrypted as the chart program stores it, more
    ''' columns from pairs, and an insurance row of type 01.
    ''' </summary>
    Sub Patient(chartNo As String, cellphone As String, residentNo As String, ParamArray pairs() As String)
        Row("wj", {"wj_chart", chartNo, "wj_hptel", cellphone, "wj_lymd", Today}.Concat(pairs).ToArray())
        Exec("UPDATE wj SET wj_jumin = hex(aes_encrypt(@p0, 'YOUR_AES_KEY')) WHERE wj_chart = @p1", residentNo, chartNo)
        Exec("INSERT INTO bh (bh_wjauto, bh_chart, bh_chymd, bh_yuhyung) SELECT wj_auto, wj_chart, '20240101', '01' FROM wj WHERE wj_chart = @p0", chartNo)
    End Sub

    ''' <summary>A request of the service as JSON text, from name and value pairs.</summary>
    Function Request(eventId As Integer, ParamArray pairs() As Object) As String
        Dim json As New JObject From {{"eventId", eventId}}
        For i = 0 To pairs.Length - 1 Step 2
            json.Add(New JProperty(CStr(pairs(i)), pairs(i + 1)))
        Next
        Return json.ToString
    End Function

    ''' <summary>Inserts one row from column and value pairs; the values go in as parameters.</summary>
    Sub Row(table As String, ParamArray pairs() As String)
        Dim columns = Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i)).ToArray()
        Exec(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, String.Join(", ", columns),
                           String.Join(", ", columns.Select(Function(c, i) "@p" & i))),
             Enumerable.Range(0, columns.Length).Select(Function(i) pairs(2 * i + 1)).ToArray())
    End Sub

    Function Exec(sql As String, ParamArray values() As Object) As Integer
        Return Command(myCon, sql, "cs2002", values).ExecuteNonQuery()
    End Function

    ''' <summary>The first column of the first row, as text; Nothing when there is no row.</summary>
    Function Value(sql As String, ParamArray values() As Object) As String
        Return Fields(sql, values).FirstOrDefault()
    End Function

    ''' <summary>The columns of the first row, as text; empty when there is no row.</summary>
    Function Fields(sql As String, ParamArray values() As Object) As String()
        Using reader = Command(myCon, sql, "cs2002", values).ExecuteReader()
            If Not reader.Read() Then Return {}
            Return Enumerable.Range(0, reader.FieldCount).Select(Function(i) CStr(reader(i))).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' What the program handed the bridge to send, in order; only eventId's when given. Dates stay
    ''' text as they were sent.
    ''' </summary>
    Function Sent(Optional eventId As Integer = -1) As List(Of JObject)
        Dim folder = Path.Combine(Bridge, "out")
        If Not Directory.Exists(folder) Then Return New List(Of JObject)
        Return Directory.GetFiles(folder).OrderBy(Function(f) f).
            Select(Function(f) JsonConvert.DeserializeObject(Of JObject)(File.ReadAllText(f), New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})).
            Where(Function(j) eventId = -1 OrElse CInt(j("eventId")) = eventId).ToList()
    End Function

    ''' <summary>The named fields of a message, as text.</summary>
    Function Picked(json As JToken, ParamArray names() As String) As String()
        Return names.Select(Function(n) CStr(json(n))).ToArray()
    End Function

    ''' <summary>The one message of eventId that was sent.</summary>
    Function SentOne(eventId As Integer) As JObject
        Return Assert.Single(Sent(eventId))
    End Function

    Private ReadOnly WindowWork As New BlockingCollection(Of Action)
    Private WindowThread As Thread

    ''' <summary>
    ''' Runs a test of the window on the one thread kept for windows, as the program's main thread:
    ''' WinForms gives it its synchronization context, and Mono posts every callback to the first
    ''' thread that used WinForms.
    ''' </summary>
    Sub OnWindowThread(body As Action)
        If WindowThread Is Nothing Then
            WindowThread = New Thread(Sub()
                                          For Each work In WindowWork.GetConsumingEnumerable()
                                              work()
                                          Next
                                      End Sub) With {.IsBackground = True}
            WindowThread.SetApartmentState(ApartmentState.STA)
            WindowThread.Start()
        End If
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim
            WindowWork.Add(Sub()
                               Try
                                   body()
                               Catch ex As Exception
                                   failure = ex
                               End Try
                               done.Set()
                           End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Starts the program as Sub Main does and hands back its window.</summary>
    Function StartWindow() As frmGDbroker
        Dim broker As New clsGDbroker
        broker.GDbrokerShow(New userRecord, broker)
        Return Application.OpenForms.OfType(Of frmGDbroker).Single()
    End Function

    ''' <summary>Runs the window's messages until done or ten seconds have passed.</summary>
    Sub Pump(done As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(10)
        While Not done() AndAlso Date.Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub
End Module
