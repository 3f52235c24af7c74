' Exposes the communication interface's settings and session state as properties, each backed by a
' private m_ field declared elsewhere in the partial class. Most of them only read or write their
' field, with no checks. The read-only ones, such as the tenant and division details, the admin
' flags, the password and the demographics, can only be changed by code inside the class.
' RecordingCommandList also passes each new list on to the fast-dictation object when one exists.
' LocalTimeBasedOnServer turns the stored server login time, in Unix milliseconds, into a local
' DateTime.
Option Strict Off
Option Explicit On

Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Usage of Playback Mode initially designed for purpose of deleting AudioSource - 'AudioPlayback'
    ''' </summary>
    Public Property UsePlaybackMode As Boolean
        Get
            Return m_blnUsePlaybackMode
        End Get
        Set(value As Boolean)
            ' The setter has no side effects; the new value takes effect only where other code in
            ' the class reads m_blnUsePlaybackMode.
            m_blnUsePlaybackMode = value
        End Set
    End Property

    Public Property SkipBuiltInLateralSubstitutions() As Boolean
        Get
            ' Assigning to the property name sets the getter's return value, the older VB form of
            ' Return; many getters below use it the same way.
            SkipBuiltInLateralSubstitutions = m_blnSkipBuiltInLateralSubstitutions
        End Get
        Set(ByVal Value As Boolean)
            m_blnSkipBuiltInLateralSubstitutions = Value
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
            ' The list object itself is returned, so callers that add to or clear it change the
            ' stored list without going through the setter.
            Return m_lstVoiceCommandWebsocketList
        End Get
        Set(value As List(Of String))
            m_lstVoiceCommandWebsocketList = value
        End Set
    End Property

    Public ReadOnly Property DivisionID() As String
        Get
            ' There is no setter, so the value can only come from assignments inside the class.
            DivisionID = m_strDivisionID
        End Get
    End Property

    Public ReadOnly Property IsTenantLevelAdmin() As Boolean
        Get
            IsTenantLevelAdmin = m_blnIsTenantLevelAdmin
        End Get
    End Property

    Public Property SaveSentStandardDictationDays() As Short
        Get
            ' A Short holds -32768 to 32767, and the setter stores any of these, including zero or
            ' negatives, as given.
            SaveSentStandardDictationDays = m_shtSaveSentStandardDictationDays
        End Get
        Set(ByVal Value As Short)
            m_shtSaveSentStandardDictationDays = Value
        End Set
    End Property

    Public Property ClientProduct() As String
        Get
            ClientProduct = m_strClientProduct
        End Get
        Set(ByVal Value As String)
            m_strClientProduct = Value
        End Set
    End Property

    Public Property UpdatingVocabularyFromWhileRecordingSynch() As Boolean
        Get
            UpdatingVocabularyFromWhileRecordingSynch = m_blnUpdatingVocabularyFromWhileRecordingSynch
        End Get
        Set(ByVal Value As Boolean)
            m_blnUpdatingVocabularyFromWhileRecordingSynch = Value
        End Set
    End Property

    Public Property EmbeddedCommands() As String()
        Get
            ' The stored array itself is returned, so changing an element through the result
            ' changes what the class holds.
            EmbeddedCommands = m_strEmbeddedCommands
        End Get
        Set(ByVal Value As String())
            m_strEmbeddedCommands = Value
        End Set
    End Property

    Public Property EmbeddedCommandsRequiresReset() As Boolean()
        Get
            ' This array is set separately from EmbeddedCommands, and nothing here keeps the two
            ' arrays the same length.
            EmbeddedCommandsRequiresReset = m_blnEmbeddedCommandsRequiresReset
        End Get
        Set(ByVal Value As Boolean())
            m_blnEmbeddedCommandsRequiresReset = Value
        End Set
    End Property

    Public Property EnableMidDictationFieldCommands() As Boolean
        Get
            EnableMidDictationFieldCommands = m_blnEnableMidDictationFieldCommands
        End Get
        Set(ByVal Value As Boolean)
            m_blnEnableMidDictationFieldCommands = Value
        End Set
    End Property

    Public Property EnableMidDictationCommands() As Boolean
        Get
            EnableMidDictationCommands = m_blnEnableMidDictationCommands
        End Get
        Set(ByVal Value As Boolean)
            m_blnEnableMidDictationCommands = Value
        End Set
    End Property

    Public Property CreateVocabForRecordingCommands() As Boolean
        Get
            CreateVocabForRecordingCommands = m_blnCreateVocabForRecordingCommands
        End Get
        Set(ByVal Value As Boolean)
            m_blnCreateVocabForRecordingCommands = Value
        End Set
    End Property

    Public Property CassetteLabelHeadingPrefix() As String
        Get
            CassetteLabelHeadingPrefix = m_strCassetteLabelHeadingPrefix
        End Get
        Set(ByVal Value As String)
            m_strCassetteLabelHeadingPrefix = Value
        End Set
    End Property

    Public Property CassetteLabelHeadingSuffix() As String
        Get
            CassetteLabelHeadingSuffix = m_strCassetteLabelHeadingSuffix
        End Get
        Set(ByVal Value As String)
            m_strCassetteLabelHeadingSuffix = Value
        End Set
    End Property

    Public Property CassetteLabelInitialText() As String
        Get
            CassetteLabelInitialText = m_strCassetteLabelInitialText
        End Get
        Set(ByVal Value As String)
            m_strCassetteLabelInitialText = Value
        End Set
    End Property

    Public ReadOnly Property LocalTimeBasedOnServer As DateTime
        Get
            'Get the Unix epoch time at midnight of Jan 1, 1970 GMT
            Dim start As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

            'Return the time adding the milliseconds recorded at when we logged into the server
            Return start.AddMilliseconds(m_lngServerTimeAtLogin).ToLocalTime()
        End Get
    End Property

    'Reset by the DoBatchDictation method. Used by the Cancel Dictation Process method to determine when the
    'websocket attempting to process a batch dictation has completed.
    Public Property WebsocketDictationCompleted As Boolean
        Get
            Return m_blnWebsocketDictationCompleted
        End Get
        Set(value As Boolean)
            m_blnWebsocketDictationCompleted = value
        End Set
    End Property

    Public Property WirelessMicrophoneDisabledForCurrentSession As Boolean
        Get
            ' This flag is separate from IgnoreWirelessMicrophoneEvents below; setting one does
            ' not change the other.
            Return m_blnWirelessMicrophoneDisabledForCurrentSession
        End Get
        Set(value As Boolean)
            m_blnWirelessMicrophoneDisabledForCurrentSession = value
        End Set
    End Property

    Public Property IgnoreWirelessMicrophoneEvents As Boolean
        Get
            Return m_blnIgnoreWirelessMicrophoneEvents
        End Get
        Set(ByVal value As Boolean)
            m_blnIgnoreWirelessMicrophoneEvents = value
        End Set
    End Property

    Property DynamicCommandList As List(Of String)
        Get
            ' A Property with no access modifier in a class is Public, like the properties marked
            ' Public above.
            Return m_lstDynamicCommandList
        End Get
        Set(value As List(Of String))
            m_lstDynamicCommandList = value
        End Set
    End Property

    Property RecordingCommandList As List(Of String)
        Get
            Return m_lstRecordingCommandList
        End Get
        Set(value As List(Of String))
            ' The field is stored first, so the getter returns the new list even when no
            ' fast-dictation object exists yet.
            m_lstRecordingCommandList = value
            ' If m_clsFastDictation is Nothing, only this class's field changes, and no later code
            ' shown here passes the list on.
            If m_clsFastDictation IsNot Nothing Then
                ' The list is passed as it was given, with no copy made here, so a Nothing list is
                ' forwarded as Nothing.
                m_clsFastDictation.RecordingCommandList = m_lstRecordingCommandList
            End If
        End Set
    End Property

    Property SpeechTopicList As String
        Get
            Return m_strSpeechTopicList
        End Get
        Set(value As String)
            m_strSpeechTopicList = value
        End Set
    End Property

    Property BearerToken As String
        Get
            ' The token is stored and returned unchanged; this property does no formatting or
            ' expiry check.
            Return m_strBearerToken
        End Get
        Set(value As String)
            m_strBearerToken = value
        End Set
    End Property

    Property SubstituteDoubleSpacesWithSingle As Boolean
        Get
            Return m_blnSubstituteDoubleSpacesWithSingle
        End Get
        Set(value As Boolean)
            m_blnSubstituteDoubleSpacesWithSingle = value
        End Set
    End Property

    Property AutoNumberedListAfterPeriod As Boolean
        Get
            Return m_blnAutoNumberedListAfterPeriod
        End Get
        Set(value As Boolean)
            m_blnAutoNumberedListAfterPeriod = value
        End Set
    End Property

    Public ReadOnly Property IsProcessingAbandonedBatchDictations As Boolean
        Get
            ' The backing field's name differs from the property's name; it can only be set inside
            ' the class, so callers can read the state but not change it.
            Return m_blnProcessingAbandonedBatchDictations
        End Get
    End Property


    Public ReadOnly Property GetDictationDemographics() As String
        Get
            ' Despite the Get prefix, this is a read-only property and takes no arguments.
            Return m_strDictationDemographics
        End Get
    End Property

    Public ReadOnly Property UserPassword() As String
        Get
            UserPassword = m_strPassword
        End Get
    End Property

    Public ReadOnly Property IsAdminWithNoDictation() As Boolean
        Get
            ' The admin flags here are independent Booleans, and nothing in these properties stops
            ' several of them from being True at once.
            IsAdminWithNoDictation = m_blnIsAdminWithNoDictation
        End Get
    End Property

    Public ReadOnly Property IsAdminCustomerAdmin() As Boolean
        Get
            IsAdminCustomerAdmin = m_blnIsAdminCustomerAdmin
        End Get
    End Property

    Public ReadOnly Property IsAdminShortcutDesigner() As Boolean
        Get
            IsAdminShortcutDesigner = m_blnIsAdminShortcutDesigner
        End Get
    End Property

    Public ReadOnly Property IsAdminTranscriber() As Boolean
        Get
            IsAdminTranscriber = m_blnIsAdminTranscriber
        End Get
    End Property

    Public ReadOnly Property IsAdminReadOnly() As Boolean
        Get
            IsAdminReadOnly = m_blnIsAdminReadOnly
        End Get
    End Property

    Public ReadOnly Property TenantName() As String
        Get
            ' Tenant, company, division and group names are read-only strings, so their values
            ' come only from assignments inside the class.
            TenantName = m_strTenantName
        End Get
    End Property

    Public ReadOnly Property CompanyName() As String
        Get
            CompanyName = m_strCompanyName
        End Get
    End Property

    Public ReadOnly Property DivisionName() As String
        Get
            DivisionName = m_strDivisionName
        End Get
    End Property

    Public ReadOnly Property GroupName() As String
        Get
            GroupName = m_strGroupName
        End Get
    End Property

    Public Property Topic() As String
        Get
            Topic = m_strTopic
        End Get
        Set(ByVal Value As String)
            ' The setter stores Nothing or an empty string as given, without checking it.
            m_strTopic = Value
        End Set
    End Property

    Public Property WiredMicrophoneInUse() As Boolean
        Get
            WiredMicrophoneInUse = m_blnWiredMicrophoneInUse
        End Get
        Set(ByVal Value As Boolean)
            m_blnWiredMicrophoneInUse = Value
        End Set
    End Property

    Public ReadOnly Property IsWirelessMicrophoneListeningForEvents() As Boolean
        Get
            ' The property name differs from its backing field, m_blnWirelessMicrophoneListening;
            ' it can only be set inside the class.
            Return m_blnWirelessMicrophoneListening
        End Get
    End Property

    Public Property WirelessMicrophoneEventPollingMilliseconds As Integer
        Get
            Return m_intWirelessMicrophoneEventPollingMilliseconds
        End Get
        Set(value As Integer)
            ' The setter stores zero or negative values without a range check.
            m_intWirelessMicrophoneEventPollingMilliseconds = value
        End Set
    End Property

    Public Property WirelessMicrophoneJobID As String
        Get
            Return m_strWirelessMicrophoneJobID
        End Get
        Set(value As String)
            ' The job ID is stored as given, without checking its format, and is returned
            ' unchanged.
            m_strWirelessMicrophoneJobID = value
        End Set
    End Property

End Class
