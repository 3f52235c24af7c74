#Region " Imports "
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports RALDEREN
Imports System.Text.RegularExpressions
#End Region

Partial Public Class clsCommunicationInterface

#Region " Public Methods "

#Region " Batch Dictation "

    'Guards the batch job queue and the worker flag below.
    Private ReadOnly m_objBatchQueueLock As New Object
    'True from the moment a worker thread is started until that worker leaves its loop.
    Private m_blnBatchWorkerActive As Boolean = False

    ''' <summary>
    ''' Queues a job and marks the queue running, under the lock, and starts a worker when none
    ''' runs; if one is already running, its loop picks up the new job.
    ''' </summary>
    Private Sub QueueBatchDictationJob(ByVal v_clsBatchDictation As clsBatchDictation)
        SyncLock m_objBatchQueueLock
            m_queBatchJobQueue.Enqueue(v_clsBatchDictation)
            m_blnBatchThreadRunning = True
            If m_blnBatchWorkerActive = False Then
                'Start a new batch dictation thread.
                Dim l_StartBatchDictationThreadedDelegate As New ThreadStart(Function() StartBatchDictationThreaded())
                Dim l_thrStartBatchDictation As New System.Threading.Thread(l_StartBatchDictationThreadedDelegate)
                l_thrStartBatchDictation.Start()
                m_blnBatchWorkerActive = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only sets the flag; once it is set, new batch and real-time dictations are refused.
    ''' </summary>
    Private Sub BatchDictationUnauthorizedException()
        m_blnAccountIssueDetected = True
        RaiseEvent UnauthorizedException()
    End Sub

    Private Sub BatchDictationOnErrorEventInstance(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception, ByVal v_strJobID As String)
        'This is only a place holder to trigger an event.
        RaiseEvent BatchDictationOnError(v_blnWebException, v_exException, v_strJobID)
    End Sub

    Private Sub BatchDictationCompletedEventInstance(ByVal v_blnSuccess As Boolean, ByVal v_strTranscribedText As String, ByVal v_strJobID As String)
        ' Clears the running flag when no jobs remain queued, before listeners hear of the
        ' completion.
        SyncLock m_objBatchQueueLock
            If m_queBatchJobQueue.Count = 0 Then
                m_blnBatchThreadRunning = False
            End If
        End SyncLock
        RaiseEvent BatchDictationCompleted(v_blnSuccess, v_strTranscribedText, v_strJobID)
    End Sub

    ''' <summary>
    ''' True while a job is queued or the worker flag is set, so it also covers the job still
    ''' running after the queue has emptied.
    ''' </summary>
    Public Function BatchDictationIsProcessing() As Boolean

        'Returns true if a batch dictation is processing.

        If m_queBatchJobQueue.Count = 0 And Not m_blnBatchThreadRunning Then
            'No batch dictation jobs are queued.
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns True once the job is queued, not when it finishes. The outcome arrives through
    ''' BatchDictationCompleted or BatchDictationOnError. While an account issue is flagged, every
    ''' call raises UnauthorizedException and returns False.
    ''' </summary>
    Public Function StartBatchDictation(v_strDictationFileNameAndPath As String, v_strJobID As String, v_blnReturnTextOnEvent As Boolean, v_strDemographics As String) As Boolean

        'Starts a batch dictation event for exisiting audio file that exists in the manager's directory.

        Dim l_clsBatchDictation As clsBatchDictation

        Try
            m_clsMXLogging.UpdateActivityLog(920340, "Enter", 3, 4)
            'First, check if account access issue has occurred.
            If m_blnAccountIssueDetected Then
                'This account is away or has expired.
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return False
            End If

            'Start a standard dictation job.
            l_clsBatchDictation = New clsBatchDictation(m_clsMXLogging, v_strJobID, v_strDictationFileNameAndPath, m_bytInternetConnectionRetryAttempts, m_shtWebRequestTimeoutSeconds, m_intInternetConnectionRetryIntervalMilliseconds, m_strServerURL, m_strTopic, m_strUserID, m_strPassword, m_strDictationDemographics, m_strBearerToken, "", v_strDemographics, m_shtSaveSentStandardDictationDays) With {.ReturnTextOnEvent = v_blnReturnTextOnEvent}
            AddHandler l_clsBatchDictation.BatchDictationCompletedInternal, AddressOf BatchDictationCompletedEventInstance
            AddHandler l_clsBatchDictation.BatchDictationOnErrorInternal, AddressOf BatchDictationOnErrorEventInstance
            AddHandler l_clsBatchDictation.BatchDictationUnauthorizedExceptionInternal, AddressOf BatchDictationUnauthorizedException
            QueueBatchDictationJob(l_clsBatchDictation)

            m_clsMXLogging.UpdateActivityLog(920341, "Exit", 3, 4)
            Return True
        Catch l_ex As Exception
            m_clsMXLogging.UpdateActivityLog(920342, "Error occurred while starting batch dictation. " & l_ex.Message.ToString, 1, l_ex, 4)
            RaiseEvent BatchDictationOnError(False, l_ex, v_strJobID)
            m_clsMXLogging.UpdateActivityLog(920343, "Exit", 3, 4)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs queued jobs one at a time in queue order until the queue is empty. Jobs queued while it
    ''' runs are picked up because the count is re-read on each pass.
    ''' </summary>
    Private Function StartBatchDictationThreaded() As Boolean

        Dim l_clsBatchDictation As clsBatchDictation

        Try
            ' The flag is set when a job is queued and again inside the worker, so callers see it
            ' running from the moment a job is queued.
            m_blnBatchThreadRunning = True
            m_clsMXLogging.UpdateActivityLog(920344, "Enter", 3, 4)

            While True
                SyncLock m_objBatchQueueLock
                    If m_queBatchJobQueue.Count = 0 Then
                        'No jobs remain. Clear the flags together so the next queued job starts a new worker.
                        m_blnBatchWorkerActive = False
                        m_blnBatchThreadRunning = False
                        Exit While
                    End If
                    l_clsBatchDictation = m_queBatchJobQueue.Dequeue
                End SyncLock
                l_clsBatchDictation.BatchDictationStart(l_clsBatchDictation.ReturnTextOnEvent, "")
                ' There is no timeout; the worker waits as long as ProcessingJob stays True,
                ' checking every 50 ms.
                While l_clsBatchDictation.ProcessingJob
                    Thread.Sleep(50)
                End While
                If l_clsBatchDictation.ErrorOccuredProcessingJob Then
                    Dim l_blnRequeue As Boolean = False
                    ' l_blnRequeue starts False, so unless a handler sets it the failed job is
                    ' dropped.
                    RaiseEvent BatchDictationOnErrorUserNotification(l_blnRequeue, l_clsBatchDictation.JobID, l_clsBatchDictation.SubmissionDateTime, l_clsBatchDictation.Demographics)
                    If l_blnRequeue Then
                        ' The job goes to the back of the queue and keeps its handlers, so it runs
                        ' again after the jobs already waiting.
                        SyncLock m_objBatchQueueLock
                            m_queBatchJobQueue.Enqueue(l_clsBatchDictation)
                            m_blnBatchThreadRunning = True
                        End SyncLock
                    Else
                        'If re-queuing is specified, don't remove the event handlers.
                        RemoveHandler l_clsBatchDictation.BatchDictationCompletedInternal, AddressOf BatchDictationCompletedEventInstance
                        RemoveHandler l_clsBatchDictation.BatchDictationOnErrorInternal, AddressOf BatchDictationOnErrorEventInstance
                        RemoveHandler l_clsBatchDictation.BatchDictationUnauthorizedExceptionInternal, AddressOf BatchDictationUnauthorizedException
                    End If
                    'Mark the dictation file with an extension of .fail so it is not processed in the failed dictation
                    'recovery step.
                    If Not File.Exists(l_clsBatchDictation.DictationFileName.Replace(".ogg.encrypted", ".fail")) Then
                        ' The marker name swaps ".ogg.encrypted" for ".fail", so
                        ' "job.ogg.encrypted" is marked by "job.fail". The marker is written
                        ' whether or not the job was requeued.
                        Dim l_srtFailFileWriter As New StreamWriter(New FileStream(l_clsBatchDictation.DictationFileName.Replace(".ogg.encrypted", ".fail"), FileMode.OpenOrCreate, FileAccess.Write))
                        l_srtFailFileWriter.WriteLine("fail")
                        l_srtFailFileWriter.Flush()
                        l_srtFailFileWriter.Close()
                        l_srtFailFileWriter = Nothing
                    End If
                Else
                    RemoveHandler l_clsBatchDictation.BatchDictationCompletedInternal, AddressOf BatchDictationCompletedEventInstance
                    RemoveHandler l_clsBatchDictation.BatchDictationOnErrorInternal, AddressOf BatchDictationOnErrorEventInstance
                    RemoveHandler l_clsBatchDictation.BatchDictationUnauthorizedExceptionInternal, AddressOf BatchDictationUnauthorizedException
                    ' A success clears any marker left by an earlier failed run of the same job.
                    If File.Exists(l_clsBatchDictation.DictationFileName.Replace(".ogg.encrypted", ".fail")) Then
                        File.Delete(l_clsBatchDictation.DictationFileName.Replace(".ogg.encrypted", ".fail"))
                    End If
                End If
            End While

            m_clsMXLogging.UpdateActivityLog(920345, "Exit", 3, 4)
            Return True
        Catch l_ex As Exception
            m_clsMXLogging.UpdateActivityLog(920346, "Error occurred while starting batch dictation threads. " & l_ex.Message.ToString, 1, l_ex, 4)
            ' A failure here ends the worker. Jobs still queued stay there until a later start
            ' call finds the flag cleared and starts a new worker.
            RaiseEvent BatchDictationOnError(False, l_ex, "N/A")
            m_clsMXLogging.UpdateActivityLog(920347, "Exit", 3, 4)
            SyncLock m_objBatchQueueLock
                m_blnBatchWorkerActive = False
                m_blnBatchThreadRunning = False
            End SyncLock
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Scans the top level of one directory for encrypted data files. It queues a batch job for
    ''' each one that has a matching audio file and belongs to the current user. Any exception stops
    ''' the scan, and jobs queued before it stay queued.
    ''' </summary>
    Public Function ProcessAbandonedBatchDictations(v_strDictationDirectory As String) As Boolean

        Dim l_clsFileEncryptorDecryptor As clsFileEncryptorDecryptor
        Dim l_clsBatchDictation As clsBatchDictation
        Dim l_byteDataFileContents() As Byte
        Dim l_srtStreamReader As StreamReader
        Dim l_strUserIDOR As String
        Dim l_strDictationListFileName As String
        Dim l_strDictationFileName As String
        Dim l_strDictationTopic As String
        Dim l_strDictationDemographics As String
        Dim l_strDictationClientSoftwareVersion As String

        Dim l_astrDictations() As String
        Dim l_blnWavPairFound As Boolean
        Dim l_blnDictationFileFound As Boolean
        Dim i As Integer
        Dim j As Integer

        m_clsMXLogging.UpdateActivityLog(921240, "Enter", 3, 4)

        m_blnProcessingAbandonedBatchDictations = True

        Try
            l_astrDictations = Directory.GetFiles(v_strDictationDirectory)
            For i = 0 To l_astrDictations.Count - 1
                If l_astrDictations(i).ToLower.EndsWith(".bak") Then
                    'The backup file is encrypted with the default key, so it can not be processed.
                    Continue For
                End If
                If l_astrDictations(i).Contains(".dat.encrypted") Then
                    'Found a dictation file. Look for an audio file with the same dictation ID.
                    Dim l_strDictationID As String = Path.GetFileNameWithoutExtension(l_astrDictations(i))
                    ' For "X.dat.encrypted" the ID is "X.dat", from which the ".wav" and ".ogg"
                    ' names below are built.
                    l_blnWavPairFound = False
                    For j = 0 To l_astrDictations.Count - 1
                        ' A data file with a ".wav" partner is left untouched.
                        If l_astrDictations(j).Contains(l_strDictationID.Replace(".dat", ".wav")) Then
                            l_blnWavPairFound = True
                            Exit For
                        End If
                    Next
                    If l_blnWavPairFound Then
                        'Continue on to the next file.
                        Continue For
                    Else
                        'Check for an audio file with same dictation ID. These are a pair and must be recovered together.
                        l_blnDictationFileFound = False
                        For j = 0 To l_astrDictations.Count - 1
                            If l_astrDictations(j).Contains(l_strDictationID.Replace(".dat", ".ogg")) Then
                                l_blnDictationFileFound = True
                                Exit For
                            End If
                        Next

                        ' A data file with neither partner is deleted, except DictationList-
                        ' files, which are never deleted here. Delete failures are ignored, so the
                        ' file is tried again on the next scan.
                        If Not l_blnDictationFileFound Then
                            'Delete the orphaned dictation file and move on to the next item in the list.
                            Try
                                If Not l_astrDictations(i).Contains("DictationList-") Then
                                    File.Delete(l_astrDictations(i))
                                    m_clsMXLogging.UpdateActivityLog(921245, "Removed orphaned data file during batch job recovery:=" & l_astrDictations(i), 1, 4)
                                End If
                            Catch l_ex As Exception
                            End Try
                            Continue For
                        Else
                            'Recover the batch dictation if applicable.
                            l_clsFileEncryptorDecryptor = New clsFileEncryptorDecryptor(m_clsMXLogging)
                            l_clsFileEncryptorDecryptor.Initialize()
                            l_byteDataFileContents = l_clsFileEncryptorDecryptor.DecryptToByteArray(l_astrDictations(i), False)
                            l_srtStreamReader = New StreamReader(New MemoryStream(l_byteDataFileContents))
                            ' The decrypted data file holds six lines in this fixed order. A
                            ' shorter file yields Nothing for the missing lines.
                            l_strUserIDOR = l_srtStreamReader.ReadLine()
                            l_strDictationTopic = l_srtStreamReader.ReadLine()
                            l_strDictationListFileName = l_srtStreamReader.ReadLine()
                            l_strDictationFileName = l_srtStreamReader.ReadLine()
                            ' Read only so the next ReadLine reaches the demographics line.
                            l_strDictationClientSoftwareVersion = l_srtStreamReader.ReadLine()
                            l_strDictationDemographics = l_srtStreamReader.ReadLine()
                            l_srtStreamReader.Close()
                            l_srtStreamReader = Nothing
                            l_clsFileEncryptorDecryptor = Nothing
                            ' Data files saved under another user ID are skipped and left on disk.
                            If l_strUserIDOR = m_strUserID Then
                                ' "X.dat.encrypted" becomes "X.ogg.encrypted".
                                Dim l_strRecoveredDictationFileName As String = l_astrDictations(i).Replace(".dat.encrypted", ".ogg.encrypted")
                                m_clsMXLogging.UpdateActivityLog(921244, l_strDictationListFileName & " was recovered and queued for nVoq processing.", 1, 4)
                                ' The stored dictation file name line goes in the job ID position,
                                ' and the stored topic and demographics replace the current ones.
                                l_clsBatchDictation = New clsBatchDictation(m_clsMXLogging, l_strDictationFileName, l_strRecoveredDictationFileName, m_bytInternetConnectionRetryAttempts, m_shtWebRequestTimeoutSeconds, m_intInternetConnectionRetryIntervalMilliseconds, m_strServerURL, l_strDictationTopic, m_strUserID, m_strPassword, l_strDictationDemographics, m_strBearerToken, l_strUserIDOR, "", m_shtSaveSentStandardDictationDays)
                                ' Only the completed and error handlers are attached to recovered
                                ' jobs. The worker's RemoveHandler for the unattached event has no
                                ' effect.
                                AddHandler l_clsBatchDictation.BatchDictationCompletedInternal, AddressOf BatchDictationCompletedEventInstance
                                AddHandler l_clsBatchDictation.BatchDictationOnErrorInternal, AddressOf BatchDictationOnErrorEventInstance
                                QueueBatchDictationJob(l_clsBatchDictation)
                                l_clsBatchDictation = Nothing
                            End If
                        End If

                    End If
                End If
            Next
            m_blnProcessingAbandonedBatchDictations = False

            m_clsMXLogging.UpdateActivityLog(921241, "Exit", 3, 4)
            Return True
        Catch l_ex As Exception
            m_blnProcessingAbandonedBatchDictations = False
            m_clsMXLogging.UpdateActivityLog(921243, "Error occurred while processing abandoned batch dictations. " & l_ex.Message.ToString, 1, l_ex, 4)
            m_clsMXLogging.UpdateActivityLog(921242, "Exit", 3, 4)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True once the post thread starts; the result of the post itself is only logged.
    ''' </summary>
    Public Function PostJobSubstitutedText(v_strJobID As String, v_strSubstitutedText As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(921569, "Enter", 3, 4)
        Try
            'Start the post thread.
            Dim l_PostJobSubstitutedTextThreadedDelegate As New ThreadStart(Function() PostJobSubstitutedTextThreaded(v_strJobID, v_strSubstitutedText))
            Dim l_thrPostJobSubstitutedTextThread As New System.Threading.Thread(l_PostJobSubstitutedTextThreadedDelegate)
            l_thrPostJobSubstitutedTextThread.Start()
            m_clsMXLogging.UpdateActivityLog(921570, "Exit", 3, 4)
            Return True
        Catch l_ex As Exception
            m_clsMXLogging.UpdateActivityLog(921571, "Error occurred while starting post job substituted text thread. " & l_ex.Message.ToString, 1, l_ex, 4)
            Return False
        End Try

    End Function

    Private Function PostJobSubstitutedTextThreaded(v_strJobID As String, v_strSubstitutedText As String) As Boolean

        Dim l_byteJobSubstitutedText() As Byte
        Dim l_objRetrievalRequest As HttpWebRequest
        Dim l_objRetrievalResponse As HttpWebResponse = Nothing
        Dim l_objRequestStream As Stream
        Dim l_bytPostSubstitutedTextRetryCycle As Byte = 0

        m_clsMXLogging.UpdateActivityLog(921556, "Enter", 3, 4)

        ' Every post waits 3 seconds before its first attempt.
        Thread.Sleep(3000)

        ' The counter runs from 0 to attempts + 5, so up to attempts + 6 posts are tried. With 3
        ' retry attempts configured that is 9 posts before the check below gives up.
        While l_bytPostSubstitutedTextRetryCycle <= m_bytInternetConnectionRetryAttempts + 5
            Try
                ' Servers below API 14.0.0 are never posted to, and this returns False on the
                ' first pass.
                If m_verServerAPIVersion.CompareTo(New Version("14.0.0")) < 0 Then
                    m_clsMXLogging.UpdateActivityLog(921567, "Posting of job substituted text is only supported in server API version 14.0.0 or greater.", 3, 4)
                    m_clsMXLogging.UpdateActivityLog(921568, "Exit", 3, 4)
                    Return False
                End If
                l_objRetrievalRequest = HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/transactions/" & v_strJobID & "/substitutedText")
                l_objRetrievalRequest.Method = WebRequestMethods.Http.Post
                ' An empty bearer token selects Basic auth with base64 of "user:password" in
                ' ASCII. Otherwise the Bearer header carries "user:token".
                If m_strBearerToken = "" Then
                    l_objRetrievalRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                Else
                    l_objRetrievalRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                End If
                ' Converts seconds to milliseconds, so 30 becomes 30000.
                l_objRetrievalRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                l_objRetrievalRequest.ContentType = "text/plain"
                l_byteJobSubstitutedText = System.Text.Encoding.UTF8.GetBytes(v_strSubstitutedText)
                l_objRequestStream = l_objRetrievalRequest.GetRequestStream
                Try
                    l_objRequestStream.Write(l_byteJobSubstitutedText, 0, l_byteJobSubstitutedText.Length)
                Finally
                    l_objRequestStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(921557, "Executing POST for job substituted text to nVoq. Job UUID:=" & v_strJobID, 2, 4)
                l_objRetrievalResponse = l_objRetrievalRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(921558, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(l_objRetrievalResponse.StatusCode), 3, 4)
                ' Only 200 counts as posted. GetResponse throws for error statuses, so this branch
                ' sees other codes and returns False without a retry.
                If l_objRetrievalResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921559, "Substituted text posted", 3, 4)
                Else
                    l_objRetrievalResponse.Close()
                    l_objRetrievalResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921560, "Exit", 3, 4)
                    Return False
                End If
                m_clsMXLogging.UpdateActivityLog(921561, "Exit", 3, 4)
                l_objRetrievalResponse.Close()
                l_objRetrievalResponse = Nothing
                Return True
            Catch l_exWebEx As WebException
                If l_exWebEx.Response IsNot Nothing Then l_exWebEx.Response.Close()
                ' A TLS channel failure or a 401 ends the post at once with no retry, because
                ' repeating the same channel or credentials gives the same result. The test
                ' reads the exception status and the reply's status code.
                If IsAccountIssue(l_exWebEx) Then
                    Return False
                Else
                    ' The last cycle has been reached, so the post gives up.
                    If l_bytPostSubstitutedTextRetryCycle = m_bytInternetConnectionRetryAttempts + 5 Then
                        m_clsMXLogging.UpdateActivityLog(921562, "WARNING: Failed to post job substituted text.", 1, 4)
                        m_clsMXLogging.UpdateActivityLog(921563, "Exit", 3, 4)
                        Return False
                    End If
                    l_bytPostSubstitutedTextRetryCycle = l_bytPostSubstitutedTextRetryCycle + 1
                    ' The wait grows linearly with the retry count. With a 500 ms interval the
                    ' first retry waits 5 s and the third waits 15 s.
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds * l_bytPostSubstitutedTextRetryCycle * 10)
                    m_clsMXLogging.UpdateActivityLog(921564, "Network connection issue. Starting retry attempt " & CStr(l_bytPostSubstitutedTextRetryCycle) & " of " & CStr(m_bytInternetConnectionRetryAttempts + 4), 3, 4)
                End If
            Catch l_ex As Exception
                If Not (m_clsMXLogging Is Nothing) Then
                    m_clsMXLogging.UpdateActivityLog(921565, "Error occurred while posting job substituted text. " & l_ex.Message.ToString, 1, l_ex, 4)
                    m_clsMXLogging.UpdateActivityLog(921566, "Exit", 3, 4)
                End If
                Return False
            Finally
                If l_objRetrievalResponse IsNot Nothing Then l_objRetrievalResponse.Close()
                l_objRetrievalResponse = Nothing
                l_objRetrievalRequest = Nothing
            End Try
        End While

        Return True

    End Function
#End Region

#Region " Real Time Dictation "

    Private Sub RealTimeDictationUnauthorizedException() Handles m_clsRealTimeDictationInstanceOne.RealTimeDictationUnauthorizedExceptionInternal, m_clsRealTimeDictationInstanceTwo.RealTimeDictationUnauthorizedExceptionInternal
        m_blnAccountIssueDetected = True
        RaiseEvent UnauthorizedException()
    End Sub

    ''' <summary>
    ''' Only clears the lock flag; it does not stop a running dictation.
    ''' </summary>
    Public Function UnlockRealTimeDictation() As Boolean

        'This function is used to unlock a real time dictation instance if it gets stuck in a locked state
        m_blnRealTimeDictationLocked = False
        m_clsMXLogging.UpdateActivityLog(921181, "Real Time Dictation Unlocked.", 3, 4)
        Return True

    End Function

    Public Function SetAudioObject(ByRef r_clsRaldeRen As clsRaldeRen) As Boolean

        'Used to set the audio object to be used for setting the formatting commands and the audio source.
        Try
            m_clsMXLogging.UpdateActivityLog(920389, "Enter", 3, 4)
            m_clsRaldeRen = r_clsRaldeRen
            m_clsMXLogging.UpdateActivityLog(920390, "Exit", 3, 4)
            Return True
        Catch l_ex As Exception
            m_clsMXLogging.UpdateActivityLog(920388, "Error occurred while setting RaldeRen object. " & l_ex.Message.ToString, 1, l_ex, 4)
            m_clsMXLogging.UpdateActivityLog(920391, "Exit", 3, 4)
            Return False
        End Try

    End Function

    Private Sub RTDOnErrorInstance(v_blnWebException As Boolean, v_exException As Exception) Handles m_clsRealTimeDictationInstanceOne.RealTimeDictationOnErrorInternal, m_clsRealTimeDictationInstanceTwo.RealTimeDictationOnErrorInternal
        'This is only a place holder to trigger an event.
        RaiseEvent RealTimeDictationOnError(v_blnWebException, v_exException, False)
    End Sub

    Public Sub ResetDroppedText()

        'Resets all variables that are used to detect dropped text. Resets the variables that are used to prevent
        'duplicate text when dictation drops and resumes.
        m_strWirelessMicrophoneTextFromServerDuringLastDrop = ""
        ' New String(3) {} makes four slots, indices 0 to 3, each Nothing.
        m_strWirelessMicrophoneLastWordsDropped = New String(3) {}
        m_strLastWordsDropped = New String(3) {}
        m_strTextFromServerDuringLastDrop = ""
        m_strLastDroppedTextContext = ""
        m_strLastDroppedTextContextSmallNumber = ""

    End Sub

    ''' <summary>
    ''' Returns True once dictation is handed to the websocket or its thread starts; completion and
    ''' errors arrive through events. While an account issue is flagged it returns False without
    ''' raising any event.
    ''' </summary>
    Public Function StartRealTimeDictation(v_strJobID As String, v_blnUseFastDictation As Boolean, Optional v_strFastDictationAudioFileToProcess As String = "", Optional v_blnPerformLocalFormatting As Boolean = True, Optional v_shtAudioChunkSize As Int16 = 0, Optional v_shtAudioSendRate As Int16 = 0) As Boolean

        'This method activates the recording button on the MM so the user can begin talking.

        Try

            m_clsMXLogging.UpdateActivityLog(920225, "Enter", 3, 4)

            ' Assigned before the account check, so it changes even when the start is refused.
            m_blnPerformLocalFormatting = v_blnPerformLocalFormatting

            'First, check if account access issue has occurred.
            If m_blnAccountIssueDetected Then
                Return False
            End If

            m_clsMXLogging.UpdateActivityLog(921306, "Starting dictation with topic:=" & m_strTopic, 2, 4)

            m_strJobID = v_strJobID

            If v_blnUseFastDictation Then
                'Used the FastDictation class module to accomplish RTD.
                '-----------------------------------------------------------------------------------------------------------------------------------
                'Reset variables for selectively searching the XML for large number text and also used for dropped text.
                m_blnFastRealTimeDictationTranscriptionCompleted = False
                m_bytFastRealTimeTextPollingNoTextChangeCurrent = 0
                m_strFastDictationTextFromServerDuringLastDrop = ""

                'Reset variables that are used for dropped text detection. These are used for narrowing down the text context.
                m_strFastDictationLastWordsDropped = New String(3) {}
                m_strLastDroppedTextContext = ""
                m_lngRealTimeDictationLastTextPosition = 0
                m_strLastDroppedTextContextSmallNumber = ""

                m_clsMXLogging.UpdateActivityLog(921146, "Locking Dictation", 5, 4)
                ' Locked before the websocket starts, and the catch below unlocks it if startup
                ' throws. The non-websocket path does not lock here.
                m_blnRealTimeDictationLocked = True
                'Always create a websocket instance for fastdictation
                m_clsFastDictation = New clsFastDictationWebSocket(m_clsMXLogging)
                ' Settings go onto a fresh instance each start, so nothing carries over from the
                ' previous run.
                m_clsFastDictation.RecordingCommandList = RecordingCommandList
                m_clsFastDictation.IsCitrixAudio = m_blnIsCitrixAudio
                m_clsFastDictation.UseWebmAduio = m_blnUseWebmAudio
                m_clsFastDictation.ClientProduct = m_strClientProduct
                m_clsFastDictation.UsePlaybackMode = m_blnUsePlaybackMode
                m_clsFastDictation.EnableMidDictationFieldCommands = m_blnEnableMidDictationFieldCommands
                m_clsFastDictation.EnableMidDictationCommands = m_blnEnableMidDictationCommands
                m_clsFastDictation.CreateVocabForRecordingCommands = m_blnCreateVocabForRecordingCommands
                ' Must follow the assignments above, since voice command mode overrides
                ' EnableMidDictationCommands and CreateVocabForRecordingCommands.
                If m_blnSetVoiceCommandWebsocket Then
                    m_clsFastDictation.EnableMidDictationCommands = True
                    m_clsFastDictation.CreateVocabForRecordingCommands = False
                    Me.m_clsFastDictation.SetVoiceCommandWebSocket = True
                    Me.m_clsFastDictation.VoiceCommandWebsocketList = m_lstVoiceCommandWebsocketList
                    m_clsMXLogging.UpdateActivityLog(922425, "Starting dictation as voice command mode dictation", 2, 4)
                End If
                m_clsFastDictation.StartDictation(m_strTopic, m_strUserID, m_strPassword, m_strServerURL, m_clsRaldeRen, m_strDictationDemographics, True, v_strJobID, m_strBearerToken, m_strProxyAddress, m_intProxyPort, v_strFastDictationAudioFileToProcess, v_shtAudioChunkSize, v_shtAudioSendRate)

            Else
                'Use the RaldeRen class module to accomplish RTD.
                '-----------------------------------------------------------------------------------------------------------------------------------
                'Get the file to process.
                m_strFastDictationAudioFileToProcess = v_strFastDictationAudioFileToProcess
                ' Stored in fields because the thread delegate passes no arguments.
                Me.m_shtAudioChunkSize = v_shtAudioChunkSize
                Me.m_shtAudioSendRate = v_shtAudioSendRate

                'Start the real time dictation in a new thread.
                Dim l_StartRealTimeDictationThreadedDelegate As New ThreadStart(Function() StartRealTimeDictationThreaded())
                Dim l_thrStartRealTimeDictation As New System.Threading.Thread(l_StartRealTimeDictationThreadedDelegate)
                l_thrStartRealTimeDictation.Start()
            End If

            m_clsMXLogging.UpdateActivityLog(920226, "Exit", 3, 4)
            Return True

        Catch l_ex As Exception
            m_clsMXLogging.UpdateActivityLog(920227, "Error occurred while starting real time dictation. " & l_ex.Message.ToString, 1, l_ex, 4)
            RaiseEvent RealTimeDictationOnError(False, l_ex, False)
            m_clsMXLogging.UpdateActivityLog(921147, "Unlocking Dictation", 5, 4)
            m_blnRealTimeDictationLocked = False
            m_clsMXLogging.UpdateActivityLog(920228, "Exit", 3, 4)
            Return False
        End Try

    End Function

    Private Sub FastDictationOnError(v_blnWebException As Boolean, v_exException As Exception) Handles m_clsFastDictation.FastDictationOnErrorInternal

        ' Finalized before the error is raised, so listeners see the dictation already ended.
        Call FinalizeRealTimeDictation()

        'Raise a new exception event telling the user an error has occured while processing the dictation results.
        RaiseEvent RealTimeDictationOnError(v_blnWebException, v_exException, True)

    End Sub

    Private Sub CheckAudioStatus(ByRef v_strUpdatedExternalID As String, ByRef v_blnError As Boolean) Handles m_clsFastDictation.CheckAudioStatus
        'This is only a pass through event, because classes within the communication interface do not directly connect to the main thread.
        RaiseEvent CheckAudioStatusEvent(v_strUpdatedExternalID, v_blnError)
        ' Read after the event because handlers may set v_blnError through the ByRef parameter.
        If v_blnError Then
            'The event to check the real-time error failed. The websocket may be lost. Stop the dictation.
            m_blnWebsocketDictationCompleted = True
        End If
    End Sub

    Private Sub GetIndicatorsDisplayed(ByRef r_blnDisplayed As Boolean) Handles m_clsFastDictation.GetIndicatorsDisplayedEvent
        'This is only a pass through event, because classes within the communication interface do not directly connect to the main thread.
        RaiseEvent GetIndicatorsDisplayedEvent(r_blnDisplayed)
    End Sub

    Private Sub FastDictationOnSetLocked() Handles m_clsFastDictation.FastDictationSetLocked
        'This is used by the mouse and keyboard.
        m_clsMXLogging.UpdateActivityLog(921148, "Locking Dictation", 5, 4)
        m_blnRealTimeDictationLocked = True
    End Sub

    Private Sub FastDictationUnauthorizedException() Handles m_clsFastDictation.FastDictationUnauthorizedExceptionInternal
        'This is used to detect when an account expires and to notify the user accordingly through a main thread.
        m_blnAccountIssueDetected = True
        RaiseEvent UnauthorizedException()
    End Sub

    ''' <summary>
    ''' Splits transcribed text at embedded commands. It appends the text before the earliest
    ''' command, then the command itself, then recurses on the rest. Segments accumulate in
    ''' m_lstTranscribedTextSegments and this method never clears the list. Recursion depth equals
    ''' the number of commands split out.
    ''' </summary>
    Private Sub SegmentTranscribedText(v_strTranscribedText As String)

        ' This is larger than any expected index. It survives only when no command qualifies, and
        ' then l_strClosestCommand is still empty.
        Dim l_lngClosestIndex As Integer = 9999999
        Dim l_strClosestCommand As String = ""
        Dim l_lngCommandIndex As Integer = 0
        Dim l_strTranscribedTextToLower As String = v_strTranscribedText.ToLower
        Dim l_strPreSegment As String = ""
        Dim l_strPostSegment As String = ""
        Dim l_strCommand As String

        ' Nothing is added when the text is empty. A command at
        ' the very end of the text therefore leaves no trailing empty segment.
        If v_strTranscribedText <> "" Then

            'Search for the command that occurs closet to the beginning of text.
            For Each l_strCommand In m_strEmbeddedCommands
                l_lngCommandIndex = l_strTranscribedTextToLower.IndexOf(l_strCommand.ToLower)
                ' A match starts a word at index 0 or after a space, "(", LF or CR. It ends a word
                ' at the end of the text or before a comma, colon, period, ")", space, CR or LF.
                ' Otherwise the whole-word regex is tried.
                If l_lngCommandIndex >= 0 Then
                    'Make sure the command index is not inside of a word.
                    If l_lngCommandIndex = 0 OrElse Not (l_strTranscribedTextToLower.Substring(l_lngCommandIndex - 1, 1) <> " " AndAlso l_strTranscribedTextToLower.Substring(l_lngCommandIndex - 1, 1) <> "(" AndAlso l_strTranscribedTextToLower.Substring(l_lngCommandIndex - 1, 1) <> vbLf) OrElse l_strTranscribedTextToLower.Substring(l_lngCommandIndex - 1, 1) = vbCr Then
                        'This command index is the beginning of a word, check the end portion.
                        If l_strTranscribedTextToLower.Length <> l_lngCommandIndex + l_strCommand.Length AndAlso Not ",:.) ".Contains(l_strTranscribedTextToLower.Substring(l_lngCommandIndex + l_strCommand.Length, 1)) AndAlso l_strTranscribedTextToLower.Substring(l_lngCommandIndex + l_strCommand.Length, 1) <> vbCr AndAlso l_strTranscribedTextToLower.Substring(l_lngCommandIndex + l_strCommand.Length, 1) <> vbLf Then
                            'The end of this command is part of a word. Check again reversing the ends.
                            Dim l_regExSearch As New Regex("\b" + Regex.Escape(l_strCommand.ToLower) + "\b", RegexOptions.IgnoreCase)
                            ' The fallback takes the first whole-word match anywhere in the text,
                            ' which can lie after the IndexOf hit. With no whole-word match the
                            ' command is dropped for this text.
                            If l_regExSearch.IsMatch(l_strTranscribedTextToLower) Then
                                l_lngCommandIndex = l_regExSearch.Match(l_strTranscribedTextToLower).Index
                            Else
                                'This command is part of a word, and should be ignored.
                                m_clsMXLogging.UpdateActivityLog(921896, "Possible command ignored since part of a word", 4, 4)
                                l_lngCommandIndex = -1
                            End If
                        End If
                    Else
                        'This index is the end of a word.
                        Dim l_regExSearch As New Regex("\b" + Regex.Escape(l_strCommand.ToLower) + "\b", RegexOptions.IgnoreCase)
                        If l_regExSearch.IsMatch(l_strTranscribedTextToLower) Then
                            l_lngCommandIndex = l_regExSearch.Match(l_strTranscribedTextToLower).Index
                        Else
                            'This command is part of a word, and should be ignored. 
                            m_clsMXLogging.UpdateActivityLog(921896, "Possible command ignored since part of a word", 4, 4)
                            l_lngCommandIndex = -1
                        End If
                    End If

                    If l_lngCommandIndex >= 0 Then
                        Dim l_blnWithinExternalCommand As Boolean = False
                        ' A command inside a bracketed recording command, such as a word within
                        ' "[end ... note]", is not a split point. Recording commands are compared
                        ' as stored against the lowered text, so only lowercase entries can match.
                        For Each l_strRecordingCommand As String In m_lstRecordingCommandList
                            If l_strTranscribedTextToLower.Contains(l_strRecordingCommand) Then
                                If l_strRecordingCommand.Contains(l_strCommand) Then
                                    If l_strRecordingCommand.StartsWith("[") And l_strRecordingCommand.EndsWith("]") Then
                                        Dim l_lngExternalCommandIndex As Integer = l_strTranscribedTextToLower.IndexOf(l_strRecordingCommand)
                                        ' The upper bound is inclusive, so a match starting right
                                        ' after the closing bracket also counts as inside.
                                        If (l_lngCommandIndex >= l_lngExternalCommandIndex) And (l_lngCommandIndex <= (l_lngExternalCommandIndex + l_strRecordingCommand.Length)) Then
                                            'The command index is within an external recording command. Ignore it.
                                            l_blnWithinExternalCommand = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If Not l_blnWithinExternalCommand Then
                            ' Strict less-than keeps the earliest match, and on a tie the command
                            ' listed first wins.
                            If l_lngCommandIndex < l_lngClosestIndex Then
                                l_lngClosestIndex = l_lngCommandIndex
                                l_strClosestCommand = l_strCommand
                            End If
                        End If
                    End If
                End If
            Next

            ' When "caps" is cleared, this text is added as one unsplit segment, even if other
            ' commands occur later in it. At index 1 the text starts with a space before "caps",
            ' so the preceding word comes from the previous text context.
            If l_strClosestCommand.ToLower = "caps" Then
                'Special case for "All Caps" command. Ignore the common usage of "All Caps".
                'However, important to also not bypass a direct usage of "Caps" as at the beginning of a paragraph.
                If l_lngClosestIndex = 1 And m_strLastDroppedTextContext.ToLower.EndsWith("all") Then
                    'This is the common "All Caps" usage.
                    l_strClosestCommand = ""
                Else
                    ' The index must exceed 3 so the four characters before "caps" exist. In "make
                    ' all caps" the index is 9 and characters 5 to 8 are "all ".
                    If l_lngClosestIndex > 3 Then
                        If v_strTranscribedText.Substring(l_lngClosestIndex - 4, 4).ToLower = "all " Then
                            'This is the common "All Caps" usage.
                            l_strClosestCommand = ""
                        End If
                    End If
                End If
            End If

            If l_strClosestCommand <> "" Then
                'Found a command to segment the text.
                Dim l_blnRemoveLeadingSpace As Boolean = False
                ' Always true here, since the index is only taken from non-negative matches.
                If l_lngClosestIndex >= 0 Then
                    'Get pre-command text and insert both into the text array to be processed by the caller.
                    l_strPreSegment = v_strTranscribedText.Substring(0, l_lngClosestIndex)
                    If l_strPreSegment.EndsWith(" ") Then
                        l_strPreSegment = l_strPreSegment.TrimEnd(" ")
                        l_strClosestCommand = " " & l_strClosestCommand
                        l_blnRemoveLeadingSpace = True
                    End If
                    'The pre-command segment is added even when it is blank.
                    'Adding the blank segment fixes a dropped text bug when text dropped just before a command in the middle of an utterance.
                    'For example, when dictating with this command block there was a problem:
                    '"[begin acute low risk pain management note]
                    ' [end acute low risk pain management note]"
                    'If the open bracket command "[" was at the beginning of a paragraph (at index 0), the empty string segment
                    'was not added to the transcribed text segments array. 
                    'Even though it is a blank segment, it is needed to add it so the dropped text code will be run. Missing the dropped text code can cause a drop of words. 
                    m_lstTranscribedTextSegments.Add(l_strPreSegment)
                    m_lstTranscribedTextSegments.Add(l_strClosestCommand)
                Else
                    l_strPreSegment = ""
                End If
                'Continue on with the remaining post-command text.
                If l_blnRemoveLeadingSpace Then
                    ' The command took one leading space from the pre-segment, so one is
                    ' subtracted to land just past the command in the original text. In "hello new
                    ' line world" with command "new line", index 6 gives the segments "hello" and
                    ' " new line". The remainder then starts at 6 + 9 - 1 = 14, which gives "
                    ' world".
                    l_strPostSegment = v_strTranscribedText.Substring((l_lngClosestIndex + l_strClosestCommand.Length) - 1)
                Else
                    l_strPostSegment = v_strTranscribedText.Substring(l_lngClosestIndex + l_strClosestCommand.Length)
                End If
                If m_lstTranscribedTextSegments.Count = 3 Then
                    'Another command was already found. Remove the pre-text leading space if the command begins at the start of a paragraph.
                    If m_lstTranscribedTextSegments(0).EndsWith(ControlChars.Lf) Or m_lstTranscribedTextSegments(0).EndsWith(ControlChars.Cr) Or m_lstTranscribedTextSegments(0).EndsWith(vbCrLf) Then
                        'Beginning of paragraph.
                        l_strPostSegment = l_strPostSegment.TrimStart(" ")
                    End If
                End If

                Call SegmentTranscribedText(l_strPostSegment)
            Else
                'No command was found. Put all of the text into the array to be processed by the caller.
                m_lstTranscribedTextSegments.Add(v_strTranscribedText)
            End If
        End If

    End Sub
#End Region

#End Region

End Class
