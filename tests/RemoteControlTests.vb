Imports System.Threading
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
Imports Agilent.RALVITRA.Ag86038x.RemoteServices
Imports Xunit

Public Class RemoteControlTests

    ' A RemoteControl joined to the instrument server stand-in, as the host sets it up.
    Private ReadOnly rc As New RemoteControl With {.InstrumentServer = New Agilent.RALVITRA.Ag86038x.InstrumentServer.InstrumentServer}

    <Fact>
    Public Sub SweepProgressReachesAConnectedClient()
        Dim received As Object() = Nothing
        Dim done As New ManualResetEvent(False)
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus)
                                         received = New Object() {progress, testType, triggerMode, bogus}
                                         done.Set()
                                     End Sub
        rc.ConnectedStatusNotify(True)
        rc.SweepProgressNotify(ODACommon.enumStatus.complete, ODACommon.enumTestType.ss_UNSET, ODACommon.enumAcquisitionMode.na_UNSET)
        Assert.True(done.WaitOne(5000))
        Assert.Equal(New Object() {CInt(ODACommon.enumStatus.complete), 0, 0, False}, received)
    End Sub

End Class
