Imports System.Net
Imports System.IO
Imports MXLOGGING
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Text
Imports System.Threading
Imports System.Collections.Generic
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Public Class clsCommunicationInterface

#Region "Variables"
#End Region

#Region "Communication with Admin Web Server - User Only"

   ''' <summary>
   ''' This runs the change with retries and reports the outcome only through
   ''' ChangePasswordCompleted, since it returns no value.
   ''' </summary>
   Private Sub ChangePasswordThreaded(v_strUserID As String, v_strCurrentPassword As String, v_strNewPassword As String)
      Dim udtPasswordChangeStatus As PasswordChangeResponse = New PasswordChangeResponse()
      Dim clsWebResponseStreamReader As StreamReader
      Dim clsHttpWebRespose As HttpWebResponse
      Dim clsAuthenticationWebRequest As HttpWebRequest
      Dim bytRetryAttemptCount As Byte = 0

      m_clsMXLogging.UpdateActivityLog(920011, "Enter", 3, 4)

      ' This allows one first try plus up to m_bytInternetConnectionRetryAttempts retries; with 3
      ' that is 4 requests and 3 waits. Only WebExceptions other than (401) and (400) advance the
      ' counter.
      While bytRetryAttemptCount <= m_bytInternetConnectionRetryAttempts
         Try
            'Create web authentication request
            clsAuthenticationWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/user/password")

            'Add header to web request
            clsAuthenticationWebRequest.Method = "PUT"
            ' The user ID is lowercased here and again when stored after success. Authentication
            ' uses the current password; the new one goes only in the body.
            clsAuthenticationWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(v_strUserID.ToLower & ":" & v_strCurrentPassword)))
            ' Seconds are converted to milliseconds, so 30 becomes 30000.
            clsAuthenticationWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            clsAuthenticationWebRequest.Accept = "application/json"
            clsAuthenticationWebRequest.ContentType = "application/json"

            Dim jsonSettings As New JsonSerializerSettings()
            ' Properties left as Nothing are dropped from the JSON body instead of being sent as
            ' null.
            jsonSettings.NullValueHandling = NullValueHandling.Ignore

            ' Create change password data
            Dim clsChangePasswordCredentials As clsChangePassword = New clsChangePassword()
            clsChangePasswordCredentials.password = v_strNewPassword

            Dim json As String = JsonConvert.SerializeObject(clsChangePasswordCredentials, jsonSettings)
            Dim data = Encoding.UTF8.GetBytes(json)

            ' The method and headers must all be set before the request stream is opened, because
            ' HttpWebRequest refuses header changes after that.
            Dim stream As Stream = clsAuthenticationWebRequest.GetRequestStream()
            Try
               stream.Write(data, 0, data.Length)
            Finally
               stream.Close()
            End Try

            m_clsMXLogging.UpdateActivityLog(920363, "Executing PUT for password change to nVoq", 3, 4)
            ' GetResponse throws WebException for any non-success status, so the check below only
            ' separates 200 from other success codes. Any other success code ends the call with
            ' blnPasswordChangeSuccessful False and no reason flag set.
            clsHttpWebRespose = clsAuthenticationWebRequest.GetResponse()
            m_clsMXLogging.UpdateActivityLog(920364, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpWebRespose.StatusCode), 3, 4)

            If clsHttpWebRespose.StatusCode = HttpStatusCode.OK Then
               m_clsMXLogging.UpdateActivityLog(920365, "Password change successful", 3, 4)
               udtPasswordChangeStatus.blnPasswordChangeSuccessful = True
               'Password has been successfully changed
               m_strUserID = v_strUserID.ToLower
               m_strPassword = v_strNewPassword
            End If

            ' Every exit path of this method raises ChangePasswordCompleted, so a listener hears
            ' back on success and on each kind of failure.
            RaiseEvent ChangePasswordCompleted(udtPasswordChangeStatus)
            m_clsMXLogging.UpdateActivityLog(920122, "Exit", 3, 4)
            clsHttpWebRespose.Close()
            clsHttpWebRespose = Nothing
            Exit While

         Catch objException As WebException
            'Unauthorized
            If objException.Message.Contains("(401)") = True Then
               If objException.Response IsNot Nothing Then objException.Response.Close()
               udtPasswordChangeStatus.blnPasswordChangeSuccessful = False
               udtPasswordChangeStatus.exException = objException
               RaiseEvent ChangePasswordCompleted(udtPasswordChangeStatus)
               m_clsMXLogging.UpdateActivityLog(920123, "Exit", 3, 4)
               Exit Sub
            ElseIf objException.Message.Contains("(400)") = True Then
               Dim strPasswordResponse As String = ""
               Try
                  '400 usually means the password has been used before or is not strong enough
                  clsHttpWebRespose = objException.Response

                  'Create the stream reader and read in the respose stream
                  clsWebResponseStreamReader = New StreamReader(clsHttpWebRespose.GetResponseStream(), Encoding.UTF8)
                  strPasswordResponse = clsWebResponseStreamReader.ReadToEnd()

                  'All done with the reader
                  clsWebResponseStreamReader.Close()
                  clsWebResponseStreamReader = Nothing
                  If objException.Response IsNot Nothing Then objException.Response.Close()

                  'Check to see if it's the password used previously error
                  If strPasswordResponse.Contains("password used previously") = True Then
                     m_clsMXLogging.UpdateActivityLog(920366, "Password used previously", 3, 4) 'log the exception
                     udtPasswordChangeStatus.blnPasswordChangeSuccessful = False    'set flag denoting failure to change user password
                     udtPasswordChangeStatus.blnPasswordPreviouslyUsed = True     ' set flag denoting that the password has been previously used
                  ElseIf strPasswordResponse.Contains("password too weak") = True Then
                     m_clsMXLogging.UpdateActivityLog(920367, "Password too weak", 3, 4) 'log the exception
                     udtPasswordChangeStatus.blnPasswordChangeSuccessful = False    'set flag denoting failure to change user password
                     udtPasswordChangeStatus.blnPasswordNotStrongEnough = True 'the new password is not strong enough
                  End If
                  ' If the (400) body matches neither phrase, the event is still raised with
                  ' success False. In that case neither reason flag is set and exException is not
                  ' assigned.
                  RaiseEvent ChangePasswordCompleted(udtPasswordChangeStatus)
                  m_clsMXLogging.UpdateActivityLog(920121, "Exit", 3, 4)
                  Exit Sub
               Catch objException2 As Exception
                  If objException.Response IsNot Nothing Then objException.Response.Close()
                  m_clsMXLogging.UpdateActivityLog(920013, "Password change error " & objException2.Message.ToString, 1, objException2, 4) 'log the exception
                  ' The reason the body could not be read is reported here, not the (400) itself.
                  udtPasswordChangeStatus.exException = objException2 'needs to be actual exception not objException
                  udtPasswordChangeStatus.blnPasswordChangeSuccessful = False 'set our flag for password changed to false since we did not change the password
                  RaiseEvent ChangePasswordCompleted(udtPasswordChangeStatus)
                  m_clsMXLogging.UpdateActivityLog(920120, "Exit", 3, 4)
                  Exit Sub
               End Try
            ElseIf bytRetryAttemptCount = m_bytInternetConnectionRetryAttempts Then
               'We are out of retry attempts
               If objException.Response IsNot Nothing Then objException.Response.Close()
               udtPasswordChangeStatus.blnConnectionToHostFailed = True
               udtPasswordChangeStatus.exException = objException
               udtPasswordChangeStatus.blnPasswordChangeSuccessful = False 'define our flag for password changed to false. If we are unable to contact the server we know the password was NOT changed
               m_clsMXLogging.UpdateActivityLog(920117, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4) 'log the exception
               RaiseEvent ChangePasswordCompleted(udtPasswordChangeStatus)
               m_clsMXLogging.UpdateActivityLog(920118, "Exit", 3, 4)
               Exit Sub
            Else
               'Network connection. Wait X seconds and then try again
               If objException.Response IsNot Nothing Then objException.Response.Close()
               bytRetryAttemptCount += 1
               ' This blocks the calling thread. The worst case is (attempts + 1) request timeouts
               ' plus one wait per retry. For example, 3 attempts, a 30 s timeout and a 2000 ms
               ' interval give about 4 × 30 + 3 × 2 = 126 s.
               Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
               m_clsMXLogging.UpdateActivityLog(920119, "Network connection issue. Starting retry attempt " & bytRetryAttemptCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            End If
         Catch objException As Exception
            m_clsMXLogging.UpdateActivityLog(920015, "Password change error " & objException.Message.ToString, 1, objException, 4) 'log the exception
            udtPasswordChangeStatus.exException = objException
            udtPasswordChangeStatus.blnPasswordChangeSuccessful = False 'set our flag for password changed to false since we did not change the password
            RaiseEvent ChangePasswordCompleted(udtPasswordChangeStatus)
            m_clsMXLogging.UpdateActivityLog(920012, "Exit", 3, 4)
            Exit Sub
         End Try
      End While

   End Sub
   ''' <summary>
   ''' User initiated reset. Sends a request to the server to reset a user's username or password.
   ''' </summary>
   ''' <param name="v_strUserID">User's username. Can be an empty string to reset just password.</param>
   ''' <param name="v_strEmailAddress">User's email address. Cannot be an empty string.</param>
   Public Function RequestUserPasswordReset(v_strUserID As String, v_strEmailAddress As String) As Boolean
      Dim strServerResponse As String = String.Empty
      ' This dictionary is reused across retries. It is cleared before each attempt because Add
      ' throws on a duplicate key.
      Dim dicParameters As Dictionary(Of String, String) = New Dictionary(Of String, String)
      Dim clsResetUsernameReponseStreamReader As StreamReader
      Dim clsHttpWebRespose As HttpWebResponse
      Dim clsResetUsernameRequest As HttpWebRequest
      Dim bytRetryAttemptCount As Byte = 0
      Dim blnResetSuccessful As Boolean = False

      m_clsMXLogging.UpdateActivityLog(922208, "Enter", 3, 4)

      While bytRetryAttemptCount <= m_bytInternetConnectionRetryAttempts
         Try
            'Create web authentication request
            clsResetUsernameRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/recovery")


            'Add header to web request
            clsResetUsernameRequest.Method = "POST"
            clsResetUsernameRequest.ContentType = "application/x-www-form-urlencoded"
            clsResetUsernameRequest.Accept = "text/plain"
            clsResetUsernameRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            'Create parameter dictionary
            dicParameters.Clear()
            ' Only include username if an empty string was not passed in for v_strUserID
            If v_strUserID <> "" Then
               ' Only one field is sent: the username when one is given, otherwise the email
               ' address. The email is ignored whenever a username is present. A username of
               ' Nothing equals "" and so sends the email.
               dicParameters.Add("username", v_strUserID)
            Else
               dicParameters.Add("email", v_strEmailAddress)
            End If

            ' The form body is sent as ASCII bytes, so it relies on the encoder producing only
            ' ASCII characters.
            Dim data = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(dicParameters))
            Dim stream As Stream = clsResetUsernameRequest.GetRequestStream()
            Try
               stream.Write(data, 0, data.Length)
            Finally
               stream.Close()
            End Try


            m_clsMXLogging.UpdateActivityLog(922210, "Executing POST for for username/password reset", 3, 4)
            clsHttpWebRespose = clsResetUsernameRequest.GetResponse()
            m_clsMXLogging.UpdateActivityLog(922211, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpWebRespose.StatusCode), 3, 4)

            ' A success code other than 200 returns False without a retry.
            If clsHttpWebRespose.StatusCode = HttpStatusCode.OK Then
               m_clsMXLogging.UpdateActivityLog(922212, "Successful request", 3, 4)
               blnResetSuccessful = True
            End If

            'Username reset request completed
            clsHttpWebRespose.Close()
            clsHttpWebRespose = Nothing
            Return blnResetSuccessful
         Catch objException As WebException
            If objException.Response IsNot Nothing Then objException.Response.Close()
            ' (401) and (403) return False immediately without retrying. Any other WebException is
            ' treated as a network problem.
            If objException.Message.Contains("(401)") = True Then
               m_clsMXLogging.UpdateActivityLog(920123, "Exit (401)", 3, 4)
               Return False
            ElseIf objException.Message.Contains("(403)") = True Then
               m_clsMXLogging.UpdateActivityLog(920121, "Exit (403)", 3, 4)
               Return False
            ElseIf bytRetryAttemptCount = m_bytInternetConnectionRetryAttempts Then
               'We are out of retry attempts
               m_clsMXLogging.UpdateActivityLog(922213, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4) 'log the exception
               m_clsMXLogging.UpdateActivityLog(922214, "Exit", 3, 4)
               Return False
            Else
               'Network connection. Wait X seconds and then try again
               bytRetryAttemptCount += 1
               Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
               m_clsMXLogging.UpdateActivityLog(922215, "Network connection issue. Starting retry attempt " & bytRetryAttemptCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            End If
         Catch objException As Exception
            m_clsMXLogging.UpdateActivityLog(922216, "Reset error " & objException.Message.ToString, 1, objException, 4) 'log the exception
            m_clsMXLogging.UpdateActivityLog(922217, "Exit", 3, 4)
            Return False
         End Try
      End While

      ' All retries were unsuccessful
      Return False
   End Function
#End Region

#Region "Communication with Admin Web Server - Organization and User Methods"

   ''' <summary>
   ''' Get organization structure from web server (will include a list of accounts from the web server as well)
   ''' </summary>
   Public Function GetAdminOrganizationStructureAsClass() As clsOrganizationItems2
      Dim strServerResponse As String = ""
      Dim clsJsonServerResponse2 As clsOrganizationItems2 = Nothing 'It is possible that no accounts will be returned
      Dim clsWebResponseStreamReader As StreamReader
      Dim clsHttpWebRespose As HttpWebResponse
      Dim clsHttpWebRequest As HttpWebRequest

      Try

         ' Once this flag is set, every admin call returns at once without contacting the server.
         ' Nothing in these methods clears it.
         If m_blnAccountIssueDetected Then
            Return Nothing
         End If
         'Create web authentication request
         clsHttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations")

         'Add header to web request
         clsHttpWebRequest.Method = "GET"


         ' A non-empty bearer token takes precedence over the stored password. It is sent as
         ' "user:token" as is, not Base64 like the Basic header. A token of Nothing equals "" in
         ' Visual Basic, so it also selects Basic.
         If m_strBearerToken <> "" Then
            'Use the bearer token if it is available
            clsHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
         Else
            clsHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
         End If
         clsHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
         clsHttpWebRequest.Accept = "application/json"

         clsHttpWebRespose = clsHttpWebRequest.GetResponse()

         If clsHttpWebRespose.StatusCode = HttpStatusCode.OK Then
            clsWebResponseStreamReader = New StreamReader(clsHttpWebRespose.GetResponseStream(), Encoding.UTF8)
            strServerResponse = clsWebResponseStreamReader.ReadToEnd()
            clsJsonServerResponse2 = CType(JsonConvert.DeserializeObject(strServerResponse, GetType(clsOrganizationItems2)), clsOrganizationItems2)
            clsWebResponseStreamReader.Close()
            clsWebResponseStreamReader = Nothing
         End If

         clsHttpWebRespose.Close()
         clsHttpWebRespose = Nothing

         clsHttpWebRequest = Nothing
      Catch ex As WebException
         If ex.Response IsNot Nothing Then ex.Response.Close()
         ' A TLS channel failure is handled like a (401): the flag is set for good and
         ' UnauthorizedException is raised instead of throwing. Both are told by the exception's
         ' status and the reply's status code; any other error falls through to the rethrow.
         If IsAccountIssue(ex) Then 'Unauthorized.
            m_blnAccountIssueDetected = True
            RaiseEvent UnauthorizedException()
            Return Nothing
         Else
            Throw ex
         End If
      Catch ex As Exception
         Throw ex
      End Try

      ' The user organization is filled only the first time a parsed structure arrives while an
      ' admin organization identifier is known. Later calls do not overwrite it.
      If Me.UserOrganization Is Nothing AndAlso clsJsonServerResponse2 IsNot Nothing AndAlso m_strAdminOrganizationIdentifer <> String.Empty Then
         m_clsUserOrganization = New clsAccountLoginOrganizations With {
            .name = clsJsonServerResponse2.Name,
            .id = clsJsonServerResponse2.id
         }
      End If

      Return clsJsonServerResponse2

   End Function
   ''' <summary>
   ''' The return type is Object because three kinds of value come back. It returns False when an
   ''' account issue is already flagged or is detected now, and a clsOrganizationItems on success.
   ''' It returns Nothing when the status was a success code other than 200. Callers must check the
   ''' type before using it.
   ''' </summary>
   Public Function GetAdminOrganizationStructure() As Object

      Dim strServerResponse As String = ""
      Dim clsJsonServerResponse As clsOrganizationItems = Nothing 'It is possible that no accounts will be returned
      Dim clsWebResponseStreamReader As StreamReader
      Dim clsHttpWebRespose As HttpWebResponse
      Dim clsHttpWebRequest As HttpWebRequest

      Try

         If m_blnAccountIssueDetected Then
            Return False
         End If
         'Create web authentication request
         clsHttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations")

         'Add header to web request
         clsHttpWebRequest.Method = "GET"

         If m_strBearerToken <> "" Then
            'Use the bearer token if it is available
            clsHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
         Else
            clsHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
         End If
         clsHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
         clsHttpWebRequest.Accept = "application/json"

         clsHttpWebRespose = clsHttpWebRequest.GetResponse()

         If clsHttpWebRespose.StatusCode = HttpStatusCode.OK Then
            clsWebResponseStreamReader = New StreamReader(clsHttpWebRespose.GetResponseStream(), Encoding.UTF8)
            strServerResponse = clsWebResponseStreamReader.ReadToEnd()
            clsJsonServerResponse = CType(JsonConvert.DeserializeObject(strServerResponse, GetType(clsOrganizationItems)), clsOrganizationItems)
            clsWebResponseStreamReader.Close()
            clsWebResponseStreamReader = Nothing
         End If

         clsHttpWebRespose.Close()
         clsHttpWebRespose = Nothing

         clsHttpWebRequest = Nothing
      Catch ex As WebException
         If ex.Response IsNot Nothing Then ex.Response.Close()
         If IsAccountIssue(ex) Then 'Unauthorized.
            m_blnAccountIssueDetected = True
            RaiseEvent UnauthorizedException()
            Return False
         Else
            Throw ex
         End If
      Catch ex As Exception
         Throw ex
      End Try

      If Me.UserOrganization Is Nothing AndAlso clsJsonServerResponse IsNot Nothing AndAlso m_strAdminOrganizationIdentifer <> String.Empty Then
         m_clsUserOrganization = New clsAccountLoginOrganizations With {
            .name = clsJsonServerResponse.Name,
            .id = clsJsonServerResponse.id
         }
      End If

      Return clsJsonServerResponse

   End Function

   'Get ALL accounts for admin and and put it in enumerable list
   Public Function GetAdminAccountInformation(Optional v_groupID As String = "") As List(Of clsAccountInformation)
      Dim strServerResponse As String = ""
      Dim lstAccountInformation As List(Of clsAccountInformation) = Nothing 'It is possible that no accounts will be returned
      Dim clsWebResponseStreamReader As StreamReader
      Dim clsHttpWebRespose As HttpWebResponse
      Dim clsHttpWebRequest As HttpWebRequest

      Try
         m_clsMXLogging.UpdateActivityLog(921678, "Enter", 3, 4)

         If m_blnAccountIssueDetected Then
            ' When blocked or unauthorized this returns an empty list. It returns Nothing when the
            ' status is a success code other than 200, so callers must handle both.
            Return New List(Of clsAccountInformation)
         End If
         Dim strQuery As String
         If String.IsNullOrEmpty(v_groupID) = True Then
            strQuery = m_strServerURL & "/SCVmcServices/rest/accounts?resultLimit=99999"
         Else
            ' v_groupID goes into the path unescaped, unlike the account ID in
            ' GetAdminAccountProperties, so it must already be URL-safe.
            strQuery = m_strServerURL & "/SCVmcServices/rest/organizations/" & v_groupID & "/accounts?resultLimit=99999"
         End If
         'Create web authentication request
         clsHttpWebRequest = WebRequest.Create(strQuery)

         'Add header to web request
         clsHttpWebRequest.Method = "GET"

         If m_strBearerToken <> "" Then
            'Use the bearer token if it is available
            clsHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
         Else
            clsHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
         End If
         ' The full account list gets six times the normal timeout, so 30 s becomes 180000 ms.
         ' Even the largest Short, 32767, gives about 196 million ms, within Integer range.
         clsHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
         clsHttpWebRequest.Accept = "application/json"

         m_clsMXLogging.UpdateActivityLog(921679, "Executing GET for organization shortcuts from nVoq", 3, 4)
         clsHttpWebRespose = clsHttpWebRequest.GetResponse()
         m_clsMXLogging.UpdateActivityLog(921680, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpWebRespose.StatusCode), 3, 4)

         If clsHttpWebRespose.StatusCode = HttpStatusCode.OK Then

            clsWebResponseStreamReader = New StreamReader(clsHttpWebRespose.GetResponseStream(), Encoding.UTF8)
            strServerResponse = clsWebResponseStreamReader.ReadToEnd()
            lstAccountInformation = JsonConvert.DeserializeObject(Of List(Of clsAccountInformation))(strServerResponse)

            'The User Roles are a json string with dictation/qaanalyst which is not cooperating.
            'I'd rather NOT change the server side calls (they are used for other applications as well)
            'So it makes sense to adjust here:
            For intAccountIndex = 0 To lstAccountInformation.Count - 1
               ' Accounts without a group identifier take their dictation role as the group. A
               ' Nothing identifier also equals "" in Visual Basic, so those accounts are filled
               ' too.
               If lstAccountInformation.Item(intAccountIndex).groupIdentifier = "" Then
                  lstAccountInformation.Item(intAccountIndex).groupIdentifier = lstAccountInformation.Item(intAccountIndex).user_roles.dictation
               End If
            Next

            clsWebResponseStreamReader.Close()
            clsWebResponseStreamReader = Nothing
            m_clsMXLogging.UpdateActivityLog(903845, "Number of accounts retrieved:=" & lstAccountInformation.Count, 3, 4)
         End If

         clsHttpWebRespose.Close()
         clsHttpWebRespose = Nothing

         clsHttpWebRequest = Nothing

         m_clsMXLogging.UpdateActivityLog(921681, "Exit", 3, 4)

      Catch ex As WebException
         If ex.Response IsNot Nothing Then ex.Response.Close()
         If IsAccountIssue(ex) Then 'Unauthorized.
            m_blnAccountIssueDetected = True
            RaiseEvent UnauthorizedException()
            Return New List(Of clsAccountInformation)
         Else
            Throw ex
         End If
      Catch ex As Exception
         Throw ex
      End Try
      Return lstAccountInformation
   End Function
   Public Function GetAdminAccountProperties(v_strUserID As String) As SortedDictionary(Of String, String)
      Dim strServerResponse As String = ""
      Dim clsWebResponseStreamReader As StreamReader
      Dim clsHttpWebRespose As HttpWebResponse
      Dim clsHttpWebRequest As HttpWebRequest

      Try
         If m_blnAccountIssueDetected Then
            Return New SortedDictionary(Of String, String)
         End If
         'Create web authentication request

         '/rest/accounts/{accountId}/properties

         clsHttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserID) & "/properties")

         'Add header to web request
         clsHttpWebRequest.Method = "GET"

         If m_strBearerToken <> "" Then
            'Use the bearer token if it is available
            clsHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
         Else
            clsHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
         End If

         clsHttpWebRequest.Accept = "application/json"
         clsHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

         m_clsMXLogging.UpdateActivityLog(921238, "Retrieving settings for '" & v_strUserID & "'", 3, 4)
         clsHttpWebRespose = clsHttpWebRequest.GetResponse()

         If clsHttpWebRespose.StatusCode = HttpStatusCode.OK Then

            clsWebResponseStreamReader = New StreamReader(clsHttpWebRespose.GetResponseStream(), Encoding.UTF8)
            strServerResponse = clsWebResponseStreamReader.ReadToEnd()

            ' This empties the dictionary handed back by the previous call before a new one is
            ' assigned, so a caller still holding that earlier result sees it cleared. If
            ' deserialization below fails, both fields are left empty.
            m_dicAdminSettings.Clear()
            m_dicAdminSettingsOriginal.Clear()

            m_clsMXLogging.UpdateActivityLog(921065, "Getting json settings from stream.", 3, 4)

            Dim JsonSettings As JsonSerializerSettings = New JsonSerializerSettings()
            JsonSettings.Formatting = Newtonsoft.Json.Formatting.None

            ' Parsing the body twice gives two separate dictionaries, so edits to the working
            ' settings never change the original copy kept beside it.
            m_dicAdminSettings = JsonConvert.DeserializeObject(Of SortedDictionary(Of String, String))(strServerResponse)
            m_dicAdminSettingsOriginal = JsonConvert.DeserializeObject(Of SortedDictionary(Of String, String))(strServerResponse)

            clsWebResponseStreamReader.Close()
            clsWebResponseStreamReader = Nothing
         End If

         clsHttpWebRespose.Close()
         clsHttpWebRespose = Nothing

         clsHttpWebRequest = Nothing
      Catch ex As WebException
         If ex.Response IsNot Nothing Then ex.Response.Close()
         ' A (400) is logged and not rethrown. The method falls through and returns
         ' m_dicAdminSettings, reset to an empty dictionary.
         If ex.Message.Contains("(400)") Then
            'This happens when the admin hasn't created an account for dictation (created by one of the mobile devices.)
            'At this point, the admin account "settings" aren't available
            clsHttpWebRespose = CType(ex.Response, HttpWebResponse)
            m_clsMXLogging.UpdateActivityLog(921192, "Account properties not accessible  - (400) " & clsHttpWebRespose.StatusDescription, 3, 4)
            m_dicAdminSettings = New SortedDictionary(Of String, String)
            m_dicAdminSettingsOriginal = New SortedDictionary(Of String, String)

         ElseIf IsAccountIssue(ex) Then 'Unauthorized.
            m_blnAccountIssueDetected = True
            RaiseEvent UnauthorizedException()
            Return New SortedDictionary(Of String, String)
         Else
            Throw ex
         End If
      Catch ex As Exception
         Throw ex
      End Try
      ' The field itself is returned, not a copy, so changes the caller makes go straight into the
      ' stored settings.
      Return m_dicAdminSettings
   End Function
#End Region

End Class
