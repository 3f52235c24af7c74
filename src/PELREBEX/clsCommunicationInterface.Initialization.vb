' Holds the tunable settings of the communication interface, plus its setup, teardown and
' credential checks. Initialize must run first: it stores the logger, server URL, timeout and
' retry values, configures the process-wide ServicePointManager, and creates the helper objects
' that the other members read through their m_ fields. DeInitialize drops those references and
' clears the certificate callback, releasing the logger last so its own log calls still work.
' Authenticate hands the credentials to a clsAuthenticate object running on a new thread.
' TestAuthentication checks them synchronously with an HTTP GET and retries only on web errors
' other than 401 and 403.
Imports RALDEREN
Imports MXLOGGING
Imports Microsoft.ClearScript.Windows

Partial Public Class clsCommunicationInterface

#Region " Class Level Objects"

#Region " Account Login Values"
#End Region

    'Miscellaneous Local Variables.

#End Region

    Public Property WirelessMicrophoneEventTimeThresholdMilliseconds() As Long
        Get
            Return m_lngWirelessMicrophoneEventTimeThresholdMilliseconds
        End Get
        Set(ByVal value As Long)
            m_lngWirelessMicrophoneEventTimeThresholdMilliseconds = value
        End Set
    End Property

    Public Property UploadLogFileRequested() As Boolean
        Get
            Return m_blnUploadLogFileRequested
        End Get
        Set(ByVal value As Boolean)
            m_blnUploadLogFileRequested = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here, so callers can only observe the flag through this property, not change it.
    ''' </summary>
    Public ReadOnly Property DiagnosticModeRequested() As Boolean
        Get
            Return m_blnDiagnosticModeRequested
        End Get
    End Property

#Region "Account Notification Data"
    ''' <summary>
    ''' CShort narrows the queue's Count to a Short, so more than 32,767 queued notifications would
    ''' raise an OverflowException instead of returning a value.
    ''' </summary>
    Public ReadOnly Property AccountNotificationCount() As Short
        Get
            Return CShort(ntqNotificationQueue.Count)
        End Get
    End Property
#End Region

    Public ReadOnly Property RealTimeDictationLocked() As Boolean
        Get
            Return m_blnRealTimeDictationLocked
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored m_gtsGroupTriggers value as it is, with no copy or null check made here.
    ''' </summary>
    Public ReadOnly Property GroupTriggers() As GroupTriggerScripts
        Get
            Return m_gtsGroupTriggers
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            Return m_strUserID
        End Get
    End Property

    ''' <summary>
    ''' The backing field holds milliseconds, although the property name gives no unit; no range
    ''' check is made on set.
    ''' </summary>
    Public Property RealTimeDictationChunkPostingDelay() As Integer
        Get
            Return m_intRealTimeDictationChunkPostingDelayMilliseconds
        End Get
        Set(ByVal value As Integer)
            m_intRealTimeDictationChunkPostingDelayMilliseconds = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including zero or negative values; this property does no
    ''' validation.
    ''' </summary>
    Public Property RealTimeDictationMinimumChunkSize() As Integer
        Get
            Return m_intRealTimeDictationMinimumChunkSize
        End Get
        Set(ByVal value As Integer)
            m_intRealTimeDictationMinimumChunkSize = value
        End Set
    End Property

    ''' <summary>
    ''' Like RealTimeDictationChunkPostingDelay, the value is in milliseconds, per the backing field
    ''' name.
    ''' </summary>
    Public Property RealTimeDictationTextPollingWaitInterval() As Integer
        Get
            Return m_intRealTimeDictationTextPollingWaitIntervalMilliseconds
        End Get
        Set(ByVal value As Integer)
            m_intRealTimeDictationTextPollingWaitIntervalMilliseconds = value
        End Set
    End Property

    ''' <summary>
    ''' The Byte type limits the threshold to 0 through 255; no further range check is made.
    ''' </summary>
    Public Property ShortcutConfidenceThreshold() As Byte
        Get
            Return m_bytShortcutConfidenceThreshold
        End Get
        Set(ByVal value As Byte)
            m_bytShortcutConfidenceThreshold = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until Initialize creates the clsFastDictationWebSocket, and Nothing again after
    ''' DeInitialize.
    ''' </summary>
    Public ReadOnly Property FastDictation() As clsFastDictationWebSocket
        Get
            Return m_clsFastDictation
        End Get
    End Property

    Public Property ConvertParagraphToNewParagraph() As Boolean
        Get
            Return m_blnConvertParagraphToNewParagraph
        End Get
        Set(ByVal value As Boolean)
            m_blnConvertParagraphToNewParagraph = value
        End Set
    End Property

    Public Property IsCitrixAudio() As Boolean
        Get
            Return m_blnIsCitrixAudio
        End Get
        Set(ByVal value As Boolean)
            m_blnIsCitrixAudio = value
        End Set
    End Property

    Public Property UseWebmAudio() As Boolean
        Get
            Return m_blnUseWebmAudio
        End Get
        Set(ByVal value As Boolean)
            m_blnUseWebmAudio = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the address and port in fields and logs them; m_clsFastDictation is not touched
    ''' here. The log call needs m_clsMXLogging, so Initialize must have succeeded first.
    ''' </summary>
    Public Sub SetFastDictationProxyServer(v_strAddress As String, v_intPort As Integer)
        m_strProxyAddress = v_strAddress
        m_intProxyPort = v_intPort
        m_clsMXLogging.UpdateActivityLog(921529, "WebSockets (Fast Dictation) Proxy Server Set, Server:=" + v_strAddress + ", Port:=" + v_intPort.ToString,
                clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
    End Sub

    ''' <summary>
    ''' Create instances of classes and create real time dictation thread, and set web service url.
    ''' </summary>
    ''' <param name="v_strServerURL">nVoq server address.</param>
    ''' <param name="v_shtWebRequestTimeoutSeconds">Time interval to wait for a web request to complete before timing out.</param>
    ''' <param name="v_strWorkingDirectory">Working directory for thread and activity logging.</param>
    Public Function Initialize(ByVal v_strServerURL As String, ByVal v_shtWebRequestTimeoutSeconds As Short, ByVal v_strWorkingDirectory As String, ByRef r_clsMXLogging As clsLogging, ByVal v_bytInternetConnectionRetryAttempts As Byte, ByVal v_intInternetConnectionRetryIntervalMilliseconds As Integer) As Boolean
        '-------------------------------------------------------------------------------------------------------------
        ' Function:  Initialize
        ' Purpose:   Create instances of classes and create real time dictation thread, and set web service url.
        '-------------------------------------------------------------------------------------------------------------
        ' Passed:    v_strServerURL: The server web service url, v_shtWebRequestTimeoutSeconds: The time that a web
        '            request will wait while trying to connect to the server, v_strWorkingDirectory: A working directory
        '            for thread and activity logging, r_clsMXLogging: A pointer to an instance of clsMXLogging for
        '            activity logging.
        '-------------------------------------------------------------------------------------------------------------
        ' Returns:   True on success, False otherwise
        '-------------------------------------------------------------------------------------------------------------

        If Not r_clsMXLogging Is Nothing Then
            ' The logger is stored before anything else so every later log call has a target; with
            ' no logger the method returns False at once, without logging.
            m_clsMXLogging = r_clsMXLogging
        Else
            Return False
        End If

        m_clsMXLogging.UpdateActivityLog(920000, "Enter", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

        Try
            If v_strServerURL = "" Then
                m_clsMXLogging.UpdateActivityLog(920003, "Server URL was not passed in.", clsLogging.LoggingLevel.ApplicationError, clsLogging.LoggingSubLevel.One)
                Return False
            Else
                m_strServerURL = v_strServerURL
            End If

            ' Zero means "use the default" of 15 seconds. Other values, including negatives, are
            ' kept and later multiplied by iC_MILLISECONDS_PER_SECOND to set
            ' HttpWebRequest.Timeout.
            If v_shtWebRequestTimeoutSeconds = 0 Then
                m_shtWebRequestTimeoutSeconds = 15
            Else
                m_shtWebRequestTimeoutSeconds = v_shtWebRequestTimeoutSeconds
            End If

            m_clsMXLogging.UpdateActivityLog(920005, "Configuring Service Point Manager.", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
            ' ServicePointManager settings are static, so these lines affect every HttpWebRequest
            ' in the process, not only those made by this class.
            System.Net.ServicePointManager.Expect100Continue = True

            ' Add a connection limit of 40 (avoids timeouts in high volume environments)
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ' Assigning Tls12 alone, rather than combining flags, limits new secure connections to
            ' TLS 1.2.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            System.Net.ServicePointManager.DefaultConnectionLimit = 40

            ' Create a working directory for communication threads and activity logging.
            m_strWorkingDirectory = v_strWorkingDirectory
            ' Guarantees one trailing backslash, e.g. "C:\Logs" becomes "C:\Logs\". A Nothing
            ' directory throws here, and the Catch below turns that into False.
            If Not m_strWorkingDirectory.EndsWith("\") Then m_strWorkingDirectory &= "\"

            ' The retry values must be stored before the dictation objects below are built,
            ' because their constructors receive them.
            m_intInternetConnectionRetryIntervalMilliseconds = v_intInternetConnectionRetryIntervalMilliseconds
            m_bytInternetConnectionRetryAttempts = v_bytInternetConnectionRetryAttempts

            ' TestAuthentication uses this helper to turn response status codes into log text.
            m_clsUtility = New clsUtility(m_clsMXLogging)

            'Create instances of data classes.
            m_clsMXLogging.UpdateActivityLog(920348, "Creating instances for data classes.", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
            m_clsSubstitutions = New clsSubstitutions(m_clsMXLogging)
            m_clsShortcutsAndFolders = New clsShortcutsAndFolders(m_clsMXLogging)
            ' A second, separate clsShortcutsAndFolders instance, kept in the PerUser field.
            m_clsShortcutsAndFoldersPerUser = New clsShortcutsAndFolders(m_clsMXLogging)
            m_clsVocabularies = New clsVocabularies(m_clsMXLogging)
            m_clsWirelessMicrophones = New clsWirelessMicrophones(m_clsMXLogging)

            'Create instances of real time dictation classes.
            m_clsMXLogging.UpdateActivityLog(920349, "Creating instances for real time dictation classes.", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
            ' Both real-time dictation instances get the same URL, timeout and retry settings,
            ' differing only in the final argument 1 or 2. They are handed m_strUserID and
            ' m_strPassword as those fields stand when Initialize runs.
            m_clsRealTimeDictationInstanceOne = New clsRealTimeDictation(m_clsMXLogging, m_bytInternetConnectionRetryAttempts, m_shtWebRequestTimeoutSeconds, m_intInternetConnectionRetryIntervalMilliseconds, m_strServerURL, m_strUserID, m_strPassword, 1)
            m_clsRealTimeDictationInstanceTwo = New clsRealTimeDictation(m_clsMXLogging, m_bytInternetConnectionRetryAttempts, m_shtWebRequestTimeoutSeconds, m_intInternetConnectionRetryIntervalMilliseconds, m_strServerURL, m_strUserID, m_strPassword, 2)
            m_clsFastDictation = New clsFastDictationWebSocket(m_clsMXLogging)

            m_clsMXLogging.UpdateActivityLog(920002, "Exit", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
            ' True only when every object above was created. On any exception, objects already
            ' created and the ServicePointManager changes stay in place while False is returned.
            Return True
        Catch exError As System.Exception
            m_clsMXLogging.UpdateActivityLog(920004, "Initialization error " + exError.Message.ToString, clsLogging.LoggingLevel.ApplicationError, exError, clsLogging.LoggingSubLevel.One)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Requires a prior successful Initialize; the first line logs through m_clsMXLogging, which is
    ''' Nothing before that or after an earlier DeInitialize. References are only set to Nothing; no
    ''' stop or close method is called on the objects.
    ''' </summary>
    Public Function DeInitialize() As Boolean
        'Start to objects to destroy
        m_clsMXLogging.UpdateActivityLog(920350, "Cleaning up objects for shutdown of class.", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
        m_dicSettings = Nothing
        m_dicSettingsOriginal = Nothing
        m_dicSettingsUpdated = Nothing
        ' Removing the callback returns the whole process to default certificate validation; the
        ' TLS and connection-limit settings from Initialize are left unchanged.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
        m_clsSubstitutions = Nothing

        'Real time dictation classes
        m_clsBatchDictation = Nothing
        m_clsRaldeRen = Nothing
        m_clsRealTimeDictationInstanceOne = Nothing
        m_clsRealTimeDictationInstanceTwo = Nothing

        m_clsShortcutsAndFolders = Nothing
        m_clsShortcutsAndFoldersPerUser = Nothing
        m_clsVocabularies = Nothing
        m_clsWirelessMicrophones = Nothing
        m_clsFastDictation = Nothing

        m_dicAdminSettings = Nothing
        m_dicAdminSettingsOriginal = Nothing
        m_dicOrganizationProperties = Nothing
        m_dicOrganizationPropertiesOriginal = Nothing

        m_objClearScript = Nothing
        m_clsHostWindow = Nothing
        m_clsFormattingScript = Nothing

        'End of objects to the destroy.
        m_clsMXLogging.UpdateActivityLog(920351, "Finished cleaning up objects for shutdown of class.", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

        ' The logger is released only after the final log entry, and the method always returns
        ' True once it gets this far.
        m_clsMXLogging = Nothing
        Return True
    End Function

    ''' <summary>
    ''' This returns True only when the certificate raised no policy errors. A name mismatch or
    ''' chain error rejects the connection.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate,
                        ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Because Initialize registers this as the process-wide callback, the check covers every
        ' HTTPS request in the process until DeInitialize clears it.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Start a new authentication thread.
    ''' </summary>
    ''' <returns>True if the authentication thread was started, otherwise False.</returns>
    Public Function Authenticate(ByVal v_strUserID As String, ByVal v_strPassword As String) As Boolean
        ' The credentials travel to the worker thread on this object, and CommunicationInterface
        ' gives DoProcess a reference back to this instance.
        Dim objAuthenticate As New clsAuthenticate
        objAuthenticate.CommunicationInterface = Me
        objAuthenticate.UserID = v_strUserID
        objAuthenticate.Password = v_strPassword

        m_clsMXLogging.UpdateActivityLog(920104, "Enter", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

        Try
            'Start the thread
            '-----------------
            Dim thdMessage As New System.Threading.Thread(AddressOf objAuthenticate.DoProcess)
            ' A new Thread is a foreground thread by default, so it keeps the process alive until
            ' DoProcess returns. True below means only that the thread started, not that the
            ' credentials were accepted.
            thdMessage.Start()
            m_clsMXLogging.UpdateActivityLog(920105, "Exit", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
            Return True
        Catch excError As System.Exception
            ' The logging call is wrapped in its own Try so a failing logger cannot throw out of
            ' this method; the final Return covers that case.
            Try
                m_clsMXLogging.UpdateActivityLog(920106, "Error occurred while starting authenticate thread. " + excError.Message.ToString,
                        clsLogging.LoggingLevel.ApplicationError, excError, clsLogging.LoggingSubLevel.One)

                Return False
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>Tests user credentials. Separate from Authenticate method which runs in a thread.</summary>
    ''' <param name="v_strUserID">User name.</param>
    ''' <param name="v_strPassword">User password.</param>
    ''' <returns>True/false.</returns>
    Public Function TestAuthentication(ByVal v_strUserID As String, ByVal v_strPassword As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(921588, "Enter", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
        Dim udtAuthenticationResponse As New clsCommunicationInterface.AuthenticationResponse
        Dim httpWebResponse As System.Net.HttpWebResponse
        Dim httpWebRequest As System.Net.HttpWebRequest
        ' The counter starts at 0 and only web errors other than 401 and 403 advance it. With 3
        ' retry attempts, the request is tried with counter values 0, 1, 2 and 3: four tries with
        ' three sleeps between them.
        Dim bytAuthenticationRetries As Byte = 0

        While bytAuthenticationRetries <= m_bytInternetConnectionRetryAttempts

            Try
                httpWebRequest = System.Net.WebRequest.Create(m_strServerURL + "/SCVmcServices/login?organizations=false")
                httpWebRequest.Method = "GET"
                ' With a bearer token the header is "Bearer " plus the lowercased user ID, a colon
                ' and the token. Otherwise it is Basic with Base64 of the ASCII bytes of
                ' "user1:password" for a user ID "User1". ASCII encoding turns non-ASCII
                ' characters into "?", and a Nothing user ID throws into the general Catch.
                If m_strBearerToken <> "" Then
                    httpWebRequest.Headers.Add("Authorization", "Bearer " + v_strUserID.ToLower() + ":" + m_strBearerToken)
                Else
                    httpWebRequest.Headers.Add("Authorization", "Basic " +
                        System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(v_strUserID.ToLower() + ":" + v_strPassword)))

                End If
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                httpWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921589, "Executing Get For login To nVoq", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
                ' GetResponse throws a WebException for error statuses, so any response that
                ' reaches the next lines leads to True; the OK check only affects logging.
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(921590, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

                If httpWebResponse.StatusCode = System.Net.HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921591, "Login successful", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
                End If

                ' Closing the response returns its connection to the pool, which is capped at 40
                ' by Initialize.
                httpWebResponse.Close()
                httpWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921592, "Exit", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
                Return True


            Catch exWebException As System.Net.WebException
                Try

                ' The status code is found by matching its parenthesised number in the exception
                ' message, as in "(401) Unauthorized". A 401 returns False at once, with no retry.
                If exWebException.Message.Contains("(401)") Then
                    m_clsMXLogging.UpdateActivityLog(921593, "User not valid, exit", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
                    Return False
                ElseIf exWebException.Message.Contains("(403)") Then
                    Try
                        ' For a 403, the error body is read as UTF-8 and searched for exception
                        ' type names. Each match only chooses the log entry, and every 403 outcome
                        ' returns False without retrying.
                        httpWebResponse = exWebException.Response
                        Dim strError As String = ""
                        Dim readStream As New System.IO.StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                        strError = readStream.ReadToEnd
                        readStream.Close()
                        readStream = Nothing

                        If strError.Contains("AccountDisabledException") = True Or strError.Contains("AccountLockoutException") = True Then
                            m_clsMXLogging.UpdateActivityLog(921594, "Account disabled Or Locked Out.", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

                        ElseIf strError.Contains("PasswordExpiredException") Then
                            m_clsMXLogging.UpdateActivityLog(921596, "Password expired", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

                        ElseIf strError.Contains("PasswordChangeRequiredException") Then
                            m_clsMXLogging.UpdateActivityLog(921597, "Password change required", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)

                        Else
                            ' This extra report is written only when a bearer token is in use.
                            If Me.BearerToken <> "" Then
                                m_clsMXLogging.UpdateActivityLog(921309, "Login unauthorized. APIKey may be invalid for the user's organization.", clsLogging.LoggingLevel.ApplicationReportingError, clsLogging.LoggingSubLevel.One)
                            End If
                        End If
                        m_clsMXLogging.UpdateActivityLog(921599, "Exit", clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
                        Return False
                    Catch exError As System.Exception
                        Try
                            m_clsMXLogging.UpdateActivityLog(921600, "Authentication Error " + exError.Message.ToString, clsLogging.LoggingLevel.ApplicationError, exError, clsLogging.LoggingSubLevel.One)
                            Return False
                        Catch
                        End Try
                    End Try
                Else
                    ' Any other web error, such as a timeout or a server error, is retried until
                    ' the counter reaches the configured attempts. At worst the caller waits for
                    ' each try's timeout plus the retry interval between tries.
                    If bytAuthenticationRetries = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921602, "Network connection issues. All retries failed. " + exWebException.Message.ToString,
                                clsLogging.LoggingLevel.ApplicationError, exWebException, clsLogging.LoggingSubLevel.One)

                        Return False
                    Else
                        bytAuthenticationRetries += 1
                        ' Sleep blocks the calling thread, unlike Authenticate, which does its
                        ' work on its own thread.
                        System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(921604, "Network connection issue. Starting retry attempt " & bytAuthenticationRetries & " Of " & CStr(m_bytInternetConnectionRetryAttempts),
                                clsLogging.LoggingLevel.Timing, clsLogging.LoggingSubLevel.One)
                    End If

                End If
                Finally
                    ' Runs on every WebException path, including the Returns above, so an error
                    ' response never keeps a pooled connection open.
                    If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                End Try
            Catch exError As System.Exception
                Try
                    ' Exceptions other than WebException are not retried.
                    m_clsMXLogging.UpdateActivityLog(921605, "Authentication Error " + exError.Message.ToString, clsLogging.LoggingLevel.ApplicationError, exError, clsLogging.LoggingSubLevel.One)
                    Return False
                Catch
                End Try
            End Try
        End While
        'Web service tied up or down
        Return False
    End Function

    ''' <summary>
    ''' Exposes m_clsUserRoles directly; neither Initialize nor DeInitialize assigns or clears it.
    ''' </summary>
    Public ReadOnly Property UserRoles() As clsAccountLoginUserRoles
        Get
            Return m_clsUserRoles
        End Get
    End Property

    ''' <summary>
    ''' Exposes m_clsUserOrganization directly; like UserRoles, it is untouched by Initialize and
    ''' DeInitialize.
    ''' </summary>
    Public ReadOnly Property UserOrganization() As clsAccountLoginOrganizations
        Get
            Return m_clsUserOrganization
        End Get
    End Property

End Class
