' Stand-in for the instrument application's instrument server (InstrumentServer): it holds the
' measurement and normalization objects and the instrument's status. No instrument is attached, so a
' measurement or normalization run fills the results from the settings with a plain fiber model, and a
' measurement run applies each curve fit of the library to port 1's group delay.

Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects

Namespace InstrumentServer

    Public Class MeasurementState
        Public Property MeasurementObj As New ODAMeasurement
    End Class

    Public Class NormalizationState
        Public Property NormalizationObj As ODANormalization
    End Class

    Public Class NormalizationValidator
        Public Enum eNormalzationState
            INVALID
            VALID
        End Enum

        Private ReadOnly m_Server As InstrumentServer
        Public Property NormalizationStateFlag As eNormalzationState

        Public Sub New(ByVal server As InstrumentServer)
            m_Server = server
        End Sub

        ' Valid while the normalization covers the measurement's X range, holds a mod bias and GD data.
        Public Sub Validate()
            Dim x As ODAXAxis = m_Server.MeasState.MeasurementObj.Settings.XAxisParams
            Dim n As ODANormalization = m_Server.NormState.NormalizationObj
            If n.XStart <= x.XAxisStart AndAlso n.XStop >= x.XAxisStop AndAlso n.ModBiasVoltage.RawDataValue <> -5 _
                AndAlso n.Results.Port1.GD.RawData.Length > 0 AndAlso n.Results.Port2.GD.RawData.Length > 0 Then
                NormalizationStateFlag = eNormalzationState.VALID
            Else
                NormalizationStateFlag = eNormalzationState.INVALID
            End If
        End Sub
    End Class

    Public Class InstrumentServer
        Private Const c_SpeedOfLight As Double = 0.000299792458 ' m/ps
        Private Const c_Dispersion As Double = 0.000017 ' ps/(nm m), a standard single-mode fiber
        Private ReadOnly m_StatusLog As New List(Of ODACommon.StatusEntry)
        Public Property MeasState As New MeasurementState
        Public Property NormState As New NormalizationState
        Public Property NormalizationValidator As NormalizationValidator
        Public Property LambdaZero As Boolean
        Public Property EstimatedTimeToLambdaZero As Double
        Public Property InstrumentState As ODACommon.eInstrumentStatus
        Public Property colCurveFitLibrary As New Collection

        Public Sub New()
            NormState.NormalizationObj = New ODANormalization(MeasState.MeasurementObj.Settings)
            NormalizationValidator = New NormalizationValidator(Me)
            colCurveFitLibrary.Add(New ODACurveFit("Linear", "First-order polynomial least-squares fit", 1), "Linear")
            colCurveFitLibrary.Add(New ODACurveFit("Quadratic", "Second-order polynomial least-squares fit", 2), "Quadratic")
        End Sub

        Public ReadOnly Property StatusLogEntries As ODACommon.StatusEntry()
            Get
                Return m_StatusLog.ToArray()
            End Get
        End Property

        Public Sub AddStatusEntry(ByVal summary As String, ByVal detail As String, ByVal messageType As EventLogEntryType)
            m_StatusLog.Add(New ODACommon.StatusEntry With {.Summary = summary, .TimeStamp = Now, .MessageType = messageType, .Detail = detail})
        End Sub

        Public Sub RunMeasurement()
            Dim s As ODAMeasSettings = MeasState.MeasurementObj.Settings
            Dim r As ODAMeasResults = MeasState.MeasurementObj.Results
            r.XStart = s.XAxisParams.XAxisStart
            r.XStop = s.XAxisParams.XAxisStop
            r.TracePointsSweptMode = s.Resolution.TracePointsSweptMode
            Dim count As Integer
            Grid(s.DispersionMode, r.XStart, r.XStop, s.Resolution.IncrementSteppedMode, r.TracePointsSweptMode, count, r.XIncrement)
            FillMeasPort(r.Port1, count, r.XIncrement, s.Length.SpecifiedLengthPort1, s.Length.IndexOfRefraction)
            FillMeasPort(r.Port2, count, r.XIncrement, s.Length.SpecifiedLengthPort2, s.Length.IndexOfRefraction)
            Dim x As Double() = Trace(count, Function(i) r.XStart + r.XIncrement * i)
            For Each fit As ODACurveFit In colCurveFitLibrary
                fit.Apply(x, r.Port1.GD.RawData)
            Next
        End Sub

        Public Sub RunNormalization()
            Dim s As ODAMeasSettings = MeasState.MeasurementObj.Settings
            Dim n As ODANormalization = NormState.NormalizationObj
            If Not n.CustomNormalizationRange Then
                n.XStart = s.XAxisParams.XAxisStart
                n.XStop = s.XAxisParams.XAxisStop
            End If
            Dim count As Integer
            Dim increment As Double
            Grid(s.DispersionMode, n.XStart, n.XStop, n.IncrementSteppedMode, n.TracePointsSweptMode, count, increment)
            Dim ports As ODANormPort() = {n.Results.Port1, n.Results.Port2}
            Dim lengths As Double() = {s.Length.SpecifiedLengthPort1, s.Length.SpecifiedLengthPort2}
            For p As Integer = 0 To 1
                FillPort(ports(p), count, increment, lengths(p), s.Length.IndexOfRefraction)
                ports(p).PDA.Enabled = n.PDAEnabled
                ports(p).PDA.PDAArray = If(n.PDAEnabled, New Double(count - 1) {}, Nothing)
            Next
            n.ModBiasVoltage.RawDataValue = 2.5
            NormalizationValidator.Validate()
        End Sub

        ' The point count that RemoteControl.CheckIfPointIndexInBounds works from, and the spacing:
        ' the step size, or in dispersion mode the span over the trace points.
        Private Shared Sub Grid(ByVal mode As ODACommon.eDispersionMode, ByVal xStart As Double, ByVal xStop As Double, ByVal stepSize As Double, ByVal tracePoints As Integer, ByRef count As Integer, ByRef increment As Double)
            If mode = ODACommon.eDispersionMode.DISPERSION Then
                count = tracePoints
                increment = (xStop - xStart) / (count - 1)
            Else
                count = CInt(Math.Floor(Math.Round((xStop - xStart) / stepSize, 6))) + 1
                increment = stepSize
            End If
        End Sub

        ' Group delay of the fiber, rising with its dispersion across the sweep, and its loss.
        Private Shared Sub FillPort(ByVal port As ODABasePort, ByVal count As Integer, ByVal increment As Double, ByVal length As Double, ByVal index As Double)
            port.GD.RawData = Trace(count, Function(i) length * index / c_SpeedOfLight + c_Dispersion * length * increment * i)
            port.Gain.RawData = Trace(count, Function(i) -0.0002 * length)
            port.FiberLengthResults = length
        End Sub

        ' CD is the slope of GD between neighbouring points, so it holds one value fewer.
        Private Shared Sub FillMeasPort(ByVal port As ODAMeasPort, ByVal count As Integer, ByVal increment As Double, ByVal length As Double, ByVal index As Double)
            FillPort(port, count, increment, length, index)
            port.CD.RawData = Trace(count - 1, Function(i) (port.GD.RawData(i + 1) - port.GD.RawData(i)) / increment)
            port.PDL.RawData = Trace(count, Function(i) 0.02)
            port.PMD.RawData = Trace(count, Function(i) 0.1 * Math.Sqrt(length / 1000))
        End Sub

        Private Shared Function Trace(ByVal count As Integer, ByVal value As Func(Of Integer, Double)) As Double()
            Dim data(count - 1) As Double
            For i As Integer = 0 To count - 1
                data(i) = value(i)
            Next
            Return data
        End Function
    End Class

End Namespace
