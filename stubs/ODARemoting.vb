' Stand-in for the instrument application's remoting delegates (InstrumentObjects.ODARemoting).
' Each client-bound "Blittable" delegate takes the values its *Safe function puts in objs, in order;
' each host-side delegate takes the arguments of its RaiseEvent line.

Imports Agilent.RALVITRA.Ag86038x.Framework.Common

Namespace InstrumentObjects.ODARemoting

    Public Delegate Sub SweepProgressDelegateBlittable(ByVal Progress As Int32, ByVal TestType As Int32, ByVal TriggerMode As Int32, ByVal BogusEvent As Boolean)
    Public Delegate Sub TLSSettlingProbabilityDelegateBlittable(ByVal TimeRemaining As Double, ByVal Probability As Int32, ByVal BogusEvent As Boolean)
    Public Delegate Sub ProgressDelegateBlittable(ByVal Progress As Int32, ByVal BogusEvent As Boolean)
    Public Delegate Sub TriggerProgressDelegateBlittable(ByVal Progress As Int32, ByVal TriggerMode As Int32, ByVal BogusEvent As Boolean)
    Public Delegate Sub NewDataUpdateDelegateBlittable(ByVal Port1Index As Int32, ByVal Port2Index As Int32, ByVal LaserMode As Int32, ByVal AcquisitionMode As Int32, ByVal BogusEvent As Boolean)
    Public Delegate Sub EstimatedTestTimeDelegateBlittable(ByVal TestName As String, ByVal Estimate As Double, ByVal BogusEvent As Boolean)
    Public Delegate Sub NewRealTimePortMonitorDataDelegateBlittable(ByVal Port1PowerMonitorData As Double, ByVal Port2PowerMonitorData As Double, ByVal Port1DriftMonitorData As Double, ByVal Port2DriftMonitorData As Double, ByVal BogusEvent As Boolean)
    Public Delegate Sub NewStatusDelegateBlittable(ByVal Message As String, ByVal MessageType As Int32, ByVal BogusEvent As Boolean)
    Public Delegate Sub RemotingDelegateBlittable(ByVal Remoting As Boolean, ByVal BogusEvent As Boolean)
    Public Delegate Sub ConnectedBlittable(ByVal Connected As Boolean, ByVal BogusEvent As Boolean)
    Public Delegate Sub ReconnectBlittable(ByVal EventType As Int32, ByVal BogusEvent As Boolean)

    Public Delegate Sub PrintDelegate()
    Public Delegate Sub FileExportDelegate(ByVal filename As String)
    Public Delegate Sub ModBiasDelegate()
    Public Delegate Sub ForceLambdaZeroDelegate()
    Public Delegate Sub RecallDelegate(ByVal filename As String)
    Public Delegate Sub PresetDelegate()
    Public Delegate Sub AbortMeasurementDelegate()
    Public Delegate Sub SaveDelegate(ByVal filename As String)
    Public Delegate Sub AutoscaleDelegate(ByVal enabled As Boolean)
    Public Delegate Sub StartNormDelegate()
    Public Delegate Sub FileExportEnvironDelegate(ByVal filename As String)
    Public Delegate Sub LaserStateDelegate(ByVal onOffState As ODACommon.enumOnOff)
    Public Delegate Sub StartLengthMeasurementDelegate()
    Public Delegate Sub ToggleModeDelegate(ByVal mode As ODACommon.eLayoutMode)
    Public Delegate Sub NewStatusLogMsgDelegate(ByVal MsgSummary As String, ByVal MsgDetails As String, ByVal MessageType As EventLogEntryType)
    Public Delegate Sub DriftMonitorDelegate()
    Public Delegate Sub NewStatusLogEventDelegate(ByVal Exc As ODAValidationException)
    Public Delegate Sub ClientConnectedDelegate(ByVal clientName As String, ByVal remotingVersionNumber As String)
    Public Delegate Sub AnnounceRemoteDelegate(ByVal remoteHasControl As Boolean)
    Public Delegate Sub ConnectionCheckDelegate()
    Public Delegate Sub ClientDisconnectedDelegate()
    Public Delegate Sub DefineTraceDelegate(ByVal graphNumber As Integer, ByVal trace As ODACommon.eTraceLetter, ByVal port As ODACommon.eODAPort, ByVal measurementType As ODACommon.eMeasurementType)
    Public Delegate Sub StartSweepDelegate()

End Namespace
