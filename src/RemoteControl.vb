' Exposes one instrument server to a remote-control client through .NET Remoting and relays
' traffic both ways. Calls coming in from the client go through the *Notify methods and the
' settings properties. These mark that the remote side has control, raise local events for the
' host UI, and read or write m_InstServer settings. Outgoing status such as sweep, trigger,
' preset, data-update and status messages goes through the *Notify → *Safe pairs, and each pair
' hands the event's current delegate chain to its own invoke helper. Connected gates most outgoing
' traffic, so the client must be connected with ConnectedStatusNotify(True) first and released
' with ClientDisconnectedNotify. m_RemoteMode, m_InstrumentState, m_ClientAlive and the last
' data-update indexes are the shared state that these paths read and change.
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Diagnostics
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
Imports Agilent.RALVITRA.Ag86038x.Framework.Common
Imports Agilent.RALVITRA.Ag86038x.Framework
Imports Agilent.RALVITRA.Ag86038x.InstrumentServer
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODARemoting

''' <summary>
''' Inherits MarshalByRefObject, so remote callers reach this single server-side instance by proxy
''' instead of getting a copy. Public settings properties read through to m_InstServer, so
''' InstrumentServer must be assigned before any of them is used.
''' </summary>
<Serializable()> _
Public Class RemoteControl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' VB creates a hidden backing field for each declared event, named with an Event suffix (for
    ''' example RemotingEvent). The Ptr properties, the Safe functions and the subscriber-cleanup
    ''' routines read and replace those fields directly.
    ''' </summary>
    Public Event Remoting As RemotingDelegateBlittable
    ''' <summary>
    ''' Print and the other events that take no Blittable delegate type are raised here with
    ''' RaiseEvent by inbound Notify methods. They are meant for handlers in the host process.
    ''' </summary>
    Public Event Print As PrintDelegate

    Public Event NewDataUpdatePortMonitor As NewRealTimePortMonitorDataDelegateBlittable   'For port monitor graph
    Public Event FileExport As FileExportDelegate
    ''' <summary>
    ''' NewStatus, EstimatedTestTime, NewDataUpdate and the other Blittable-typed events are never
    ''' raised with RaiseEvent. Their chains are passed to a BaseInvokeDel or BaseInvoke helper
    ''' together with an argument array.
    ''' </summary>
    Public Event NewStatus As NewStatusDelegateBlittable
    Public Event EstimatedTestTime As EstimatedTestTimeDelegateBlittable
    Public Event NewDataUpdate As NewDataUpdateDelegateBlittable
    Public Event LambdaZeroProbability As TLSSettlingProbabilityDelegateBlittable
    Public Event ModBias As ModBiasDelegate
    Public Event ForceLambdaZero As ForceLambdaZeroDelegate
    Public Event Recall As RecallDelegate
    Public Event Preset As PresetDelegate
    Public Event LambdaZeroProgress As ProgressDelegateBlittable
    Public Event TriggerProgress As TriggerProgressDelegateBlittable
    Public Event AbortMeasurement As AbortMeasurementDelegate
    Public Event Save As SaveDelegate
    Public Event AutoScale As AutoscaleDelegate
    Public Event SweepProgress As SweepProgressDelegateBlittable
    Public Event StartNormalization As StartNormDelegate
    Public Event PresetProgress As ProgressDelegateBlittable
    ''' <summary>
    ''' ConnectedEvt doubles as the liveness probe target in CheckClientAlive. A subscriber must
    ''' stay attached to it for the client to count as alive.
    ''' </summary>
    Public Event ConnectedEvt As ConnectedBlittable
    Public Event FileExportEnviron As FileExportEnvironDelegate
    Public Event LaserState As LaserStateDelegate
    Public Event StartLengthMeasurement As StartLengthMeasurementDelegate
    Public Event ToggleMode As ToggleModeDelegate
    Public Event NewStatusLogMsgEvent As NewStatusLogMsgDelegate
    Public Event DriftMonitor As DriftMonitorDelegate
    Public Event NewStatusLogEvent As NewStatusLogEventDelegate
    ''' <summary>
    ''' ReconnectEvt is sent only by ReconnectSafe, and the bulk subscriber cleanup and checks do
    ''' not include it.
    ''' </summary>
    Public Event ReconnectEvt As ReconnectBlittable
    ''' <summary>
    ''' ClientConnected and ClientDisconnected are raised from ClientConnectedNotify and
    ''' ClientDisconnectedNotify after the connection fields have been updated.
    ''' </summary>
    Public Event ClientConnected As ClientConnectedDelegate
    ''' <summary>
    ''' AnnounceRemote fires only when the remote-control flag actually changes value; see
    ''' AnnounceRemoteNotify.
    ''' </summary>
    Public Event AnnounceRemote As AnnounceRemoteDelegate
    Public Event ConnectionCheck As ConnectionCheckDelegate
    Public Event ClientDisconnected As ClientDisconnectedDelegate
    Public Event DefineTrace As DefineTraceDelegate
    Public Event StartSweep As StartSweepDelegate


    ''' <summary>
    ''' Created once in the constructor and handed out as is. Nothing in this class acquires or
    ''' releases it, so any locking discipline belongs to the callers that share it.
    ''' </summary>
    Public ReadOnly Property ChannelMutex() As System.Threading.Mutex
        Get
            Return m_ChannelMutex
        End Get
    End Property

    ''' <summary>
    ''' The setter writes the flag without raising AnnounceRemote or sending the Remoting event.
    ''' Because RemotingNotify and AnnounceRemoteNotify both skip work when the flag already
    ''' matches, setting it here can silence their next notification.
    ''' </summary>
    Public Property RemoteMode() As Boolean
        Get
            Return m_RemoteMode
        End Get
        Set(ByVal Value As Boolean)
            m_RemoteMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever version string the client sent in ClientConnectedNotify. The value survives
    ''' ClientDisconnectedNotify.
    ''' </summary>
    Public Property RemoteSWVersionNumber() As String
        Get
            Return m_remotingVersionNumber
        End Get
        Set(ByVal Value As String)
            m_remotingVersionNumber = Value
        End Set
    End Property

    'Instrument State
    Friend Property InstrumentStateEnum() As ODACommon.eInstrumentStatus
        Get
            Return m_InstrumentState
        End Get
        Set(ByVal Value As ODACommon.eInstrumentStatus)
            m_InstrumentState = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a coarse busy state from progress notifications. A starting status takes on the given
    ''' busy state, while complete or aborted returns to idle, and any other status leaves the state
    ''' unchanged. Example: TriggerProgressNotify(starting) sets triggering and a later complete
    ''' sets idle.
    ''' </summary>
    Friend Sub InstrumentStateChange(ByVal Progress As ODACommon.enumStatus, ByVal state As ODACommon.eInstrumentStatus)
        Select Case Progress
            Case ODACommon.enumStatus.starting
                m_InstrumentState = state
            Case ODACommon.enumStatus.complete
                m_InstrumentState = ODACommon.eInstrumentStatus.idle
            Case ODACommon.enumStatus.aborted
                m_InstrumentState = ODACommon.eInstrumentStatus.idle
        End Select
    End Sub

    ''' <summary>
    ''' Every settings property, ValidDataCheck and the data getters dereference this server, so it
    ''' must be assigned before the object is used.
    ''' </summary>
    Public Property InstrumentServer() As InstrumentServer.InstrumentServer
        Get
            Return m_InstServer
        End Get
        Set(ByVal Value As InstrumentServer.InstrumentServer)
            m_InstServer = Value
        End Set
    End Property

    ''' <summary>
    ''' Becomes True only through ConnectedStatusNotify(True) and False through
    ''' ClientDisconnectedNotify. While it is False, the outgoing Notify methods return without
    ''' contacting the client.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Return m_Connected
        End Get
    End Property

    ''' <summary>
    ''' Stamped with the local time by ClientConnectedNotify and left unchanged on disconnect.
    ''' </summary>
    Public Property ConnectTime() As Date
        Get
            Return m_connectTime
        End Get
        Set(ByVal Value As Date)
            m_connectTime = Value
        End Set
    End Property

    Public Property ClientMachineName() As String
        Get
            Return m_clientMachineName
        End Get
        Set(ByVal Value As String)
            m_clientMachineName = Value
        End Set
    End Property

    Public Property ServerMachineName() As String
        Get
            Return m_serverMachineName
        End Get
        Set(ByVal Value As String)
            m_serverMachineName = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts unconnected with an uninitialised instrument state. PresetProgressNotify relies on
    ''' that state to skip the start of the first preset.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_InstrumentState = ODACommon.eInstrumentStatus.unitialized
        m_Connected = False
        m_ChannelMutex = New System.Threading.Mutex

        m_DoEvents = New DoEvents
    End Sub
    ''' <summary>
    ''' A Nothing lease from this override gives the object an unlimited remoting lifetime, so the
    ''' lease manager never reclaims it while clients hold proxies.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        'This is done so that the .NET Remoting Infrastructure doesn't shutdown attached servers
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the limits and default of a floating-point validator into the caller's ByRef outputs.
    ''' </summary>
    Private Sub GetValidData(ByRef validObject As clsValidateParams, ByRef LimitMin As Double, ByRef LimitMax As Double, ByRef DefaultValue As Double)

        LimitMax = validObject.LimitMax
        LimitMin = validObject.LimitMin
        DefaultValue = validObject.DefaultValue
    End Sub

    ''' <summary>
    ''' Overload for the integer-valued validator class, which lets ValidDataCheck hand every caller
    ''' Double limits whatever the underlying parameter type.
    ''' </summary>
    Private Sub GetValidData(ByRef validObject As clsValidateParamsInt, ByRef LimitMin As Double, ByRef LimitMax As Double, ByRef DefaultValue As Double)

        LimitMax = validObject.LimitMax
        LimitMin = validObject.LimitMin
        DefaultValue = validObject.DefaultValue
    End Sub

    ''' <summary>
    ''' Lets a client ask for the allowed range and default of a setting before writing it. The enum
    ''' picks the validator object on the current measurement settings, and the overload of
    ''' GetValidData decides how it is read. For a data type with no Case here, the three ByRef
    ''' arguments come back exactly as the caller passed them.
    ''' </summary>
    Public Sub ValidDataCheck(ByVal dataType As ODACommon.eValidateDataType, ByRef LimitMin As Double, ByRef LimitMax As Double, ByRef DefaultValue As Double)

        Select Case dataType
            Case ODACommon.eValidateDataType.REFRACTIVEINDEX
                ' Example: REFRACTIVEINDEX fills LimitMin, LimitMax and DefaultValue from the
                ' Length settings' index-of-refraction validator.
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Length.ValidIndexOfRefraction, LimitMin, LimitMax, DefaultValue)
            Case ODACommon.eValidateDataType.SPECIFIEDLENGTH
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Length.ValidSpecifiedLength, LimitMin, LimitMax, DefaultValue)

                'Resolution
            Case ODACommon.eValidateDataType.SWEPTSTEPSIZE
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Resolution.ValidIncrementSteppedMode, LimitMin, LimitMax, DefaultValue)
            Case ODACommon.eValidateDataType.SWEPTTRACEPOINTS
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Resolution.ValidTracePointsSteppedMode, LimitMin, LimitMax, DefaultValue)

                'Sensitivity
            Case ODACommon.eValidateDataType.SENSITIVITYSAMPLESPERSTEP
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.ValidSamplesPerWavelengthStep, LimitMin, LimitMax, DefaultValue)
            Case ODACommon.eValidateDataType.SENSITIVITY
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.ValidRFPower, LimitMin, LimitMax, DefaultValue)

                'TLS Settings
            Case ODACommon.eValidateDataType.VALIDATTENOUTPUT2
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.ValidAttenuationOutput2, LimitMin, LimitMax, DefaultValue)
            Case ODACommon.eValidateDataType.VALIDHIGHPOWER
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.ValidTLSHighPower, LimitMin, LimitMax, DefaultValue)

            Case ODACommon.eValidateDataType.VALIDXAXISSTARTSTOP
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.ValidXAxisStartStop, LimitMin, LimitMax, DefaultValue)
            Case ODACommon.eValidateDataType.RFMODULATIONFREQUENCY
                GetValidData(m_InstServer.MeasState.MeasurementObj.Settings.Resolution.ValidRFModulationFrequency, LimitMin, LimitMax, DefaultValue)
        End Select
    End Sub
    ''' <summary>
    ''' Handshake flag for the blocking inbound commands. The Notify method sets it True before
    ''' raising its event, and a handler clears it through the property when the UI work is done.
    ''' WaitUntilDone polls it.
    ''' </summary>
    Private m_BlockUntilUIDone As Boolean
    Public Property BlockUntilUIDone() As Boolean
        Get
            Return m_BlockUntilUIDone
        End Get
        Set(ByVal Value As Boolean)
            m_BlockUntilUIDone = Value
        End Set
    End Property

    'Note:  maxWaitTime is in seconds
    'Return false for error, true for not error
    Private Function WaitUntilDone(ByVal maxWaitTime As Integer) As Boolean
        ' Polls the handshake flag every 100 ms for up to maxWaitTime seconds and returns True as
        ' soon as the flag is False. Example: maxWaitTime 15 runs i from 0 to 150, which gives 151
        ' checks with a sleep after each, so about 15.1 s pass before it gives up.
        Dim i As Integer
        WaitUntilDone = False
        For i = 0 To (maxWaitTime * 10)
            ' The check comes before the first sleep, so a handler that cleared the flag during
            ' RaiseEvent lets the wait return at once.
            If m_BlockUntilUIDone = False Then
                WaitUntilDone = True
                Exit Function
            End If
            System.Threading.Thread.Sleep(100)
            ' The DoEvents helper is called between sleeps on the same thread that is waiting.
            m_DoEvents.DoEvents()
        Next i
        ' On timeout the flag is forced back to False so the next blocking command starts from a
        ' clean state, and the function then returns False.
        m_BlockUntilUIDone = False
    End Function

    ''' <summary>
    ''' The argument is ByRef, so the caller's own backing field is rewritten one subscriber at a
    ''' time until it becomes Nothing. It iterates a snapshot of the invocation list, so removing
    ''' entries does not disturb the loop. A failed removal is recorded but the loop goes on. A
    ''' chain that is already Nothing returns True.
    ''' </summary>
    Private Function RemoveAllSubscribersFromEvent(ByRef DelegateEvent As MulticastDelegate) As Boolean
        'Description: Takes an event delegate and removes all subscribers.  This can be useful for creating a fresh class.
        'Return: True = success False = failure.  Failure may only occur when a subscriber's method is already garbage collected.

        Dim delList() As [Delegate]
        Dim fResult As Boolean = True
        If Not DelegateEvent Is Nothing Then
            delList = DelegateEvent.GetInvocationList()
            For Each deleg As [Delegate] In delList
                Try
                    DelegateEvent = CType([Delegate].Remove(DelegateEvent, deleg), MulticastDelegate)
                Catch ex As System.Exception
                    fResult = False
                End Try
            Next deleg
        End If
        Return fResult
    End Function

    ''' <summary>
    ''' Strips every subscriber from the eleven outgoing event fields listed below, whether or not
    ''' earlier ones fail. It gathers the names of failed fields into one comma-separated list and
    ''' reports them together through SendMsgToODA.
    ''' </summary>
    Private Function RemoveSubscribersFromAllEvents() As Boolean
        'Description: Takes all anonymous event delegates and removes all subscribers.  This can be useful for creating
        '             a fresh class.
        'Return: True = success False = failure of at least one event to unsubscribe.  Failure may only occur when a 
        '             subscriber's method is already garbage collected.
        Dim FAILMSG As String = Nothing
        Dim fResult As Boolean = True

        ' FAILMSG starts as Nothing, and VB's &= treats Nothing as an empty string, so the first
        ' failure simply begins the list.
        If RemoveAllSubscribersFromEvent(SweepProgressEvent) = False Then
            fResult = False
            FAILMSG &= "SweepProgressEvent,"
        End If

        If RemoveAllSubscribersFromEvent(LambdaZeroProbabilityEvent) = False Then
            fResult = False
            FAILMSG &= "LambdaZeroProbabilityEvent,"
        End If
        If RemoveAllSubscribersFromEvent(LambdaZeroProgressEvent) = False Then
            fResult = False
            FAILMSG &= "LambdaZeroProgressEvent,"
        End If
        If RemoveAllSubscribersFromEvent(TriggerProgressEvent) = False Then
            fResult = False
            FAILMSG &= "TriggerProgressEvent,"
        End If
        If RemoveAllSubscribersFromEvent(PresetProgressEvent) = False Then
            fResult = False
            FAILMSG &= "PresetProgressEvent,"
        End If
        If RemoveAllSubscribersFromEvent(NewDataUpdateEvent) = False Then
            fResult = False
            FAILMSG &= "NewDataUpdateEvent,"
        End If
        If RemoveAllSubscribersFromEvent(EstimatedTestTimeEvent) = False Then
            fResult = False
            FAILMSG &= "EstimatedTestTimeEvent,"
        End If
        If RemoveAllSubscribersFromEvent(NewDataUpdatePortMonitorEvent) = False Then
            fResult = False
            FAILMSG &= "NewDataUpdatePortMonitorEvent,"
        End If
        If RemoveAllSubscribersFromEvent(NewStatusEvent) = False Then
            fResult = False
            FAILMSG &= "NewStatusEvent,"
        End If
        If RemoveAllSubscribersFromEvent(RemotingEvent) = False Then
            fResult = False
            FAILMSG &= "RemotingEvent,"
        End If
        If RemoveAllSubscribersFromEvent(ConnectedEvtEvent) = False Then
            fResult = False
            FAILMSG &= "ConnectedEvtEvent,"
        End If

        'Above this line, insert your subscriber events
        If fResult = False Then
            ' This only runs after at least one name was appended, so the string is never empty
            ' here. Example: "SweepProgressEvent,NewStatusEvent," becomes
            ' "SweepProgressEvent,NewStatusEvent" once the trailing comma is removed.
            FAILMSG = FAILMSG.Remove(FAILMSG.Length - 1, 1)
            SendMsgToODA("Remote Client events not registered successfully.", String.Concat("The following events were not registered successfully(", FAILMSG, "). Please reconnect to correct the problem."), EventLogEntryType.Error)
        End If
        Return fResult
    End Function
    ''' <summary>
    ''' Returns the number of subscribers in a chain. An event nobody has subscribed to has a
    ''' Nothing field and counts as 0.
    ''' </summary>
    Private Function CountEventDelegates(ByRef DelegateEvent As MulticastDelegate) As Integer
        Dim delList() As [Delegate]
        Dim Count As Integer = 0
        If Not DelegateEvent Is Nothing Then
            delList = DelegateEvent.GetInvocationList()
            Count = delList.Length
        End If
        Return Count

    End Function

    ''' <summary>
    ''' Checks the same eleven outgoing events as RemoveSubscribersFromAllEvents and returns False
    ''' if any of them has no subscriber. All empty events are named in a single error report.
    ''' </summary>
    Private Function CheckEventsForNoDelegates() As Boolean
        Dim FAILMSG As String = Nothing
        Dim fResult As Boolean = True

        If CountEventDelegates(SweepProgressEvent) = 0 Then
            fResult = False
            FAILMSG &= "SweepProgressEvent,"
        End If

        If CountEventDelegates(LambdaZeroProbabilityEvent) = 0 Then
            fResult = False
            FAILMSG &= "LambdaZeroProbabilityEvent,"
        End If
        If CountEventDelegates(LambdaZeroProgressEvent) = 0 Then
            fResult = False
            FAILMSG &= "LambdaZeroProgressEvent,"
        End If
        If CountEventDelegates(TriggerProgressEvent) = 0 Then
            fResult = False
            FAILMSG &= "TriggerProgressEvent,"
        End If
        If CountEventDelegates(PresetProgressEvent) = 0 Then
            fResult = False
            FAILMSG &= "PresetProgressEvent,"
        End If
        If CountEventDelegates(NewDataUpdateEvent) = 0 Then
            fResult = False
            FAILMSG &= "NewDataUpdateEvent,"
        End If
        If CountEventDelegates(EstimatedTestTimeEvent) = 0 Then
            fResult = False
            FAILMSG &= "EstimatedTestTimeEvent,"
        End If
        If CountEventDelegates(NewDataUpdatePortMonitorEvent) = 0 Then
            fResult = False
            FAILMSG &= "NewDataUpdatePortMonitorEvent,"
        End If
        If CountEventDelegates(NewStatusEvent) = 0 Then
            fResult = False
            FAILMSG &= "NewStatusEvent,"
        End If
        If CountEventDelegates(RemotingEvent) = 0 Then
            fResult = False
            FAILMSG &= "RemotingEvent,"
        End If
        If CountEventDelegates(ConnectedEvtEvent) = 0 Then
            fResult = False
            FAILMSG &= "ConnectedEvtEvent,"
        End If

        'Above this line, insert your subscriber events  
        If fResult = False Then
            FAILMSG = FAILMSG.Remove(FAILMSG.Length - 1, 1)
            SendMsgToODA("Remote Client events not registered successfully.", "The following events were not registered successfully(" & FAILMSG & "). Please reconnect to correct the problem.", EventLogEntryType.Error)
        End If
        Return fResult
    End Function

    ''' <summary>
    ''' Probes every BaseInvokeDel-backed outgoing event with a dummy payload. It uses empty
    ''' strings, zeros, UNSET enum members and a complete status, with BogusEvent True, silent True
    ''' and async False, so each call finishes before the next one starts. The per-event results are
    ''' ANDed, so a single failure makes the result False. Unlike the Notify methods, it does not
    ''' check Connected.
    ''' </summary>
    Public Function RemoveOrphanedEvents(ByVal useSeparateThread As Boolean) As Boolean
        'Description: Removes events from remoting that have lost a subscriber
        'Help: This is called when a subscriber seems to have either quit without shutting down or has crashed
        'Return: True = No problems, program may proceed as normal. False = Subscriber method no longer exists
        '        User should be warned that some remoting functions have been disabled. Disconnect and reconnect in order to continue.

        Dim eventResult As Boolean
        Dim fResult As Boolean = True

        ' The positional arguments are BogusEvent True, silent True and async False. Every probe
        ' below uses the same three trailing flags.
        eventResult = NewStatusSafe("", EventLogEntryType.Information, True, True, False)
        If eventResult = False Then fResult = False
        ' The DoEvents helper runs after each probe, before the next event is tried.
        m_DoEvents.DoEvents()

        eventResult = LambdaZeroProbabilitySafe(0, ODACommon.enumTLSSettlingProbability.SO_UNSET, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = LambdaZeroProgressSafe(ODACommon.enumStatus.complete, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = SweepProgressSafe(ODACommon.enumStatus.complete, ODACommon.enumTestType.ss_UNSET, ODACommon.enumAcquisitionMode.na_UNSET, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = NewDataUpdatePortMonitorSafe(0, 0, 0, 0, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = TriggerProgressSafeInvoke(ODACommon.enumStatus.complete, ODACommon.enumAcquisitionMode.na_UNSET, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = PresetProgressSafe(ODACommon.enumStatus.complete, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = RemotingSafe(False, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = NewDataUpdateSafe(0, 0, ODACommon.enumLaserMode.dummyConstUNSET, ODACommon.enumAcquisitionMode.na_UNSET, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        eventResult = EstimatedTestTimeSafe("", 0, True, True, False)
        If eventResult = False Then fResult = False
        m_DoEvents.DoEvents()

        ' Ends by claiming remote control. AnnounceRemote is raised only if m_RemoteMode was
        ' False, and DisconnectDeadClient clears the flag again right afterwards.
        AnnounceRemoteNotify()

        Return fResult
    End Function

    ''' <summary>
    ''' Gives direct get and set access to the SweepProgress backing field. The setter casts with
    ''' CType, so assigning a delegate of another type throws InvalidCastException, while assigning
    ''' Nothing drops every subscriber.
    ''' </summary>
    Public Property SweepProgressEventPtr() As MulticastDelegate
        Get
            Return SweepProgressEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            SweepProgressEvent = CType(Value, SweepProgressDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' Outgoing path for sweep progress. The notification is dropped while no client is connected,
    ''' and the helper's Boolean result is ignored here.
    ''' </summary>
    Public Sub SweepProgressNotify(ByVal Progress As ODACommon.enumStatus, ByVal eTestType As ODACommon.enumTestType, ByVal eTriggerMode As ODACommon.enumAcquisitionMode)
        If Me.Connected = False Then Exit Sub
        SweepProgressSafe(Progress, eTestType, eTriggerMode, False)
    End Sub

    Public Function SweepProgressSafe(ByVal Progress As ODACommon.enumStatus, ByVal eTestType As ODACommon.enumTestType, ByVal eTriggerMode As ODACommon.enumAcquisitionMode, ByVal BogusEvent As Boolean, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        ' The enums are converted to Int32 before boxing, so the payload holds only primitive
        ' values. The BogusEvent flag always travels as the last element, which lets a receiver
        ' tell real notifications from RemoveOrphanedEvents probes.
        Dim objs() As Object = {CType(Progress, Int32), CType(eTestType, Int32), CType(eTriggerMode, Int32), BogusEvent}
        ' The chain passed is the field's value at the time of the call. Subscribers added or
        ' removed afterwards do not affect this dispatch.
        Return sweepProg.BeginInvoke(ODACommon.eRemoteEventTypes.eSweep, "Sweep", SweepProgressEvent, objs, silent, async)
    End Function

    Public Property LambdaZeroProbabilityEventPtr() As MulticastDelegate
        Get
            Return LambdaZeroProbabilityEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            LambdaZeroProbabilityEvent = CType(Value, TLSSettlingProbabilityDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' Outgoing TLS settling-probability update. It is dropped while disconnected and does not
    ''' touch the instrument state.
    ''' </summary>
    Public Sub LambdaZeroProbabilityNotify(ByVal dTimeRemaining As Double, ByVal eProbability As ODACommon.enumTLSSettlingProbability)
        If Me.Connected = False Then Exit Sub
        LambdaZeroProbabilitySafe(dTimeRemaining, eProbability, False)
    End Sub

    Public Function LambdaZeroProbabilitySafe(ByVal dTimeRemaining As Double, ByVal eProbability As ODACommon.enumTLSSettlingProbability, ByVal BogusEvent As Boolean, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        ' dTimeRemaining is passed as a Double, and only the probability enum is narrowed to
        ' Int32.
        Dim objs() As Object = {dTimeRemaining, CType(eProbability, Int32), BogusEvent}
        Return lambdaZeroProb.BeginInvoke(ODACommon.eRemoteEventTypes.eLambdaZeroProbability, "TLS Settling Probability", LambdaZeroProbabilityEvent, objs, silent, async)

    End Function

    Public Property LambdaZeroProgressEventPtr() As MulticastDelegate
        Get
            Return LambdaZeroProgressEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            LambdaZeroProgressEvent = CType(Value, ProgressDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' The instrument state is updated before the connection check, so InstrumentState shows
    ''' zeroing even when no client is attached.
    ''' </summary>
    Public Sub LambdaZeroProgressNotify(ByVal Progress As ODACommon.enumStatus)
        InstrumentStateChange(Progress, ODACommon.eInstrumentStatus.zeroing)
        If Me.Connected = False Then Exit Sub
        LambdaZeroProgressSafe(Progress, False)
    End Sub

    ''' <summary>
    ''' BogusEvent is optional here, unlike SweepProgressSafe and LambdaZeroProbabilitySafe, where
    ''' it must be given.
    ''' </summary>
    Public Function LambdaZeroProgressSafe(ByVal Progress As ODACommon.enumStatus, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {CType(Progress, Int32), BogusEvent}
        Return lambdaZeroProg.BeginInvoke(ODACommon.eRemoteEventTypes.eLambdaZeroProgress, "TLS Settling Progress", LambdaZeroProgressEvent, objs, silent, async)
    End Function

    Public Property TriggerProgressEventPtr() As MulticastDelegate
        Get
            Return TriggerProgressEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            TriggerProgressEvent = CType(Value, TriggerProgressDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' Updates the state to triggering or idle first. GetDataForGraph reads the server's triggering
    ''' state to decide when to trim arrays.
    ''' </summary>
    Public Sub TriggerProgressNotify(ByVal Progress As ODACommon.enumStatus, ByVal eTriggerMode As ODACommon.enumAcquisitionMode)
        InstrumentStateChange(Progress, ODACommon.eInstrumentStatus.triggering)
        If Me.Connected = False Then Exit Sub
        TriggerProgressSafeInvoke(Progress, eTriggerMode, False)
    End Sub

    Public Function TriggerProgressSafeInvoke(ByVal Progress As ODACommon.enumStatus, ByVal eTriggerMode As ODACommon.enumAcquisitionMode, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {CType(Progress, Int32), CType(eTriggerMode, Int32), BogusEvent}
        Return triggerProg.BeginInvoke(ODACommon.eRemoteEventTypes.eTrigger, "Trigger", TriggerProgressEvent, objs, silent, async)
    End Function

    Public Property PresetProgressEventPtr() As MulticastDelegate
        Get
            Return PresetProgressEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            PresetProgressEvent = CType(Value, ProgressDelegateBlittable)
        End Set
    End Property

    Public Sub PresetProgressNotify(ByVal Progress As ODACommon.enumStatus)
        ' Example: at startup the state is unitialized, so the starting status of the first preset
        ' is skipped and not forwarded. Its complete status then sets idle and is forwarded. A
        ' later preset's starting status changes idle back to unitialized and is forwarded.
        If Progress = ODACommon.enumStatus.starting And Me.InstrumentStateEnum = ODACommon.eInstrumentStatus.unitialized Then Exit Sub 'Skip the first preset (i.e., startup)
        ' A starting preset marks the instrument unitialized until the matching complete or
        ' aborted status arrives.
        InstrumentStateChange(Progress, ODACommon.eInstrumentStatus.unitialized)
        If Me.Connected = False Then Exit Sub
        PresetProgressSafe(Progress, False)
    End Sub

    Public Function PresetProgressSafe(ByVal Progress As ODACommon.enumStatus, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {CType(Progress, Int32), BogusEvent}
        Return presetProg.BeginInvoke(ODACommon.eRemoteEventTypes.ePreset, "Preset", PresetProgressEvent, objs, silent, async)
    End Function

    Public Property NewDataUpdateEventPtr() As MulticastDelegate
        Get
            Return NewDataUpdateEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            NewDataUpdateEvent = CType(Value, NewDataUpdateDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' These indexes are recorded even while disconnected. A client polling GetDataForGraph can
    ''' therefore trim arrays to the points already acquired.
    ''' </summary>
    Private m_lastNewDataUpdateIndexPort1 As Integer = 0
    Private m_lastNewDataUpdateIndexPort2 As Integer = 0

    ''' <summary>
    ''' The indexes are stored before the connection check, so they stay current without a client.
    ''' </summary>
    Public Sub NewDataUpdateNotify(ByVal port1Index As Integer, ByVal port2Index As Integer, ByVal eLaserMode As ODACommon.enumLaserMode, ByVal eAcquisitionMode As ODACommon.enumAcquisitionMode)
        m_lastNewDataUpdateIndexPort1 = port1Index
        m_lastNewDataUpdateIndexPort2 = port2Index
        If Me.Connected = False Then Exit Sub
        NewDataUpdateSafe(port1Index, port2Index, eLaserMode, eAcquisitionMode, False)
    End Sub

    Private Function NewDataUpdateSafe(ByVal port1Index As Integer, ByVal port2Index As Integer, ByVal eLaserMode As ODACommon.enumLaserMode, ByVal eAcquisitionMode As ODACommon.enumAcquisitionMode, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        ' Both indexes and the two enums travel as Int32 values ahead of the BogusEvent flag.
        Dim objs() As Object = {port1Index, port2Index, CType(eLaserMode, Int32), CType(eAcquisitionMode, Int32), BogusEvent}
        Return newDataUpdateProc.BeginInvoke(ODACommon.eRemoteEventTypes.eNewDataUpdate, "NewDataUpdate", NewDataUpdateEvent, objs, silent, async)
    End Function

    Public Property EstimatedTestTimeEventPtr() As MulticastDelegate
        Get
            Return EstimatedTestTimeEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            EstimatedTestTimeEvent = CType(Value, EstimatedTestTimeDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' sTestName and the estimate are sent unchanged. RemoveOrphanedEvents probes this path with an
    ''' empty name and 0.
    ''' </summary>
    Public Sub EstimatedTestTimeNotify(ByVal sTestName As String, ByVal tsEstimate As Double)
        If Me.Connected = False Then Exit Sub
        EstimatedTestTimeSafe(sTestName, tsEstimate, False)
    End Sub

    Private Function EstimatedTestTimeSafe(ByVal sTestName As String, ByVal tsEstimate As Double, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {sTestName, tsEstimate, BogusEvent}
        Return estTestTime.BeginInvoke(ODACommon.eRemoteEventTypes.eEstimatedTestTime, "Estimated Test Time", EstimatedTestTimeEvent, objs, silent, async)
    End Function

    Public Property NewDataUpdatePortMonitorEventPtr() As MulticastDelegate
        Get
            Return NewDataUpdatePortMonitorEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            NewDataUpdatePortMonitorEvent = CType(Value, NewRealTimePortMonitorDataDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' Sends four power and drift monitor readings for the port monitor graph. They are dropped
    ''' while disconnected.
    ''' </summary>
    Public Sub NewDataUpdatePortMonitorNotify(ByVal Port1PowerMonitorData As Double, ByVal Port2PowerMonitorData As Double, ByVal Port1DriftMonitorData As Double, ByVal Port2DriftMonitorData As Double)
        If Me.Connected = False Then Exit Sub
        NewDataUpdatePortMonitorSafe(Port1PowerMonitorData, Port2PowerMonitorData, Port1DriftMonitorData, Port2DriftMonitorData, False)
    End Sub

    Private Function NewDataUpdatePortMonitorSafe(ByVal Port1PowerMonitorData As Double, ByVal Port2PowerMonitorData As Double, ByVal Port1DriftMonitorData As Double, ByVal Port2DriftMonitorData As Double, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {Port1PowerMonitorData, Port2PowerMonitorData, Port1DriftMonitorData, Port2DriftMonitorData, BogusEvent}
        Return newDataUpdatePortMon.BeginInvoke(ODACommon.eRemoteEventTypes.eRealTimePortMonitor, "RealTime Port Monitor", NewDataUpdatePortMonitorEvent, objs, silent, async)
    End Function

    Public Property NewStatusEventPtr() As MulticastDelegate
        Get
            Return NewStatusEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            NewStatusEvent = CType(Value, NewStatusDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' The EventLogEntryType is sent as its Int32 value, and the message text is unchanged.
    ''' </summary>
    Public Sub NewStatusNotify(ByVal Message As String, ByVal MessageType As EventLogEntryType)
        If Me.Connected = False Then Exit Sub
        NewStatusSafe(Message, MessageType, False)
    End Sub

    Private Function NewStatusSafe(ByVal Message As String, ByVal MessageType As EventLogEntryType, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {Message, CType(MessageType, Int32), BogusEvent}
        Return newStat.BeginInvoke(ODACommon.eRemoteEventTypes.eNewStatus, "New Status", NewStatusEvent, objs, silent, async)
    End Function

    Public Property RemotingEventPtr() As MulticastDelegate
        Get
            Return RemotingEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            RemotingEvent = CType(Value, RemotingDelegateBlittable)
        End Set
    End Property

    ''' <summary>
    ''' Forwards only real transitions of remote mode. Example: with the flag False,
    ''' RemotingNotify(True) sets it and sends once, and a second RemotingNotify(True) does nothing.
    ''' While disconnected, even the local flag is left unchanged.
    ''' </summary>
    Public Sub RemotingNotify(ByVal remotingIn As Boolean)
        If Me.Connected = False Then Exit Sub
        If m_RemoteMode = remotingIn Then Exit Sub
        m_RemoteMode = remotingIn
        RemotingSafe(remotingIn, False)
    End Sub

    Private Function RemotingSafe(ByVal remotingIn As Boolean, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False, Optional ByVal async As Boolean = True) As Boolean
        Dim objs() As Object = {remotingIn, BogusEvent}
        Return remModeInv.BeginInvoke(ODACommon.eRemoteEventTypes.eRemotingMode, "Remoting Mode", RemotingEvent, objs, silent, async)
    End Function

    ''' <summary>
    ''' The setter casts to ConnectedBlittable, so only delegates of that type can be installed as
    ''' connection-probe subscribers.
    ''' </summary>
    Public Property ConnectedEvtEventPtr() As MulticastDelegate
        Get
            Return ConnectedEvtEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            ConnectedEvtEvent = CType(Value, ConnectedBlittable)
        End Set
    End Property

    ''' <summary>
    ''' This method can only connect. A False argument returns at once, so disconnection must go
    ''' through ClientDisconnectedNotify. m_Connected becomes True before the event is sent, which
    ''' turns on every gated outgoing Notify.
    ''' </summary>
    Public Sub ConnectedStatusNotify(ByVal connected As Boolean)
        If connected = False Then Exit Sub  'Don't disconnect like this, do an ODA2 initiated disconnect (in module).

        If connected = True Then
            m_ClientAlive = True
        End If

        m_Connected = connected
        ConnectedStatusSafe(connected, False)
    End Sub

    ''' <summary>
    ''' Goes through BaseInvoke.ODARaiseEvent instead of a BaseInvokeDel helper. It passes no
    ''' event-type code and no async flag.
    ''' </summary>
    Private Function ConnectedStatusSafe(ByVal connected As Boolean, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False) As Boolean
        'Returns True/False based on if a method exists or not.
        'The return True does not necessarily mean that the method raising the event completes successfully.
        Dim objs() As Object = {connected, BogusEvent}
        Return conMode.ODARaiseEvent("Connect", ConnectedEvtEvent, objs, silent)
    End Function

    ''' <summary>
    ''' Set True on connect. CheckClientAlive clears it when the probe finds no subscriber. While it
    ''' is False, CheckClientAlive returns False without probing again until the client reconnects.
    ''' </summary>
    Private m_ClientAlive As Boolean = False
    ''' <summary>
    ''' Sends a silent dummy Connect event and then judges liveness by the state of
    ''' ConnectedEvtEvent after the call, not by the call's return value. A Nothing chain counts as
    ''' dead and a non-empty chain counts as alive. Each dead verdict is reported once, because
    ''' later calls see m_ClientAlive False and skip the probe.
    ''' </summary>
    Public Function CheckClientAlive(ByVal eventType As ODACommon.eRemoteEventTypes) As Boolean
        'Purpose: Check to see if remote client is still there.  If not, all RC event methods are removed so 
        '         as not to cause exceptions.
        ' The remote control check itself always reports alive, without probing.
        If eventType = ODACommon.eRemoteEventTypes.eRemoteControlCheck Then
            Return True
        End If
        If m_ClientAlive = True Then
            ' The arguments are connected True, BogusEvent True and silent True, so a subscriber
            ' can ignore the probe as not being a real state change.
            ConnectedStatusSafe(True, True, True)
            If ConnectedEvtEvent Is Nothing Then
                'This Is the situation in which the client is dead
                m_ClientAlive = False
                SendMsgToODA("Remoting application not found.", "The remoting client could not be contacted. This could be the result of either the remoting application crashing or exiting without disconnecting and terminating the remoting session.", EventLogEntryType.Error)
            Else
                'THe number of delegates needs to be checked in case the subscribers aren't properly
                'removed by the user
                Dim delList() As [Delegate]
                delList = ConnectedEvtEvent.GetInvocationList()
                If delList.Length > 0 Then
                    'Happy condition:  Both client method call returned (No exception), and delegate is present
                    m_ClientAlive = True
                Else
                    'Problem condition:  No delegate is present yet the call completed.  This can happen if the user forgets
                    'to unsubscribe from the event.
                    m_ClientAlive = False
                    SendMsgToODA("Remoting application not found.", "The remoting client could not be contacted. This could be the result of either the remoting application crashing or exiting without disconnecting and terminating the remoting session.", EventLogEntryType.Error)
                End If
            End If
        End If
        Return m_ClientAlive
    End Function

    ''' <summary>
    ''' The probes run first, while Connected is still True: ODARaiseEvent sends nothing once it
    ''' is False. The disconnect then releases the remote control that the probes claimed.
    ''' </summary>
    Public Sub DisconnectDeadClient()
        'Disconnect the Client and its processes after its crash on the client machine.
        RemoveOrphanedEvents(False)
        ' ClientDisconnectedNotify returns remote control to local, raises ClientDisconnected and
        ' clears Connected, in that order.
        ClientDisconnectedNotify()
    End Sub

    ''' <summary>
    ''' Get and set access to the Reconnect backing field. It is cast to ReconnectBlittable on
    ''' assignment.
    ''' </summary>
    Public Property ReconnectEvtPtr() As MulticastDelegate
        Get
            Return ReconnectEvtEvent
        End Get
        Set(ByVal Value As MulticastDelegate)
            ReconnectEvtEvent = CType(Value, ReconnectBlittable)
        End Set
    End Property

    ''' <summary>
    ''' Despite its name, the connected parameter carries an eRemoteEventTypes value, sent as Int32.
    ''' A False result from the helper is logged as an Information message with no details. An
    ''' exception is shown to the server's user in a message box.
    ''' </summary>
    Public Function ReconnectSafe(ByVal connected As ODACommon.eRemoteEventTypes, Optional ByVal BogusEvent As Boolean = False, Optional ByVal silent As Boolean = False) As Boolean
        Try
            Dim objs() As Object = {CType(connected, Int32), BogusEvent}
            Dim fResult As Boolean = reconnectMode.ODARaiseEvent("Reconnect", ReconnectEvtEvent, objs, silent)
            If fResult = False Then
                SendMsgToODA("Failed to send reconnect", "", EventLogEntryType.Information)
            End If
            Return fResult
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Records who connected and when, marks the client alive and raises ClientConnected for the
    ''' host. It does not set Connected, so outgoing notifications stay suppressed until
    ''' ConnectedStatusNotify(True) is also called.
    ''' </summary>
    Public Sub ClientConnectedNotify(ByVal clientName As String, ByVal remotingVersionNumber As String)
        m_clientMachineName = clientName
        m_connectTime = Now
        m_remotingVersionNumber = remotingVersionNumber
        m_ClientAlive = True

        RaiseEvent ClientConnected(clientName, remotingVersionNumber)

        ' Runs after ClientConnected, so the host's handlers see the new client details before
        ' AnnounceRemote fires.
        AnnounceRemoteNotify()
    End Sub

    Public Sub ClientDisconnectedNotify()
        'Do tasks, required upon disconnection of client

        'Event from client announcing they are about to disconnect
        AnnounceRemoteNotify(False)
        RaiseEvent ClientDisconnected()
        ' Connected is cleared only after the handlers have run, so they still see a connected
        ' state. ConnectTime and RemoteSWVersionNumber are kept, and only the client name is
        ' blanked.
        m_Connected = False
        m_clientMachineName = ""
    End Sub

    ''' <summary>
    ''' Removes all anonymous delegates
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveAllRCEventDelegates()
        ' The Boolean result is discarded. Failures surface only through the status-log message
        ' that RemoveSubscribersFromAllEvents sends.
        RemoveSubscribersFromAllEvents()
    End Sub

    ''' <summary>
    ''' The only inbound notification that does not claim remote control before raising its event.
    ''' </summary>
    Public Sub ConnectionCheckNotify()
        RaiseEvent ConnectionCheck()
    End Sub

    ''' <summary>
    ''' Inbound command from the client. Claiming remote control first means AnnounceRemote handlers
    ''' run before the StartSweep handler.
    ''' </summary>
    Public Sub StartSweepNotify()
        'Notifies ODA that Remote Client initiated acquisition
        Me.AnnounceRemoteNotify()

        'Call the Event (Not Required)
        RaiseEvent StartSweep()
    End Sub
    ''' <summary>
    ''' Same order as StartSweepNotify: remote control is claimed, then the host's
    ''' StartLengthMeasurement handler runs.
    ''' </summary>
    Public Sub StartLengthMeasurementNotify()
        'Notifies ODA that Remote Client initiated acquisition
        Me.AnnounceRemoteNotify()

        'Call the Event (Not Required)
        RaiseEvent StartLengthMeasurement()
    End Sub
    ''' <summary>
    ''' Also the sink for ODAValidationException caught by the settings setters. A rejected value
    ''' from the client is passed to the host's log instead of being thrown back across remoting.
    ''' </summary>
    Public Sub NewStatusLogEventNotify(ByVal Exc As ODAValidationException)
        Me.AnnounceRemoteNotify()

        'Call the Event (Not Required)
        RaiseEvent NewStatusLogEvent(Exc)
    End Sub

    ''' <summary>
    ''' Shared route for this class's own error reports from the cleanup, check, liveness and
    ''' reconnect paths. It does not change remote mode.
    ''' </summary>
    Public Sub SendMsgToODA(ByVal MsgSummary As String, ByVal MsgDetails As String, ByVal MessageType As EventLogEntryType)
        'Purpose:  Display a message in the ODA's status bar

        RaiseEvent NewStatusLogMsgEvent(MsgSummary, MsgDetails, MessageType)
    End Sub

    ''' <summary>
    ''' Claims remote control, then raises StartNormalization for the host.
    ''' </summary>
    Public Sub StartNormalizationNotify()
        'Notifies ODA that Remote Client initiated acquisition
        Me.AnnounceRemoteNotify()

        'Call the Event (Not Required)
        RaiseEvent StartNormalization()
    End Sub
    ''' <summary>
    ''' Declared as a Function with no return type or assignment, so it returns Nothing typed as
    ''' Object. Callers use it for its side effects only.
    ''' </summary>
    Public Function AbortMeasurementNotify()
        ' start AbortMeasurementNotify
        ' Notifies ODA that Remote Client initiated abortion of the measurement 

        ' Sets the flags which announces remote has control of ODA

        Me.AnnounceRemoteNotify()

        ' Call the Event  (Not Required)
        RaiseEvent AbortMeasurement()
        ' end AbortMeasurementNotify
    End Function
    ''' <summary>
    ''' Order matters here. Remote control is claimed, then PresetProgressNotify(starting) updates
    ''' the instrument state and tells the client, and only then is the host's Preset handler
    ''' raised.
    ''' </summary>
    Public Function PresetNotify()
        ' start PresetNotify
        ' Notifies ODA that Remote Client initiated  Preset 
        Me.AnnounceRemoteNotify()
        Me.PresetProgressNotify(ODACommon.enumStatus.starting)
        ' Call the Event   (Not Required)
        RaiseEvent Preset()
        ' end PresetNotify
    End Function
    ''' <summary>
    ''' Raises AnnounceRemote only when the flag changes. Example: after RemotingNotify(True) has
    ''' set m_RemoteMode, a later AnnounceRemoteNotify() raises nothing. ClientDisconnectedNotify's
    ''' call with False raises once and then stays quiet. Like the other argument-free Functions
    ''' here, it returns Nothing.
    ''' </summary>
    Public Function AnnounceRemoteNotify(Optional ByVal remoteHasControl As Boolean = True)
        ' Start AnnounceRemoteNotify
        ' Notifies ODA that Remote Client has control of ODA

        If m_RemoteMode = remoteHasControl Then Exit Function
        m_RemoteMode = remoteHasControl
        ' Sets the flags which announces remote has control of ODA
        ' Call the Event (Not Required)
        RaiseEvent AnnounceRemote(remoteHasControl)


        ' End AnnounceRemoteNotify
    End Function
    ''' <summary>
    ''' Claims remote control, then raises ModBias for the host.
    ''' </summary>
    Public Function ModBiasNotify()
        ' Start ModBiasNotify
        ' Notifies ODA that Remote Client initiated ModBias 
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent ModBias()
        ' End ModBiasNotify
    End Function

    ''' <summary>
    ''' Claims remote control, then raises ForceLambdaZero. It does not change InstrumentState; that
    ''' waits for LambdaZeroProgressNotify.
    ''' </summary>
    Public Function ForceLambdaZeroNotify()
        ' Forces a lambdazero event
        ' Start ForceLambdaZeroNotify
        ' Notifies ODA that Remote Client initiated ForceLambdaZero 
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent ForceLambdaZero()
        ' End ForceLambdaZeroNotify
    End Function

    ''' <summary>
    ''' Claims remote control, then raises Print for the host.
    ''' </summary>
    Public Function PrintNotify()
        ' Start PrintNotify
        ' Notifies ODA that Remote Client initiated Print() 
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent Print()
        ' End PrintNotify
    End Function
    ''' <summary>
    ''' Blocking command. The flag is set before the event is raised so a handler can clear it, and
    ''' then the call waits up to about 15 s. A timeout is not reported to the caller because
    ''' WaitUntilDone's result is discarded.
    ''' </summary>
    Public Function LaserStateNotify(ByVal onOffState As ODACommon.enumOnOff)
        ' Start LaserState()
        ' Notifies ODA that Remote Client Changed the laser state by 'On or 'Off' 
        'Raises the event LaserState(eOnOff)
        Me.AnnounceRemoteNotify()
        Me.BlockUntilUIDone = True
        ' Call the Event (Not Required)
        RaiseEvent LaserState(onOffState)
        Me.WaitUntilDone(15)
        ' End LaserState()
    End Function
    ''' <summary>
    ''' Claims remote control, then raises DriftMonitor for the host.
    ''' </summary>
    Public Function DriftMonitorNotify()
        ' Start DriftMonitorNotify
        ' Notifies ODA that Remote Client initiated DriftMonitor() 
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent DriftMonitor()
        ' End DriftMonitorNotify
    End Function

    ''' <summary>
    ''' Same blocking handshake as LaserStateNotify, but with a 60 s limit for the state-file
    ''' recall.
    ''' </summary>
    Public Function RecallNotify(ByVal filename As String)
        ' Start Recall()
        ' Notifies ODA that Remote Client initiated a Recall of state with a given filename
        'Raises the event Recall(ByVal filename As String)
        Me.AnnounceRemoteNotify()
        Me.BlockUntilUIDone = True
        ' Call the Event (Not Required)
        RaiseEvent Recall(filename)
        Me.WaitUntilDone(60)
        ' End Recall
    End Function
    ''' <summary>
    ''' Blocking save with a 60 s limit. The filename is passed to the host's Save handler
    ''' unchanged.
    ''' </summary>
    Public Function SaveNotify(ByVal filename As String)
        ' Start Save()
        ' Notifies ODA that Remote Client initiated a State save with a given filename
        'Raises the event Save(ByVal filename As String)
        Me.AnnounceRemoteNotify()
        Me.BlockUntilUIDone = True
        ' Call the Event (Not Required)
        RaiseEvent Save(filename)
        Me.WaitUntilDone(60)
        ' End Save
    End Function

    ''' <summary>
    ''' Claims remote control, then raises ToggleMode with the requested layout. It does not wait
    ''' for the host.
    ''' </summary>
    Public Function ToggleModeNotify(ByVal mode As ODACommon.eLayoutMode)
        ' Start ToggleMode
        ' Notifies ODA that Remote Client initiated a change in state
        'Raises the event ToggleMode(ByVal mode As eLayoutMode)
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent ToggleMode(mode)
        ' End ToggleMode
    End Function
    ''' <summary>
    ''' Unlike the other waiting commands, this one does not set BlockUntilUIDone first.
    ''' WaitUntilDone(5) returns at the first check unless a handler or the client has set the flag
    ''' to True, in which case it waits up to about 5 s.
    ''' </summary>
    Public Function DefineTraceNotify(ByVal graphNumber As Integer, ByVal trace As ODACommon.eTraceLetter, ByVal port As ODACommon.eODAPort, ByVal measurementType As ODACommon.eMeasurementType)
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent DefineTrace(graphNumber, trace, port, measurementType)
        Me.WaitUntilDone(5)
    End Function

    ''' <summary>
    ''' Blocking export with a 60 s limit. The filename goes to the host's FileExport handler
    ''' unchanged.
    ''' </summary>
    Public Function FileExportNotify(ByVal filename As String)
        ' Start AnnounceRemoteNotify
        ' Notifies ODA that Remote Client is exporting to a data file, creates additional file for length data
        'Raises the event FileExport(ByVal filename As String) 
        Me.AnnounceRemoteNotify()
        Me.BlockUntilUIDone = True
        ' Call the Event (Not Required)
        RaiseEvent FileExport(filename)
        Me.WaitUntilDone(60)
        ' End FileExportNotify
    End Function
    ''' <summary>
    ''' Same blocking pattern as FileExportNotify, but raises FileExportEnviron.
    ''' </summary>
    Public Function FileExportEnvironNotify(ByVal filename As String)
        ' Start AnnounceRemoteNotify
        ' Notifies ODA that Remote Client is exporting to a data file, creates additional file for length data
        'Raises the event FileExportEnviron(ByVal filename As String) 
        Me.AnnounceRemoteNotify()
        Me.BlockUntilUIDone = True
        ' Call the Event (Not Required)
        RaiseEvent FileExportEnviron(filename)
        Me.WaitUntilDone(60)
        ' End FileExportNotify
    End Function
    ''' <summary>
    ''' Claims remote control, then raises AutoScale with the requested setting. It does not wait.
    ''' </summary>
    Public Function AutoscaleNotify(ByVal enabled As Boolean)
        ' Start AutoscaleNotify
        ' Notifies ODA that Remote Client Changed Autoscale value
        'Raises the event Autoscale(ByVal enabled As Boolean)
        Me.AnnounceRemoteNotify()
        ' Call the Event (Not Required)
        RaiseEvent AutoScale(enabled)
        ' end AutoscaleNotify
    End Function

    ''' <summary>
    ''' The getter reads the measurement settings. The setter claims remote control, writes the
    ''' start value and revalidates normalization. An ODAValidationException from either step goes
    ''' to the host log instead of the caller, while other exceptions still reach the client.
    ''' </summary>
    Public Property MeasurementStart() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            Try
                m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart = Value
                m_InstServer.NormalizationValidator.Validate()
            Catch ex As ODAValidationException
                NewStatusLogEventNotify(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Mirrors MeasurementStart for the stop value, with the same handling of validation failures.
    ''' </summary>
    Public Property MeasurementStop() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStop
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            Try
                m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStop = Value
                m_InstServer.NormalizationValidator.Validate()
            Catch ex As ODAValidationException
                NewStatusLogEventNotify(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Carries the eXUnits enum as a Double, so the client must send the enum's numeric value. No
    ''' normalization revalidation follows.
    ''' </summary>
    Public Property MeasurementUnits() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisUnits
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisUnits = CType(Value, ODAXAxis.eXUnits)
        End Set
    End Property
    ''' <summary>
    ''' The Integer-typed properties here expose enums to remote clients. CType to an enum does not
    ''' check that the number is a defined member.
    ''' </summary>
    Public Property TriggerModeParams() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.TriggerModeParams.TriggerType
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.TriggerModeParams.TriggerType = CType(Value, ODACommon.eTriggerType)
        End Set
    End Property
    Public Property IFBandwidth() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.IFBandwidth
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.IFBandwidth = CType(Value, ODASensitivity.eIFBandwidth)
        End Set
    End Property
    ''' <summary>
    ''' Written straight through after claiming remote control. The Sensitivity object is
    ''' responsible for any range checking.
    ''' </summary>
    Public Property RFPower() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.RFPower
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.RFPower = Value
        End Set
    End Property
    Public Property SamplesPerWavelengthStep() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.SamplesPerWavelengthStep
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.SamplesPerWavelengthStep = Value
        End Set
    End Property

    Public Property DynamicDriftReduction() As Boolean
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.DynamicDriftReduction
        End Get
        Set(ByVal Value As Boolean)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.DynamicDriftReduction = Value
        End Set
    End Property

    ''' <summary>
    ''' Revalidates after writing, but outside any Try block. Any exception from the write or the
    ''' validation, including ODAValidationException, reaches the caller.
    ''' </summary>
    Public Property RFModulationFrequency() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Resolution.RFModulationFrequency
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Resolution.RFModulationFrequency = Value
            m_InstServer.NormalizationValidator.Validate()
        End Set
    End Property
    ''' <summary>
    ''' Only the write is guarded. A rejected step size goes to the host log, and normalization is
    ''' not revalidated.
    ''' </summary>
    Public Property StepSizeSteppedMode() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Resolution.IncrementSteppedMode
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            Try
                m_InstServer.MeasState.MeasurementObj.Settings.Resolution.IncrementSteppedMode = Value
            Catch ex As ODAValidationException
                NewStatusLogEventNotify(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The Integer is converted to the eTracePointsSweptMode enum without any range check.
    ''' </summary>
    Public Property StepCountSweptMode() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Resolution.TracePointsSweptMode
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Resolution.TracePointsSweptMode = CType(Value, ODAResolution.eTracePointsSweptMode)
        End Set
    End Property
    ''' <summary>
    ''' Read straight from the instrument server. This class keeps no copy.
    ''' </summary>
    Public ReadOnly Property LambdaZero() As Boolean
        Get
            Return m_InstServer.LambdaZero
        End Get
    End Property
    Public ReadOnly Property EstimatedTimeToLambdaZero() As Double
        Get
            Return m_InstServer.EstimatedTimeToLambdaZero
        End Get
    End Property
    ''' <summary>
    ''' The server's own state wins when it reports measuring. Otherwise the state tracked here from
    ''' zeroing, trigger and preset notifications is returned. Example: server idle while
    ''' TriggerProgressNotify(starting) has run gives triggering.
    ''' </summary>
    Public ReadOnly Property InstrumentState() As Integer
        Get
            If m_InstServer.InstrumentState = ODACommon.eInstrumentStatus.measuring Then
                Return m_InstServer.InstrumentState
            Else
                Return m_InstrumentState
            End If
        End Get
    End Property
    ''' <summary>
    ''' True only when the validator's flag is exactly VALID; every other normalization state gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property ValidNormalization() As Boolean
        Get
            If m_InstServer.NormalizationValidator.NormalizationStateFlag = Agilent.RALVITRA.Ag86038x.InstrumentServer.NormalizationValidator.eNormalzationState.VALID Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Property TLSHighPower() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.TLSHighPower
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.TLSHighPower = Value
        End Set
    End Property
    Public Property TLSAttenuationOutput2() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.AttenuationOutput2
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.AttenuationOutput2 = Value
        End Set
    End Property
    Public Property TLSPowerSelect() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.TLSPowerSelect
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.TLSPowerSelect = CType(Value, ODATLS.eTLSPowerSelect)
        End Set
    End Property
    ''' <summary>
    ''' Unlike most setters here, this one does not claim remote control or revalidate.
    ''' </summary>
    Public Property NormalizationUseCustomSettings() As Boolean
        Get
            Return m_InstServer.NormState.NormalizationObj.CustomNormalizationRange
        End Get
        Set(ByVal Value As Boolean)
            m_InstServer.NormState.NormalizationObj.CustomNormalizationRange = Value
        End Set
    End Property
    ''' <summary>
    ''' Guarded like MeasurementStart's setter, but without a revalidation call.
    ''' </summary>
    Public Property NormalizationStart() As Double
        Get
            Return m_InstServer.NormState.NormalizationObj.XStart
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            Try
                m_InstServer.NormState.NormalizationObj.XStart = Value
            Catch ex As ODAValidationException
                NewStatusLogEventNotify(ex)
            End Try
        End Set
    End Property
    Public Property NormalizationStop() As Double
        Get
            Return m_InstServer.NormState.NormalizationObj.XStop
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            Try
                m_InstServer.NormState.NormalizationObj.XStop = Value
            Catch ex As ODAValidationException
                NewStatusLogEventNotify(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Writes without claiming remote control or checking range, as do
    ''' NormalizationStepSizeSteppedMode and GDOffsetMode.
    ''' </summary>
    Public Property NormalizationStepCountSweptMode() As Integer
        Get
            Return m_InstServer.NormState.NormalizationObj.TracePointsSweptMode
        End Get
        Set(ByVal Value As Integer)
            m_InstServer.NormState.NormalizationObj.TracePointsSweptMode = CType(Value, ODAResolution.eTracePointsSweptMode)
        End Set
    End Property
    Public Property NormalizationStepSizeSteppedMode() As Double
        Get
            Return m_InstServer.NormState.NormalizationObj.IncrementSteppedMode
        End Get
        Set(ByVal Value As Double)
            Try
                m_InstServer.NormState.NormalizationObj.IncrementSteppedMode = Value
            Catch ex As ODAValidationException
                NewStatusLogEventNotify(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Claims remote control, then switches the normalization's PDA setting directly, with no
    ''' revalidation.
    ''' </summary>
    Public Property PDAEnabled() As Boolean
        Get
            Return m_InstServer.NormState.NormalizationObj.PDAEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me.AnnounceRemoteNotify()
            m_InstServer.NormState.NormalizationObj.PDAEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Validate runs after the raw write so the normalization state flag, read by
    ''' ValidNormalization, reflects the change.
    ''' </summary>
    Public Sub ClearModBias()
        'Clears the Mod Bias
        Me.AnnounceRemoteNotify()
        m_InstServer.NormState.NormalizationObj.ModBiasVoltage.RawDataValue = -5
        m_InstServer.NormalizationValidator.Validate()
    End Sub

    ''' <summary>
    ''' Drops the port's PDA array and disables it. A port value other than port1 or port2 clears
    ''' nothing, but validation still runs.
    ''' </summary>
    Public Sub ClearPDA(ByVal PortNum As ODACommon.eODAPort)
        Me.AnnounceRemoteNotify()
        Select Case PortNum
            Case ODACommon.eODAPort.port1
                m_InstServer.NormState.NormalizationObj.Results.Port1.PDA.PDAArray = Nothing
                m_InstServer.NormState.NormalizationObj.Results.Port1.PDA.Enabled = False
            Case ODACommon.eODAPort.port2
                m_InstServer.NormState.NormalizationObj.Results.Port2.PDA.PDAArray = Nothing
                m_InstServer.NormState.NormalizationObj.Results.Port2.PDA.Enabled = False
        End Select
        m_InstServer.NormalizationValidator.Validate()
    End Sub
    ''' <summary>
    ''' Clears the chosen port's normalization results through ClearResults(True). An unmatched port
    ''' is skipped, and validation runs in every case.
    ''' </summary>
    Public Sub ClearGDAndInsertionLossOffsets(ByVal PortNum As ODACommon.eODAPort)
        Me.AnnounceRemoteNotify()
        Select Case PortNum
            Case ODACommon.eODAPort.port1
                m_InstServer.NormState.NormalizationObj.Results.Port1.ClearResults(True)
            Case ODACommon.eODAPort.port2
                m_InstServer.NormState.NormalizationObj.Results.Port2.ClearResults(True)
        End Select
        m_InstServer.NormalizationValidator.Validate()
    End Sub
    Public Property PortsEnabled() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.PortMode
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.PortMode = CType(Value, ODACommon.ePortsEnabled)
        End Set
    End Property
    ''' <summary>
    ''' Writes the dispersion mode without revalidating, while MeasurementType writes the same
    ''' setting and revalidates.
    ''' </summary>
    Public Property DoDispersion() As ODACommon.eDispersionMode
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode
        End Get
        Set(ByVal Value As ODACommon.eDispersionMode)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer view of the same DispersionMode as DoDispersion. Only this setter calls Validate
    ''' afterwards.
    ''' </summary>
    Public Property MeasurementType() As Integer
        'Backwards compatible DoDispersion
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode = CType(Value, ODACommon.eDispersionMode)
            m_InstServer.NormalizationValidator.Validate()
        End Set
    End Property
    Public Property LengthMode() As Integer
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Length.LengthMode
        End Get
        Set(ByVal Value As Integer)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Length.LengthMode = CType(Value, ODALength.eLengthMode)
        End Set
    End Property
    Public Property IndexOfRefraction() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Length.IndexOfRefraction
        End Get
        Set(ByVal Value As Double)
            ' Written straight through. Clients can query the allowed range first through
            ' ValidDataCheck(REFRACTIVEINDEX).
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Length.IndexOfRefraction = Value
        End Set
    End Property
    Public Property SpecifiedLengthPort1() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Length.SpecifiedLengthPort1
        End Get
        Set(ByVal Value As Double)
            ' The SPECIFIEDLENGTH limits from ValidDataCheck describe the allowed range for both
            ' specified-length ports.
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Length.SpecifiedLengthPort1 = Value
        End Set
    End Property
    Public Property SpecifiedLengthPort2() As Double
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Length.SpecifiedLengthPort2
        End Get
        Set(ByVal Value As Double)
            Me.AnnounceRemoteNotify()
            m_InstServer.MeasState.MeasurementObj.Settings.Length.SpecifiedLengthPort2 = Value
        End Set
    End Property
    ''' <summary>
    ''' MEASUREMENT selects measurement results and any other data type selects normalization
    ''' results. For a port outside port1 and port2 no Return runs, so the function yields the
    ''' Double default of 0.
    ''' </summary>
    Public Function GetFiberLengthResults(ByVal MeasNormType As ODACommon.eMeasNormDataType, ByVal PortNum As ODACommon.eODAPort) As Double
        If MeasNormType = ODACommon.eMeasNormDataType.MEASUREMENT Then
            Select Case PortNum
                Case ODACommon.eODAPort.port1
                    Return m_InstServer.MeasState.MeasurementObj.Results.Port1.FiberLengthResults
                Case ODACommon.eODAPort.port2
                    Return m_InstServer.MeasState.MeasurementObj.Results.Port2.FiberLengthResults
            End Select

        Else
            Select Case PortNum
                Case ODACommon.eODAPort.port1
                    Return m_InstServer.NormState.NormalizationObj.Results.Port1.FiberLengthResults
                Case ODACommon.eODAPort.port2
                    Return m_InstServer.NormState.NormalizationObj.Results.Port2.FiberLengthResults
            End Select
        End If
    End Function
    ''' <summary>
    ''' Both endpoints come from the measurement Results, not the settings. They can differ from
    ''' MeasurementStart and MeasurementStop while new settings wait for the next acquisition.
    ''' </summary>
    Public Function GetXStartVal() As Double
        Return m_InstServer.MeasState.MeasurementObj.Results.XStart
    End Function
    Public Function GetXStopVal() As Double
        Return m_InstServer.MeasState.MeasurementObj.Results.XStop
    End Function

    ''' <summary>
    ''' Example for dispersion: XStart 1520, XStop 1570 and 501 points give 50 / 500 = 0.1. Zero
    ''' points returns 0. The function has no declared type, so callers convert the result, as
    ''' GetXValueFromPointIndex does.
    ''' </summary>
    Public Function GetXIncrement()
        Dim intervals As Double

        With m_InstServer.MeasState.MeasurementObj
            'For dispersion the length of the data array varies even though the frequency spacing...
            'is the same due to the uneven sampling in wavelength. Therefore, don't use XIncrement 
            'property. Use calculations here.
            If .Settings.DispersionMode = ODACommon.eDispersionMode.DISPERSION Then
                If .Results.TracePointsSweptMode = 0 Then Return 0
                intervals = .Results.TracePointsSweptMode - 1
                Return (.Results.XStop - .Results.XStart) / intervals
            Else
                Return m_InstServer.MeasState.MeasurementObj.Results.XIncrement
            End If
        End With
    End Function

    ''' <summary>
    ''' Any port other than port1 returns the port 2 index.
    ''' </summary>
    Public Function GetLastNewUpdateIndex(ByVal PortNum As ODACommon.eODAPort) As Integer
        If PortNum = ODACommon.eODAPort.port1 Then
            Return m_lastNewDataUpdateIndexPort1
        Else
            Return m_lastNewDataUpdateIndexPort2
        End If
    End Function

    ''' <summary>
    ''' Returns a port's raw array for one measurement type. During a non-dispersion triggering run
    ''' it is cut to the points reported so far. Example: a last index of 120 gives 121 GAIN points,
    ''' while CD gives 120 because its array ends one point earlier.
    ''' </summary>
    Public Function GetDataForGraph(ByVal measurementType As ODACommon.eMeasurementType, ByVal PortNum As ODACommon.eODAPort) As Double()
        Dim port As ODAMeasPort
        Dim fileGenLastIndex As Integer
        Dim dataArray As Double()

        If PortNum = ODACommon.eODAPort.port1 Then
            port = m_InstServer.MeasState.MeasurementObj.Results.Port1
        Else
            port = m_InstServer.MeasState.MeasurementObj.Results.Port2
        End If
        fileGenLastIndex = GetLastNewUpdateIndex(PortNum)

        Select Case measurementType
            Case ODACommon.eMeasurementType.CD
                dataArray = port.CD.RawData
                ' CD data ends one point before the other traces. CheckIfPointIndexInBounds
                ' applies the same minus one for CD.
                If fileGenLastIndex > 0 Then
                    fileGenLastIndex -= 1
                End If
            Case ODACommon.eMeasurementType.GAIN
                dataArray = port.Gain.RawData
            Case ODACommon.eMeasurementType.GD
                dataArray = port.GD.RawData
            Case ODACommon.eMeasurementType.PDL
                dataArray = port.PDL.RawData
            Case ODACommon.eMeasurementType.PMD
                dataArray = port.PMD.RawData
                'DO NOT Redim array BEFORE Measurement Complete for Dispersion since XLast is s different.
        End Select
        Console.WriteLine("Array Length Before = " & dataArray.Length.ToString)
        If Not m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode = ODACommon.eDispersionMode.DISPERSION And m_InstServer.InstrumentState = ODACommon.eInstrumentStatus.triggering Then
            Console.WriteLine("Redimming = " & fileGenLastIndex.ToString)
            ' ReDim Preserve allocates a new array and copies into it, so the stored RawData keeps
            ' its full length and only the returned copy is trimmed.
            ReDim Preserve dataArray(fileGenLastIndex)
        End If
        Console.WriteLine("Array Length After = " & dataArray.Length.ToString)
        Return dataArray
    End Function

    ''' <summary>
    ''' Uses the settings' XAxisStart, not the results' start, plus the increment times the index.
    ''' Example: start 1520, increment 0.1 and index 10 give 1521.
    ''' </summary>
    Public Function GetXValueFromPointIndex(ByVal PointIndex As Integer) As Double
        Dim startVal As Double
        Dim incr As Double
        startVal = m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart
        incr = CType(Me.GetXIncrement, Double)
        Return startVal + incr * PointIndex
    End Function

    ''' <summary>
    ''' Throws ApplicationException for a negative index or one past the last valid point. It
    ''' returns normally when the index is in range.
    ''' </summary>
    Public Sub CheckIfPointIndexInBounds(ByVal measurementType As ODACommon.eMeasurementType, ByVal PointIndex As Integer)
        If PointIndex < 0 Then
            Throw New ApplicationException("PointIndex cannot be less than zero.")
        End If

        Dim lastPointInArray As Integer     'aka. numPoints - 1

        If m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode = ODACommon.eDispersionMode.DISPERSION Then
            lastPointInArray = m_InstServer.MeasState.MeasurementObj.Settings.Resolution.TracePointsSweptMode - 1
        Else
            Dim xStart As Double = m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart
            Dim xStop As Double = m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStop
            Dim stepSize As Double = m_InstServer.MeasState.MeasurementObj.Settings.Resolution.IncrementSteppedMode

            ' Rounding to 6 decimals absorbs floating-point error before Floor. Example: (1570 −
            ' 1520) / 0.1 evaluates to about 499.9999999, rounds to 500, gives 501 points and a
            ' last index of 500.
            lastPointInArray = CType(Math.Floor(Math.Round((xStop - xStart) / stepSize, 6)), Int32) + 1
            lastPointInArray -= 1
        End If

        If measurementType = ODACommon.eMeasurementType.CD Then
            ' Example: with 501 points the last CD index is 499, one less than the other
            ' measurement types.
            lastPointInArray -= 1
        End If

        If PointIndex > lastPointInArray Then
            Throw New ApplicationException("PointIndex must be less than the number of trace points in the requested measurement.")
        End If

    End Sub

    ''' <summary>
    ''' Only a NullReferenceException, for example a fit entry with nothing in it, is turned into
    ''' the placeholder text. Any other exception from the lookup reaches the caller.
    ''' </summary>
    Public ReadOnly Property CurveFitEquation(ByVal CurveFitName As String) As String
        Get
            Try
                Return CType(m_InstServer.colCurveFitLibrary(CurveFitName).equation, String)
            Catch ex As NullReferenceException
                Return "No data until curve fit applied."
            End Try
        End Get
    End Property

    Public ReadOnly Property CurveFitDescription(ByVal CurveFitName As String) As String
        Get
            Return CType(m_InstServer.colCurveFitLibrary(CurveFitName).description, String)
        End Get
    End Property

    ''' <summary>
    ''' As the class's Default property, it lets a client write rc("name") to get a fit's short
    ''' name.
    ''' </summary>
    Default Public ReadOnly Property CurveFitShortName(ByVal CurveFitName As String) As String
        Get
            Return CType(m_InstServer.colCurveFitLibrary(CurveFitName).shortname, String)
        End Get
    End Property

    ''' <summary>
    ''' Reads ShortName by late binding on each library entry. When the library is empty, FitArray
    ''' is never allocated and Nothing is returned instead of an empty array.
    ''' </summary>
    Public Function CurveFitCatalog() As String()
        Dim FitArray() As String
        Dim index As Int32 = 0
        If m_InstServer.colCurveFitLibrary.Count > 0 Then
            ReDim FitArray(m_InstServer.colCurveFitLibrary.Count - 1)
        End If
        Dim fit As Object
        For Each fit In m_InstServer.colCurveFitLibrary
            FitArray(index) = CType(fit.ShortName, String)
            index += 1
        Next fit
        Return FitArray
    End Function

    ''' <summary>
    ''' Each log entry becomes "Summary|TimeStamp|MessageType|Detail". Detail is the last field, so
    ''' a reader can take everything after the third separator as the detail. An empty log has an
    ''' upper bound of −1 and gives a zero-length array.
    ''' </summary>
    Public Function StatusLog() As String()
        Dim i As Int32
        Dim statusEntries() As Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon.StatusEntry
        statusEntries = m_InstServer.StatusLogEntries
        Dim logString(statusEntries.GetUpperBound(0)) As String
        For i = 0 To statusEntries.GetUpperBound(0)
            logString(i) = statusEntries(i).Summary & "|" & statusEntries(i).TimeStamp.ToString & "|" & CType(statusEntries(i).MessageType, String) & "|" & statusEntries(i).Detail
        Next
        Return logString
    End Function

    Public Property GDOffsetMode() As ODASensitivity.eGDOffsetMode
        Get
            Return m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.GDOffsetMode
        End Get
        Set(ByVal Value As ODASensitivity.eGDOffsetMode)
            m_InstServer.MeasState.MeasurementObj.Settings.Sensitivity.GDOffsetMode = Value
        End Set
    End Property

    Private m_InstServer As InstrumentServer.InstrumentServer
    ''' <summary>
    ''' NonSerialized keeps the DoEvents helper out of any serialization of this object.
    ''' </summary>
    <NonSerialized()> Private m_DoEvents As DoEvents

    ''' <summary>
    ''' Starts as unitialized. PresetProgressNotify reads this value to skip the startup preset.
    ''' </summary>
    Private m_InstrumentState As ODACommon.eInstrumentStatus = ODACommon.eInstrumentStatus.unitialized
    ''' <summary>
    ''' Shared by the RemoteMode property, RemotingNotify and AnnounceRemoteNotify. Whichever of
    ''' them sets it first suppresses the others' change notification.
    ''' </summary>
    Private m_RemoteMode As Boolean            '= remoteHasControl

    Private m_connectTime As Date
    Private m_Connected As Boolean
    Private m_clientMachineName As String
    Private m_serverMachineName As String
    Private m_remotingVersionNumber As String

    Private m_ChannelMutex As Threading.Mutex

    ''' <summary>
    ''' One BaseInvokeDel per outgoing event, each built with a reference to this object and used
    ''' only by its matching Safe function.
    ''' </summary>
    Private sweepProg As New BaseInvokeDel(Me)
    Private lambdaZeroProb As New BaseInvokeDel(Me)
    Private lambdaZeroProg As New BaseInvokeDel(Me)
    Private triggerProg As New BaseInvokeDel(Me)
    Private presetProg As New BaseInvokeDel(Me)
    Private newDataUpdateProc As New BaseInvokeDel(Me)
    Private estTestTime As New BaseInvokeDel(Me)
    Private newDataUpdatePortMon As New BaseInvokeDel(Me)
    Private newStat As New BaseInvokeDel(Me)
    Private remModeInv As New BaseInvokeDel(Me)
    ''' <summary>
    ''' The connect and reconnect events use BaseInvoke's ODARaiseEvent and not the BeginInvoke path
    ''' of the other helpers.
    ''' </summary>
    Private conMode As New BaseInvoke(Me)
    Private reconnectMode As New BaseInvoke(Me)

    Private m_ProductVersion As String
    Private m_ProductName As String
    Private m_CompanyName As String
    Private m_ProductId As String

    ''' <summary>
    ''' Plain storage; these values are set and read by callers only.
    ''' </summary>
    Public Property ProductVersion() As String
        Get
            Return m_ProductVersion
        End Get
        Set(ByVal Value As String)
            m_ProductVersion = Value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return m_ProductName
        End Get
        Set(ByVal Value As String)
            m_ProductName = Value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return m_CompanyName
        End Get
        Set(ByVal Value As String)
            m_CompanyName = Value
        End Set
    End Property

    Public Property ProductId() As String
        Get
            Return m_ProductId
        End Get
        Set(ByVal Value As String)
            m_ProductId = Value
        End Set
    End Property

    'DEPRACATED ITEMS as of 1.0.0829.7
    Public Property AutoModulationFrequency() As Boolean
        'Used by test ASPs
        Get
            ' Read-through and write-through with no remote-control claim and no revalidation.
            Return m_InstServer.MeasState.MeasurementObj.Settings.Resolution.AutoRFModulationFrequency
        End Get
        Set(ByVal Value As Boolean)
            m_InstServer.MeasState.MeasurementObj.Settings.Resolution.AutoRFModulationFrequency = Value
        End Set
    End Property

    ''' <summary>
    ''' The password is passed unchanged to the Factory object's indexed property. Any check on it
    ''' happens there.
    ''' </summary>
    Public Property FactoryTLSUseCustomSettings(ByVal password As String) As Boolean
        Get
            Return m_InstServer.NormState.NormalizationObj.Factory.UseCustomSettings(password)
        End Get
        Set(ByVal Value As Boolean)
            m_InstServer.NormState.NormalizationObj.Factory.UseCustomSettings(password) = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the factory TLS power directly. Normalization is not revalidated.
    ''' </summary>
    Public Property FactoryTLSPower() As Double
        Get
            Return m_InstServer.NormState.NormalizationObj.Factory.TLS_Power
        End Get
        Set(ByVal Value As Double)
            m_InstServer.NormState.NormalizationObj.Factory.TLS_Power = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the factory swept margin directly, without announcing remote control.
    ''' </summary>
    Public Property FactoryTLSSweptMargin() As Double
        Get
            Return m_InstServer.NormState.NormalizationObj.Factory.TLS_SWEPT_Margin
        End Get
        Set(ByVal Value As Double)
            m_InstServer.NormState.NormalizationObj.Factory.TLS_SWEPT_Margin = Value
        End Set
    End Property

End Class
