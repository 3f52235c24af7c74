''' <summary>
''' Describes one message as a flat set of public fields plus nested classes for parameters,
''' recognized text data, errors, heartbeat data, command results and warnings, so a single instance
''' can carry whichever part its method needs. The method field takes one of the methodEnum strings,
''' and error reasons come from webSocketErrorReasonEnum. params, data, Error, heartbeatData,
''' commandData and warning are created with each instance, while the list and array fields inside
''' the nested classes start as Nothing.
''' </summary>
Public Class clsWebSocketMessage
#Region "Properties - public"

    Public apiVersion As String
    Public method As String
    Public id As String
    Public params As New clsParams
    Public data As New clsData
    ''' <summary>
    ''' The square brackets let the reserved word Error serve as the field name.
    ''' </summary>
    Public [Error] As New clsError
    Public heartbeatData As New clsHeartBeatData
    Public commandData As New clsCommandData
    Public warning As New clsWarning

    Public SegmentAndCommandID As String
    Public dtDateAdded As Date

#End Region

#Region "Classes"
    ''' <summary>
    ''' These are constant strings rather than an Enum, so they compare directly against the string
    ''' method field.
    ''' </summary>
    Public Structure methodEnum
        Public Const STARTDICTATION As String = "STARTDICTATION"
        Public Const AUDIODONE As String = "AUDIODONE"
        Public Const TEXT As String = "TEXT"
        Public Const CANCEL As String = "CANCEL"
        Public Const BOUNDARYREQUEST As String = "BOUNDARYREQUEST"
        Public Const HEARTBEAT As String = "HEARTBEAT"
        Public Const COMMAND As String = "COMMAND"
        Public Const WARNING As String = "WARNING"
    End Structure
    Public Class clsData
        Public kind As String
        Public textDone As Boolean
        Public text As String
        Public substitutedText As String
        ''' <summary>
        ''' Nothing until assigned, so an instance with no markers holds Nothing rather than an
        ''' empty list.
        ''' </summary>
        Public markers As List(Of clsMarkers)
        Public includedTime As Decimal

    End Class
    Public Class clsMarkers
        Public audioStart As Decimal
        Public audioLength As Decimal
        Public textStart As Integer
        Public textLength As Integer
        Public text As String

        Public textInserted As Integer = 0
        Public inOption As Integer = 0
        Public textRelativeStart As Integer
        '' new properties added for Command Recognition (Non MidDictaion)
        Public isMidDictationCommand As Boolean = False

    End Class
    Public Class clsError
        Public reason As String
        Public message As String

    End Class
    Public Class clsParams
        Public id As String
        Public authorization As String
        Public maxNBest As Integer
        Public audioFormat As New clsAudioFormat
        Public timeStamp As String
        Public snsContext As New clsSnsContext
        ''' <summary>
        ''' Nothing until assigned, like commandList below.
        ''' </summary>
        Public returnSubscriptions As String()
        Public builtinSubstitutions As Boolean
        '' new properties added for Command Recognition (Non MidDictaion)
        Public handsFree As Boolean
        Public externalId As String
        Public metadata As String
        Public apikey As String
        Public requestedBoundaryTime As Decimal = 0.0
        Public additionalParams As New clsAdditionalParams
        Public microphone As String
        Public commandList As List(Of clsCommands)

        Public Class clsAudioFormat
            Public encoding As String
            Public sampleRate As Integer
        End Class
        Public Class clsSnsContext
            Public dictationContextText As String
            Public selectionOffset As Integer
            Public selectionEndIndex As Integer

        End Class
        Public Class clsAdditionalParams
            Public clientVendor As String
            Public clientProduct As String
            Public clientVersion As String
        End Class
    End Class

    Public Class clsCommands
        Public commandId As String
        Public commandPhrase As String
        Public weight As Integer
    End Class


    ''' <summary>
    ''' Constant strings for the reason field of clsError.
    ''' </summary>
    Public Structure webSocketErrorReasonEnum
        Public Const AUTH_FAILED As String = "AUTH_FAILED"
        Public Const TOO_MANY_REQUEST As String = "TOO_MANY_REQUEST"
        Public Const VIOLATED_POLICY As String = "VIOLATED_POLICY"
        Public Const TOO_MUCH_SILENCE As String = "TOO_MUCH_SILENCE"
        Public Const UNINTELLIGIBLE_AUDIO As String = "UNINTELLIGIBLE_AUDIO"
    End Structure

    ''' <summary>
    ''' Decimal keeps fractional offsets and lengths without the rounding of binary floating point.
    ''' </summary>
    Public Class clsCommandData
        Public word As String
        Public id As String
        Public audio_offset As Decimal
        Public audio_length As Decimal
    End Class

    Public Class clsWarning
        Public reason As String
        Public message As String

    End Class

    ''' <summary>
    ''' Both time fields are Long, so millisecond values beyond Integer's limit of about 2.1 billion
    ''' still fit.
    ''' </summary>
    Public Class clsHeartBeatData
        Public sequenceNumber As Integer
        Public clientSentMilliseconds As Long
        Public serverReceivedTimeStamp As Long
    End Class


#End Region


End Class
