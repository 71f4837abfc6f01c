' Tray form that runs broker work only when the PC setting is "Y". On load it makes sure the
' gdsenddata table exists, may auto-start a polling timer, and passes send setup and periodic
' confirmation to the clsGDbroker object. pb_con shows the failure image when auto-start throws or
' auto-registration is off.
Imports pelnodexModCommon.modCommon
Imports pelnodexVarSetup.clsVarSetup
Public Class frmGDbroker
    Friend cUsrR As userRecord = New userRecord
    Public myCon
    Public clsGDbroker As clsGDbroker
    Dim ConO As Image = My.Resources.con_o
    Dim ConX As Image = My.Resources.con_x1
    Dim FirstOpen As Boolean
    Private Sub frmGDbroker_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Runs first, so the table exists before any broker call or timer tick below.
        GDsendDataCreate()
        NotifyIcon1.Icon = My.Resources.goodoc
        lblNowTime.Text = Format(DateTime.Now, "yyyy-MM-dd")

        ' The same "Y" check guards the button and every timer tick, so a PC without the flag
        ' never starts the timer.
        If WSREC.DdocdocUsePC = "Y" Then
            If UCase(WSREC.AutoRegist) Then
                ' Auto-start happens only when the interlock setting is "1". Otherwise the timer
                ' stays off until btnConnect is clicked.
                If WSREC.ARinterlockP = "1" Then
                    Try
                        gdTimer.Start()
                        clsGDbroker.initSend()
                    Catch ex As Exception
                        pb_con.Image = ConX
                    End Try

                End If
            Else
                pb_con.Image = ConX
            End If
            FirstOpen = True
            ' Runs for every enabled PC, whether auto-start was skipped, failed or succeeded.
            clsGDbroker.initGDSC()
        End If

    End Sub

    Private Sub NotifyIcon1_MouseUp(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseUp
        If e.Button = MouseButtons.Right Then
            ' The form is shown and activated before the menu opens, so a hidden tray window comes
            ' up on right-click.
            Me.Show()
            Me.Activate()
            MenuStrip.Show(Cursor.Position)
        End If
    End Sub

    Private Sub 종료ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 종료ToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        If WSREC.DdocdocUsePC = "Y" Then
            ' Repeats the auto-start steps from Load without a Try, so an exception from initSend
            ' is not caught here.
            gdTimer.Start()
            clsGDbroker.initSend()
        End If

    End Sub

    Private Sub gdTimer_Tick(sender As Object, e As EventArgs) Handles gdTimer.Tick
        If WSREC.DdocdocUsePC = "Y" Then
            ' Each tick hands confirmation to the broker object. The interval comes from the
            ' timer's designer settings.
            clsGDbroker.gdSendDataConfirm()
        End If

    End Sub


End Class
