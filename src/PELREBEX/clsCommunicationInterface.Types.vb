' Defines the data shapes this class exchanges with a REST server and with its callers, plus one
' request method that uses them. The lower-case public-field classes are shaped for
' Newtonsoft.Json serialization, which maps them by field name, and by declaration order when
' writing. The Byte enums and result structures carry status back to callers, and the delegates
' fix the signatures of the class's events. AddSentenceModelDocument builds a
' clsSentenceModelAddDelete body, posts it with bearer or basic credentials, and retries only on
' network-level WebExceptions. It relies on the account-issue flag, credentials, server URL and
' retry settings held elsewhere in the partial class.
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Text
Imports System.Net
Imports System.IO

Partial Public Class clsCommunicationInterface

#Region "Member Variables"
#End Region

#Region "Enums"
    ''' <summary>
    ''' Values 0 to 3 fit the Byte match-type argument of ShortcutMatchingMatchReceivedEventHandler,
    ''' so a member converts to that argument without loss.
    ''' </summary>
    Public Enum MatchTypes As Byte
        NONE = 0
        LITERAL = 1
        COMMAND = 2
        INSERTTEXTGRAMMAR = 3
    End Enum

    ''' <summary>
    ''' Explicit values 0 to 2 keep each member's number fixed even if the lines are reordered.
    ''' </summary>
    Public Enum OrganizationLevel As Byte
        only = 0        ' Only this group
        below = 1      ' group and all subgroups
        above = 2      ' group and all parent groups. Except for company level because we don't want to inherit from all other companies - this is multi-tenant system
    End Enum

    ''' <summary>
    ''' No explicit values, so members number from 0 in declaration order: OK is 0, GENERALISSUE 1
    ''' and APIKEYEXPIRED 2. Inserting a member in the middle shifts every later value.
    ''' </summary>
    Public Enum AuthenticationStatus As Byte
        OK                      ' Successful login
        GENERALISSUE            'User not authorized or other issues
        APIKEYEXPIRED           'The provided API key has expired
    End Enum

    ''' <summary>
    ''' Explicit values 0 to 4, so reordering the lines does not change any member's number.
    ''' </summary>
    Public Enum ShortcutModifyTimeType As Byte
        Personal = 0
        Tenant = 1
        Company = 2
        Division = 3
        Group = 4
    End Enum

    ''' <summary>
    ''' Explicit values 0 to 3, one per recognition mode.
    ''' </summary>
    Public Enum ShortcutRecognitionType As Byte
        CLIENT = 0
        SERVER = 1
        VOICELESS = 2
        HANDS_FREE = 3
    End Enum

    ''' <summary>
    ''' Implicit numbering from 0, so UNKNOWN, the last member, is 6. Adding a member before it
    ''' changes that value.
    ''' </summary>
    Public Enum AccountStatus As Byte
        OK
        DISABLED
        INVALID_USERNAME_PASSWORD
        PASSWORD_EXPIRED
        ACCOUNT_LOCKED_OUT
        PASSWORD_CHANGE_REQUIRED
        UNKNOWN
    End Enum
#End Region

#Region "Classes and Structures"
    Public Structure AccountNotification
        Dim lngID As Long
        Dim strNotificationHTML As String
    End Structure

    ''' <summary>
    ''' Each failure reason has its own flag, and exException carries any caught error. A fresh
    ''' Structure leaves every flag False and the exception Nothing, so callers must test the
    ''' specific flags they care about.
    ''' </summary>
    Public Structure PasswordChangeResponse
        Dim blnPasswordChangeSuccessful As Boolean
        Dim blnPasswordPreviouslyUsed As Boolean
        Dim blnPasswordNotStrongEnough As Boolean
        Dim blnConnectionToHostFailed As Boolean
        Dim exException As Exception
    End Structure

    ''' <summary>
    ''' Passed whole to AuthenticationCompletedEventHandler, and as a Structure it reaches each
    ''' handler as a copy. Defaults are False, 0 and Nothing, so an unset Short day count reads as
    ''' 0, not as unknown.
    ''' </summary>
    Public Structure AuthenticationResponse
        Dim blnLoginSuccessful As Boolean
        Dim blnLockedFromToManyLoginAttempts As Boolean
        Dim blnDisabledAccount As Boolean
        Dim blnUnauthorized As Boolean
        Dim blnConnectionToHostFailed As Boolean
        Dim blnPasswordChangeRequired As Boolean
        Dim blnPasswordExpired As Boolean
        Dim shtDaysRemainingBeforePasswordExpiration As Short
        Dim strPasswordStrength As String
        Dim shtExpriationNotificationDays As Short
        Dim blnPasswordExpirationDisabled As Boolean
        Dim blnCurrentServerTimeIsZero As Boolean

        Dim blnIsAdmin As Boolean
        Dim blnAPIKeyExpired As Boolean
        Dim exException As Exception
    End Structure

    ''' <summary>
    ''' Has the same two fields and types as SubstitutionReturnValues, but it is a distinct type, so
    ''' a value of one cannot be assigned to the other.
    ''' </summary>
    Private Structure EnumerationReturnValues
        Dim strText As String
        Dim shtCharactersToBackSpace As Short
    End Structure

    ''' <summary>
    ''' Tracks two instances in parallel, with one flag per instance for each stage.
    ''' RealTimeDictationStateUpdateEventHandler receives the whole Structure by value, so handlers
    ''' see a snapshot that later changes do not alter.
    ''' </summary>
    Public Structure RealTimeDictationState
        Dim blnDictationLocked As Boolean
        Dim blnFinalTranscribedFlag As Boolean
        Dim blnInstanceOneActive As Boolean
        Dim blnInstanceTwoActive As Boolean
        Dim blnInstanceOneIsMain As Boolean
        Dim blnInstanceTwoIsMain As Boolean
        Dim blnInstanceOneChunkingFinished As Boolean
        Dim blnInstanceTwoChunkingFinished As Boolean
        Dim blnInstanceOneTextPollingFinished As Boolean
        Dim blnInstanceTwoTextPollingFinished As Boolean
        Dim blnInstanceOneReadyForChunking As Boolean
        Dim blnInstanceTwoReadyForChunking As Boolean
        Dim blnInstanceOneChunkingClear As Boolean
        Dim blnInstanceTwoChunkingClear As Boolean
    End Structure

    ''' <summary>
    ''' Pairs a String array with an XML string. Both default to Nothing, so an unfilled value has
    ''' no array at all rather than an empty one.
    ''' </summary>
    Public Structure SelectAndSayPhraseList
        Dim strListOfPhrases() As String
        Dim strPhraseListXML As String
    End Structure

    Public Structure SelectAndSayWordList
        Dim strListOfWordsForPhrases() As String
        Dim strWordListXML As String
    End Structure

    ''' <summary>
    ''' Public result for shortcut and folder calls. Unlike the private
    ''' ShortcutAndFolderReturnInternal, it carries strID and the name-exists flag instead of a
    ''' category ID.
    ''' </summary>
    Public Structure ShortcutAndFolderReturnCode
        Dim blnSuccess As Boolean
        Dim blnWebException As Boolean
        Dim exException As Exception
        Dim strID As String
        Dim blnNameAlreadyExist As Boolean
    End Structure

    Private Structure ShortcutAndFolderReturnInternal
        Dim blnSuccess As Boolean
        Dim blnWebException As Boolean
        Dim exException As Exception
        Dim strCategoryID As String
    End Structure

    ''' <summary>
    ''' Public form holds only the success, web-failure and exception fields. The private
    ''' SubstitutionReturnInternal adds strNoteID.
    ''' </summary>
    Public Structure SubstitutionReturnCode
        Dim blnSuccess As Boolean
        Dim blnWebException As Boolean
        Dim exException As Exception
    End Structure

    Private Structure SubstitutionReturnInternal
        Dim blnSuccess As Boolean
        Dim blnWebException As Boolean
        Dim exException As Exception
        Dim strNoteID As String
    End Structure

    Private Structure SubstitutionReturnValues
        Dim strText As String
        Dim shtCharactersToBackSpace As Short
    End Structure

    ''' <summary>
    ''' Keeps dropped text and preliminary text apart, along with the dictation ID and a final flag.
    ''' These mirror the text, preliminary text, final flag and UUID arguments of
    ''' RealTimeDictationTranscribedTextReceivedEventHandler.
    ''' </summary>
    Private Structure TranscribedText
        Dim strDroppedText As String
        Dim strPreliminaryText As String
        Dim strDictationID As String
        Dim blnFinalText As Boolean
    End Structure

    ''' <summary>
    ''' Public form without a note ID. The private VocabularyReturnInternal adds strNoteID to the
    ''' same three fields.
    ''' </summary>
    Public Structure VocabularyReturnCode
        Dim blnSuccess As Boolean
        Dim blnWebException As Boolean
        Dim exException As Exception
    End Structure

    Private Structure VocabularyReturnInternal
        Dim blnSuccess As Boolean
        Dim blnWebException As Boolean
        Dim exException As Exception
        Dim strNoteID As String
    End Structure

    ''' <summary>
    ''' Each constant is an angle-bracketed token naming one punctuation mark. A Structure holding
    ''' only constants acts as a named group and has no instance data.
    ''' </summary>
    Private Structure SelectAndSayPunctuation
        Const AMPERSAND = "<ampersand>"
        Const EXCLAMATION_MARK = "<exclamation_mark>"
        Const CLOSE_PAREN = "<close_paren>"
        Const COLON = "<colon>"
        Const COMMA = "<comma>"
        Const DOLLARS = "<dollars>"
        Const HYPHEN = "<hyphen>"
        Const OPEN_PAREN = "<open_paren>"
        Const PERCENT = "<percent>"
        Const PERIOD = "<period>"
        Const PLUS = "<plus>"
        Const QUESTION_MARK = "<question_mark>"
        Const SEMI_COLON = "<semi_colon>"
        Const UNDERSCORE = "<underscore>"
    End Structure

    ''' <summary>
    ''' HTTP header lookups through WebHeaderCollection ignore case, so the mixed capitalization
    ''' among these names does not matter there. Four constants share the value "location", so they
    ''' read the same header and differ only in name at each call site.
    ''' </summary>
    Private Structure ResponseHeaders
        Const CURRENT_TIME_MILLISECONDS = "X-nVoq-Server-Current-Time-Millis"
        Const EXPIRATION_DATE_MILLISECONDS = "X-nVoq-Credential-Expiration-Date"
        Const EXPIRATION_NOTIFICATION_DAYS = "X-nVoq-Credential-Expiration-Notification-Days"
        Const PASSWORD_STRENGTH = "X-nVoq-Password-Strength"

        Const DICTATION_LOCATION = "location"

        Const DIAGNOSTIC_MODE = "X-Nvoq-Diagnostic-Mode"
        Const UPLOAD_LOG = "X-Nvoq-Upload-Log"

        Const GRAMMAR_LOCATION = "location"

        Const AUDIO_URL_POST_PROCESSED = "x-nvoq-audio-url-post-processed"

        Const LOG_FILE_LOCATION = "location"
        Const COMMAND_UUID = "X-nvoq-command-id"
        Const NVOQ_SERVER_API_VERSION = "X-nVoq-Version"
        Const SENTENCE_MODEL_LOCATION = "location"
    End Structure

    ''' <summary>
    ''' Plain public fields with no constructor, so every field starts as Nothing or False.
    ''' </summary>
    Public Class clsActiveShortcutsForActiveApplication
        Public ShortcutID As String
        Public SpokenForm As String
        Public FolderID As String
        Public IsAlternate As Boolean
    End Class

    ''' <summary>
    ''' Exposes the string through a property rather than a field, because Windows Forms data
    ''' binding reads properties, not fields.
    ''' </summary>
    Public Class ComboBoxCommand
        Dim m_strSpokenForm As String
        Public Property SpokenForm() As String
            Get
                Return m_strSpokenForm
            End Get
            Set(ByVal value As String)
                m_strSpokenForm = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Root of the login reply, with nested classes for roles, credential details and
    ''' organizations. server_current_millis and the credential's expiration_millis are Strings
    ''' here, so callers must parse them before doing arithmetic.
    ''' </summary>
    Public Class clsAccountLoginInformation
        Public status As Integer
        Public data As String
        Public error_text As String
        Public user_roles As clsAccountLoginUserRoles
        Public user_id As String
        Public compatible_version As String
        Public server_current_millis As String
        Public credential As clsAccountLoginCredential
        Public organizations As clsAccountLoginOrganizations
    End Class

    ''' <summary>
    ''' Each role is a String, not a Boolean, so it keeps whatever text the server sends. [readonly]
    ''' is bracketed because ReadOnly is a Visual Basic keyword.
    ''' </summary>
    Public Class clsAccountLoginUserRoles
        Public dictation As String
        Public admin As String
        Public customeradmin As String
        Public transcriber As String
        Public shortcutdesigner As String
        Public [readonly] As String
        Public matching As String
    End Class

    Public Class clsAccountLoginCredential
        Public password_strength As String
        Public expiration_millis As String
        Public expiration_notification_days As String
    End Class

    ''' <summary>
    ''' Organizations form a tree through children, which uses the separate
    ''' clsAccountLoginOrganizationsChildren type. That type refers to itself, so nesting of any
    ''' depth below the first level deserializes.
    ''' </summary>
    Public Class clsAccountLoginOrganizations
        Public name As String
        Public id As String
        Public enabled As Boolean
        Public level As String
        Public children() As clsAccountLoginOrganizationsChildren
    End Class

    Public Class clsAccountLoginOrganizationsChildren
        Public name As String
        Public id As String
        Public enabled As Boolean
        Public level As String
        Public children() As clsAccountLoginOrganizationsChildren
    End Class

    Public Class clsChangePassword
        Public password As String
    End Class

    ''' <summary>
    ''' children is typed as Object, so Newtonsoft.Json leaves each child as a JSON token such as a
    ''' JObject rather than building clsOrganizationElements.
    ''' </summary>
    Public Class clsOrganizationElements
        Public Name As String
        Public id As String
        Public Enabled As Boolean
        Public Level As String
        Public children() As Object
    End Class

    ''' <summary>
    ''' Typed two levels deep: items hold clsOrganizationElements, whose own children stay untyped
    ''' tokens.
    ''' </summary>
    Public Class clsOrganizationItems
        Public Name As String
        Public id As String
        Public Enabled As Boolean
        Public Level As String
        Public children() As clsOrganizationElements
    End Class

    ''' <summary>
    ''' user_roles uses clsAccountUserRoles, which has the same role fields as
    ''' clsAccountLoginUserRoles but is a distinct type, so a value of one cannot be assigned to the
    ''' other.
    ''' </summary>
    Public Class clsAccountInformation
        Public username As String
        Public firstName As String
        Public lastName As String
        Public group As String
        Public groupIdentifier As String
        Public enabled As Boolean
        Public id As String
        Public trial As Boolean
        Public user_roles As clsAccountUserRoles
    End Class

    Public Class clsAccountUserRoles
        Public dictation As String
        Public admin As String
        Public customeradmin As String
        Public transcriber As String
        Public shortcutdesigner As String
        Public [readonly] As String
        Public matching As String
    End Class

    ''' <summary>
    ''' Self-referencing, so unlike clsOrganizationItems the whole tree is typed at every depth.
    ''' </summary>
    Public Class clsOrganizationItems2
        Public Name As String
        Public id As String
        Public Enabled As Boolean
        Public Level As String
        Public children() As clsOrganizationItems2
    End Class

    ''' <summary>
    ''' Newtonsoft.Json matches keys to field names case-insensitively when deserializing, so these
    ''' lower-case fields bind regardless of key casing. Here [readonly] is a Boolean, whereas in
    ''' the role classes it is a String.
    ''' </summary>
    Public Class clsSubstitutionsJSON
        Public id As String
        Public uuid As String
        Public spoken As String
        Public written As String
        Public enabled As Boolean
        Public description As String
        Public type As String
        Public ownerName As String
        Public ownerId As String
        Public ownerType As String
        Public [readonly] As Boolean
    End Class

    ''' <summary>
    ''' All three lists start empty rather than Nothing, so a serialized request always carries add,
    ''' update and remove arrays, even unused ones. remove takes ids as strings, not full entries.
    ''' </summary>
    Public Class clsSubstitutionModifyJSON
        Public add As New List(Of clsSubstitutionsJSON)
        Public update As New List(Of clsSubstitutionsJSON)
        Public remove As New List(Of String)
    End Class

    ''' <summary>
    ''' Private holder for a named script with its source code, a Boolean ordering flag and a Short
    ''' order value, each exposed through a get/set property over its own backing field.
    ''' </summary>
    Private Class clsFormattingScripts
        Dim m_strScriptName As String
        Public Property ScriptName() As String
            Get
                Return m_strScriptName
            End Get
            Set(ByVal value As String)
                m_strScriptName = value
            End Set
        End Property
        Dim m_strScriptSourceCode As String
        Public Property ScriptSourceCode() As String
            Get
                Return m_strScriptSourceCode
            End Get
            Set(ByVal value As String)
                m_strScriptSourceCode = value
            End Set
        End Property
        Dim m_blnProcessBeforeEmbedded As Boolean
        Public Property ProcessBeforeEmbedded() As Boolean
            Get
                Return m_blnProcessBeforeEmbedded
            End Get
            Set(ByVal value As Boolean)
                m_blnProcessBeforeEmbedded = value
            End Set
        End Property
        Dim m_shtProcessOrder As Short
        Public Property ProcessOrder() As Short
            Get
                Return m_shtProcessOrder
            End Get
            Set(ByVal value As Short)
                m_shtProcessOrder = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Four script strings, all Nothing until assigned.
    ''' </summary>
    Public Structure GroupTriggerScripts
        Dim strStartupAutomation As String
        Dim strEndOfDictationAutomation As String
        Dim strStartOfDictationAutomation As String
        Dim strShortcutResultAutomation As String
    End Structure

    ''' <summary>
    ''' id and parentId are Integer here, while clsFolderJSON keeps its ids as Strings. alternatives
    ''' starts as Nothing, not as an empty list.
    ''' </summary>
    Public Class clsShortcutJSON
        Public id As Integer
        Public spokenForm As String
        Public writtenForm As String
        Public description As String
        Public internalNotes As String
        Public active As Boolean
        Public visible As Boolean
        Public voiceEnabled As Boolean
        Public parentId As Integer
        Public ownerType As String
        Public ownerId As String
        Public ownerName As String
        Public quickTypeName As String
        Public favorite As Boolean
        Public applicationParameters As String
        Public readyonly As Boolean
        Public alternatives As List(Of clsShortcutAlternate)
        Public uriPath As String
    End Class

    ''' <summary>
    ''' The string fields default to Nothing, which the serializer writes as null unless
    ''' NullValueHandling.Ignore is set.
    ''' </summary>
    Public Class clsShortcutUsageJSON
        Public dictationId As String
        Public username As String
        Public topshortcutId As Integer
        Public shortcutId As Integer
        Public spokenForm As String
        Public clientSideAudioUrl As String
        Public clientSideGrammarUrl As String
        Public clientSideAudioLength As Integer
        Public externalId As String
        Public metaData As String
    End Class

    ''' <summary>
    ''' shortcuts starts as an empty list, so it serializes as [] rather than null. folderId and id
    ''' are separate fields.
    ''' </summary>
    Public Class clsFolderJSON
        Public folderId As String
        Public shortcuts As New List(Of String)
        Public id As String
        Public name As String
        Public description As String
        Public ownerType As String
        Public ownerName As String
        Public ownerId As String
        Public [readOnly] As Boolean
    End Class

    ''' <summary>
    ''' Carries only favorite, so a serialized body sets just that one key. False is still written,
    ''' because a Boolean has no null.
    ''' </summary>
    Public Class clsShortcutPatchJSON
        Public favorite As Boolean
    End Class

    Private Class clsDiagnosticPropertiesJSON
        Public diagnosticMode As Boolean
        Public uploadClientLogMode As Boolean
        Public groupmotd As String
    End Class

    ''' <summary>
    ''' Ids are Strings here, and [readOnly] is bracketed because ReadOnly is a keyword.
    ''' </summary>
    Public Class clsVocabularyJSON
        Public id As String
        Public written As String
        Public soundsLike As String
        Public ownerId As String
        Public ownerName As String
        Public ownerType As String
        Public [readOnly] As Boolean
    End Class

    ''' <summary>
    ''' Same three-list pattern as clsSubstitutionModifyJSON: lists start empty, and remove holds
    ''' ids only.
    ''' </summary>
    Public Class clsVocabularyModifyJSON
        Public add As New List(Of clsVocabularyJSON)
        Public update As New List(Of clsVocabularyJSON)
        Public remove As New List(Of String)
    End Class

    Public Class clsShortcutAlternate
        Public id As Integer
        Public name As String
        Public visible As Boolean
    End Class

    ''' <summary>
    ''' Its field set overlaps clsShortcutJSON but lacks readyonly and uriPath. The two types are
    ''' unrelated, so neither converts to the other.
    ''' </summary>
    Public Class clsOrganizationShortcut
        Public id As Integer
        Public spokenForm As String
        Public writtenForm As String
        Public description As String
        Public internalNotes As String
        Public active As Boolean
        Public visible As Boolean
        Public voiceEnabled As Boolean
        Public parentId As Integer
        Public ownerType As String
        Public ownerId As String
        Public ownerName As String
        Public quickTypeName As String
        Public favorite As Boolean
        Public applicationParameters As String
        Public alternatives As List(Of clsShortcutAlternate)
    End Class

    ''' <summary>
    ''' Adds an actor user name, a millisecond timestamp and a version number on top of every
    ''' inherited field.
    ''' </summary>
    Public Class clsOrganizationShortcutVersion
        Inherits clsOrganizationShortcut
        Public actorUsername As String
        Public timestamp As Long
        Public version As Integer
        ''' <summary>
        ''' JsonIgnore keeps this computed value out of serialization, so only the raw timestamp is
        ''' read or written.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnoreAttribute()> _
        Public ReadOnly Property TimestampUtc As Date
            Get
                ' Adds timestamp milliseconds to the Unix epoch in UTC. A timestamp of 0 gives the
                ' epoch itself, 1000 gives one second past it, and the result's Kind stays Utc.
                Return (New Date(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)).AddMilliseconds(timestamp)
            End Get
        End Property

    End Class

    Private Class clsOrganizationShortcutReturnData
        Public id As Integer
        Public ownerName As String
        Public ownerId As String
        Public quickTypeName As String
    End Class

    ''' <summary>
    ''' shortcutType is a Short. Compared with clsOrganizationShortcut, this class lacks parentId,
    ''' favorite and applicationParameters.
    ''' </summary>
    Public Class clsSearchOrganizationShortcut
        Public id As Integer
        Public spokenForm As String
        Public writtenForm As String
        Public description As String
        Public internalNotes As String
        Public active As Boolean
        Public ownerType As String
        Public ownerId As String
        Public ownerName As String
        Public quickTypeName As String
        Public shortcutType As Short
        Public visible As Boolean
        Public voiceEnabled As Boolean
        Public alternatives As List(Of clsShortcutAlternate)
    End Class

    ''' <summary>
    ''' Every field is a String, including audioLength and wordCount, so numeric values arrive as
    ''' text and need parsing.
    ''' </summary>
    Public Class clsDictations
        Public id As String
        Public submitTime As String
        Public userName As String
        Public realUserName As String
        Public employeeId As String
        Public group As String
        Public division As String
        Public company As String
        Public reviewId As String
        Public itemType As String
        Public audioUrl As String
        Public originalTextUrl As String
        Public substitutedTextUrl As String
        Public externalId As String
        Public wordAudioMarkers As String
        Public wordTextMarkers As String
        Public metadata As String
        Public topic As String
        Public audioLength As String
        Public wordCount As String
    End Class

    ''' <summary>
    ''' creationDateTimestamp is a Long, unlike the all-String clsDictations, while readyonly is a
    ''' Boolean.
    ''' </summary>
    Public Class clsSentenceModels
        Public id As String
        Public documentName As String
        Public creationDateTimestamp As Long
        Public ownerName As String
        Public ownerId As String
        Public ownerType As String
        Public readyonly As Boolean
        Public url As String
        Public ownerLevel As String
    End Class

    ''' <summary>
    ''' Both lists start empty. AddSentenceModelDocument fills add with one entry and leaves remove
    ''' empty, so remove is sent as [].
    ''' </summary>
    Public Class clsSentenceModelAddDelete
        Public add As New List(Of clsSentenceModelAdd)
        Public remove As New List(Of String)
    End Class

    ''' <summary>
    ''' Field order sets the serialized key order, so url is written before fileName.
    ''' </summary>
    Public Class clsSentenceModelAdd
        Public url As String
        Public fileName As String
    End Class

#End Region

#Region "Events"

#End Region

#Region "Events Delegates"
    ''' <summary>
    ''' Most completion handlers share the same three arguments: success, network failure and
    ''' exception. SaveSettings adds a server message.
    ''' </summary>
    Public Delegate Sub UpdateVocabularyCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    Public Delegate Sub LoadSettingsCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    Public Delegate Sub SaveSettingsCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception, v_strServerMessage As String)
    Public Delegate Sub ShortcutChangedEventHandler()
    Public Delegate Sub LoadGroupTriggersCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    Public Delegate Sub LoadShortcutsAndFoldersCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    Public Delegate Sub AuthenticationCompletedEventHandler(ByVal v_atrAuthenticationResponse As clsCommunicationInterface.AuthenticationResponse)
    Public Delegate Sub LoadSubstitutionsCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    Public Delegate Sub LoadVocabularyCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    Public Delegate Sub LoadWirelessMicrophonesCompletedEventHandler(ByVal v_blnSuccessful As Boolean, ByVal v_blnNetworkConnectionFailure As Boolean, ByVal v_excException As Exception)
    ''' <summary>
    ''' Batch results carry a job ID so a handler can tell which submission finished or failed.
    ''' </summary>
    Public Delegate Sub BatchDictationCompletedEventHandler(ByVal v_blnSuccess As Boolean, ByVal v_strTranscribedText As String, ByVal v_strJobID As String)
    Public Delegate Sub BatchDictationOnErrorEventHandler(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception, ByVal v_strJobID As String)
    ''' <summary>
    ''' r_blnRetryJob is ByRef, so a handler answers by setting it, and the raising code reads it
    ''' back after the event returns.
    ''' </summary>
    Public Delegate Sub BatchDictationOnErrorUserNotificationEventHandler(ByRef r_blnRetryJob As Boolean, ByVal v_strJobID As String, ByVal v_datSubmissionDateTime As Date, ByVal v_strDemographics As String)
    Public Delegate Sub ChangePasswordCompletedEventHandler(ByVal v_pcrPasswordChangeResponse As clsCommunicationInterface.PasswordChangeResponse)
    ''' <summary>
    ''' Both arguments are ByRef despite the v_ prefix, so a handler can write an updated ID and an
    ''' error flag back to the raiser.
    ''' </summary>
    Public Delegate Sub CheckAudioStatusEventEventHandler(ByRef v_strUpdatedExternalID As String, ByRef v_blnError As Boolean)
    ''' <summary>
    ''' A ByRef Object lets a handler supply the ID as a value of any type.
    ''' </summary>
    Public Delegate Sub GetExternalIDEventHandler(ByRef r_strExternalID As Object)
    ''' <summary>
    ''' ByRef, so the handler's answer flows back to the raiser.
    ''' </summary>
    Public Delegate Sub GetIndicatorsDisplayedEventEventHandler(ByRef r_blnDisplayed As Boolean)
    Public Delegate Sub RealTimeDictationOnErrorEventHandler(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception, ByVal v_blnFromWebsocket As Boolean)
    Public Delegate Sub RealTimeDictationStateUpdateEventHandler(ByVal v_rtdRealTimeDictationState As clsCommunicationInterface.RealTimeDictationState)
    ''' <summary>
    ''' Final and preliminary text arrive separately, with a backspace count and flags for
    ''' post-substituted text and wireless-microphone origin.
    ''' </summary>
    Public Delegate Sub RealTimeDictationTranscribedTextReceivedEventHandler(ByVal v_strTranscribedText As String, ByVal v_strPreliminaryText As String, ByVal v_blnFinalText As Boolean, ByVal v_shtCharactersToBackSpace As Short, ByVal v_strDictationUUID As String, ByVal v_blnPostSubstitutedText As Boolean, ByVal v_blnWirelessMic As Boolean)
    Public Delegate Sub RealTimeDictationTranscribedTextStatisticsEventHandler(ByVal v_strAudioStatistics As String, ByVal v_strTextStatistics As String, ByVal v_strSubstitutedText As String)
    Public Delegate Sub ShortcutMatchingMatchReceivedEventHandler(ByVal v_bytConfidenceLevel As Byte, ByVal v_strMatchedSpokenForm As String, ByVal v_bytMatchType As Byte, ByVal v_strAlternateSpokenForm As String, ByVal v_blnWirelessMicrophoneManualShortcut As Boolean, ByVal v_intAudioLength As Integer)
    Public Delegate Sub ShortcutMatchingOnErrorEventHandler(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception)
    Public Delegate Sub UnauthorizedExceptionEventHandler()
    Public Delegate Sub WirelessMicrophoneCheckButtonPressedEventHandler()

#End Region

#Region "Account Information Methods"

    ''' <summary>
    ''' Returns True only on a 200 reply. r_blnSizeLimitReached is only ever set to True, never
    ''' reset, so the caller must clear it before each call.
    ''' </summary>
    Public Function AddSentenceModelDocument(v_strDocumentName As String, v_strDocumentURL As String, ByRef r_blnSizeLimitReached As Boolean) As Boolean

        m_clsMXLogging.UpdateActivityLog(922345, "Enter", 3, 4)

        ' Once any call has flagged an account problem, this returns False at once without
        ' contacting the server.
        If m_blnAccountIssueDetected = True Then Return False

        Dim httpSentenceModelsRequest As HttpWebRequest
        Dim httpSentenceModelsResponse As HttpWebResponse = Nothing
        Dim bytRetryAttempts As Byte = 0

        ' The counter starts at 0 and the test is <=, so a retry setting of 2 allows up to three
        ' attempts: 0, 1 and 2.
        While bytRetryAttempts <= m_bytInternetConnectionRetryAttempts
            Try
                ' The user ID is lower-cased and then percent-escaped, so "Ab C" becomes "ab%20c"
                ' in the path.
                httpSentenceModelsRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & System.Uri.EscapeDataString(m_strUserID.ToString.ToLower) & "/sentenceModels")
                httpSentenceModelsRequest.Method = "POST"

                ' A non-empty bearer token takes precedence. Otherwise, basic credentials are
                ' built from the ASCII bytes of user:password and Base64-encoded.
                If m_strBearerToken <> "" Then
                    httpSentenceModelsRequest.Headers.Add("Authorization", "Bearer " + m_strUserID + ":" + m_strBearerToken)
                Else
                    httpSentenceModelsRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                End If

                ' Six times the configured request timeout: with a setting of 10 and a conversion
                ' factor of 1000, that is 60000 ms.
                httpSentenceModelsRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
                httpSentenceModelsRequest.ContentType = "application/json"
                httpSentenceModelsRequest.Accept = "application/json"


                ' Null fields are left out of the body, so a Nothing document name or URL drops
                ' that key instead of sending null.
                Dim sersetting As New JsonSerializerSettings
                sersetting.NullValueHandling = NullValueHandling.Ignore

                Dim objSentenceModelPostData As New clsSentenceModelAddDelete
                Dim objSentenceModelAdd As New clsSentenceModelAdd
                objSentenceModelAdd.fileName = v_strDocumentName
                objSentenceModelAdd.url = v_strDocumentURL
                objSentenceModelPostData.add.Add(objSentenceModelAdd)

                ' With name "a.txt" and URL "u", the body is
                ' {"add":[{"url":"u","fileName":"a.txt"}],"remove":[]}.
                Dim strPostData As String = JsonConvert.SerializeObject(objSentenceModelPostData, sersetting)

                ' Convert the string into UTF8 encoded byte array or it won't accept it.
                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(strPostData)

                'Get the Request Stream and assign it to a stream object called dataStream
                Dim dataStream As Stream = httpSentenceModelsRequest.GetRequestStream()

                'Use the Stream object to write out the data
                Try
                    dataStream.Write(byteArray, 0, byteArray.Length)
                Finally
                    'Close the stream
                    dataStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(922346, "Executing POST for adding sentence model to nVoq", 3, 4)
                ' HttpWebRequest throws a WebException for error status codes, so a 4xx or 5xx
                ' reply lands in the catch below rather than in the status test.
                httpSentenceModelsResponse = httpSentenceModelsRequest.GetResponse()

                m_clsMXLogging.UpdateActivityLog(922347, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpSentenceModelsResponse.StatusCode), 3, 4)

                ' Any other success status, such as 201, also returns False, and no retry is made.
                If httpSentenceModelsResponse.StatusCode <> HttpStatusCode.OK Then
                    httpSentenceModelsResponse.Close()
                    httpSentenceModelsResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(922348, "Exit", 3, 4)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(922349, "Exit", 3, 4)

                httpSentenceModelsResponse.Close()
                httpSentenceModelsResponse = Nothing
                Return True

            Catch ex As System.Net.WebException

                Dim strtReader As StreamReader
                Dim strErrorResponse As String


                ' The error is recognised by the exception's status and the reply's status code.
                ' Both cases are treated as account problems: the flag is set, the event is raised,
                ' and no retry is made.
                If IsAccountIssue(ex) Then
                    If ex.Response IsNot Nothing Then ex.Response.Close()
                    m_blnAccountIssueDetected = True

                    RaiseEvent UnauthorizedException()

                    Return False
                End If

                ' For a protocol error, the exception carries the server's reply, whose body is
                ' searched for the size-limit message. For a pure network failure it is Nothing,
                ' and the body check is skipped.
                httpSentenceModelsResponse = ex.Response
                If httpSentenceModelsResponse IsNot Nothing Then
                    strtReader = New StreamReader(httpSentenceModelsResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strErrorResponse = strtReader.ReadToEnd()
                    strtReader.Close()
                    httpSentenceModelsResponse.Close()

                    ' The size limit is detected only by this exact text in the body. When found,
                    ' the flag is set and the method returns without retrying.
                    If strErrorResponse.Contains("limit of 1.0MB was exceeded") Then
                        r_blnSizeLimitReached = True
                        Return False
                    End If
                End If

                'Check if this was our last retry if so throw error
                If bytRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(922350, "Network connection issues. All retries failed. " & ex.Message.ToString, 1, ex, 4)
                    m_clsMXLogging.UpdateActivityLog(922351, "Exit", 3, 4)
                    Return False
                End If

                ' The counter increments only after the last-attempt test, so it never passes the
                ' setting and the Byte cannot overflow.
                bytRetryAttempts += 1

                ' Blocks the calling thread for the retry interval before each new attempt.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(922352, "Network connection issue. Starting retry attempt " & bytRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(922353, "Error occurred while adding sentence model to nVoq. " & ex.Message.ToString, 1, ex, 4)
                m_clsMXLogging.UpdateActivityLog(922354, "Exit", 3, 4)
                Return False
            Finally
                ' Finally also runs on each Return inside the Try, so a response still open is
                ' closed and these references are cleared on every exit path.
                If httpSentenceModelsResponse IsNot Nothing Then httpSentenceModelsResponse.Close()
                httpSentenceModelsResponse = Nothing
                httpSentenceModelsRequest = Nothing
            End Try
        End While

        Return False

    End Function

#End Region


End Class
