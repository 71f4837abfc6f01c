Public Class DeptCodeTests
    ''' <summary>Every chart department code goes to the service and back; 1689 shares 57 with 1680.</summary>
    <Fact>
    Public Sub MapsBothWaysAndKnowsNoOtherCode()
        Dim broker As New clsGDbroker
        Dim known = 0
        For code = 1600 To 1699
            Dim service = broker.deptCodeToGoodoc(CStr(code))
            If service Is Nothing Then Continue For
            known += 1
            Assert.Equal(If(code = 1689, "1680", CStr(code)), broker.deptCodeToChart(service))
        Next
        Assert.Equal(48, known)
        Assert.Null(broker.deptCodeToGoodoc("01"))
        Assert.Null(broker.deptCodeToChart("99"))
    End Sub
End Class
