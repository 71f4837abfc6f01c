Imports pelnodexVarSetup.clsVarSetup

''' <summary>
''' The start: the broker shows its window, whose Load connects to the booking service; the
''' program runs while that window is open.
''' </summary>
Module modMain
    Sub Main()
        Dim broker As New clsGDbroker
        broker.GDbrokerShow(New userRecord, broker)
        If Application.OpenForms.Count > 0 Then Application.Run(Application.OpenForms(0))
    End Sub
End Module
