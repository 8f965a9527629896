' Delivers remote client events for a RemoteControl parent, either on the caller's thread or on a
' thread-pool thread through a delegate's BeginInvoke. BaseInvokeDel owns one BaseInvoke and
' routes each call to its SendEvent, which serializes sends on the parent's ChannelMutex.
' SendEvent maps the event type to one of the parent's delegate properties, and ODARaiseEvent
' invokes each subscriber by reflection and removes any that throw TargetInvocationException. When
' a send fails and leaves no subscribers while the client still answers, SendEvent reconnects,
' waits a second and sends once more.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Threading
Imports System.Windows.Forms

Public Class BaseInvokeDel


    ''' <summary>
    ''' The signature mirrors WrappedBaseInvoke so del can bind to it and expose the
    ''' compiler-generated BeginInvoke used for the asynchronous path.
    ''' </summary>
    Public Delegate Sub DoBaseInvokeDelegate(ByVal invoker As BaseInvoke, ByVal EventType As InstrumentObjects.ODACommon.eRemoteEventTypes, ByVal EventName As String, ByRef DelegateEvent As System.MulticastDelegate, ByVal Args As Object, ByVal silent As Boolean)
    Private m_Parent As RemoteControl
    Private m_baseInvokeInv As BaseInvoke
    Private del As DoBaseInvokeDelegate


    ''' <summary>
    ''' Runs on the thread-pool thread started by del.BeginInvoke; the Boolean that SendEvent
    ''' returns is dropped here, so an asynchronous caller never learns whether delivery worked.
    ''' </summary>
    Private Sub WrappedBaseInvoke(ByVal invoker As BaseInvoke, ByVal EventType As InstrumentObjects.ODACommon.eRemoteEventTypes, ByVal EventName As String, ByRef DelegateEvent As System.MulticastDelegate, ByVal Args As Object, ByVal silent As Boolean)

        invoker.SendEvent(EventType, EventName, DelegateEvent, Args, silent)

    End Sub
    ' DelegateEvent is ByVal: the send drops dead subscribers through the Ptr properties, and a
    ' copy-back of this snapshot into the caller's event field would put them back.
    Public Function BeginInvoke(ByVal EventType As InstrumentObjects.ODACommon.eRemoteEventTypes, ByVal EventName As String, ByVal DelegateEvent As System.MulticastDelegate, ByVal Args As Object, ByVal silent As Boolean, Optional ByVal Async As Boolean = True) As Boolean

        Try
            ' Preset to True, so the asynchronous path and any exception caught below both report
            ' success; only the synchronous path returns SendEvent's real result.
            BeginInvoke = True

            If Async = False Then
                BeginInvoke = m_baseInvokeInv.SendEvent(EventType, EventName, DelegateEvent, Args, silent)
                Exit Function
            End If

            ' Queues the send and returns at once with True; the Catch below only sees failures
            ' while queuing, not those raised during the send itself.
            del.BeginInvoke(m_baseInvokeInv, EventType, EventName, DelegateEvent, Args, silent, Nothing, Nothing)
        Catch ex As Exception
            ' Errors show as a message box on whatever thread called BeginInvoke, and the function
            ' still returns True.
            MsgBox("Error sending" & ex.ToString)
        End Try
    End Function

    Public Sub New(ByRef parentRCIn As RemoteControl)
        m_baseInvokeInv = New BaseInvoke(parentRCIn)

        ' Every asynchronous send goes through WrappedBaseInvoke, which is handed the same
        ' BaseInvoke built above.
        del = AddressOf WrappedBaseInvoke

        m_Parent = parentRCIn
    End Sub

End Class

''' <summary>
''' Derives from MarshalByRefObject, so remoting hands out a proxy to this instance rather than a
''' copy.
''' </summary>
Public Class BaseInvoke
    Inherits MarshalByRefObject

    Private m_parentRC As RemoteControl
    ''' <summary>
    ''' When True, SendEvent skips the reconnect-and-retry step and returns the first attempt's
    ''' result.
    ''' </summary>
    Public Property BogusEvent As Boolean = False
    Public ReadOnly Property ParentRC() As RemoteControl
        Get
            Return m_parentRC
        End Get
    End Property

    ' Helper function so that we can perform some post processing management in one common area.
    Function SendEvent(ByVal eventType As InstrumentObjects.ODACommon.eRemoteEventTypes, ByVal EventName As String, ByRef DelegateEvent As System.MulticastDelegate, ByVal Args As Object, ByVal silent As Boolean) As Boolean
        ' The mutex is held through the send, any reconnect, the one-second pause and the retry,
        ' so concurrent senders on the same parent queue up behind a reconnect.
        Try
            ' WaitOne has no timeout, so a send blocks until whichever thread holds the channel
            ' releases it.
            m_parentRC.ChannelMutex.WaitOne()  ' Wait for the resource.

            SendEvent = SendEventSpecific(eventType, EventName, DelegateEvent, Args, silent)
            If BogusEvent = False Then
                ' Example: the only subscriber's proxy is dead, so ODARaiseEvent removes it and
                ' returns False, the count here is 0, and if CheckClientAlive is True the client
                ' is reconnected and the event sent again. With two subscribers and only the older
                ' one dead, one remains, so no reconnect happens.
                If SendEvent = False AndAlso GetNumberOfEventSubscribers(eventType) = 0 Then
                    ' Is this client still alive
                    If m_parentRC.CheckClientAlive(eventType) = True Then
                        ' We must have need another connection (timeout or lost connection (crash/kill/lost comm)....
                        m_parentRC.ReconnectSafe(eventType, False, True)
                        Threading.Thread.Sleep(1000)
                        ' Only one retry is made, and its result replaces the first attempt's.
                        SendEvent = SendEventSpecific(eventType, EventName, DelegateEvent, Args, silent)
                    End If

                End If
            End If
        Finally
            m_parentRC.ChannelMutex.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Picks the subscriber delegate from the parent property that matches eventType; an event type
    ''' not listed returns the Boolean default False, which SendEvent treats as a failed send.
    ''' </summary>
    Function SendEventSpecific(ByVal eventType As InstrumentObjects.ODACommon.eRemoteEventTypes, ByVal EventName As String, ByRef DelegateEvent As System.MulticastDelegate, ByVal Args As Object, ByVal silent As Boolean) As Boolean
        Select Case eventType
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.RCReconnectEvent
                ' The reconnect event is raised under the enum's integer value converted to text
                ' rather than EventName, so messages about it show that number.
                Return ODARaiseEvent(CStr(CInt(eventType)), ParentRC.ReconnectEvtPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.New_RC2_Post_Processing_Events
                Return ODARaiseEvent(EventName, ParentRC.TriggerProgressEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.SweepProgressEvent
                Return ODARaiseEvent(EventName, ParentRC.SweepProgressEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.ConnectedEvent
                Return ODARaiseEvent(EventName, ParentRC.ConnectedEvtEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.EstimatedTestTimeEvent
                Return ODARaiseEvent(EventName, ParentRC.EstimatedTestTimeEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LambdaZeroProbabilityEvent
                Return ODARaiseEvent(EventName, ParentRC.LambdaZeroProbabilityEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LambdaZeroProgressEvent
                Return ODARaiseEvent(EventName, ParentRC.LambdaZeroProgressEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LidarDataUpdateEvent
                Return ODARaiseEvent(EventName, ParentRC.NewDataUpdateEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LidarDataUpdatePortMonitorEvent
                Return ODARaiseEvent(EventName, ParentRC.NewDataUpdatePortMonitorEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.NewStatusEvent
                Return ODARaiseEvent(EventName, ParentRC.NewStatusEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.PresetProgressEvent
                Return ODARaiseEvent(EventName, ParentRC.PresetProgressEventPtr, Args, silent)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.RemotingEvent
                Return ODARaiseEvent(EventName, ParentRC.RemotingEventPtr, Args, silent)
        End Select
    End Function

    ''' <summary>
    ''' Uses the same type-to-property mapping as SendEventSpecific, so the count refers to the
    ''' delegate that was just raised; types not listed count as 0.
    ''' </summary>
    Private Function GetNumberOfEventSubscribers(ByVal eventType As InstrumentObjects.ODACommon.eRemoteEventTypes) As Integer
        Select Case eventType
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.RCReconnectEvent
                Return GetNumberOfEventSubscribers(ParentRC.ReconnectEvtPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.New_RC2_Post_Processing_Events
                Return GetNumberOfEventSubscribers(ParentRC.TriggerProgressEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.SweepProgressEvent
                Return GetNumberOfEventSubscribers(ParentRC.SweepProgressEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.ConnectedEvent
                Return GetNumberOfEventSubscribers(ParentRC.ConnectedEvtEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.EstimatedTestTimeEvent
                Return GetNumberOfEventSubscribers(ParentRC.EstimatedTestTimeEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LambdaZeroProbabilityEvent
                Return GetNumberOfEventSubscribers(ParentRC.LambdaZeroProbabilityEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LambdaZeroProgressEvent
                Return GetNumberOfEventSubscribers(ParentRC.LambdaZeroProgressEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LidarDataUpdateEvent
                Return GetNumberOfEventSubscribers(ParentRC.NewDataUpdateEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.LidarDataUpdatePortMonitorEvent
                Return GetNumberOfEventSubscribers(ParentRC.NewDataUpdatePortMonitorEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.NewStatusEvent
                Return GetNumberOfEventSubscribers(ParentRC.NewStatusEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.PresetProgressEvent
                Return GetNumberOfEventSubscribers(ParentRC.PresetProgressEventPtr)
            Case InstrumentObjects.ODACommon.eRemoteEventTypes.RemotingEvent
                Return GetNumberOfEventSubscribers(ParentRC.RemotingEventPtr)
        End Select
        Return 0
    End Function

    Private Function GetNumberOfEventSubscribers(ByRef DelegateEvent As System.MulticastDelegate) As Integer
        Dim count As Integer = 0
        Try
            ' A Nothing delegate makes GetInvocationList throw, and the empty Catch turns that
            ' into a count of 0.
            Dim d() As [Delegate] = DelegateEvent.GetInvocationList
            count = d.Length
        Catch ex As Exception
        End Try

        Return count
    End Function

    ''' <summary>
    ''' Returns True unless at least one subscriber threw TargetInvocationException; other
    ''' exceptions are logged but leave the result True.
    ''' </summary>
    Function ODARaiseEvent(ByVal EventName As String, ByRef DelegateEvent As System.MulticastDelegate, ByVal Args As Object, ByVal silent As Boolean) As Boolean
        Const c_Success As Boolean = True
        Dim bFound As Boolean
        Dim d() As [Delegate]
        ODARaiseEvent = c_Success

        ' With no delegate or a disconnected parent, nothing is invoked and the result stays True,
        ' so SendEvent never reconnects in these cases.
        If Not DelegateEvent Is Nothing Then
            ' Will throw an excption if no one is listening.
            If m_parentRC.Connected = True Then

                ' d is a snapshot, so removing delegates from DelegateEvent inside the loop
                ' doesn't change which subscribers are visited.
                d = DelegateEvent.GetInvocationList

                If d.Length = 0 And silent = False Then
                    m_parentRC.SendMsgToODA("RemoteClient has 0 subscribers for this event (" & EventName & ").", _
                        "The event could not be sent to a RemoteClient.", EventLogEntryType.Error)
                End If

                ' Is it possible we added a new one at the same time someone disconnected?
                ' e.g. disconnect @ 12:05, reconnect @ 12:05:05 and crash? Then the first entry is dead and the
                ' second needs to be considered alive...

                bFound = False
                ' Each subscriber is invoked by reflection with Args cast to an object array; an
                ' Args of any other type raises InvalidCastException, which the general Catch logs
                ' as an error.
                For Each d1 As [Delegate] In d
                    Try
                        ' Why not just find the suspect one that has crashed and then punt that one?
                        Call d1.Method.Invoke(d1.Target, CType(Args, Object()))

                        If bFound = True Then  ' Done once when the 2nd on fails
                            DelegateEvent = CType([Delegate].Remove(DelegateEvent, d1), MulticastDelegate)

                        End If

                    Catch ex As System.Reflection.TargetInvocationException
                        ' TargetInvocationException wraps whatever the subscriber's call threw and
                        ' is treated as a dead client: the result turns False and that delegate is
                        ' removed while later ones are still tried.
                        ODARaiseEvent = False

                        ' Remove the delegate from the list.
                        DelegateEvent = CType([Delegate].Remove(DelegateEvent, d1), MulticastDelegate)

                        If silent = False Then
                            ' The message depends on the snapshot size: a lone dead subscriber is
                            ' logged as an error, and one among several as a warning about a stale
                            ' session.
                            If d.Length = 1 Then
                                m_parentRC.SendMsgToODA("RemoteClient event not responding (" & EventName & ").", _
                                    "The event could not be sent to a RemoteClient. " & ex.ToString, EventLogEntryType.Error)
                            Else
                                ' bug fix #8939
                                m_parentRC.SendMsgToODA("Old RemoteClient event is not responding (" & EventName & ").", _
                                    "More than one subscriber was found. This usually indicates that a Remoting session was not terminated properly. The event for that RemoteClient has been removed." & ex.ToString, EventLogEntryType.Warning)
                            End If
                        End If
                    Catch ex As Exception
                        ' Something bad happened.
                        m_parentRC.SendMsgToODA("RemoteClient: An error occurred sending the " & EventName & " event.", _
                            " The event could not be sent to the RemoteClient. " & ex.ToString, EventLogEntryType.Error)
                    End Try
                    ' Continue looking, this one may have been dead
                Next
            End If
        End If
    End Function

    Sub New(ByRef parentRC As RemoteControl)
        Me.m_parentRC = parentRC
    End Sub

End Class
