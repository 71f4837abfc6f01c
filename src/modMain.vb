Imports pelnodexVarSetup.clsVarSetup

''' <summary>
''' The start: the broker shows its window, whose Load connects to the booking service; the
''' program runs while that window is open.
''' </summary>
Module modMain
    Sub Main()
        Dim broker As New clsGDbroker
        broker.GDbrokerShow(New userRecord, broker)
        If Application.OpenForms.Count > 0 Then
            Dim window As frmGDbroker = Application.OpenForms(0)
            Application.Run(window)
            ' Under Mono the tray icon outlives its closed window, and its finalizer reaches for
            ' the display after it is gone, so the program would not end: it is hidden here.
            window.NotifyIcon1.Visible = False
        End If
    End Sub
End Module
