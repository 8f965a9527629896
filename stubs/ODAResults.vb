' Stand-in for the instrument application's measurement and normalization objects (InstrumentObjects):
' their results, the normalization's own settings, its factory TLS settings and the curve-fit entries.

Imports Agilent.RALVITRA.Ag86038x.Framework.Common

Namespace InstrumentObjects

    Public Class ODAMeasurement
        Public Property Settings As New ODAMeasSettings
        Public Property Results As New ODAMeasResults
    End Class

    Public Class ODATrace
        Public Property RawData As Double() = New Double() {}
    End Class

    Public Class ODABaseResults
        Public Property XStart As Double
        Public Property XStop As Double
        Public Property XIncrement As Double
        Public Property TracePointsSweptMode As ODAResolution.eTracePointsSweptMode
    End Class

    Public Class ODAMeasResults
        Inherits ODABaseResults
        Public Property Port1 As New ODAMeasPort
        Public Property Port2 As New ODAMeasPort
    End Class

    Public Class ODABasePort
        Public Property Gain As New ODATrace
        Public Property GD As New ODATrace
        Public Property FiberLengthResults As Double
    End Class

    Public Class ODAMeasPort
        Inherits ODABasePort
        Public Property CD As New ODATrace
        Public Property PDL As New ODATrace
        Public Property PMD As New ODATrace
    End Class

    Public Class ODAPDA
        Public Property PDAArray As Double()
        Public Property Enabled As Boolean
    End Class

    Public Class ODANormPort
        Inherits ODABasePort
        Public Property PDA As New ODAPDA

        ' Clears the GD and insertion-loss (gain) offsets that the port holds.
        Public Sub ClearResults(ByVal clearOffsets As Boolean)
            If clearOffsets Then
                Gain.RawData = New Double() {}
                GD.RawData = New Double() {}
            End If
        End Sub
    End Class

    Public Class ODANormResults
        Public Property Port1 As New ODANormPort
        Public Property Port2 As New ODANormPort
    End Class

    Public Class ODAModBias
        ' -5 is the cleared value.
        Public Property RawDataValue As Double = -5
    End Class

    Public Class ODAFactory
        Public Property TLS_Power As Double
        Public Property TLS_SWEPT_Margin As Double

        ' No factory password is known here, so every password is refused.
        Public Property UseCustomSettings(ByVal password As String) As Boolean
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
                Throw New UnauthorizedAccessException("The factory password was refused.")
            End Set
        End Property
    End Class

    Public Class ODANormalization
        Private ReadOnly m_Limits As ODAMeasSettings
        Private m_XStart As Double
        Private m_XStop As Double
        Private m_IncrementSteppedMode As Double = 0.1
        Public Property CustomNormalizationRange As Boolean
        Public Property TracePointsSweptMode As ODAResolution.eTracePointsSweptMode = ODAResolution.eTracePointsSweptMode.P401
        Public Property PDAEnabled As Boolean
        Public Property ModBiasVoltage As New ODAModBias
        Public Property Results As New ODANormResults
        Public Property Factory As New ODAFactory

        ' The normalization is held to the measurement's limits.
        Public Sub New(ByVal limits As ODAMeasSettings)
            m_Limits = limits
            m_XStart = limits.XAxisParams.XAxisStart
            m_XStop = limits.XAxisParams.XAxisStop
        End Sub

        Public Property XStart() As Double
            Get
                Return m_XStart
            End Get
            Set(ByVal Value As Double)
                m_XStart = m_Limits.XAxisParams.ValidXAxisStartStop.Check(Value, "Normalization start")
            End Set
        End Property

        Public Property XStop() As Double
            Get
                Return m_XStop
            End Get
            Set(ByVal Value As Double)
                m_XStop = m_Limits.XAxisParams.ValidXAxisStartStop.Check(Value, "Normalization stop")
            End Set
        End Property

        Public Property IncrementSteppedMode() As Double
            Get
                Return m_IncrementSteppedMode
            End Get
            Set(ByVal Value As Double)
                m_IncrementSteppedMode = m_Limits.Resolution.ValidIncrementSteppedMode.Check(Value, "Normalization step size")
            End Set
        End Property
    End Class

    ' A polynomial curve fit of a fixed order, fitted by least squares to the points it is given.
    Public Class ODACurveFit
        Private ReadOnly m_Order As Integer
        Private m_Coefficients As Double()
        Public ReadOnly Property ShortName As String
        Public ReadOnly Property Description As String

        Public Sub New(ByVal shortName As String, ByVal description As String, ByVal order As Integer)
            Me.ShortName = shortName
            Me.Description = description
            m_Order = order
        End Sub

        ' Until a fit is applied there are no coefficients, so this throws NullReferenceException.
        Public ReadOnly Property Equation As String
            Get
                Dim terms(m_Coefficients.Length - 1) As String
                For i As Integer = 0 To m_Coefficients.Length - 1
                    terms(i) = m_Coefficients(i).ToString("G6") & If(i = 0, "", "*x^" & i)
                Next
                Return "y = " & String.Join(" + ", terms)
            End Get
        End Property

        ' Solves the normal equations by Gaussian elimination with partial pivoting.
        Public Sub Apply(ByVal x As Double(), ByVal y As Double())
            Dim n As Integer = m_Order + 1
            Dim a(n - 1, n) As Double
            For k As Integer = 0 To x.Length - 1
                For i As Integer = 0 To n - 1
                    For j As Integer = 0 To n - 1
                        a(i, j) += x(k) ^ (i + j)
                    Next
                    a(i, n) += y(k) * x(k) ^ i
                Next
            Next
            For c As Integer = 0 To n - 1
                Dim p As Integer = c
                For r As Integer = c + 1 To n - 1
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                For j As Integer = 0 To n
                    Dim t As Double = a(c, j) : a(c, j) = a(p, j) : a(p, j) = t
                Next
                For r As Integer = c + 1 To n - 1
                    Dim f As Double = a(r, c) / a(c, c)
                    For j As Integer = c To n
                        a(r, j) -= f * a(c, j)
                    Next
                Next
            Next
            Dim coefficients(n - 1) As Double
            For i As Integer = n - 1 To 0 Step -1
                Dim s As Double = a(i, n)
                For j As Integer = i + 1 To n - 1
                    s -= a(i, j) * coefficients(j)
                Next
                coefficients(i) = s / a(i, i)
            Next
            m_Coefficients = coefficients
        End Sub
    End Class

End Namespace
