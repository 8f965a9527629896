' Does the host application's part: joins RemoteControl to the instrument server stand-in, publishes
' it over TCP on 127.0.0.1, and answers its host-side events.

Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports System.Threading
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
Imports Agilent.RALVITRA.Ag86038x.RemoteServices

Module Program

    ''' <summary>
    ''' The one instrument server shared by rc, by the handlers below and by RunSweep. Keeping it at
    ''' module level lets every lambda reach the same object without capturing locals.
    ''' </summary>
    Private ReadOnly server As New Agilent.RALVITRA.Ag86038x.InstrumentServer.InstrumentServer
    Private ReadOnly rc As New RemoteControl With {.InstrumentServer = server, .ServerMachineName = Environment.MachineName}

    Sub Main(ByVal args As String())
        ' The port comes from the first command-line argument, otherwise 8086. A non-numeric
        ' argument makes CInt throw InvalidCastException, which ends the program before any
        ' channel is registered.
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8086)
        Dim properties As New Hashtable From {{"port", port}, {"bindTo", "127.0.0.1"}}
        ' At TypeFilterLevel.Full the binary formatter accepts delegates and object references
        ' sent by clients. At the default Low level, remoting refuses them when they are passed as
        ' arguments.
        Dim formatter As New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full}
        ' The channel is registered before rc is published and before any client can call it.
        ChannelServices.RegisterChannel(New TcpChannel(properties, New BinaryClientFormatterSinkProvider, formatter), False)

        ' Only this connection event replies: right after logging, it sends
        ' ConnectedStatusNotify(True) back through rc.
        AddHandler rc.ClientConnected, Sub(name, version)
                                           Show("ClientConnected", name, version)
                                           rc.ConnectedStatusNotify(True)
                                       End Sub
        ' Handlers that only call Show log the event and do nothing else.
        AddHandler rc.ClientDisconnected, Sub() Show("ClientDisconnected")
        AddHandler rc.ConnectionCheck, Sub() Show("ConnectionCheck")
        AddHandler rc.AnnounceRemote, Sub(remote) Show("AnnounceRemote", remote)
        AddHandler rc.StartSweep, AddressOf RunSweep
        AddHandler rc.StartLengthMeasurement, Sub() Show("StartLengthMeasurement")
        ' Normalization runs on the server at once. RunNormalization fills both ports' data from
        ' the current measurement settings, then revalidates it.
        AddHandler rc.StartNormalization, Sub()
                                              Show("StartNormalization")
                                              server.RunNormalization()
                                          End Sub
        AddHandler rc.AbortMeasurement, Sub() Show("AbortMeasurement")
        ' Preset has nothing to do here, so only the complete status is reported and no starting
        ' status comes first.
        AddHandler rc.Preset, Sub()
                                  Show("Preset")
                                  rc.PresetProgressNotify(ODACommon.enumStatus.complete)
                              End Sub
        ' Progress brackets the state change: starting is sent before LambdaZero is set and
        ' complete after it.
        AddHandler rc.ForceLambdaZero, Sub()
                                           Show("ForceLambdaZero")
                                           rc.LambdaZeroProgressNotify(ODACommon.enumStatus.starting)
                                           server.LambdaZero = True
                                           rc.LambdaZeroProgressNotify(ODACommon.enumStatus.complete)
                                       End Sub
        AddHandler rc.ModBias, Sub() Show("ModBias")
        AddHandler rc.Print, Sub() Show("Print")
        AddHandler rc.DriftMonitor, Sub() Show("DriftMonitor")
        AddHandler rc.ToggleMode, Sub(mode) Show("ToggleMode", mode)
        AddHandler rc.AutoScale, Sub(enabled) Show("AutoScale", enabled)
        AddHandler rc.DefineTrace, Sub(graph, trace, tracePort, measurementType) Show("DefineTrace", graph, trace, tracePort, measurementType)
        ' These wait in RemoteControl until the host's UI is done with them.
        AddHandler rc.LaserState, Sub(state) UIDone("LaserState", state)
        AddHandler rc.Recall, Sub(filename) UIDone("Recall", filename)
        AddHandler rc.Save, Sub(filename) UIDone("Save", filename)
        AddHandler rc.FileExport, Sub(filename) UIDone("FileExport", filename)
        AddHandler rc.FileExportEnviron, Sub(filename) UIDone("FileExportEnviron", filename)
        ' The message is logged to the console and also appended to the server's status log, which
        ' stamps it with the current time.
        AddHandler rc.NewStatusLogMsgEvent, Sub(summary, details, messageType)
                                                Show("NewStatusLogMsgEvent", summary, details, messageType)
                                                server.AddStatusEntry(summary, details, messageType)
                                            End Sub
        ' A rejected setting arrives as an exception. Its message becomes a Warning entry under
        ' the fixed summary "Setting rejected".
        AddHandler rc.NewStatusLogEvent, Sub(exc)
                                             Show("NewStatusLogEvent", exc.Message)
                                             server.AddStatusEntry("Setting rejected", exc.Message, EventLogEntryType.Warning)
                                         End Sub

        ' Publishes the existing rc instance under the URI "RemoteControl". Every handler is
        ' attached before this call, so no client request can arrive at an instance that has no
        ' handlers yet.
        RemotingServices.Marshal(rc, "RemoteControl")
        Console.WriteLine("Published at tcp://127.0.0.1:" & port & "/RemoteControl; Ctrl+C stops.")
        ' Remoting calls are served on the channel's own threads. Sleeping forever keeps the
        ' process, and so the published object, alive until Ctrl+C ends it.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Prints the event name with its arguments joined by ", ". For example, Show("AutoScale",
    ''' True) prints "AutoScale(True)", and a call with no arguments prints "Name()".
    ''' </summary>
    Private Sub Show(ByVal name As String, ByVal ParamArray args As Object())
        Console.WriteLine(name & "(" & String.Join(", ", args) & ")")
    End Sub

    Private Sub UIDone(ByVal name As String, ByVal arg As Object)
        Show(name, arg)
        ' The flag is cleared last, after the console line is written, for the events that wait in
        ' RemoteControl.
        rc.BlockUntilUIDone = False
    End Sub

    ' Runs a measurement on the stand-in and reports its progress to the clients.
    Private Sub RunSweep()
        Show("StartSweep")
        rc.TriggerProgressNotify(ODACommon.enumStatus.starting, ODACommon.enumAcquisitionMode.na_UNSET)
        rc.SweepProgressNotify(ODACommon.enumStatus.starting, ODACommon.enumTestType.ss_UNSET, ODACommon.enumAcquisitionMode.na_UNSET)
        ' The server reads triggering while the measurement runs and goes back to idle before the
        ' complete notices go out.
        server.InstrumentState = ODACommon.eInstrumentStatus.triggering
        server.RunMeasurement()
        ' The index of the last point comes from port 1's GD trace. With the default settings
        ' (standard mode, 1530 to 1570 with a 0.1 step), Grid gives floor(round(40 / 0.1, 6)) + 1
        ' = 401 points, so lastIndex is 400.
        Dim lastIndex As Integer = server.MeasState.MeasurementObj.Results.Port1.GD.RawData.Length - 1
        ' The same index is sent for both ports because RunMeasurement fills port 1 and port 2
        ' with the same point count.
        rc.NewDataUpdateNotify(lastIndex, lastIndex, ODACommon.enumLaserMode.dummyConstUNSET, ODACommon.enumAcquisitionMode.na_UNSET)
        server.InstrumentState = ODACommon.eInstrumentStatus.idle
        rc.TriggerProgressNotify(ODACommon.enumStatus.complete, ODACommon.enumAcquisitionMode.na_UNSET)
        rc.SweepProgressNotify(ODACommon.enumStatus.complete, ODACommon.enumTestType.ss_UNSET, ODACommon.enumAcquisitionMode.na_UNSET)
    End Sub

End Module
