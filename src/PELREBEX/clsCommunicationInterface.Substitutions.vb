' Keeps two kinds of server-backed data in step with a remote service: organization properties and
' dictation substitutions. Organization properties sit in an in-memory dictionary that
' UpdateAdminOrganizationProperties writes and GetOrganizationProperties reads.
' SaveAdminOrganizationProperties later POSTs only the entries that differ from a snapshot of
' original values, and refreshes that snapshot once the server confirms. Substitutions are fetched
' by a GET that rebuilds the local m_clsSubstitutions store, while add, modify and delete go to
' the server through PostSubstitution, and modify and delete are also applied to the local store.
' The network calls share credentials, timeout, retry settings and a sticky account-issue flag,
' and report results through return values and the SaveSettingsCompleted,
' LoadSubstitutionsCompleted and UnauthorizedException events.
#Region " Imports "

Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports MXLOGGING
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Threading
Imports System.Text
Imports WebSocket4Net
Imports System.Collections.Generic
Imports System.Collections.Concurrent

#End Region


Partial Public Class clsCommunicationInterface

#Region " Member Variables "

#End Region

#Region " Events "

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Sends the edited organization properties for the group in v_groupID as one JSON POST.
    ''' Returns True when nothing needs saving or the reply body reports success. It returns False
    ''' on a rejected request, an account problem, exhausted retries or any other error. The
    ''' property values come only from UpdateAdminOrganizationProperties, so callers edit first and
    ''' save afterwards.
    ''' </summary>
    Public Function SaveAdminOrganizationProperties(v_groupID As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(921322, "Enter Save organization properties", 3)

        ' An empty property dictionary ends the call here, before any request, and
        ' SaveSettingsCompleted is not raised.
        If m_dicOrganizationProperties.Count = 0 Then
            m_clsMXLogging.UpdateActivityLog(921323, "No settings found to save to the organization.", 3)
            Return True
        End If

        ' The flag is set by either network method in this class on a credential failure and is
        ' never cleared here, so later saves fail at once without contacting the server.
        If m_blnAccountIssueDetected Then Return False

        Dim objWebResponse As System.Net.HttpWebResponse = Nothing
        Dim objWebRequest As System.Net.HttpWebRequest
        Dim bytRetryCounter As Byte
        ' Declared outside the retry loop, so entries written on a failed attempt are still
        ' present on the next one.
        Dim dicOrgProperties As New Dictionary(Of String, String)

        'Try the call, retry if a network issue occurs
        bytRetryCounter = 0
        ' Runs at most m_bytInternetConnectionRetryAttempts + 1 times. For example, 3 retry
        ' attempts with a 2000 ms interval allows 4 tries and up to 6 seconds of sleeping. A
        ' success status other than 200, or a WebException that is not an account error or a
        ' handled HTTP error, advances the counter.
        Do While bytRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try
                'Create the web request
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL + "/SCVmcServices/rest/organizations/" + v_groupID + "/properties"), HttpWebRequest)
                objWebRequest.Method = "POST"
                'Add the authorization header
                If m_strBearerToken <> "" Then
                    ' With a bearer token the header carries the user ID and token joined by a
                    ' colon. Otherwise Basic authentication encodes "user:password" as ASCII and
                    ' then Base64.
                    objWebRequest.Headers.Add("Authorization", "Bearer " + m_strUserID + ":" + m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                End If
                ' HttpWebRequest.Timeout is in milliseconds, so the seconds setting is scaled by
                ' the constant before it is assigned.
                objWebRequest.ContentType = "application/json"
                'Set the time out value so web call does not hang
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                'Build data to save
                m_clsMXLogging.UpdateActivityLog(921324, "Building data for saving.", 3)
                ' The change set is kept across attempts, so each retry sends the same values.
                For Each kvp As KeyValuePair(Of String, String) In m_dicOrganizationProperties
                    ' A key is sent when it is missing from the original snapshot or its value
                    ' differs from it.
                    If (Not m_dicOrganizationPropertiesOriginal.ContainsKey(kvp.Key)) Or
                       (m_dicOrganizationPropertiesOriginal.ContainsKey(kvp.Key) AndAlso m_dicOrganizationPropertiesOriginal(kvp.Key) <> kvp.Value) Then
                        dicOrgProperties(kvp.Key) = kvp.Value
                    End If
                Next

                'If no changes found then done
                If dicOrgProperties Is Nothing OrElse dicOrgProperties.Count = 0 Then
                    m_clsMXLogging.UpdateActivityLog(921325, "No settings found to save.", 3)
                    Return True
                End If

                ' Serializes the dictionary as a flat JSON object, for example a single change of
                ' "x" to "1" becomes {"x":"1"}.
                Dim jsonSerializeOrgSettings As String = JsonConvert.SerializeObject(dicOrgProperties)

                'Write the JSON data of the changed settings
                Dim buffer As Byte() = Encoding.UTF8.GetBytes(jsonSerializeOrgSettings)
                ' Opening the request stream connects to the server, so a connection failure
                ' surfaces here as a WebException and goes to the retry logic below.
                Dim objStream As Stream = objWebRequest.GetRequestStream
                Try
                    objStream.Write(buffer, 0, buffer.Length)
                Finally
                    objStream.Close()
                End Try

                'Execute the POST
                m_clsMXLogging.UpdateActivityLog(921326, "Executing POST for saving settings to nVoq", 3)
                ' GetResponse throws a WebException for 4xx and 5xx replies, so only success and
                ' redirect statuses reach the status check below.
                objWebResponse = CType(objWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921327, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), 3)

                ' Any other non-error status, such as 204, skips this block, closes the response
                ' and uses up one attempt without sleeping.
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    'Get the response body
                    Dim objStreamReader As New StreamReader(objWebResponse.GetResponseStream, Encoding.UTF8)
                    Dim strResponse As String = objStreamReader.ReadToEnd
                    objStreamReader.Close()

                    'Release object references
                    objStreamReader = Nothing
                    objStream = Nothing
                    buffer = Nothing
                    objWebResponse.Close()
                    objWebResponse = Nothing

                    ' Success is decided by a case-sensitive search for "Success" in the body. A
                    ' 200 reply without that text is treated as a server-side failure and is not
                    ' retried.
                    If strResponse.Contains("Success") Then
                        ' The originals are updated only once the server has saved, so a failed
                        ' save sends the same properties again next time.
                        For Each kvp As KeyValuePair(Of String, String) In dicOrgProperties
                            m_dicOrganizationPropertiesOriginal(kvp.Key) = kvp.Value
                        Next
                        'Raise event
                        m_clsMXLogging.UpdateActivityLog(921328, "Settings saved for the organization.", 3)
                        ' The second event argument is True both for a reply without "Success" and
                        ' for exhausted network retries, and False here and for unexpected
                        ' exceptions.
                        RaiseEvent SaveSettingsCompleted(True, False, Nothing, strResponse)

                        m_clsMXLogging.UpdateActivityLog(921330, "Exit", 3)
                        Return True
                    Else
                        'Raise event
                        m_clsMXLogging.UpdateActivityLog(921329, "Server error while saving settings: " + strResponse, 3)
                        RaiseEvent SaveSettingsCompleted(False, True, Nothing, strResponse)

                        m_clsMXLogging.UpdateActivityLog(921331, "Exit", 3)
                        Return False
                    End If
                End If

                'Release object references
                objWebResponse.Close()
                objWebResponse = Nothing
                bytRetryCounter += 1
            Catch exWebException As WebException
                ' Closing the error response releases its connection before deciding whether to
                ' retry.
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                ' Account errors are recognised by the exception status and the reply's status
                ' code. TLS failures and 401 are treated as credential problems, and neither is
                ' retried.
                If IsAccountIssue(exWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                ' A 400 reply is identified from the exception message text and ends the call with
                ' False, without retrying and without raising SaveSettingsCompleted.
                If exWebException.Message.Contains("(400)") Then
                    objWebResponse = CType(exWebException.Response, HttpWebResponse)
                    m_clsMXLogging.UpdateActivityLog(921332, "Invalid body of the POST request  - (400) " + objWebResponse.StatusDescription, 3)
                    Return False
                End If

                If exWebException.Message.Contains("(400)") Then
                    objWebResponse = CType(exWebException.Response, HttpWebResponse)
                    m_clsMXLogging.UpdateActivityLog(921336, "Could not save organization properties  - (400) " + objWebResponse.StatusDescription, 3)
                    Return False
                End If

                If exWebException.Message.Contains("(401)") Then
                    objWebResponse = CType(exWebException.Response, HttpWebResponse)
                    m_clsMXLogging.UpdateActivityLog(921337, "This request requires HTTP authentication  - (401) " + objWebResponse.StatusDescription, 3)
                    Return False
                End If

                'Network/internet connection error
                'Retry if retry count not met
                If bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'Raise event
                    m_clsMXLogging.UpdateActivityLog(921338, "Network connection issues. All retries failed. " + exWebException.Message.ToString, 1, exWebException, 4)
                    RaiseEvent SaveSettingsCompleted(False, True, exWebException, "")

                    m_clsMXLogging.UpdateActivityLog(921339, "Exit", 3)
                    Return False
                Else
                    bytRetryCounter += 1
                    ' Thread.Sleep blocks whichever thread called the save for the whole retry
                    ' interval.
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921334, "Network connection issue. Starting retry attempt " & bytRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                End If
            Catch exException As Exception
                'Other errors
                'Raise event
                m_clsMXLogging.UpdateActivityLog(921340, "Error occurred while saving settings. " + exException.Message.ToString, 1, exException)
                RaiseEvent SaveSettingsCompleted(False, False, exException, "")

                m_clsMXLogging.UpdateActivityLog(921341, "Exit", 3)
                Return False
            Finally
                'Release object references
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        Loop
        ' Reached only when every attempt got a non-200, non-error status, and in that case no
        ' event is raised.
        Return False
    End Function

    ''' <summary>
    ''' Changes only the in-memory dictionary and always returns True, so the value reaches the
    ''' server only when SaveAdminOrganizationProperties is called. The AddOrUpdate branch sets the
    ''' value even if another caller added the same key after the ContainsKey check.
    ''' </summary>
    Public Function UpdateAdminOrganizationProperties(v_strSettingName As String, v_strSettingValue As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(921342, "Enter updating organization property values", 4)
        m_clsMXLogging.UpdateActivityLog(921343, "Updating setting:=" & v_strSettingName & "  value:=" + v_strSettingValue, 4)
        If m_dicOrganizationProperties.ContainsKey(v_strSettingName) Then
            m_dicOrganizationProperties(v_strSettingName) = v_strSettingValue
        Else
            m_dicOrganizationProperties.AddOrUpdate(v_strSettingName, v_strSettingValue, Function(key, oldValue) v_strSettingValue)
        End If
        m_clsMXLogging.UpdateActivityLog(921344, "Exit", 4)
        Return True
    End Function

    ''' <summary>
    ''' Returns the current in-memory value, including edits not yet saved, or v_strDefault when the
    ''' key is absent. The value is written to the activity log at level 4.
    ''' </summary>
    Public Function GetOrganizationProperties(v_strSettingName As String, v_strDefault As String) As String
        m_clsMXLogging.UpdateActivityLog(921345, "Enter", 4)
        m_clsMXLogging.UpdateActivityLog(921346, "Getting Organization setting:=" & v_strSettingName, 4)

        If m_dicOrganizationProperties.ContainsKey(v_strSettingName) Then
            m_clsMXLogging.UpdateActivityLog(921347, "Setting organization value:=" & m_dicOrganizationProperties(v_strSettingName), 4)
            m_clsMXLogging.UpdateActivityLog(921348, "Exit", 4)
            Return m_dicOrganizationProperties(v_strSettingName)
        Else
            m_clsMXLogging.UpdateActivityLog(921349, "Setting not found", 4)
            m_clsMXLogging.UpdateActivityLog(921350, "Exit", 4)
            Return v_strDefault
        End If

    End Function

    ''' <summary>
    ''' Start the thread to load user and organization substitutions
    ''' </summary>
    ''' <returns>True if thread started successfully</returns>
    Public Function LoadSubstitutions() As Boolean
        m_clsMXLogging.UpdateActivityLog(920049, "Enter", 3)

        ' A True return means only that the thread started. The outcome of the load arrives later
        ' through LoadSubstitutionsCompleted or UnauthorizedException.
        Try
            'Create the thread
            Dim oThread As New Threading.Thread(New Threading.ThreadStart(AddressOf LoadSubstitutionsThreaded))

            'Start the thread
            oThread.Start()
            m_clsMXLogging.UpdateActivityLog(920050, "Exit", 3)
            Return True
        Catch exException As Exception
            m_clsMXLogging.UpdateActivityLog(920051, "Error occurred while starting load substitutions thread. " + exException.Message.ToString, 1, exException)

            m_clsMXLogging.UpdateActivityLog(920378, "Exit", 3)
            Return False
        End Try
    End Function

    Public Function SubstitutionCheckIfSpokenFormExist(v_strSpokenForm As String) As Boolean
        ' Checks only the local substitution store, so the answer reflects the last successful
        ' load plus any local edits, not the server.
        Return m_clsSubstitutions.CheckIfSpokenFormExists(v_strSpokenForm)
    End Function

    Public Function SubstitutionCheckIfWrittenFormExist(v_strWrittenForm As String) As Boolean
        ' Like the spoken-form check, this consults only the locally held substitutions.
        Return m_clsSubstitutions.CheckIfWrittenFormExists(v_strWrittenForm)
    End Function

    ''' <summary>
    ''' Deletes substitutions by ID on the server and then in the local store. A single ID comes
    ''' from v_strID, and a non-empty v_lstSubstitutionID takes precedence over it. An empty list
    ''' skips both the server and the local store, and the result then carries the fields of a
    ''' freshly created SubstitutionReturnInternal.
    ''' </summary>
    Public Function SubstitutionDelete(v_strID As String, Optional v_lstSubstitutionID As List(Of String) = Nothing) As SubstitutionReturnCode
        Dim objReturnCodeInternal As New SubstitutionReturnInternal
        Dim objReturnCode As New SubstitutionReturnCode
        Dim lstSubstitutionIDUpdated As List(Of String)

        If v_lstSubstitutionID Is Nothing Then
            'Update single record
            'Call the add function which also runs the modify if ID present
            lstSubstitutionIDUpdated = New List(Of String)
            lstSubstitutionIDUpdated.Add(v_strID)
            ' PostSubstitution takes three lists. Callers in this class use the first for
            ' additions, the second for modifications and the third for IDs to delete, so only the
            ' third is filled here.
            objReturnCodeInternal = PostSubstitution(New List(Of clsSubstitutionsJSON), New List(Of clsSubstitutionsJSON), lstSubstitutionIDUpdated)

            'Update the substitutions
            If m_clsSubstitutions.DeleteSubstitution(v_strID) AndAlso objReturnCodeInternal.blnSuccess Then
                objReturnCodeInternal.blnSuccess = True
            Else
                objReturnCodeInternal.blnSuccess = False
            End If
        Else
            If v_lstSubstitutionID.Count > 0 Then
                objReturnCodeInternal = PostSubstitution(New List(Of clsSubstitutionsJSON), New List(Of clsSubstitutionsJSON), v_lstSubstitutionID)

                'Update the substitutions
                ' The server's result stands, and any failed local deletion makes the returned
                ' blnSuccess False.
                For Each strSelectedSubstitutionID In v_lstSubstitutionID
                    If Not m_clsSubstitutions.DeleteSubstitution(strSelectedSubstitutionID) Then
                        objReturnCodeInternal.blnSuccess = False
                    End If
                Next
            End If
        End If

        ' Copies the internal result into the public return type field by field.
        objReturnCode.blnSuccess = objReturnCodeInternal.blnSuccess
        objReturnCode.blnWebException = objReturnCodeInternal.blnWebException
        objReturnCode.exException = objReturnCodeInternal.exException

        Return objReturnCode
    End Function

    ''' <summary>
    ''' Updates substitutions on the server and then in the local store. A single record is built
    ''' from the parameters with type "Literal" and enabled True, while a non-empty
    ''' v_lstSubstitution is sent as given. An empty list does no work and returns the fields of a
    ''' freshly created SubstitutionReturnInternal.
    ''' </summary>
    Public Function SubstitutionModify(v_strID As String, v_strWrittenForm As String, v_strSpokenForm As String, v_strDescription As String, v_strType As String, Optional v_lstSubstitution As List(Of clsSubstitutionsJSON) = Nothing) As SubstitutionReturnCode
        Dim objReturnCodeInternal As New SubstitutionReturnInternal
        Dim objReturnCode As New SubstitutionReturnCode
        Dim objSubs As clsSubstitutionsJSON
        Dim lstSubstitutions As List(Of clsSubstitutionsJSON)

        If v_lstSubstitution Is Nothing Then
            'Update single record
            'Call the add function which also runs the modify if ID present
            objSubs = New clsSubstitutionsJSON
            objSubs.id = v_strID
            objSubs.written = v_strWrittenForm
            objSubs.spoken = v_strSpokenForm
            objSubs.enabled = True
            objSubs.type = "Literal"
            lstSubstitutions = New List(Of clsSubstitutionsJSON)
            lstSubstitutions.Add(objSubs)
            objReturnCodeInternal = PostSubstitution(New List(Of clsSubstitutionsJSON), lstSubstitutions, New List(Of String))

            'Update the substitutions
            If m_clsSubstitutions.ModifySubstitution(v_strID, v_strWrittenForm, v_strSpokenForm, v_strDescription, "substitution") AndAlso objReturnCodeInternal.blnSuccess Then
                objReturnCodeInternal.blnSuccess = True
            Else
                objReturnCodeInternal.blnSuccess = False
            End If
        Else
            If v_lstSubstitution.Count > 0 Then
                objReturnCodeInternal = PostSubstitution(New List(Of clsSubstitutionsJSON), v_lstSubstitution, New List(Of String))

                'Update the substitutions
                ' The server's result stands, and any failed local update makes the returned
                ' blnSuccess False.
                For Each objSelectedSubstitution In v_lstSubstitution
                    If Not m_clsSubstitutions.ModifySubstitution(objSelectedSubstitution.id, objSelectedSubstitution.written, objSelectedSubstitution.spoken, objSelectedSubstitution.description, objSelectedSubstitution.type) Then
                        objReturnCodeInternal.blnSuccess = False
                    End If
                Next
            End If
        End If

        objReturnCode.blnSuccess = objReturnCodeInternal.blnSuccess
        objReturnCode.blnWebException = objReturnCodeInternal.blnWebException
        objReturnCode.exException = objReturnCodeInternal.exException

        Return objReturnCode
    End Function


    ''' <summary>
    ''' Adds substitutions on the server only. The local store is refreshed afterwards by a full
    ''' reload rather than by inserting entries, so the new entries appear as the server returns
    ''' them.
    ''' </summary>
    Public Function SubstitutionAdd(v_strWrittenForm As String, v_strSpokenForm As String, v_strDescription As String, v_strType As String, Optional v_lstSubstitution As List(Of clsSubstitutionsJSON) = Nothing) As SubstitutionReturnCode
        Dim objReturnCodeInternal As New SubstitutionReturnInternal
        Dim objReturnCode As New SubstitutionReturnCode
        Dim objSubstitution As clsSubstitutionsJSON
        Dim lstSubstitutions As List(Of clsSubstitutionsJSON)

        If v_lstSubstitution Is Nothing Then
            'Create a new substitution and then call the save function
            objSubstitution = New clsSubstitutionsJSON
            objSubstitution.written = v_strWrittenForm
            objSubstitution.spoken = v_strSpokenForm
            objSubstitution.description = v_strDescription
            objSubstitution.type = "Literal"
            objSubstitution.enabled = True
            lstSubstitutions = New List(Of clsSubstitutionsJSON)

            lstSubstitutions.Add(objSubstitution)
            ' The single entry goes in the additions list with the other two lists empty, and it
            ' carries no ID.
            objReturnCodeInternal = PostSubstitution(lstSubstitutions, New List(Of clsSubstitutionsJSON), New List(Of String))
        Else
            'Adding a list of substitutions
            If v_lstSubstitution.Count > 0 Then
                objReturnCodeInternal = PostSubstitution(v_lstSubstitution, New List(Of clsSubstitutionsJSON), New List(Of String))
            End If
        End If

        objReturnCode.blnSuccess = objReturnCodeInternal.blnSuccess
        objReturnCode.blnWebException = objReturnCodeInternal.blnWebException
        objReturnCode.exException = objReturnCodeInternal.exException

        'Reload all substitutions
        LoadSubstitutionsThreaded()

        Return objReturnCode
    End Function
#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Entry point for both the background load and the reload after an add. An admin without
    ''' dictation gets an immediate success event and no server call.
    ''' </summary>
    Private Function LoadSubstitutionsThreaded() As Boolean
        If m_blnIsAdminWithNoDictation Then
            RaiseEvent LoadSubstitutionsCompleted(True, False, Nothing)
            Return True

        End If

        ' Every failure path inside the loader has already raised its own event or
        ' UnauthorizedException, except the account-issue early return which raises nothing, so no
        ' failure event is raised here.
        If Not LoadUserAndOrganizationSubstitutions() Then
            Return False
        End If

        RaiseEvent LoadSubstitutionsCompleted(True, False, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Load user and organization substitutions for the account
    ''' </summary>
    ''' <returns>True if loaded successfully</returns>
    Private Function LoadUserAndOrganizationSubstitutions() As Boolean
        m_clsMXLogging.UpdateActivityLog(921878, "Enter", 3)
        Dim objWebResponse As System.Net.HttpWebResponse = Nothing
        Dim objWebRequest As System.Net.HttpWebRequest
        Dim bytRetryCounter As Byte

        ' A previously detected account problem ends the load without any request or event.
        If m_blnAccountIssueDetected Then Return False

        'Try the call, retry if a network issue occurs
        bytRetryCounter = 0
        Do While bytRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try
                'Create the web request
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL + "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/substitutions?show=above"), HttpWebRequest)
                objWebRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " + m_strUserID + ":" + m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                End If
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                objWebRequest.Accept = "application/json"

                'Execute the GET
                m_clsMXLogging.UpdateActivityLog(921879, "Executing GET for user substitutions from nVoq", 3)
                objWebResponse = CType(objWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921880, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), 3)

                ' A success status other than 200 ends the load with a failure event and no retry,
                ' unlike the save path, which retries in that case.
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As StreamReader
                    Dim jsonText As String
                    Dim lstSubstitutions As List(Of clsSubstitutionsJSON)
                    Dim strType As String

                    m_clsMXLogging.UpdateActivityLog(921881, "Getting json user substitutions from stream.", 3)
                    'Get the response body
                    objStreamReader = New StreamReader(objWebResponse.GetResponseStream, Encoding.UTF8)
                    jsonText = objStreamReader.ReadToEnd()

                    'Add to the class members
                    lstSubstitutions = Nothing
                    'Decode the json body
                    lstSubstitutions = JsonConvert.DeserializeObject(Of List(Of clsSubstitutionsJSON))(jsonText)

                    'Add substitutions to the class data structures
                    'Clear out the substitutions to load new from nvoq
                    m_clsMXLogging.UpdateActivityLog(921882, "Building user substitutions class structure from json.", 3)
                    ' Clearing happens only after the body has been read and parsed, so a read or
                    ' parse error leaves the previous substitutions in place.
                    m_clsSubstitutions.ClearSubstitutions()
                    For Each objSubstitution As clsSubstitutionsJSON In lstSubstitutions
                        strType = ""
                        ' The service's type names are mapped to local names. Any other type,
                        ' including a missing one, leaves strType empty, and the entry is still
                        ' loaded with that empty type.
                        Select Case objSubstitution.type
                            Case "Literal"
                                strType = "substitution"
                            Case "Regex"
                                strType = "substitution_regex"
                            Case "Regex Plus"
                                strType = "substitution_script"
                        End Select

                        ' Disabled entries are dropped entirely. Any owner type other than exactly
                        ' "user", including a missing one, is filed as an organization
                        ' substitution.
                        If objSubstitution.enabled Then
                            If objSubstitution.ownerType = "user" Then
                                m_clsSubstitutions.LoadSubstitution(objSubstitution.id, "user", strType, objSubstitution.description, objSubstitution.written, objSubstitution.spoken)
                            Else
                                m_clsSubstitutions.LoadSubstitution(objSubstitution.id, "organization", strType, objSubstitution.description, objSubstitution.written, objSubstitution.spoken)
                            End If
                        End If
                    Next

                    'Release object references
                    objStreamReader.Close()
                    objStreamReader = Nothing
                    objWebResponse.Close()
                    objWebResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(921883, "Exit", 3)
                    Return True
                Else
                    'Release object references
                    objWebResponse.Close()
                    objWebResponse = Nothing

                    'Raise event
                    RaiseEvent LoadSubstitutionsCompleted(False, False, Nothing)

                    m_clsMXLogging.UpdateActivityLog(921884, "Exit", 3)
                    Return False
                End If

            Catch exWebException As WebException
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                If IsAccountIssue(exWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                'Network/internet connection error
                'Retry if retry count not met
                If bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'Raise event
                    m_clsMXLogging.UpdateActivityLog(921885, "Network connection issues. All retries failed. " + exWebException.Message.ToString, 1, exWebException, 4)
                    RaiseEvent LoadSubstitutionsCompleted(False, True, exWebException)

                    m_clsMXLogging.UpdateActivityLog(921886, "Exit", 3)
                    Return False
                Else
                    bytRetryCounter += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921887, "Network connection issue. Starting retry attempt " & bytRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                End If
            Catch exException As Exception
                'Other errors

                'Raise event
                m_clsMXLogging.UpdateActivityLog(921888, "Error occurred while loading user substitutions. " + exException.Message.ToString, 1, exException)
                RaiseEvent LoadSubstitutionsCompleted(False, False, exException)

                m_clsMXLogging.UpdateActivityLog(921889, "Exit", 3)
                Return False
            Finally
                'Release object references
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        Loop

        Return False
    End Function
#End Region

End Class
