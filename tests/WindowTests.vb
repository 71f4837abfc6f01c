Imports System.Text
Imports System.Threading

Public Class WindowTests
    ''' <summary>
    ''' Only the top-left pixel is compared, so any two pictures that share that pixel count as the
    ''' same.
    ''' </summary>
    Private Shared Function SamePicture(expected As Image, shown As Image) As Boolean
        Return CType(expected, Bitmap).GetPixel(0, 0) = CType(shown, Bitmap).GetPixel(0, 0)
    End Function

    <Fact>
    Public Sub StartSendsTheActiveRoomsAndAQueueForEachAndTheMenuCloses()
        Reset()
        ' Doctor 03 has a stop date in doctor_jungji, and the test expects only rooms 01 and 02 to
        ' be sent.
        Row("doctor", "doctor_code", "03", "doctor_kwamok", "01", "doctor_meonheo", "33333", "doctor_myung", "내과2",
            "doctor_name", "박의사", "doctor_ymd", "20200101", "doctor_jungji", "20210101", "doctor_saup", "01")
        OnWindowThread(
            Sub()
                Dim window = StartWindow()
                Dim rooms = SentOne(300)("list").Select(Function(r) $"{r("roomCode")}/{r("deptCode")}/{r("doctrCode")}")
                Assert.Equal({"01/7/11111", "02/11/22222"}, rooms)
                Assert.Equal({"01", "02"}, Sent(104).Select(Function(j) CStr(j("roomCode"))))
                ' Reset dropped gdsenddata, so finding it here shows that starting the window
                ' creates it.
                Assert.Equal("1", Value("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = 'cs2002' AND table_name = 'gdsenddata'"))
                Assert.True(SamePicture(Global.selriNia.My.Resources.con_o, window.pb_con.Image))
                Assert.Equal(Date.Now.ToString("yyyy-MM-dd"), window.lblNowTime.Text)
                window.종료ToolStripMenuItem.PerformClick()
                Assert.True(window.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub FailedConnectShowsTheWindowOnTopAndReconnectConnects()
        ' Without the bridge folder the connect fails. The window then shows normal and on top
        ' with the con_x1 picture. Creating the folder and clicking Connect sends both rooms.
        Reset(makeBridge:=False)
        OnWindowThread(
            Sub()
                Dim window = StartWindow()
                Try
                    Assert.Equal(FormWindowState.Normal, window.WindowState)
                    Assert.True(window.TopMost)
                    Assert.True(SamePicture(Global.selriNia.My.Resources.con_x1, window.pb_con.Image))
                    Assert.Empty(Sent(300))
                    Directory.CreateDirectory(Bridge)
                    window.btnConnect.PerformClick()
                    Assert.Equal(2, SentOne(300)("list").Count)
                    Assert.True(SamePicture(Global.selriNia.My.Resources.con_o, window.pb_con.Image))
                Finally
                    ' StartWindow picks the single open frmGDbroker, so every window test closes
                    ' its window before the next one runs on the shared thread.
                    window.Close()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub ARequestInTheBridgeFolderIsAnsweredOnTheWindowThread()
        Reset()
        OnWindowThread(
            Sub()
                Dim window = StartWindow()
                Try
                    Dim request = New JObject From {{"eventId", 0}, {"jobId", "svc-1"}, {"cellphone", "01012345678"}}
                    ' The request is written under a temporary name and then renamed, so the
                    ' folder only ever shows a complete 001.json.
                    File.WriteAllBytes(Path.Combine(Bridge, "in", ".request"), Encoding.GetEncoding(949).GetBytes(request.ToString))
                    File.Move(Path.Combine(Bridge, "in", ".request"), Path.Combine(Bridge, "in", "001.json"))
                    Dim deadline = Date.Now.AddSeconds(10)
                    While File.Exists(Path.Combine(Bridge, "in", "001.json")) AndAlso Date.Now < deadline
                        Thread.Sleep(20)
                    End While
                    ' The reply is posted to this thread, which is still busy in the test. Nothing
                    ' goes out until Pump runs its messages.
                    Thread.Sleep(200)
                    Assert.Empty(Sent(1))
                    Pump(Function() Sent(1).Any())
                    Dim reply = SentOne(1)
                    Assert.Equal("svc-1", CStr(reply("jobId")))
                    Assert.Equal(Chart, CStr(reply("result")("patntList")(0)("patntChartId")))
                Finally
                    window.Close()
                End Try
            End Sub)
    End Sub
End Class
