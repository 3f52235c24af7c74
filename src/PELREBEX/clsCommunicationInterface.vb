Imports System.Threading
Imports MXLOGGING
Imports RALDEREN


Partial Public Class clsCommunicationInterface
    'Private variables
    Private m_strServerURL As String
    Private m_strUserID As String
    Private m_strPassword As String
    ''' <summary>
    ''' SortedDictionary enumerates in key order using the default string comparer. Add with an
    ''' existing key throws ArgumentException, while assigning through the indexer overwrites the
    ''' value.
    ''' </summary>
    Private m_dicSettings As New SortedDictionary(Of String, String)
    Private m_dicSettingsUpdated As New SortedDictionary(Of String, Boolean)
    Private m_dicSettingsOriginal As New SortedDictionary(Of String, String)
    ''' <summary>
    ''' A Short caps the timeout at 32767 seconds.
    ''' </summary>
    Private m_shtWebRequestTimeoutSeconds As Short          'Seconds to wait before timing out a request
    Private m_strWorkingDirectory As String                 'Location of communication logs directory
    Private m_clsMXLogging As MXLogging.clsLogging          'Logging component used by this class only
    ''' <summary>
    ''' A Byte limits the retry count to 0 through 255.
    ''' </summary>
    Private m_bytInternetConnectionRetryAttempts As Byte    'number of times to attempt a reconnect for the connection monitor thread
    Private m_intInternetConnectionRetryIntervalMilliseconds As Integer     'milliseconds to wait before attempting another reconnect
    Private m_clsSubstitutions As clsSubstitutions

    Private m_clsRaldeRen As RaldeRen.clsRaldeRen
    Private m_blnRealTimeDictationTranscriptionCompleted As Boolean = False
    Private m_strJobID As String = ""
    Private m_thrRealTimeDictationStopThread As Thread
    Private m_thrRealTimeDictationTextPollingThread As Thread
    Private m_thrRealTimeDictationChunkingThread As Thread
    Private m_thrRealTimeDictationStateUpdateThread As Thread

    Private m_blnShutDownRealTimeDictationChunkingThread As Boolean
    Private m_blnShutDownRealTimeDictationTextPollingThread As Boolean
    Private m_blnShutDownRealTimeDictationStateUpdateThread As Boolean
    Private m_intRealTimeDictationTextPollingWaitIntervalMilliseconds As Integer = 500  'milliseconds to wail after polling for text in RealTimeDictationTextPollingThread routine in clsRealTimeDictation.
    Private m_intRealTimeDictationChunkPostingDelayMilliseconds As Integer = 1000    'number of milliseconds between real time dictation audio chunk posts
    Private m_intRealTimeDictationMinimumChunkSize As Integer = 0   'minimum chunk size in bytes so when client sends audio to the server, they have a chunk size that won't break the dictation engine
    Private m_blnRealTimeDictationLocked As Boolean     ' control lock on certain functions to insure they do not run simultaneously
    ''' <summary>
    ''' This is a public field, so callers can read it or replace the whole collection directly,
    ''' without going through this class.
    ''' </summary>
    Public m_clsShortcutsAndFolders As clsShortcutsAndFolders   'master shortcut storage collection that contains all the information for this user
    Private m_clsShortcutsAndFoldersPerUser As clsShortcutsAndFolders   'shortcut collection used to populate the m_clsShortcutsAndFolders collection, but also retains which categories belong to which user for client side sorting
    Private m_clsUtility As clsUtility
    Private m_gtsGroupTriggers As GroupTriggerScripts
    Private m_strGrammarURLLocation As String = ""
    Private m_strMatchingServiceAudioURL As String = ""
    ''' <summary>
    ''' A Byte limits the threshold to 0 through 255.
    ''' </summary>
    Private m_bytShortcutConfidenceThreshold As Byte = 0
    Private m_strShortcutAudioFileAndPath As String = ""
    Private m_blnForceGrammarRefresh As Boolean = False
    Private m_clsVocabularies As clsVocabularies
    ''' <summary>
    ''' A non-generic Queue stores Object, so each item must be cast after Dequeue. Dequeue or Peek
    ''' on an empty queue throws InvalidOperationException.
    ''' </summary>
    Private ntqNotificationQueue As New Queue
    Private m_strSelectAndSayTextForGrammar As String = ""
    Private m_blnWaitForGrammarUpdate As Boolean = False
    Private m_clsWirelessMicrophones As clsWirelessMicrophones  'collection of all wireless microphones for this account
    Private m_blnDiagnosticModeRequested As Boolean             'Flag for Diagnostic output
    Private m_blnUploadLogFileRequested As Boolean              'Flag for Uploading log file
    Private m_intWirelessMicrophoneEventPollingMilliseconds As Integer = 200    'Milliseconds to poll for wirless microphone events
    Private m_blnWirelessMicrophoneListening As Boolean         'Flag to show if the wireless microphone class is listening has been acquired
    Private m_strWirelessMicrophoneUniqueDestinationID As String    'unique system destination identifier for wireless microphones
    ''' <summary>
    ''' 300000 is 5 × 60 × 1000.
    ''' </summary>
    Private m_lngWirelessMicrophoneEventTimeThresholdMilliseconds As Long = 300000  '5 minutes in milliseconds - time threshold to detect a wireless microphone button clicked too far back in the past to be used
    Private m_blnWirelessMicrophoneCurrentlyProcessingEvent As Boolean = False  'flag that signals if a wireless microphone event has started recording
    Private m_strWirelessMicrophoneJobID As String = "VelvavanWirelessMicrophoneJob"  'jobid always uses the same name so the server will know they are all part of the same job
    Private m_lngLocalMachineTimeOffset As Long
    Private m_blnWiredMicrophoneInUse As Boolean = False    'flag for wired microphone currently in use - do not accept wireless microphone button press events if this flag is true
    Private m_blnAudioChunkingThreadExecuting As Boolean = False    'Flags for audio chunking thread running
    Private m_blnShortcutGrammarStreamingCompleted As Boolean = False   'flag for shortcut grammar streaming to unity completed
    Private m_strShortcutExternalID As String = ""  'External ID for shortcut ApplyShortcutCommand
    Private m_strDictationDemographics As String = ""   'demographic information for dictation output
    ''' <summary>
    ''' A Short counter holds at most 32767 and overflows if incremented past that.
    ''' </summary>
    Private m_shtEnumerationCounter As Short
    Private m_strTopic As String
    Private m_dicAdminSettings As New SortedDictionary(Of String, String)
    Private m_dicAdminSettingsOriginal As New SortedDictionary(Of String, String)
    ''' <summary>
    ''' ConcurrentDictionary allows reads and writes from several threads without an outside lock.
    ''' The SortedDictionary, Queue and List fields in this class give no such guarantee.
    ''' </summary>
    Private m_dicOrganizationProperties As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
    Private m_dicOrganizationPropertiesOriginal As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Dequeue on an empty queue throws InvalidOperationException, so Count has to be checked
    ''' first.
    ''' </summary>
    Private m_queBatchJobQueue As New Queue(Of clsBatchDictation)
    Private m_blnBatchThreadRunning As Boolean = False
    Private m_lngServerTimeAtLogin As Long
    Private m_strLastDroppedTextContext As String
    Private m_blnIsAdminWithNoDictation As Boolean  'whether or not this instance is an admin with no dictation capability
    Private m_blnIsAdminShortcutDesigner As Boolean = False
    Private m_blnIsAdminCustomerAdmin As Boolean = False
    Private m_blnIsAdminTranscriber As Boolean = False
    Private m_blnIsAdminReadOnly As Boolean = False
    ''' <summary>
    ''' This has the same rules as ntqNotificationQueue: items come back as Object, and Dequeue on
    ''' an empty queue throws.
    ''' </summary>
    Private m_queWirelessMicrophoneEventQueue As New Queue
    Private m_blnProcessingWirelessMicrophoneEventsQueue As Boolean
    Private m_blnWirelessMicrophoneCurrentlyProcessingDictation As Boolean  'whether or not there is a wireless microphone dictation currently being processed by this instance
    Private m_strWirelessMicrophoneCurrentDictationLocation As String   'location of the current wireless microphone jobID being processed by this instance
    Private m_blnProcessingAbandonedBatchDictations As Boolean              'whether or not this instance is processing abanoned batch dictations from other instances
    Private m_strBearerToken As String = ""             'bearer token for secure server calls
    Private m_blnWirelessMicrophoneDisabledForCurrentSession As Boolean = False 'whether or not the wireless microphone has been disabled from the dropdown list for this session
    Private m_blnIgnoreWirelessMicrophoneEvents As Boolean = False 'whether or not to ignore wireless microphone events
    Private m_blnSubstituteDoubleSpacesWithSingle As Boolean = True 'whether or not to replace to remove double spaces
    Private m_blnAutoNumberedListAfterPeriod As Boolean = True  'Whether or not to insert the new paragraph and period in auto numbered lists
    Private m_blnConvertParagraphToNewParagraph As Boolean = True   'whether or not to convert the "paragraph" command to pS_NewParagraph
    Private m_strRegisteredDestinationID As String      'registered dragon destination id locked to the application ID when a commanding locking for a Nuance client.
    Private m_strAdminOrganizationIdentifer As String   'Organization identifier used when selecting all timers, etc.
    Private m_strSpeechTopicList As String = ""
    Private m_blnWebsocketDictationCompleted As Boolean     ' when set to true, indicates the dictation is complete and that the server can send no more text
    Private m_strProxyAddress As String = ""
    Private m_intProxyPort As Integer = 0
    Private m_blnAccountIssueDetected As Boolean   'Flag for account unauthorized exception detected
    Private m_blnPerformLocalFormatting As Boolean = True   'Controls whether or not formatting is done locally
    Private m_clsFormattingScript As New clsFormattingScript
    Private m_clsHostWindow As New clsHostWindow
    ''' <summary>
    ''' ClearScript script engines implement IDisposable. Replacing this field leaves the previous
    ''' engine to be disposed.
    ''' </summary>
    Private m_objClearScript As Microsoft.ClearScript.Windows.VBScriptEngine    'Script engine for formatting
    ''' <summary>
    ''' Version compares each component numerically, so 1.10 is newer than 1.9, where a string
    ''' comparison would say otherwise. The field is Nothing until it is assigned.
    ''' </summary>
    Private m_verServerAPIVersion As Version    'Current server api version of commands
    Private m_lstDynamicCommandList As New List(Of String)
    Private m_lstRecordingCommandList As New List(Of String)
    ''' <summary>
    ''' A Short counter holds at most 32767 and overflows if incremented past that.
    ''' </summary>
    Private m_shtLetterEnumerationCounter As Short = 0
    Private m_colOptionBoxCommands As New List(Of ComboBoxCommand)
    Private m_shtCurrentCassetteAlpha As Short = -1
    Private m_shtCurrentCassetteNumber As Short = 0
    ''' <summary>
    ''' VB string literals have no escape sequences, so this prefix is the two characters backslash
    ''' and n, not a line break.
    ''' </summary>
    Private m_strCassetteLabelHeadingPrefix As String = "\n"
    Private m_strCassetteLabelHeadingSuffix As String = ": "
    Private m_strCassetteLabelInitialText As String = ""
    Private m_strEmbeddedCommands() As String = {}              'Commands embedded in foldering
    Private m_blnEmbeddedCommandsRequiresReset() As Boolean = {} 'Commands embedded in foldering that requires a reset
    Private m_lstTranscribedTextSegments As New List(Of String)
    Private m_strTenantName As String = ""      'Current user's tenant name
    Private m_strCompanyName As String = ""     'Current user's account's company name
    Private m_strDivisionName As String = ""    'Current user's account's division name
    Private m_strGroupName As String = ""       'Current user's account's group name
    Private m_blnIsTenantLevelAdmin As Boolean = False
    Private m_strDivisionID As String = ""
    Private m_blnEnableMidDictationCommands As Boolean = True
    Private m_blnCreateVocabForRecordingCommands As Boolean = True
    ''' <summary>
    ''' This is a public field, so callers can replace or change the list directly, without going
    ''' through this class.
    ''' </summary>
    Public m_lstActiveShortcutsForActiveApplication As New List(Of clsActiveShortcutsForActiveApplication)  'List of active shortcuts for the foreground window
    Private m_blnUpdatingVocabularyFromWhileRecordingSynch As Boolean = False
    Private m_shtSaveSentStandardDictationDays As Short = 0
    Private m_strClientProduct As String = String.Empty     'sent to the server with extended settings to track ad client app versions that is sending them
    Private m_strLastDroppedTextContextSmallNumber As String = ""   'when dragon runs out of mory, it puts in a small letter n in the text, so it must be removed before comparing - remove with re-parsing lines
    Private m_intLastShortcutAudioLength As Integer = 0
    Private m_blnSetVoiceCommandWebsocket As Boolean = False        'controls whether or not the voice command websocket is active
    Private m_lstVoiceCommandWebsocketList As New List(Of String)    'list of programs granted permission to use live voice command websocket commands
    Private m_blnUseWirelessMicrophoneWebsocketDoubleEvent As Boolean = False   'will be used to connect to the right websocket to listen for live eents by org site preference in LoginCompleted()

#Region " Real Time Dictation "
    ''' <summary>
    ''' Assigning a new instance to a WithEvents field moves every Handles subscription from the old
    ''' instance to the new one. Setting it to Nothing detaches them all.
    ''' </summary>
    Private WithEvents m_clsRealTimeDictationInstanceOne As clsRealTimeDictation
    Private WithEvents m_clsRealTimeDictationInstanceTwo As clsRealTimeDictation
    Private WithEvents m_clsBatchDictation As clsBatchDictation
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so its handler runs away from
    ''' the thread that created it. A new timer starts with Enabled False, so no Elapsed fires until
    ''' it is started.
    ''' </summary>
    Private WithEvents m_timDiagnosticPoll As New System.Timers.Timer
    Private WithEvents m_clsFastDictation As clsFastDictationWebSocket

    ''' <summary>
    ''' RaiseEvent with no subscribers does nothing. Handlers run synchronously on whichever thread
    ''' raises the event, which may be one of the worker threads declared above.
    ''' </summary>
    Public Event LoadSettingsCompleted As LoadSettingsCompletedEventHandler
    Public Event SaveSettingsCompleted As SaveSettingsCompletedEventHandler
    Public Event LoadSubstitutionsCompleted As LoadSubstitutionsCompletedEventHandler
    Public Event LoadShortcutsAndFoldersCompleted As LoadShortcutsAndFoldersCompletedEventHandler
    Public Event AuthenticationCompleted As AuthenticationCompletedEventHandler
    Public Event ChangePasswordCompleted As ChangePasswordCompletedEventHandler
    Public Event RealTimeDictationTranscribedTextReceived As RealTimeDictationTranscribedTextReceivedEventHandler
    Public Event RealTimeDictationTranscribedTextStatistics As RealTimeDictationTranscribedTextStatisticsEventHandler
    Public Event RealTimeDictationOnError As RealTimeDictationOnErrorEventHandler
    Public Event RealTimeDictationStateUpdate As RealTimeDictationStateUpdateEventHandler
    Public Event BatchDictationOnError As BatchDictationOnErrorEventHandler
    Public Event BatchDictationCompleted As BatchDictationCompletedEventHandler
    Public Event LoadGroupTriggersCompleted As LoadGroupTriggersCompletedEventHandler
    Public Event ShortcutMatchingOnError As ShortcutMatchingOnErrorEventHandler
    Public Event ShortcutMatchingMatchReceived As ShortcutMatchingMatchReceivedEventHandler
    Public Event LoadVocabularyCompleted As LoadVocabularyCompletedEventHandler
    Public Event UpdateVocabularyCompleted As UpdateVocabularyCompletedEventHandler
    Public Event LoadWirelessMicrophonesCompleted As LoadWirelessMicrophonesCompletedEventHandler
    Public Event WirelessMicrophoneKeyEvent As WirelessMicrophoneKeyEventEventHandler
    Public Event WirelessMicrophoneDictationOnError As WirelessMicrophoneDictationOnErrorEventHandler
    Public Event WirelessMicrophoneFastforwardButtonPressed As WirelessMicrophoneFastforwardButtonPressedEventHandler
    Public Event WirelessMicrophoneRewindButtonPressed As WirelessMicrophoneRewindButtonPressedEventHandler
    Public Event WirelessMicrophoneCheckButtonPressed As WirelessMicrophoneCheckButtonPressedEventHandler
    Public Event WirelessMicrophoneCheckToIgnoreMicrophoneEvents As WirelessMicrophoneCheckToIgnoreMicrophoneEventsEventHandler
    Public Event GetExternalID As GetExternalIDEventHandler
    Public Event ShortcutChanged As ShortcutChangedEventHandler    'new event for when a shortcut is changed either from search or form
    Public Event UnauthorizedException As UnauthorizedExceptionEventHandler 'that unauthorized exception event that occured in NotificationSocket_Error()
    Public Event BatchDictationOnErrorUserNotification As BatchDictationOnErrorUserNotificationEventHandler        'New event for real time dictation on error for user notificaiton
    Public Event GetIndicatorsDisplayedEvent As GetIndicatorsDisplayedEventEventHandler
    Public Event CheckAudioStatusEvent As CheckAudioStatusEventEventHandler
#End Region

#Region " Defines "
    Private m_blnUsePlaybackMode As Boolean = False
    Private m_blnSkipBuiltInLateralSubstitutions As Boolean = False
    Private m_blnEnableMidDictationFieldCommands As Boolean = False
    Private m_blnIsCitrixAudio As Boolean = False
    Private m_blnUseWebmAudio As Boolean = False
    Private m_clsUserRoles As clsAccountLoginUserRoles = Nothing
    Private m_clsUserOrganization As clsAccountLoginOrganizations = Nothing

#Region " Dictation Properties "
    Private m_strFastDictationAudioFileToProcess As String = ""
    ''' <summary>
    ''' Short holds at most 32767, so a chunk size above that needs a wider type.
    ''' </summary>
    Private m_shtAudioChunkSize As Short = 8192
    ''' <summary>
    ''' If one chunk of m_shtAudioChunkSize goes out per interval, 8192 bytes every 1000 ms comes to
    ''' 8 KB of audio per second. A Short caps this interval at 32767 ms.
    ''' </summary>
    Private m_shtAudioSendRate As Short = 1000   'throttling the audio so there is exactly a 1 second delay between each audio clice, but who knows what realistically what we need.
    Private m_bytFastDictationTranscriptPollingWordWindowSize As Byte = 4
    ''' <summary>
    ''' This array is Nothing until assigned, like the other unbounded arrays in this class.
    ''' </summary>
    Private m_strFastDictationLastWordsDropped() As String
    Private m_strFastDictationTextFromServerDuringLastDrop As String = ""
    ''' <summary>
    ''' If each event is one poll at the 500 ms of
    ''' m_intFastRealTimeDictationTextPollingWaitIntervalMilliseconds, 4 unchanged polls come to
    ''' about 2 seconds.
    ''' </summary>
    Private m_bytFastRealTimeTextPollingNoTextChangeThreshold As Byte = 4  'number of consecutove events the text can fail to fall out of all dictation globalLastWordsDropped before calling the callback to drop
    Private m_bytFastRealTimeTextPollingNoTextChangeCurrent As Byte = 0   'keep track of how many polling cycles the text drop has failed
    Private m_blnFastRealTimeDictationTranscriptionCompleted As Boolean = False
    Private m_intFastRealTimeDictationTextPollingWaitIntervalMilliseconds As Integer = 500
    Private m_bytTranscriptPollingWordWindowSize As Byte = 4
    Private m_strLastWordsDropped() As String
    Private m_strTextFromServerDuringLastDrop As String = ""
    ''' <summary>
    ''' If each event is one poll at the 500 ms of
    ''' m_intRealTimeDictationTextPollingWaitIntervalMilliseconds, 4 unchanged polls come to about 2
    ''' seconds.
    ''' </summary>
    Private m_bytRealTimeTextPollingNoTextChangeThreshold As Byte = 4  'number of consecutove events the text can fail to fall out of all dictation globalLastWordsDropped before calling the callback to drop
    Private m_bytRealTimeTextPollingNoTextChangeCurrent As Byte = 0   'keep track of how many polling cycles the text drop has failed
    Private m_lngRealTimeDictationLastTextPosition As Long = 0    'lastTextPosition used in dictation for larger chunks of text, but lngRealTimeDictationLastTextPosition is for character by character tracking
    ''' <summary>
    ''' DateTime.MinValue is earlier than any real time, so it works as a "not yet set" value in
    ''' ordering comparisons until a real timestamp is stored.
    ''' </summary>
    Public LastShortcutModifyTimePersonalDB As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeTenantDB As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeCompanyDB As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeDivisionDB As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeGroupDB As DateTime = DateTime.MinValue
    ''' <summary>
    ''' This stays 0 until it is assigned.
    ''' </summary>
    Public LastShortcutAddTimeUTCmsDB As Long = 0
    Public LastShortcutModifyTimePersonalLocal As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeTenantLocal As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeCompanyLocal As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeDivisionLocal As DateTime = DateTime.MinValue
    Public LastShortcutModifyTimeGroupLocal As DateTime = DateTime.MinValue
    Public LastShortcutAddTimeUTCmsLocal As Long = 0
    Public LastShortcutRefreshTime As DateTime = DateTime.MinValue
    Public LastShortcutAutoRefreshCheck As DateTime = DateTime.MinValue
    Public LastShortcutRefreshTimems As Long = 0

#Region "Dictation Properties - Wireless Microphone"
    Private m_blnEnableWirelessMicrophoneWebsockets As Boolean = True
    Private m_blnEnableWirelessMicrophoneDoubleEventing As Boolean = True     'This will have to be an org preference and take its sematics from there.  For now we will have it just set to true.

    Private WithEvents m_clsWirelessMicrophoneWebsocketDictation As New clsWirelessMicrophoneWebsocketDictation(m_clsMXLogging)
    Private m_blnIsWirelessMicrophoneWebsocketFinal As Boolean = False
    Private m_blnIsProcessingWirelessMicrophoneDictation As Boolean = False     'Is wireless miccrophone websocket dictation currently being processed.  Must be active to modify most program settings, use wired microphone, etc.
    Private m_bytWirelessMicrophoneTranscriptPollingWordWindowSize As Byte = 4  'how many words to look back to see if there is a match with an item that has previously dropped during the dictation
    Private m_strWirelessMicrophoneLastWordsDropped() As String
    Private m_strWirelessMicrophoneTextFromServerDuringLastDrop As String = ""
    ''' <summary>
    ''' If each event is one poll at the 500 ms of
    ''' m_intWirelessMicrophoneRealTimeDictationTextPollingWaitIntervalMilliseconds, 4 unchanged
    ''' polls come to about 2 seconds.
    ''' </summary>
    Private m_bytWirelessMicrophoneRealTimeTextPollingNoTextChangeThreshold As Byte = 4  'number of consecutove events the text can fail to fall out of all dictation globalLastWordsDropped before calling the callback to drop
    Private m_bytWirelessMicrophoneRealTimeTextPollingNoTextChangeCurrent As Byte = 0   'keep track of how many polling cycles the text drop has failed
    Private m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted As Boolean = False
    Private m_intWirelessMicrophoneRealTimeDictationTextPollingWaitIntervalMilliseconds As Integer = 500  'milliseconds to wait after polling for text in RealTimeDictationTextPollingThread routine in clsRealTimeDictation.
    Private m_lngWirelessMicrophoneRealTimeDictationLastTextPosition As Long = 0    'Last text position of text updated in the thread
#End Region

#End Region

#End Region

End Class
