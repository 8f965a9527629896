' Stand-in for the instrument application's measurement settings (InstrumentObjects): each keeps what
' is set; the setters the library guards reject a value outside their Valid* limits and keep the old one.

Imports Agilent.RALVITRA.Ag86038x.Framework.Common

Namespace InstrumentObjects

    Public Class ODAMeasSettings
        Public Property XAxisParams As New ODAXAxis
        Public Property TriggerModeParams As New ODATriggerMode
        Public Property Sensitivity As New ODASensitivity
        Public Property Resolution As New ODAResolution
        Public Property TLSParams As New ODATLS
        Public Property Length As New ODALength
        Public Property PortMode As ODACommon.ePortsEnabled = ODACommon.ePortsEnabled.BOTH
        Public Property DispersionMode As ODACommon.eDispersionMode
    End Class

    Public Class ODAXAxis
        Public Enum eXUnits
            WAVELENGTH
            FREQUENCY
        End Enum

        Private m_XAxisStart As Double = 1530
        Private m_XAxisStop As Double = 1570
        Public Property ValidXAxisStartStop As New clsValidateParams(1510, 1640, 1530)
        Public Property XAxisUnits As eXUnits

        Public Property XAxisStart() As Double
            Get
                Return m_XAxisStart
            End Get
            Set(ByVal Value As Double)
                m_XAxisStart = ValidXAxisStartStop.Check(Value, "X axis start")
            End Set
        End Property

        Public Property XAxisStop() As Double
            Get
                Return m_XAxisStop
            End Get
            Set(ByVal Value As Double)
                m_XAxisStop = ValidXAxisStartStop.Check(Value, "X axis stop")
            End Set
        End Property
    End Class

    Public Class ODATriggerMode
        Public Property TriggerType As ODACommon.eTriggerType
    End Class

    Public Class ODASensitivity
        Public Enum eIFBandwidth
            NARROW
            WIDE
        End Enum

        Public Enum eGDOffsetMode
            AUTO
            MANUAL
        End Enum

        Public Property IFBandwidth As eIFBandwidth
        Public Property RFPower As Double
        Public Property SamplesPerWavelengthStep As Integer = 8
        Public Property DynamicDriftReduction As Boolean
        Public Property GDOffsetMode As eGDOffsetMode
        Public Property ValidRFPower As New clsValidateParams(-10, 10, 0)
        Public Property ValidSamplesPerWavelengthStep As New clsValidateParamsInt(1, 64, 8)
    End Class

    Public Class ODAResolution
        ' The value of each member is its number of trace points.
        Public Enum eTracePointsSweptMode
            P101 = 101
            P201 = 201
            P401 = 401
            P801 = 801
            P1601 = 1601
        End Enum

        Private m_RFModulationFrequency As Double = 500
        Private m_IncrementSteppedMode As Double = 0.1
        Public Property AutoRFModulationFrequency As Boolean
        Public Property TracePointsSweptMode As eTracePointsSweptMode = eTracePointsSweptMode.P401
        Public Property ValidIncrementSteppedMode As New clsValidateParams(0.001, 10, 0.1)
        Public Property ValidTracePointsSteppedMode As New clsValidateParamsInt(2, 20001, 401)
        Public Property ValidRFModulationFrequency As New clsValidateParams(1, 2700, 500)

        Public Property RFModulationFrequency() As Double
            Get
                Return m_RFModulationFrequency
            End Get
            Set(ByVal Value As Double)
                m_RFModulationFrequency = ValidRFModulationFrequency.Check(Value, "RF modulation frequency")
            End Set
        End Property

        Public Property IncrementSteppedMode() As Double
            Get
                Return m_IncrementSteppedMode
            End Get
            Set(ByVal Value As Double)
                m_IncrementSteppedMode = ValidIncrementSteppedMode.Check(Value, "Step size")
            End Set
        End Property
    End Class

    Public Class ODATLS
        Public Enum eTLSPowerSelect
            LOW_POWER
            HIGH_POWER
        End Enum

        Public Property TLSHighPower As Double = 6
        Public Property AttenuationOutput2 As Double
        Public Property TLSPowerSelect As eTLSPowerSelect
        Public Property ValidTLSHighPower As New clsValidateParams(-10, 13, 6)
        Public Property ValidAttenuationOutput2 As New clsValidateParams(0, 60, 0)
    End Class

    Public Class ODALength
        Public Enum eLengthMode
            MEASURED
            SPECIFIED
        End Enum

        Public Property LengthMode As eLengthMode
        Public Property IndexOfRefraction As Double = 1.4682
        Public Property SpecifiedLengthPort1 As Double = 1
        Public Property SpecifiedLengthPort2 As Double = 1
        Public Property ValidIndexOfRefraction As New clsValidateParams(1, 2, 1.4682)
        Public Property ValidSpecifiedLength As New clsValidateParams(0, 100000, 1)
    End Class

End Namespace
