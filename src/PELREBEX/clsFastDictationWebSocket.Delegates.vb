Option Explicit On
Option Strict On
Imports WebSocket4Net
Imports System.Net.Security
Imports Newtonsoft.Json

Partial Public Class clsFastDictationWebSocket

    ''' <summary>
    ''' Both parameters are ByRef, so a handler can write an updated external ID and an error flag
    ''' back to the code that raises the event.
    ''' </summary>
    Public Delegate Sub CheckAudioStatusEventHandler(ByRef v_strUpdatedExternalID As String, ByRef v_blnError As Boolean)
    Public Delegate Sub FastDictationOnErrorInternalEventHandler(v_blnWebException As Boolean, v_exException As Exception)
    Public Delegate Sub FastDictationQueuedCommandsEventHandler(v_colCommands As List(Of clsFastDictationWebSocket.VoiceCommandPosition))
    Public Delegate Sub FastDictationSetLockedEventHandler()
    Public Delegate Sub FastDictationTranscribedTextReceivedInternalEventHandler(v_strTranscribedText As String, v_strPreviewText As String, v_blnFinalText As Boolean, v_strDictationID As String, v_shtCharactersToBackspace As Short)
    Public Delegate Sub FastDictationUnauthorizedExceptionInternalEventHandler()
    ''' <summary>
    ''' The delegate returns nothing, so the handler reports its answer by assigning r_blnDisplayed.
    ''' </summary>
    Public Delegate Sub GetIndicatorsDisplayedEventEventHandler(ByRef r_blnDisplayed As Boolean)

    ''' <summary>
    ''' Both enums are backed by Short; NonVocalCommandType starts at 1, so a zero value matches no
    ''' named member.
    ''' </summary>
    Public Enum NonVocalCommandType As Short
        NextField = 1
        PreviousField = 2
    End Enum

    ''' <summary>
    ''' QueueChangeType numbers its members 0 through 6, so CommandText is the value an
    ''' uninitialised Short field holds.
    ''' </summary>
    Public Enum QueueChangeType As Short
        CommandText = 0
        VocalCommand = 1
        NonVocalCommand = 2
        Position = 3
        Delete = 4
        Insert = 5
        Replace = 6
    End Enum

End Class
