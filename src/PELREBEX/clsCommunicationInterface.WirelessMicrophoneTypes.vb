' Declares the delegate signatures, key-event codes and string-based event records for wireless
' microphone handling in the communication interface.
Imports System.IO.Compression

Partial Public Class clsCommunicationInterface

  ''' <summary>
  ''' The flag is passed by reference, so a value the handler assigns is visible to the caller once
  ''' the call returns.
  ''' </summary>
  Public Delegate Sub WirelessMicrophoneCheckToIgnoreMicrophoneEventsEventHandler(ByRef r_blnIgnoreEvent As Object)

  ''' <summary>
  ''' Codes pair each key's press with its release: presses are even (0, 2) and releases odd (1, 3).
  ''' </summary>
  Public Structure WirelessMicrophoneKeyEvents
    Const DICTATION_KEY_PRESSED As Byte = 0
    Const DICTATION_KEY_RELEASED As Byte = 1
    Const SHORTCUT_KEY_PRESSED As Byte = 2
    Const SHORTCUT_KEY_RELEASED As Byte = 3
  End Structure

  Public Structure WirelessMicrophonePendingEvents
    Dim strID As String
    Dim strEventClass As String
    Dim strEvent As String
    Dim strReferencedItem As String
  End Structure

  Private Structure WirelessMicrophoneEvent
    Dim strID As String
    Dim strReferencedItem As String

    Dim strEventClass As String
    Dim strEvent As String
    Dim strEventData As String

    Dim strDestinationId As String

    Dim strObserverKey As String

  End Structure

  Public Delegate Sub WirelessMicrophoneDictationOnErrorEventHandler(v_blnWebException As Boolean, v_exException As Exception, v_blnWasInDictation As Boolean)
  Public Delegate Sub WirelessMicrophoneFastforwardButtonPressedEventHandler()
  ''' <summary>
  ''' The Byte argument has the same type as the WirelessMicrophoneKeyEvents codes.
  ''' </summary>
  Public Delegate Sub WirelessMicrophoneKeyEventEventHandler(v_bytWirelessMicrophoneKeyEvent As Byte)
  Public Delegate Sub WirelessMicrophoneRewindButtonPressedEventHandler()

  Public Enum enmSentenceModelLevel As Integer
    only = 0
    above = 1
  End Enum

End Class
