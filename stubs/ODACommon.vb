' Stand-in for the instrument application's shared enums and status entry (InstrumentObjects.ODACommon).

Namespace InstrumentObjects

    Public Class ODACommon

        ' Each name that RemoteControl passes is the same value as the name BaseInvoke selects on.
        Public Enum eRemoteEventTypes
            SweepProgressEvent
            LambdaZeroProbabilityEvent
            LambdaZeroProgressEvent
            New_RC2_Post_Processing_Events
            PresetProgressEvent
            LidarDataUpdateEvent
            EstimatedTestTimeEvent
            LidarDataUpdatePortMonitorEvent
            NewStatusEvent
            RemotingEvent
            ConnectedEvent
            RCReconnectEvent
            eRemoteControlCheck
            eSweep = SweepProgressEvent
            eLambdaZeroProbability = LambdaZeroProbabilityEvent
            eLambdaZeroProgress = LambdaZeroProgressEvent
            eTrigger = New_RC2_Post_Processing_Events
            ePreset = PresetProgressEvent
            eNewDataUpdate = LidarDataUpdateEvent
            eEstimatedTestTime = EstimatedTestTimeEvent
            eRealTimePortMonitor = LidarDataUpdatePortMonitorEvent
            eNewStatus = NewStatusEvent
            eRemotingMode = RemotingEvent
        End Enum

        Public Enum eInstrumentStatus
            unitialized
            idle
            zeroing
            triggering
            measuring
        End Enum

        Public Enum enumStatus
            starting
            complete
            aborted
        End Enum

        Public Enum eValidateDataType
            REFRACTIVEINDEX
            SPECIFIEDLENGTH
            SWEPTSTEPSIZE
            SWEPTTRACEPOINTS
            SENSITIVITYSAMPLESPERSTEP
            SENSITIVITY
            VALIDATTENOUTPUT2
            VALIDHIGHPOWER
            VALIDXAXISSTARTSTOP
            RFMODULATIONFREQUENCY
        End Enum

        Public Enum enumTLSSettlingProbability
            SO_UNSET
        End Enum

        Public Enum enumTestType
            ss_UNSET
        End Enum

        Public Enum enumAcquisitionMode
            na_UNSET
        End Enum

        Public Enum enumLaserMode
            dummyConstUNSET
        End Enum

        Public Enum eODAPort
            port1
            port2
        End Enum

        Public Enum eMeasurementType
            CD
            GAIN
            GD
            PDL
            PMD
        End Enum

        Public Enum eDispersionMode
            STANDARD
            DISPERSION
        End Enum

        Public Enum eMeasNormDataType
            MEASUREMENT
            NORMALIZATION
        End Enum

        Public Enum enumOnOff
            OFF
            [ON]
        End Enum

        Public Enum eLayoutMode
            SINGLE_GRAPH
            DUAL_GRAPH
        End Enum

        Public Enum eTraceLetter
            A
            B
        End Enum

        Public Enum eTriggerType
            INTERNAL
            EXTERNAL
        End Enum

        Public Enum ePortsEnabled
            PORT1
            PORT2
            BOTH
        End Enum

        Public Structure StatusEntry
            Public Summary As String
            Public TimeStamp As Date
            Public MessageType As EventLogEntryType
            Public Detail As String
        End Structure

    End Class

End Namespace
