' Holds the state, settings and error shutdown for a dictation client built on a WebSocket4Net
' socket, and helpers that shift timestamps and audio offsets by the durations of inserted
' non-vocal command spans. On error, the shutdown path clears SendingAudioInProcess and stops the
' heartbeat timer. It then sets the stop flag polled by the message-handling and audio-chunking
' worker threads and waits three seconds. It aborts any worker still in the Running state, then
' raises FastDictationOnErrorInternal so the host learns of the failure.
Imports WebSocket4Net
Imports System.Threading
Imports System.Timers
Imports Newtonsoft.Json

Partial Public Class clsFastDictationWebSocket

    Private Const WEB_SOCKET_API_VERSION As String = "1.0"
    Private m_clsMXLogging As MXLOGGING.clsLogging
    Private m_clsRaldeRen As RALDEREN.clsRaldeRen
    Private m_blnWebSocketCloseAttemptOnError As Boolean

    ''' <summary>
    ''' Worker threads that ProcessFastDictationError checks after its grace period and aborts if
    ''' they are still running.
    ''' </summary>
    Private m_thrMessageHandlerThread As Thread
    Private m_thrChunkAudioThread As Thread


    Private m_strCurrentSegmentAndCommandID As String

    Private m_blnLastSegmentEndedWithNumberFollowedByCommand As Boolean

    'Public Property VoiceCommandPositions As List(Of VoiceCommandPosition)

    Private WithEvents m_wbsWebSocket As WebSocket

#Region "Non Vocal Commands"

    ''' <summary>
    ''' SetDiscardMarker stamps the current local time here, and ClearDiscardMarker resets it to the
    ''' DateTime default (MinValue), since Nothing cannot be a real null for this value type.
    ''' </summary>
    Private m_dtDiscardTime As DateTime

    Public Sub SetDiscardMarker()
        m_dtDiscardTime = Now
    End Sub

    Public Sub ClearDiscardMarker()
        m_dtDiscardTime = Nothing
    End Sub

    'Public Property NonVocalCommandPositions As List(Of NonVocalCommandPosition)

    Public Function TotalNonVocalCommandsInserted() As Integer
        ' Sums the durations of every non-vocal position, in milliseconds, so an empty list yields
        ' zero.
        Dim intTotal As Integer = 0
        For Each objPosition In NonVocalCommandPositions
            intTotal += objPosition.DurationMS
        Next
        Return intTotal
    End Function

    Public Function GetAdjustedStartTime(v_datStartTime As DateTime) As DateTime
        ' Moves a wall-clock time later by the total duration of non-vocal commands that started
        ' strictly before it. For example, a position 2 s earlier lasting 500 ms and a position
        ' after the time lasting 300 ms give the input plus 500 ms. A position starting exactly at
        ' the input time is not counted.
        Dim intTotal As Integer = 0
        For Each objPosition In NonVocalCommandPositions
            If objPosition.StartTime < v_datStartTime Then
                intTotal += objPosition.DurationMS
            End If
        Next
        ' With no earlier positions, the input comes back unchanged.
        If intTotal > 0 Then
            Return v_datStartTime.AddMilliseconds(intTotal)
        Else
            Return v_datStartTime
        End If
    End Function

    Public Function GetAdjustedAudioStart(v_decAudioStart As Decimal) As Decimal
        ' Works the opposite way from GetAdjustedStartTime: the offset in seconds goes to
        ' milliseconds and the durations of earlier positions are subtracted. For example, 12.5 s
        ' becomes 12500 ms; positions at 4000 ms (1500 ms long) and 13000 ms (800 ms long)
        ' subtract only 1500, giving 11000 ms, returned as 11.0 s.
        Dim decAudioStartMS As Decimal = v_decAudioStart * 1000
        Dim decTotalAdjustmentMS As Decimal = 0.0
        For Each objPosition In NonVocalCommandPositions
            If objPosition.AudioStartMS < decAudioStartMS Then
                decTotalAdjustmentMS += objPosition.DurationMS
            End If
        Next
        If decTotalAdjustmentMS > 0 Then
            ' The value logged is the adjusted offset in milliseconds, not the subtracted amount.
            m_clsMXLogging.UpdateActivityLog(922255, "Total Adjustment:=" + (decAudioStartMS - decTotalAdjustmentMS).ToString(), 5, 4)
            Return (decAudioStartMS - decTotalAdjustmentMS) / 1000.0
        Else
            Return v_decAudioStart
        End If

    End Function

#End Region

    Private m_dtAudioProcessedTime As DateTime
    Private m_blnSendingAudioInProcess As Boolean

    Public Property GetAudioProcessedTime As DateTime
        Get
            Return m_dtAudioProcessedTime
        End Get
        Set(value As DateTime)
            m_dtAudioProcessedTime = value
        End Set
    End Property

    ''' <summary>
    ''' ProcessFastDictationError forces this to False before the rest of its shutdown steps.
    ''' </summary>
    Public Property SendingAudioInProcess As Boolean
        Get
            Return m_blnSendingAudioInProcess
        End Get
        Set(value As Boolean)
            m_blnSendingAudioInProcess = value
        End Set
    End Property

    ''' <summary>
    ''' These properties pass values straight to their backing fields, with no validation or change
    ''' notification; list properties hand out the stored list itself.
    ''' </summary>
    Public Property RecordingCommandList As List(Of String)
        Get
            Return m_lstRecordingCommandList
        End Get
        Set(value As List(Of String))
            m_lstRecordingCommandList = value
        End Set
    End Property

    Public Property IsCitrixAudio As Boolean
        Get
            Return m_blnCitrixAudio
        End Get
        Set(value As Boolean)
            m_blnCitrixAudio = value
        End Set
    End Property

    Public Property UseWebmAduio As Boolean
        Get
            Return m_blnUseWebmAudio
        End Get
        Set(value As Boolean)
            m_blnUseWebmAudio = value
        End Set
    End Property

    Public Property ClientProduct As String
        Get
            Return m_strClientProduct
        End Get
        Set(value As String)
            m_strClientProduct = value
        End Set
    End Property

    Public Property EnableMidDictationCommands As Boolean
        Get
            Return m_blnEnableMidDictationCommands
        End Get
        Set(value As Boolean)
            m_blnEnableMidDictationCommands = value
        End Set
    End Property

    Public Property CreateVocabForRecordingCommands As Boolean
        Get
            Return m_blnCreateVocabForRecordingCommands
        End Get
        Set(value As Boolean)
            m_blnCreateVocabForRecordingCommands = value
        End Set
    End Property

    Public Property SetVoiceCommandWebSocket As Boolean
        Get
            Return m_blnSetVoiceCommandWebsocket
        End Get
        Set(value As Boolean)
            m_blnSetVoiceCommandWebsocket = value
        End Set
    End Property

    Public Property VoiceCommandWebsocketList As List(Of String)
        Get
            Return m_lstVoiceCommandWebsocketList
        End Get
        Set(value As List(Of String))
            m_lstVoiceCommandWebsocketList = value
        End Set
    End Property

    Public Property EnableMidDictationFieldCommands As Boolean
        Get
            Return m_blnEnableMidDictationFieldCommands
        End Get
        Set(value As Boolean)
            m_blnEnableMidDictationFieldCommands = value
        End Set
    End Property

    Public Property UsePlaybackMode As Boolean
        Get
            Return m_blnUsePlaybackMode
        End Get
        Set(value As Boolean)
            m_blnUsePlaybackMode = value
        End Set
    End Property

    ''' <summary>
    ''' Raised at the end of ProcessFastDictationError with the web-exception flag and the
    ''' exception, which may be Nothing.
    ''' </summary>
    Public Event FastDictationOnErrorInternal As FastDictationOnErrorInternalEventHandler

    Public Event FastDictationTranscribedTextReceivedInternal As FastDictationTranscribedTextReceivedInternalEventHandler

    Public Event FastDictationSetLocked As FastDictationSetLockedEventHandler

    Public Event FastDictationQueuedCommands As FastDictationQueuedCommandsEventHandler

    Public Event FastDictationUnauthorizedExceptionInternal As FastDictationUnauthorizedExceptionInternalEventHandler

    Public Event GetIndicatorsDisplayedEvent As GetIndicatorsDisplayedEventEventHandler

    Public Event CheckAudioStatus As CheckAudioStatusEventHandler

    Private Sub ProcessFastDictationError(v_blnWebException As Boolean, v_exException As Exception)
        ' Being aborted throws an exception that would otherwise get displayed.
        If v_exException IsNot Nothing Then
            ' An exception with this exact message returns at once, so the timer, the threads and
            ' the error event are left alone. A Nothing exception still runs the full shutdown.
            If v_exException.Message = "Thread was being aborted." Then
                Return
            End If
        End If
        m_clsMXLogging.UpdateActivityLog(922271, "Enter", 2, 4)

        ' Cleared before the Try, so the flag is False even if a later shutdown step throws.
        SendingAudioInProcess = False

        Try
            m_clsMXLogging.UpdateActivityLog(922272, "Stopping Heart Beat Timer", 2, 4)
            m_timHeartBeatTimer.Stop()
            m_timHeartBeatTimer.Enabled = False

            m_clsMXLogging.UpdateActivityLog(922273, "Allowing Processing Threads To Attempt To Finish Current Processing Loop", 2, 4)

            ' The workers are expected to poll this flag and leave their loops. The three-second
            ' sleep gives them time to do so, and it blocks the caller for the full period even
            ' when no thread is running.
            m_blnStopThreadProcessing = True

            Thread.Sleep(3000)

            If m_thrMessageHandlerThread IsNot Nothing Then
                If m_thrMessageHandlerThread.IsAlive Then
                    ' Only a thread in exactly the Running state is aborted. A live thread that is
                    ' sleeping, waiting or blocked is left as it is.
                    If m_thrMessageHandlerThread.ThreadState = ThreadState.Running Then
                        m_clsMXLogging.UpdateActivityLog(922274, "Message Handling Thread Still Running, Aborting", 2, 4)
                        m_thrMessageHandlerThread.Abort()
                    End If
                End If
            End If

            If m_thrChunkAudioThread IsNot Nothing Then
                If m_thrChunkAudioThread.IsAlive Then
                    If m_thrChunkAudioThread.ThreadState = ThreadState.Running Then
                        m_clsMXLogging.UpdateActivityLog(922275, "Audio Chunking Thread Still Running, Aborting", 2, 4)
                        m_thrChunkAudioThread.Abort()
                    End If
                End If
            End If
        Catch excError As Exception
            ' Don't bail out here, the calling program needs to know about the error.
            m_clsMXLogging.UpdateActivityLog(922276, "Error during process fast dictation error.", 1, excError, 4)
        End Try

        m_clsMXLogging.UpdateActivityLog(922277, "Raising Fast Dictation Exception Event", 2, 4)

        ' Raised outside the Try, so subscribers are told of the error even when the timer or
        ' thread shutdown failed and was only logged.
        RaiseEvent FastDictationOnErrorInternal(v_blnWebException, v_exException)

        m_clsMXLogging.UpdateActivityLog(922278, "Exit", 2, 4)

    End Sub

End Class
