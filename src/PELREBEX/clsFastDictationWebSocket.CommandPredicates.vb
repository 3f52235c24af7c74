Imports System.Threading

Partial Public Class clsFastDictationWebSocket

    ' Word marker times of the text message being split into text and commands, shared with the
    ' predicates below.
    Private dtWordMarkerStartTime As DateTime
    Private dtWordMarkerEndTime As DateTime
    Private dtLastUtterancePositionEndTime As DateTime

    ''' <summary>
    ''' A command position is due when it is not raised yet, holds command text, is not RemoveOnly,
    ''' and starts after the last utterance and no later than the current word marker. Example: with
    ''' markers at 1.0 s and 2.0 s, a command at 1.5 s is due at the second marker only. The
    ''' command that set the last utterance end also counts, so a segment whose command was matched
    ''' word for word is still split.
    ''' </summary>
    Private Function predGetCommandsToRaise(v_objPosition As VoiceCommandPosition) As Boolean
        If v_objPosition.CommandRaised OrElse v_objPosition.RemoveOnly OrElse v_objPosition.ChangeType <> QueueChangeType.CommandText Then Return False
        If v_objPosition.StartTime > dtWordMarkerStartTime Then Return False
        Return v_objPosition.StartTime > dtLastUtterancePositionEndTime OrElse v_objPosition.EndTime = dtLastUtterancePositionEndTime
    End Function

    ''' <summary>
    ''' After the last marker: positions not raised yet that start after the last marker's start and
    ''' no later than its end, and RemoveOnly positions that start no later than that end.
    ''' </summary>
    Private Function predGetCommandsToRaiseSecondPass(v_objPosition As VoiceCommandPosition) As Boolean
        If v_objPosition.CommandRaised OrElse v_objPosition.ChangeType <> QueueChangeType.CommandText Then Return False
        If v_objPosition.StartTime > dtWordMarkerEndTime Then Return False
        Return v_objPosition.RemoveOnly OrElse v_objPosition.StartTime > dtLastUtterancePositionEndTime
    End Function

    ''' <summary>
    ''' A message that could not be handled pauses the dictation: the heartbeat and worker threads
    ''' stop and FastDictationOnErrorInternal carries the exception.
    ''' </summary>
    Private Sub RaisePauseDictationError(ex As Exception)
        ProcessFastDictationError(False, ex)
    End Sub

    ''' <summary>
    ''' An error the client detects itself, given as a number and a description. Example: 1013,
    ''' "No Audio From Audio Device" when the audio device delivered nothing.
    ''' </summary>
    Private Sub ProcessFastDictationError(v_intErrorNumber As Integer, v_strErrorDescription As String)
        m_clsMXLogging.UpdateActivityLog(922505, v_intErrorNumber & ": " & v_strErrorDescription, 1, 4)
        ProcessFastDictationError(False, New Exception(v_strErrorDescription))
    End Sub

End Class
