Imports System.Collections.Concurrent
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Threading
Imports Agilent.RALVITRA.Ag86038x.Framework.Common
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon
Imports Agilent.RALVITRA.Ag86038x.RemoteServices
Imports Server = Agilent.RALVITRA.Ag86038x.InstrumentServer
Imports Xunit

Public Class RemoteControlTests

    ' A RemoteControl joined to the instrument server stand-in, as the host sets it up.
    Private ReadOnly server As New Server.InstrumentServer
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test starts with its own
    ''' server, RemoteControl and empty log. The starting settings the tests rely on, such as 1530
    ''' to 1570 in 0.1 steps, are those of a fresh pair.
    ''' </summary>
    Private ReadOnly rc As New RemoteControl With {.InstrumentServer = server}
    ''' <summary>
    ''' A concurrent queue because handlers may enqueue from pool threads while the test thread
    ''' reads. It enumerates in enqueue order, which the sequence assertions compare against.
    ''' </summary>
    Private ReadOnly log As New ConcurrentQueue(Of String)

    Private Sub Record(ByVal name As String, ByVal ParamArray args As Object())
        ' String.Join calls ToString on each argument, so an enum passed as an enum prints its
        ' name while a value the event carries as a number prints digits. Record("Sweep", 1, 0, 0,
        ' False) gives "Sweep(1, 0, 0, False)", and a call with no arguments gives
        ' "ConnectionCheck()".
        log.Enqueue(name & "(" & String.Join(", ", args) & ")")
    End Sub

    ' Client events are sent on other threads, so these wait a while for the outcome.
    Private Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
        ' Polls every 10 ms for up to 5 s of wall-clock time, then checks once more, so a
        ' condition that turns true right at the deadline still passes. False comes back only
        ' after the whole wait.
        Dim deadline As Date = Now.AddSeconds(5)
        Do Until condition() OrElse Now > deadline
            Thread.Sleep(10)
        Loop
        Return condition()
    End Function

    Private Function Logged(ByVal entry As String) As Boolean
        ' Matches whole entries exactly, so argument text and order must agree with Record's
        ' format.
        Return Eventually(Function() log.Contains(entry))
    End Function

    ''' <summary>
    ''' The progress arrives as 1, 0, 0 although enum members were passed, so the client event
    ''' carries these values as numbers.
    ''' </summary>
    <Fact>
    Public Sub SweepProgressReachesAConnectedClient()
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus) Record("Sweep", progress, testType, triggerMode, bogus)
        rc.ConnectedStatusNotify(True)
        rc.SweepProgressNotify(enumStatus.complete, enumTestType.ss_UNSET, enumAcquisitionMode.na_UNSET)
        Assert.True(Logged("Sweep(1, 0, 0, False)"))
    End Sub

    <Fact>
    Public Sub PublishedObjectIsReachedThroughAProxyAndNeverExpires()
        rc.ProductName = "Remote services"
        rc.ServerMachineName = "instrument"
        ' Port 0 lets the system pick a free port, and bindTo keeps the listener on loopback. The
        ' actual port is read back from the channel's URL for the published object.
        Dim channel As New TcpChannel(New Hashtable From {{"port", 0}, {"bindTo", "127.0.0.1"}}, Nothing, Nothing)
        ' Channels are registered for the whole process, which is why the Finally block
        ' unregisters this one. False asks for no channel security.
        ChannelServices.RegisterChannel(channel, False)
        Try
            ' Marshal publishes this same instance under the URI, so calls through the proxy reach
            ' rc and its server, as the XAxisStart check shows.
            RemotingServices.Marshal(rc, "RemoteControl")
            Dim port As Integer = New Uri(channel.GetUrlsForUri("RemoteControl")(0)).Port
            Dim proxy = CType(Activator.GetObject(GetType(RemoteControl), "tcp://127.0.0.1:" & port & "/RemoteControl"), RemoteControl)
            ' Property reads go over TCP to rc and return the values set before publishing.
            Assert.Equal({"Remote services", "instrument"}, {proxy.ProductName, proxy.ServerMachineName})
            proxy.MeasurementStart = 1540
            Assert.Equal(1540, server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart)
            ' In .NET Remoting a null lease from InitializeLifetimeService means the published
            ' object never expires, so a long client session keeps its object.
            Assert.Null(rc.InitializeLifetimeService())
        Finally
            ' Disconnecting and unregistering here lets a later test publish and register again in
            ' the same process.
            RemotingServices.Disconnect(rc)
            ChannelServices.UnregisterChannel(channel)
        End Try
    End Sub

    ''' <summary>
    ''' The log is compared right after the calls, without Eventually, so these four host events are
    ''' expected to be raised synchronously.
    ''' </summary>
    <Fact>
    Public Sub ClientSessionConnectsAndDisconnects()
        ' The handler reads ClientMachineName and RemoteSWVersionNumber, so its entry shows both
        ' are stored before ClientConnected is raised.
        AddHandler rc.ClientConnected, Sub(name, version) Record("ClientConnected", name, version, rc.ClientMachineName, rc.RemoteSWVersionNumber)
        AddHandler rc.ConnectedEvt, Sub(connected, bogus) Record("ConnectedEvt", connected, bogus)
        AddHandler rc.ConnectionCheck, Sub() Record("ConnectionCheck")
        AddHandler rc.ClientDisconnected, Sub() Record("ClientDisconnected", rc.RemoteMode, rc.Connected)
        rc.ClientConnectedNotify("client-pc", "2.1")
        Assert.True(rc.RemoteMode)
        Assert.InRange(rc.ConnectTime, Now.AddMinutes(-1), Now)
        rc.ConnectedStatusNotify(True)
        ' A False status after True raises no second ConnectedEvt and leaves Connected True; only
        ' ClientDisconnectedNotify clears it.
        rc.ConnectedStatusNotify(False)
        Assert.True(rc.Connected)
        rc.ConnectionCheckNotify()
        ' The handler's snapshot shows RemoteMode already False but Connected still True while
        ' ClientDisconnected runs. Connected is cleared afterwards, and the machine name is
        ' emptied.
        rc.ClientDisconnectedNotify()
        Assert.Equal({"ClientConnected(client-pc, 2.1, client-pc, 2.1)", "ConnectedEvt(True, False)", "ConnectionCheck()", "ClientDisconnected(False, True)"}, log)
        Assert.False(rc.Connected)
        Assert.Equal("", rc.ClientMachineName)
    End Sub

    ''' <summary>
    ''' The first command raises AnnounceRemote(True) ahead of its own event, and no later one
    ''' raises it again. Each of the twelve commands raises its own host event synchronously and in
    ''' call order.
    ''' </summary>
    <Fact>
    Public Sub RemoteCommandsClaimRemoteControlOnceAndRaiseTheirHostEvents()
        AddHandler rc.AnnounceRemote, Sub(remote) Record("AnnounceRemote", remote)
        AddHandler rc.StartSweep, Sub() Record("StartSweep")
        AddHandler rc.StartLengthMeasurement, Sub() Record("StartLengthMeasurement")
        AddHandler rc.StartNormalization, Sub() Record("StartNormalization")
        AddHandler rc.AbortMeasurement, Sub() Record("AbortMeasurement")
        AddHandler rc.Preset, Sub() Record("Preset")
        AddHandler rc.ModBias, Sub() Record("ModBias")
        AddHandler rc.ForceLambdaZero, Sub() Record("ForceLambdaZero")
        AddHandler rc.Print, Sub() Record("Print")
        AddHandler rc.DriftMonitor, Sub() Record("DriftMonitor")
        AddHandler rc.ToggleMode, Sub(mode) Record("ToggleMode", mode)
        AddHandler rc.AutoScale, Sub(enabled) Record("AutoScale", enabled)
        AddHandler rc.DefineTrace, Sub(graph, trace, port, measurementType) Record("DefineTrace", graph, trace, port, measurementType)
        rc.StartSweepNotify()
        rc.StartLengthMeasurementNotify()
        rc.StartNormalizationNotify()
        rc.AbortMeasurementNotify()
        rc.PresetNotify()
        rc.ModBiasNotify()
        rc.ForceLambdaZeroNotify()
        rc.PrintNotify()
        rc.DriftMonitorNotify()
        rc.ToggleModeNotify(eLayoutMode.DUAL_GRAPH)
        rc.AutoscaleNotify(True)
        ' The letter, port and measurement type arrive as enums and print by name (B, port2, PMD),
        ' unlike the numeric values sent to clients.
        rc.DefineTraceNotify(2, eTraceLetter.B, eODAPort.port2, eMeasurementType.PMD)
        Assert.Equal({"AnnounceRemote(True)", "StartSweep()", "StartLengthMeasurement()", "StartNormalization()", "AbortMeasurement()", "Preset()", "ModBias()",
                      "ForceLambdaZero()", "Print()", "DriftMonitor()", "ToggleMode(DUAL_GRAPH)", "AutoScale(True)", "DefineTrace(2, B, port2, PMD)"}, log)
    End Sub

    ''' <summary>
    ''' Each entry's True shows that every command sets BlockUntilUIDone before raising its event,
    ''' and each call returns only once the flag is cleared.
    ''' </summary>
    <Fact>
    Public Sub CommandsThatWaitReturnOnceTheHostClearsBlockUntilUIDone()
        Dim uiDone As Action(Of String, Object) = Sub(name, arg)
                                                      Record(name, arg, rc.BlockUntilUIDone)
                                                      ' Clearing the flag inside the handler lets the
                                                      ' Notify call return at once.
                                                      rc.BlockUntilUIDone = False
                                                  End Sub
        ' The laser handler leaves the flag to the host's UI thread, which clears it later.
        AddHandler rc.LaserState, Sub(state)
                                      Record("LaserState", state, rc.BlockUntilUIDone)
                                      ' Clears from a pool thread after 300 ms, so
                                      ' LaserStateNotify has to wait for it. That is the lower
                                      ' bound below; the 5000 upper bound shows the wait ended
                                      ' before the 5 s timeout.
                                      ThreadPool.QueueUserWorkItem(Sub(o)
                                                                       Thread.Sleep(300)
                                                                       rc.BlockUntilUIDone = False
                                                                   End Sub)
                                  End Sub
        AddHandler rc.Recall, Sub(filename) uiDone("Recall", filename)
        AddHandler rc.Save, Sub(filename) uiDone("Save", filename)
        AddHandler rc.FileExport, Sub(filename) uiDone("FileExport", filename)
        AddHandler rc.FileExportEnviron, Sub(filename) uiDone("FileExportEnviron", filename)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        rc.LaserStateNotify(enumOnOff.ON)
        rc.RecallNotify("a.sta")
        rc.SaveNotify("b.sta")
        rc.FileExportNotify("c.txt")
        rc.FileExportEnvironNotify("d.txt")
        ' The other four handlers clear the flag themselves, so nearly all the elapsed time is the
        ' laser wait.
        Assert.InRange(watch.ElapsedMilliseconds, 300, 5000)
        Assert.Equal({"LaserState(ON, True)", "Recall(a.sta, True)", "Save(b.sta, True)", "FileExport(c.txt, True)", "FileExportEnviron(d.txt, True)"}, log)
    End Sub

    <Fact>
    Public Sub AWaitThatTimesOutClearsTheFlag()
        ' DefineTraceNotify waits 5 s only when the flag is already set.
        rc.BlockUntilUIDone = True
        ' No DefineTrace handler is attached, so nothing clears the flag and the call waits the
        ' full 5 s. The 9000 bound leaves slack, and afterwards the timeout has reset the flag to
        ' False.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        rc.DefineTraceNotify(1, eTraceLetter.A, eODAPort.port1, eMeasurementType.GD)
        Assert.InRange(watch.ElapsedMilliseconds, 5000, 9000)
        Assert.False(rc.BlockUntilUIDone)
    End Sub

    ''' <summary>
    ''' Each of the ten client events has its own Notify. None is sent before
    ''' ConnectedStatusNotify(True), and afterwards each is sent on another thread, hence the waits.
    ''' </summary>
    <Fact>
    Public Sub EachProgressEventReachesItsOwnClientEventOnlyWhileConnected()
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus) Record("Sweep", progress, testType, triggerMode, bogus)
        AddHandler rc.LambdaZeroProbability, Sub(remaining, probability, bogus) Record("Probability", remaining, probability, bogus)
        AddHandler rc.LambdaZeroProgress, Sub(progress, bogus) Record("LambdaZero", progress, bogus)
        AddHandler rc.TriggerProgress, Sub(progress, triggerMode, bogus) Record("Trigger", progress, triggerMode, bogus)
        AddHandler rc.PresetProgress, Sub(progress, bogus) Record("Preset", progress, bogus)
        AddHandler rc.NewDataUpdate, Sub(port1, port2, laserMode, acquisitionMode, bogus) Record("Data", port1, port2, laserMode, acquisitionMode, bogus)
        AddHandler rc.EstimatedTestTime, Sub(testName, estimate, bogus) Record("TestTime", testName, estimate, bogus)
        AddHandler rc.NewDataUpdatePortMonitor, Sub(power1, power2, drift1, drift2, bogus) Record("PortMonitor", power1, power2, drift1, drift2, bogus)
        AddHandler rc.NewStatus, Sub(message, messageType, bogus) Record("Status", message, messageType, bogus)
        AddHandler rc.Remoting, Sub(remoting, bogus) Record("Remoting", remoting, bogus)
        Dim notifyAll As Action = Sub()
                                      rc.SweepProgressNotify(enumStatus.complete, enumTestType.ss_UNSET, enumAcquisitionMode.na_UNSET)
                                      rc.LambdaZeroProbabilityNotify(2.5, enumTLSSettlingProbability.SO_UNSET)
                                      rc.LambdaZeroProgressNotify(enumStatus.complete)
                                      rc.TriggerProgressNotify(enumStatus.aborted, enumAcquisitionMode.na_UNSET)
                                      rc.PresetProgressNotify(enumStatus.complete)
                                      rc.NewDataUpdateNotify(7, 8, enumLaserMode.dummyConstUNSET, enumAcquisitionMode.na_UNSET)
                                      rc.EstimatedTestTimeNotify("Sweep", 12.5)
                                      rc.NewDataUpdatePortMonitorNotify(1, 2, 3, 4)
                                      rc.NewStatusNotify("ready", EventLogEntryType.Warning)
                                      rc.RemotingNotify(True)
                                  End Sub
        notifyAll()
        ' The 300 ms pause gives any stray send from another thread time to land before the empty
        ' check.
        Thread.Sleep(300)
        Assert.Empty(log)
        rc.ConnectedStatusNotify(True)
        notifyAll()
        ' The expected text shows the numeric forms sent to the client: complete is 1, aborted 2,
        ' the UNSET members 0, and EventLogEntryType.Warning 2.
        For Each entry As String In {"Sweep(1, 0, 0, False)", "Probability(2.5, 0, False)", "LambdaZero(1, False)", "Trigger(2, 0, False)", "Preset(1, False)",
                                     "Data(7, 8, 0, 0, False)", "TestTime(Sweep, 12.5, False)", "PortMonitor(1, 2, 3, 4, False)", "Status(ready, 2, False)", "Remoting(True, False)"}
            Assert.True(Logged(entry), entry)
        Next
        ' Remoting mode is sent only on a change.
        rc.RemotingNotify(True)
        rc.RemotingNotify(False)
        Assert.True(Logged("Remoting(False, False)"))
        ' Ten entries come from the connected round and one from the change to False. The repeated
        ' True adds none, so the count is 11.
        Assert.Equal(11, log.Count)
    End Sub

    <Fact>
    Public Sub InstrumentStateFollowsProgressAndSkipsTheStartUpPreset()
        AddHandler rc.PresetProgress, Sub(progress, bogus) Record("Preset", progress, bogus)
        rc.ConnectedStatusNotify(True)
        rc.PresetProgressNotify(enumStatus.starting)
        Assert.Equal(eInstrumentStatus.unitialized, CType(rc.InstrumentState, eInstrumentStatus))
        rc.PresetProgressNotify(enumStatus.complete)
        Assert.Equal(eInstrumentStatus.idle, CType(rc.InstrumentState, eInstrumentStatus))
        Assert.True(Logged("Preset(1, False)"))
        ' The start-up preset's starting step is not forwarded to the client; only its completion,
        ' 1, is.
        Assert.DoesNotContain("Preset(0, False)", log)
        ' A later preset reports its start, and holds the state at unitialized meanwhile.
        rc.PresetNotify()
        Assert.True(Logged("Preset(0, False)"))
        Assert.Equal(eInstrumentStatus.unitialized, CType(rc.InstrumentState, eInstrumentStatus))
        rc.LambdaZeroProgressNotify(enumStatus.starting)
        Assert.Equal(eInstrumentStatus.zeroing, CType(rc.InstrumentState, eInstrumentStatus))
        rc.LambdaZeroProgressNotify(enumStatus.aborted)
        Assert.Equal(eInstrumentStatus.idle, CType(rc.InstrumentState, eInstrumentStatus))
        rc.TriggerProgressNotify(enumStatus.starting, enumAcquisitionMode.na_UNSET)
        Assert.Equal(eInstrumentStatus.triggering, CType(rc.InstrumentState, eInstrumentStatus))
        ' The state rc reports follows a change made on the server itself, not only the progress
        ' calls.
        server.InstrumentState = eInstrumentStatus.measuring
        Assert.Equal(eInstrumentStatus.measuring, CType(rc.InstrumentState, eInstrumentStatus))
    End Sub

    <Fact>
    Public Sub FailingSubscribersAreRemovedAndReported()
        ' Delivery failures are reported through NewStatusLogMsgEvent. This handler uses the
        ' summary as Record's name, so an entry reads summary(type), such as "RemoteClient event
        ' not responding (Trigger).(Error)".
        AddHandler rc.NewStatusLogMsgEvent, Sub(summary, details, messageType) Record(summary, messageType)
        ' Among several subscribers the failing one is taken for a stale session.
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus)
                                         Throw New InvalidOperationException("client gone")
                                     End Sub
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus) Record("Sweep", progress)
        ' A lone failing subscriber is an error; with no ConnectedEvt subscriber the client counts as dead.
        AddHandler rc.TriggerProgress, Sub(progress, triggerMode, bogus)
                                           Throw New InvalidOperationException("client gone")
                                       End Sub
        rc.ConnectedStatusNotify(True)
        rc.SweepProgressNotify(enumStatus.complete, enumTestType.ss_UNSET, enumAcquisitionMode.na_UNSET)
        ' The healthy subscriber still gets the event, while the failing one is reported as a
        ' Warning and dropped from the invocation list.
        Assert.True(Logged("Sweep(1)"))
        Assert.True(Logged("Old RemoteClient event is not responding (Sweep).(Warning)"))
        ' Eventually is used because the removal happens on the sending thread, not the test
        ' thread.
        Assert.True(Eventually(Function() rc.SweepProgressEventPtr.GetInvocationList().Length = 1))
        rc.TriggerProgressNotify(enumStatus.complete, enumAcquisitionMode.na_UNSET)
        Assert.True(Logged("RemoteClient event not responding (Trigger).(Error)"))
        ' With one failing subscriber and no ConnectedEvt handler, a second Error follows and the
        ' whole TriggerProgress list is set to null.
        Assert.True(Logged("Remoting application not found.(Error)"))
        Assert.Null(rc.TriggerProgressEventPtr)
        ' A status that fails to reach the client is reported like any other event.
        AddHandler rc.NewStatus, Sub(message, messageType, bogus)
                                     Throw New InvalidOperationException("client gone")
                                 End Sub
        rc.NewStatusNotify("ready", EventLogEntryType.Information)
        ' The message names the event "New Status", with a space, not by its member name.
        Assert.True(Logged("RemoteClient event not responding (New Status).(Error)"))
    End Sub

    <Fact>
    Public Sub EventIsSentOnceMoreAfterTheClientReconnects()
        AddHandler rc.ConnectedEvt, Sub(connected, bogus) Record("ConnectedEvt", connected, bogus)
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus)
                                         Throw New InvalidOperationException("session expired")
                                     End Sub
        AddHandler rc.ReconnectEvt, Sub(eventType, bogus)
                                        Record("Reconnect", eventType, bogus)
                                        ' The resend reaches the handler added here. The exact log
                                        ' shows no second round of ConnectedEvt or ReconnectEvt.
                                        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, b) Record("Sweep", progress)
                                    End Sub
        rc.ConnectedStatusNotify(True)
        rc.SweepProgressNotify(enumStatus.complete, enumTestType.ss_UNSET, enumAcquisitionMode.na_UNSET)
        Assert.True(Logged("Sweep(1)"))
        ' ReconnectEvt carries the event type as an integer, so the expected text is built from
        ' CInt of eSweep.
        Assert.Equal({"ConnectedEvt(True, False)", "ConnectedEvt(True, True)", "Reconnect(" & CInt(eRemoteEventTypes.eSweep) & ", False)", "Sweep(1)"}, log)
    End Sub

    <Fact>
    Public Sub DeadClientIsDisconnectedAndItsEventsRemoved()
        AddHandler rc.NewStatus, Sub(message, messageType, bogus)
                                     Throw New InvalidOperationException("client crashed")
                                 End Sub
        AddHandler rc.SweepProgress, Sub(progress, testType, triggerMode, bogus)
                                         Throw New InvalidOperationException("client crashed")
                                     End Sub
        AddHandler rc.Remoting, Sub(remoting, bogus) Record("Remoting", remoting, bogus)
        rc.ClientConnectedNotify("client-pc", "2.1")
        rc.ConnectedStatusNotify(True)
        rc.DisconnectDeadClient()
        Assert.Null(rc.NewStatusEventPtr)
        Assert.Null(rc.SweepProgressEventPtr)
        Assert.Equal({"Remoting(False, True)"}, log)
        Assert.False(rc.Connected)
        Assert.False(rc.RemoteMode)
        ' RemoveAllRCEventDelegates clears the Remoting subscription as well.
        rc.RemoveAllRCEventDelegates()
        Assert.Null(rc.RemotingEventPtr)
    End Sub

    <Fact>
    Public Sub SettingsPropertiesReadAndWriteTheMeasurementSettings()
        rc.MeasurementStart = 1540
        rc.MeasurementStop = 1560
        rc.MeasurementUnits = 1
        rc.TriggerModeParams = 1
        rc.IFBandwidth = 1
        rc.RFPower = 3
        rc.SamplesPerWavelengthStep = 16
        rc.RFModulationFrequency = 1000
        rc.StepSizeSteppedMode = 0.05
        rc.StepCountSweptMode = 801
        rc.TLSHighPower = 8
        rc.TLSAttenuationOutput2 = 3
        rc.TLSPowerSelect = 1
        rc.PortsEnabled = 0
        rc.MeasurementType = 1
        rc.LengthMode = 1
        rc.IndexOfRefraction = 1.5
        rc.SpecifiedLengthPort1 = 10
        rc.SpecifiedLengthPort2 = 20
        rc.GDOffsetMode = ODASensitivity.eGDOffsetMode.MANUAL
        rc.DynamicDriftReduction = True
        rc.AutoModulationFrequency = True
        ' Integer and enum values widen into these Double arrays, so GDOffsetMode MANUAL compares
        ' as 1. The two Booleans are checked separately.
        Dim expected As Double() = {1540, 1560, 1, 1, 1, 3, 16, 1000, 0.05, 801, 8, 3, 1, 0, 1, 1, 1.5, 10, 20, 1}
        With server.MeasState.MeasurementObj.Settings
            Assert.Equal(expected, New Double() {.XAxisParams.XAxisStart, .XAxisParams.XAxisStop, .XAxisParams.XAxisUnits, .TriggerModeParams.TriggerType,
                .Sensitivity.IFBandwidth, .Sensitivity.RFPower, .Sensitivity.SamplesPerWavelengthStep, .Resolution.RFModulationFrequency,
                .Resolution.IncrementSteppedMode, .Resolution.TracePointsSweptMode, .TLSParams.TLSHighPower, .TLSParams.AttenuationOutput2,
                .TLSParams.TLSPowerSelect, .PortMode, .DispersionMode, .Length.LengthMode, .Length.IndexOfRefraction, .Length.SpecifiedLengthPort1,
                .Length.SpecifiedLengthPort2, .Sensitivity.GDOffsetMode})
            Assert.True(.Sensitivity.DynamicDriftReduction AndAlso .Resolution.AutoRFModulationFrequency)
        End With
        Assert.Equal(expected, New Double() {rc.MeasurementStart, rc.MeasurementStop, rc.MeasurementUnits, rc.TriggerModeParams, rc.IFBandwidth, rc.RFPower,
            rc.SamplesPerWavelengthStep, rc.RFModulationFrequency, rc.StepSizeSteppedMode, rc.StepCountSweptMode, rc.TLSHighPower, rc.TLSAttenuationOutput2,
            rc.TLSPowerSelect, rc.PortsEnabled, rc.DoDispersion, rc.LengthMode, rc.IndexOfRefraction, rc.SpecifiedLengthPort1, rc.SpecifiedLengthPort2, rc.GDOffsetMode})
        ' Writing settings leaves the session in RemoteMode.
        Assert.True(rc.DynamicDriftReduction AndAlso rc.AutoModulationFrequency AndAlso rc.RemoteMode)
    End Sub

    <Fact>
    Public Sub RejectedSettingsAreReportedOrReachTheCaller()
        AddHandler rc.NewStatusLogEvent, Sub(exc) Record("Rejected", exc.Message)
        rc.MeasurementStart = 1400
        rc.StepSizeSteppedMode = 0
        rc.NormalizationStop = 2000
        Assert.Equal(3, log.Count)
        Assert.Equal({1530, 0.1, 1570}, {rc.MeasurementStart, rc.StepSizeSteppedMode, rc.NormalizationStop})
        Assert.Throws(Of ODAValidationException)(Sub() rc.RFModulationFrequency = 5000)
        Assert.Equal(500, rc.RFModulationFrequency)
    End Sub

    <Fact>
    Public Sub NormalizationSettingsClearsAndValidity()
        ' The checks below read this one object, so runs and clears have to change it in place for
        ' them to pass.
        Dim results As ODANormResults = server.NormState.NormalizationObj.Results
        rc.PDAEnabled = True
        rc.NormalizationStepSizeSteppedMode = 0.2
        rc.NormalizationStepCountSweptMode = 201
        server.RunNormalization()
        Assert.True(rc.ValidNormalization)
        Assert.Equal({0.2, 201}, {rc.NormalizationStepSizeSteppedMode, rc.NormalizationStepCountSweptMode})
        ' The 201 raw group-delay points match the normalization's swept step count set above.
        Assert.Equal(201, results.Port1.GD.RawData.Length)
        ' A measurement range past the normalized one is revalidated.
        rc.MeasurementStop = 1600
        Assert.False(rc.ValidNormalization)
        ' Custom limits of 1520 to 1620 cover the new 1600 stop, so the next run makes the
        ' normalization valid again, and XStart and XStop take the custom limits.
        rc.NormalizationUseCustomSettings = True
        rc.NormalizationStart = 1520
        rc.NormalizationStop = 1620
        server.RunNormalization()
        Assert.True(rc.ValidNormalization)
        Assert.Equal({1520, 1620}, {server.NormState.NormalizationObj.XStart, server.NormState.NormalizationObj.XStop})
        ' ClearPDA empties the array and disables PDA for the named port only; port 2 stays
        ' enabled.
        rc.ClearPDA(eODAPort.port1)
        Assert.Null(results.Port1.PDA.PDAArray)
        Assert.Equal({False, True}, {results.Port1.PDA.Enabled, results.Port2.PDA.Enabled})
        ' ClearModBias invalidates the normalization. After a new run, clearing one port's GD and
        ' insertion-loss offsets invalidates it too, emptying only that port's raw GD.
        rc.ClearModBias()
        Assert.False(rc.ValidNormalization)
        server.RunNormalization()
        rc.ClearGDAndInsertionLossOffsets(eODAPort.port2)
        Assert.Empty(results.Port2.GD.RawData)
        Assert.NotEmpty(results.Port1.GD.RawData)
        Assert.False(rc.ValidNormalization)
    End Sub

    <Fact>
    Public Sub ValidDataCheckReportsTheLimitsOfListedTypesOnly()
        Dim limitMin, limitMax, defaultValue As Double
        ' ValidDataCheck returns the limits through its ByRef arguments.
        rc.ValidDataCheck(eValidateDataType.VALIDXAXISSTARTSTOP, limitMin, limitMax, defaultValue)
        With server.MeasState.MeasurementObj.Settings.XAxisParams.ValidXAxisStartStop
            Assert.Equal({.LimitMin, .LimitMax, .DefaultValue}, {limitMin, limitMax, defaultValue})
        End With
        rc.ValidDataCheck(eValidateDataType.SWEPTTRACEPOINTS, limitMin, limitMax, defaultValue)
        With server.MeasState.MeasurementObj.Settings.Resolution.ValidTracePointsSteppedMode
            ' CDbl on the first element makes the array literal a Double(), the same type as the
            ' one it is compared with.
            Assert.Equal({CDbl(.LimitMin), .LimitMax, .DefaultValue}, {limitMin, limitMax, defaultValue})
        End With
        ' A type ValidDataCheck does not list still fills the outputs, here with 2, 20001 and 401.
        rc.ValidDataCheck(CType(99, eValidateDataType), limitMin, limitMax, defaultValue)
        Assert.Equal({2, 20001, 401}, {limitMin, limitMax, defaultValue})
    End Sub

    <Fact>
    Public Sub ResultsOfARunAreReadBack()
        ' A range of 1540 to 1560 in 0.5 steps gives (1560 − 1540) / 0.5 + 1 = 41 points. GD and
        ' PDL return all 41, while CD is one shorter at 40.
        rc.MeasurementStart = 1540
        rc.MeasurementStop = 1560
        rc.StepSizeSteppedMode = 0.5
        rc.SpecifiedLengthPort1 = 10
        rc.SpecifiedLengthPort2 = 25
        server.RunMeasurement()
        ' NewDataUpdateNotify records each port's last updated index, read back as 40 and 39.
        rc.NewDataUpdateNotify(40, 39, enumLaserMode.dummyConstUNSET, enumAcquisitionMode.na_UNSET)
        Assert.Equal({41, 40, 41}, {rc.GetDataForGraph(eMeasurementType.GD, eODAPort.port1).Length, rc.GetDataForGraph(eMeasurementType.CD, eODAPort.port1).Length,
                                    rc.GetDataForGraph(eMeasurementType.PDL, eODAPort.port2).Length})
        Assert.Equal({40, 39}, {rc.GetLastNewUpdateIndex(eODAPort.port1), rc.GetLastNewUpdateIndex(eODAPort.port2)})
        ' Point 10 lies at 1540 + 10 × 0.5 = 1545. CDbl keeps the literal typed as Double().
        Assert.Equal({1540, 1560, 0.5, 1545}, {rc.GetXStartVal(), rc.GetXStopVal(), CDbl(rc.GetXIncrement()), rc.GetXValueFromPointIndex(10)})
        ' Index 40 is the last of 41 GD points, so this call must not throw.
        rc.CheckIfPointIndexInBounds(eMeasurementType.GD, 40)
        ' Lengths changed after a run apply only to the next one: the measurement keeps 10 and 25,
        ' and the normalization takes 3 and 4.
        rc.SpecifiedLengthPort1 = 3
        rc.SpecifiedLengthPort2 = 4
        server.RunNormalization()
        Assert.Equal({10, 25, 3, 4}, {rc.GetFiberLengthResults(eMeasNormDataType.MEASUREMENT, eODAPort.port1), rc.GetFiberLengthResults(eMeasNormDataType.MEASUREMENT, eODAPort.port2),
                                      rc.GetFiberLengthResults(eMeasNormDataType.NORMALIZATION, eODAPort.port1), rc.GetFiberLengthResults(eMeasNormDataType.NORMALIZATION, eODAPort.port2)})
    End Sub

    <Fact>
    Public Sub GraphDataIsTrimmedWhileTriggeringOutsideDispersion()
        server.RunMeasurement()
        server.InstrumentState = eInstrumentStatus.triggering
        ' While triggering outside dispersion mode, graph data is cut at the last updated index.
        ' Port 1 index 99 gives 100 GD points, port 2 index 49 gives 50 gain points, and CD stays
        ' one shorter at 99.
        rc.NewDataUpdateNotify(99, 49, enumLaserMode.dummyConstUNSET, enumAcquisitionMode.na_UNSET)
        Assert.Equal({100, 50, 99}, {rc.GetDataForGraph(eMeasurementType.GD, eODAPort.port1).Length, rc.GetDataForGraph(eMeasurementType.GAIN, eODAPort.port2).Length,
                                     rc.GetDataForGraph(eMeasurementType.CD, eODAPort.port1).Length})
        ' In dispersion mode the whole trace is returned and the spacing is computed from the span.
        rc.DoDispersion = eDispersionMode.DISPERSION
        rc.StepCountSweptMode = 201
        server.RunMeasurement()
        ' The stored increment of 99 is ignored in dispersion mode: (1570 − 1530) / (201 − 1) =
        ' 0.2, checked to 9 decimal places.
        server.MeasState.MeasurementObj.Results.XIncrement = 99
        Assert.Equal(201, rc.GetDataForGraph(eMeasurementType.GD, eODAPort.port1).Length)
        Assert.Equal(0.2, CDbl(rc.GetXIncrement()), 9)
    End Sub

    <Fact>
    Public Sub PointIndexOutOfBoundsGivesItsMessage()
        ' 1530 to 1570 in steps of 0.1: 401 points, CD one fewer.
        rc.CheckIfPointIndexInBounds(eMeasurementType.GD, 400)
        rc.CheckIfPointIndexInBounds(eMeasurementType.CD, 399)
        ' The messages are compared in full, so changing their wording breaks these checks.
        Assert.Equal("PointIndex cannot be less than zero.", Assert.Throws(Of ApplicationException)(Sub() rc.CheckIfPointIndexInBounds(eMeasurementType.GD, -1)).Message)
        Assert.Equal("PointIndex must be less than the number of trace points in the requested measurement.",
                     Assert.Throws(Of ApplicationException)(Sub() rc.CheckIfPointIndexInBounds(eMeasurementType.CD, 400)).Message)
        ' In dispersion mode the bound comes from the swept step count: 101 points allow indices 0
        ' to 100.
        rc.DoDispersion = eDispersionMode.DISPERSION
        rc.StepCountSweptMode = 101
        rc.CheckIfPointIndexInBounds(eMeasurementType.GD, 100)
        Assert.Throws(Of ApplicationException)(Sub() rc.CheckIfPointIndexInBounds(eMeasurementType.GD, 101))
    End Sub

    <Fact>
    Public Sub CurveFitsShowAPlaceholderUntilAMeasurementRunAppliesThem()
        Assert.Equal({"Linear", "Quadratic"}, rc.CurveFitCatalog())
        Assert.Equal("No data until curve fit applied.", rc.CurveFitEquation("Linear"))
        rc.SpecifiedLengthPort1 = 10
        server.RunMeasurement()
        ' The fiber model's group delay rises by 0.000017 ps/(nm m) times the length per nm.
        Dim terms As String() = rc.CurveFitEquation("Linear").Split({" + "}, StringSplitOptions.None)
        Assert.Equal(0.00017, CDbl(terms(1).Replace("*x^1", "")), 9)
        ' The default indexed member returns the fit's name when given it.
        Assert.Equal("Quadratic", rc("Quadratic"))
        Assert.Equal("Second-order polynomial least-squares fit", rc.CurveFitDescription("Quadratic"))
    End Sub

    <Fact>
    Public Sub StatusLogGivesTheHostsEntries()
        Assert.Empty(rc.StatusLog())
        server.AddStatusEntry("Lamp", "Lamp is warm", EventLogEntryType.Warning)
        ' An entry reads source|time stamp|type|message. The type is its number (Warning is 2),
        ' and the time is in TimeStamp.ToString's form, so the expected text is built from the
        ' stored entry.
        Assert.Equal({"Lamp|" & server.StatusLogEntries(0).TimeStamp.ToString & "|2|Lamp is warm"}, rc.StatusLog())
    End Sub

    <Fact>
    Public Sub LambdaZeroStatusComesFromTheInstrumentServer()
        server.LambdaZero = True
        server.EstimatedTimeToLambdaZero = 42.5
        ' rc reports the server's lambda-zero flag and time estimate as they stand.
        Assert.True(rc.LambdaZero)
        Assert.Equal(42.5, rc.EstimatedTimeToLambdaZero)
    End Sub

    <Fact>
    Public Sub FactoryTLSSettingsRefuseEveryPassword()
        ' FactoryTLSUseCustomSettings is indexed by a password. Reading gives False; setting it
        ' with this password throws UnauthorizedAccessException and leaves it False.
        ' FactoryTLSPower and FactoryTLSSweptMargin take no password and write the factory
        ' normalization values.
        Assert.False(rc.FactoryTLSUseCustomSettings("factory"))
        Assert.Throws(Of UnauthorizedAccessException)(Sub() rc.FactoryTLSUseCustomSettings("factory") = True)
        Assert.False(rc.FactoryTLSUseCustomSettings("factory"))
        rc.FactoryTLSPower = 7
        rc.FactoryTLSSweptMargin = 0.5
        Assert.Equal({7, 0.5}, {server.NormState.NormalizationObj.Factory.TLS_Power, server.NormState.NormalizationObj.Factory.TLS_SWEPT_Margin})
    End Sub

    <Fact>
    Public Sub MessagesReachTheHost()
        AddHandler rc.NewStatusLogMsgEvent, Sub(summary, details, messageType) Record("Message", summary, details, messageType)
        AddHandler rc.NewStatusLogEvent, Sub(exc) Record("Validation", exc.Message)
        ' SendMsgToODA raises NewStatusLogMsgEvent with its three arguments as given, with the
        ' type as an enum printed by name. NewStatusLogEventNotify hands the exception to
        ' NewStatusLogEvent. Both are synchronous and leave RemoteMode True.
        rc.SendMsgToODA("Saved", "State saved", EventLogEntryType.Information)
        rc.NewStatusLogEventNotify(New ODAValidationException("Out of range"))
        Assert.Equal({"Message(Saved, State saved, Information)", "Validation(Out of range)"}, log)
        Assert.True(rc.RemoteMode)
    End Sub

End Class
