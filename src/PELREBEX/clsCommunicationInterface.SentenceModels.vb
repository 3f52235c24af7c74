' Sends authenticated HTTP requests for one account: it posts a corrected dictation transcript,
' lists sentence models, fetches a model document's text, removes a model and uploads document
' text. Each attempt builds a new HttpWebRequest from the shared server URL and credentials. The
' loop makes one first try plus m_bytInternetConnectionRetryAttempts retries, sleeping between
' them after a WebException. Failures never propagate: they are logged and turned into False, an
' empty string or an empty list. The four sentence-model methods share m_blnAccountIssueDetected;
' once set, all four return their empty result without a network call, and nothing here clears it.
Imports MXLOGGING
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Partial Public Class clsCommunicationInterface

	''' <summary>
	''' Returns True only when the server answers 200. Unlike the sentence-model methods, it neither
	''' checks nor sets the account-issue flag, so every WebException, including an authorization
	''' failure, is retried until the attempts run out.
	''' </summary>
	Public Function PostDictationCorrectedText(v_strUUID As String, v_strExternalID As String, v_strCorrectedText As String) As Boolean
		m_clsMXLogging.UpdateActivityLog(922132, "Enter", 3, 4)

		Dim objKeyValue As New Dictionary(Of String, String)
		Dim objHTTPRequest As HttpWebRequest = Nothing
		Dim objHTTPResponse As HttpWebResponse = Nothing

		' The counter runs from 0 up to the retry setting inclusive, so a setting of 3 gives four
		' attempts and three sleeps. Every path through the body returns or continues, so a later
		' attempt only follows a WebException.
		For bytCount As Byte = 0 To m_bytInternetConnectionRetryAttempts
			Try
				objHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/transactions/" & v_strUUID & "/correction"), HttpWebRequest)
				objHTTPRequest.Method = WebRequestMethods.Http.Post
				' A held bearer token takes priority and is sent as "user:token". Without one, the
				' user ID and password are sent as Basic credentials encoded in Base64.
				If m_strBearerToken <> "" Then
					objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				' The timeout is configured in seconds and converted with
				' iC_MILLISECONDS_PER_SECOND. This call uses the plain value, while the model
				' listing and delete calls multiply it by six.
				objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
				objHTTPRequest.ContentType = "application/x-www-form-urlencoded"

				' The form fields are rebuilt on each attempt, so a retry never adds a key a
				' second time; Dictionary.Add would throw on a duplicate.
				objKeyValue = New Dictionary(Of String, String)
				' An empty correction is posted with status "new" and any other text with status
				' "corrected". Both cases still send the text field, which may be empty.
				If v_strCorrectedText = "" Then
					objKeyValue.Add("status", "new")
				Else
					objKeyValue.Add("status", "corrected")
				End If
				objKeyValue.Add("text", v_strCorrectedText)
				' The external ID is tagged with "(T)". Empty input becomes "(T)" alone. For "Job
				' 12, Smith" the tag goes before the first comma, giving "Job 12 (T), Smith". For
				' "Job 12" it is appended, giving "Job 12 (T)". Any other ID is sent unchanged.
				' The Contains checks are case-sensitive.
				Dim v_strLocalExternalID As String = ""
				If v_strExternalID = "" Then
					v_strLocalExternalID = "(T)"
				ElseIf v_strExternalID.Contains("Job ") And v_strExternalID.Contains(",") Then
					' The second Substring starts at the first comma and runs to the end, so the
					' comma and everything after it are kept.
					v_strLocalExternalID = v_strExternalID.Substring(0, v_strExternalID.IndexOf(",")) & " (T)" & v_strExternalID.Substring(v_strExternalID.IndexOf(","), v_strExternalID.Length - v_strExternalID.IndexOf(","))
					' The 63-character cap applies only in this comma branch. A 70-character
					' result keeps its first 63 characters, which can cut into the text after the
					' comma.
					If v_strLocalExternalID.Length > 63 Then
						v_strLocalExternalID = v_strLocalExternalID.Substring(0, 63)
					End If
				ElseIf v_strExternalID.Contains("Job ") Then
					v_strLocalExternalID = v_strExternalID & " (T)"
				Else
					v_strLocalExternalID = v_strExternalID
				End If
				objKeyValue.Add("external_id", v_strLocalExternalID)

				' The form string is turned into bytes with ASCII encoding, so any non-ASCII
				' character still present after form encoding is sent as '?'.
				Dim arrRequestData() As Byte = Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(objKeyValue))
				Dim objRequestStream As Stream = objHTTPRequest.GetRequestStream()
				Try
					objRequestStream.Write(arrRequestData, 0, arrRequestData.Length)
				Finally
					objRequestStream.Close()
				End Try

				m_clsMXLogging.UpdateActivityLog(922133, "Executing POST for dictation corrected text to nVoq", 3, 4)
				' GetResponse throws a WebException for 4xx and 5xx replies, so the else branch
				' below only sees other non-error codes, such as 201 or 204. Those still count as
				' not posted.
				objHTTPResponse = CType(objHTTPRequest.GetResponse(), HttpWebResponse)
				m_clsMXLogging.UpdateActivityLog(922134, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)
				If objHTTPResponse.StatusCode = HttpStatusCode.OK Then
					m_clsMXLogging.UpdateActivityLog(922135, "Dictation Corrected Text Posted", 3, 4)
				Else
					m_clsMXLogging.UpdateActivityLog(922136, "Dictation Corrected Text NOT Posted", 3, 4)
					objHTTPResponse.Close()
					m_clsMXLogging.UpdateActivityLog(922137, "Exit", 3, 4)
					Return False
				End If

				m_clsMXLogging.UpdateActivityLog(922138, "Exit", 3, 4)
				objHTTPResponse.Close()
				Return True
			Catch ex As WebException
				' The error reply is closed so its connection is released before any retry.
				If ex.Response IsNot Nothing Then ex.Response.Close()
				' After the last attempt the failure is logged at level 1 with the exception.
				' Otherwise the thread is blocked for the retry interval and the log reads, for
				' example, "Starting retry attempt 1 of 3".
				If bytCount = m_bytInternetConnectionRetryAttempts Then
					m_clsMXLogging.UpdateActivityLog(922139, "Network connection issues. All retries failed. " & ex.Message.ToString(), 1, ex, 4)
					m_clsMXLogging.UpdateActivityLog(922140, "Exit", 3, 4)
					Return False
				Else
					Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
					m_clsMXLogging.UpdateActivityLog(922141, "Network connection issue. Starting retry attempt " & (bytCount + 1) & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
				End If
			Catch ex As Exception
				m_clsMXLogging.UpdateActivityLog(922142, "Error occurred while posting dictation corrected text. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(922143, "Exit", 3, 4)
				Return False
			Finally
				' This block runs after every Return too. It closes a response that is still open
				' on an exception path and drops the references.
				If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
				objHTTPResponse = Nothing
				objHTTPRequest = Nothing
				objKeyValue = Nothing
			End Try
		Next

		Return True
	End Function

	''' <summary>
	''' Returns the deserialized list on a 200 reply and an empty list in every failure case. A body
	''' that is the JSON literal null makes JsonConvert return Nothing, and that is what the caller
	''' then receives.
	''' </summary>
	Public Function GetSentenceModels(ByVal smlLevel As clsCommunicationInterface.enmSentenceModelLevel) As List(Of clsSentenceModels)
		m_clsMXLogging.UpdateActivityLog(922302, "Enter", 3, 4)

		' Once an account problem has been recorded by any of the sentence-model methods, this
		' returns at once without contacting the server.
		If m_blnAccountIssueDetected Then
			Return New List(Of clsSentenceModels)
		End If

		Dim objHTTPRequest As HttpWebRequest = Nothing
		Dim objHTTPResponse As HttpWebResponse = Nothing

		Dim strResponse As String = ""
		Dim objDocuments As List(Of clsSentenceModels) = Nothing
		For bytCount As Byte = 0 To m_bytInternetConnectionRetryAttempts
			Try
				' The level picks the query "show=only" or "show=above". The user ID is
				' lower-cased and escaped because it becomes a URL path segment.
				If smlLevel = enmSentenceModelLevel.only Then
					objHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID.ToString.ToLower()) & "/sentenceModels?show=only"), HttpWebRequest)
				Else
					objHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID.ToString.ToLower()) & "/sentenceModels?show=above"), HttpWebRequest)
				End If
				objHTTPRequest.Method = WebRequestMethods.Http.Get

				If m_strBearerToken <> "" Then
					objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				' Listing models is given six times the configured timeout; for example, a setting
				' of 20 gives 20 × iC_MILLISECONDS_PER_SECOND × 6 milliseconds.
				objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
				objHTTPRequest.Accept = "application/json"

				m_clsMXLogging.UpdateActivityLog(922303, "Executing GET for sentence models from nVoq", 3, 4)
				objHTTPResponse = CType(objHTTPRequest.GetResponse, HttpWebResponse)
				m_clsMXLogging.UpdateActivityLog(922304, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

				If objHTTPResponse.StatusCode = Net.HttpStatusCode.OK Then
					' The whole body is read as UTF-8 before it is parsed, so a deserialization
					' error is raised here and handled by the general catch, which does not retry.
					Dim objStreamReader As New StreamReader(objHTTPResponse.GetResponseStream, System.Text.Encoding.UTF8)
					m_clsMXLogging.UpdateActivityLog(922305, "Reading data stream", 4, 4)
					strResponse = objStreamReader.ReadToEnd()
					m_clsMXLogging.UpdateActivityLog(922306, "Completed reading data stream", 4, 4)
					objDocuments = JsonConvert.DeserializeObject(Of List(Of clsSentenceModels))(strResponse)
					objStreamReader.Close()
					objStreamReader = Nothing
				Else
					objHTTPResponse.Close()
					objHTTPResponse = Nothing
					m_clsMXLogging.UpdateActivityLog(922307, "Exit", 3, 4)
					Return New List(Of clsSentenceModels)
				End If

				m_clsMXLogging.UpdateActivityLog(922308, "Exit", 3, 4)
				objHTTPResponse.Close()
				objHTTPResponse = Nothing
				Return objDocuments
			Catch ex As System.Net.WebException
				If ex.Response IsNot Nothing Then ex.Response.Close()
				' An account problem is recognised by the exception's status and the reply's status
				' code. A TLS channel failure or a 401 sets the flag, raises UnauthorizedException
				' and returns at once without retrying.
				If IsAccountIssue(ex) Then
					m_blnAccountIssueDetected = True
					RaiseEvent UnauthorizedException()
					Return New List(Of clsSentenceModels)
				Else
					' Other network failures follow the same retry rule as the post above, and the
					' result on exhaustion is an empty list.
					If bytCount = m_bytInternetConnectionRetryAttempts Then
						m_clsMXLogging.UpdateActivityLog(922309, "Network connection issues. All retries failed. " & ex.Message.ToString(), 1, ex, 4)
						m_clsMXLogging.UpdateActivityLog(922310, "Exit", 3, 4)
						Return New List(Of clsSentenceModels)
					Else
						Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
						m_clsMXLogging.UpdateActivityLog(922311, "Network connection issue. Starting retry attempt " & (bytCount + 1) & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
					End If
				End If
			Catch ex As Exception
				m_clsMXLogging.UpdateActivityLog(922312, "Error occurred while loading sentence models from nVoq. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(922313, "Exit", 3, 4)
				Return New List(Of clsSentenceModels)
			Finally
				If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
				objHTTPResponse = Nothing
				objHTTPRequest = Nothing
			End Try
		Next

		Return New List(Of clsSentenceModels)
	End Function

	''' <summary>
	''' v_strDocumentURL is added directly to m_strServerURL, so it must be a server-relative path.
	''' Returns the UTF-8 body text on a 200 reply and an empty string otherwise.
	''' </summary>
	Public Function GetSentenceModelDocumentText(ByVal v_strDocumentURL As String) As String
		m_clsMXLogging.UpdateActivityLog(922314, "Enter", 3, 4)

		' The account-issue flag short-circuits to an empty string, the same value as a failed
		' fetch, so callers cannot tell the two apart.
		If m_blnAccountIssueDetected Then
			Return ""
		End If

		Dim objHTTPRequest As HttpWebRequest = Nothing
		Dim objHTTPResponse As HttpWebResponse = Nothing

		Dim strResponse As String = ""
		For bytCount As Byte = 0 To m_bytInternetConnectionRetryAttempts
			Try
				objHTTPRequest = CType(WebRequest.Create(m_strServerURL & v_strDocumentURL), HttpWebRequest)
				objHTTPRequest.Method = WebRequestMethods.Http.Get
				If m_strBearerToken <> "" Then
					objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
				objHTTPRequest.Accept = "application/xml"

				m_clsMXLogging.UpdateActivityLog(922315, "Executing GET for getting sentence model document text from nVoq", 3, 4)
				objHTTPResponse = CType(objHTTPRequest.GetResponse, HttpWebResponse)
				m_clsMXLogging.UpdateActivityLog(922316, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

				' On a non-200 reply strResponse is still empty, so the early return gives back an
				' empty string.
				If objHTTPResponse.StatusCode = Net.HttpStatusCode.OK Then
					Dim objStreamReader As New StreamReader(objHTTPResponse.GetResponseStream, System.Text.Encoding.UTF8)
					strResponse = objStreamReader.ReadToEnd()
					objStreamReader.Close()
					objStreamReader = Nothing
				Else
					objHTTPResponse.Close()
					m_clsMXLogging.UpdateActivityLog(922317, "Exit", 3, 4)
					Return strResponse
				End If

				m_clsMXLogging.UpdateActivityLog(922318, "Exit", 3, 4)
				objHTTPResponse.Close()
				Return strResponse
			Catch ex As System.Net.WebException
				If ex.Response IsNot Nothing Then ex.Response.Close()
				If IsAccountIssue(ex) Then
					m_blnAccountIssueDetected = True
					RaiseEvent UnauthorizedException()
					Return ""
				Else
					If bytCount = m_bytInternetConnectionRetryAttempts Then
						m_clsMXLogging.UpdateActivityLog(922319, "Network connection issues. All retries failed. " & ex.Message.ToString(), 1, ex, 4)
						m_clsMXLogging.UpdateActivityLog(922320, "Exit", 3, 4)
						Return ""
					Else
						Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
						m_clsMXLogging.UpdateActivityLog(922321, "Network connection issue. Starting retry attempt " & (bytCount + 1) & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
					End If
				End If
			Catch ex As Exception
				m_clsMXLogging.UpdateActivityLog(922322, "Error occurred while getting sentence model document text from nVoq. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(922323, "Exit", 3, 4)
				Return ""
			Finally
				If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
				objHTTPResponse = Nothing
				objHTTPRequest = Nothing
			End Try
		Next

		Return ""
	End Function

	''' <summary>
	''' Removal is a POST to the model collection with the ID in a "remove" list, not an HTTP
	''' DELETE. The method returns True only on a 200 reply.
	''' </summary>
	Public Function DeleteSentenceModelDocument(ByVal v_strDocumentID As String) As Boolean
		m_clsMXLogging.UpdateActivityLog(922324, "Enter", 3, 4)

		If m_blnAccountIssueDetected Then
			Return False
		End If

		Dim objHTTPRequest As HttpWebRequest = Nothing
		Dim objHTTPResponse As HttpWebResponse = Nothing

		For bytCount As Byte = 0 To m_bytInternetConnectionRetryAttempts
			Try
				objHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID.ToString.ToLower()) & "/sentenceModels"), HttpWebRequest)
				objHTTPRequest.Method = WebRequestMethods.Http.Post
				If m_strBearerToken <> "" Then
					objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				' Like the listing call, removal waits six times the configured timeout.
				objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
				objHTTPRequest.ContentType = "application/json"
				objHTTPRequest.Accept = "application/json"

				Dim objJsonSerializeSettings As JsonSerializerSettings = New JsonSerializerSettings
				' Null members of the add/delete object are left out of the JSON, so only the
				' populated lists are sent.
				objJsonSerializeSettings.NullValueHandling = NullValueHandling.Ignore
				Dim objSentenceModelAddDelete As New clsSentenceModelAddDelete
				' The remove list must already exist when the object is created; if it were
				' Nothing, Add would throw, and the general catch would return False without
				' retrying.
				objSentenceModelAddDelete.remove.Add(v_strDocumentID)
				Dim strSentenceModelAddDelete As String = JsonConvert.SerializeObject(objSentenceModelAddDelete, objJsonSerializeSettings)
				' The JSON body is encoded as UTF-8, unlike the ASCII form body used for
				' corrections.
				Dim arrRequestData() As Byte = System.Text.Encoding.UTF8.GetBytes(strSentenceModelAddDelete)
				Dim objRequestStream As Stream = objHTTPRequest.GetRequestStream()
				Try
					objRequestStream.Write(arrRequestData, 0, arrRequestData.Length)
				Finally
					objRequestStream.Close()
				End Try

				m_clsMXLogging.UpdateActivityLog(922325, "Executing POST for deleting sentence model from nVoq", 3, 4)
				objHTTPResponse = CType(objHTTPRequest.GetResponse, HttpWebResponse)
				m_clsMXLogging.UpdateActivityLog(922326, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

				' Only a 200 reply counts as removed. Any other non-error code closes the reply
				' and returns False.
				If objHTTPResponse.StatusCode = Net.HttpStatusCode.OK Then
				Else
					objHTTPResponse.Close()
					objHTTPResponse = Nothing
					m_clsMXLogging.UpdateActivityLog(922327, "Exit", 3, 4)
					Return False
				End If

				m_clsMXLogging.UpdateActivityLog(922328, "Exit", 3, 4)
				objHTTPResponse.Close()
				objHTTPResponse = Nothing
				Return True
			Catch ex As WebException
				If ex.Response IsNot Nothing Then ex.Response.Close()
				If IsAccountIssue(ex) Then
					m_blnAccountIssueDetected = True
					RaiseEvent UnauthorizedException()
					Return False
				Else
					If bytCount = m_bytInternetConnectionRetryAttempts Then
						m_clsMXLogging.UpdateActivityLog(922329, "Network connection issues. All retries failed. " & ex.Message.ToString(), 1, ex, 4)
						m_clsMXLogging.UpdateActivityLog(922330, "Exit", 3, 4)
						Return False
					Else
						Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
						m_clsMXLogging.UpdateActivityLog(922331, "Network connection issue. Starting retry attempt " & (bytCount + 1) & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
					End If
				End If
			Catch ex As Exception
				m_clsMXLogging.UpdateActivityLog(922332, "Error occurred while deleting sentence model from nVoq. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(922333, "Exit", 3, 4)
				Return False
			Finally
				If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
				objHTTPResponse = Nothing
				objHTTPRequest = Nothing
			End Try
		Next

		Return False
	End Function

	''' <summary>
	''' On a 201 Created reply this returns the Location header sent back by the server. Every
	''' failure returns an empty string.
	''' </summary>
	Public Function UploadSentenceModelDocument(v_strDocumentText As String) As String
		m_clsMXLogging.UpdateActivityLog(922334, "Enter", 3, 4)

		' As with the other model methods, a recorded account issue returns the empty failure
		' value at once.
		If m_blnAccountIssueDetected Then
			Return ""
		End If

		Dim objHTTPRequest As HttpWebRequest = Nothing
		Dim objHTTPResponse As HttpWebResponse = Nothing

		For bytCount As Byte = 0 To m_bytInternetConnectionRetryAttempts
			Try
				' Upload goes to a separate file-server path rather than to the account's
				' sentence-model resource, so it does not attach the document to any model.
				objHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCFileserver/text"), HttpWebRequest)
				objHTTPRequest.Method = WebRequestMethods.Http.Post
				If m_strBearerToken <> "" Then
					objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
				objHTTPRequest.ContentType = "text/plain"
				objHTTPRequest.Accept = "text/html, image/gif, image/jpeg, *; q=.2, */*; q=.2"

				' The body is encoded as UTF-8, matching how document text is read back.
				Dim arrRequestData() As Byte = Encoding.UTF8.GetBytes(v_strDocumentText)
				Dim objRequestStream As Stream = objHTTPRequest.GetRequestStream()
				Try
					objRequestStream.Write(arrRequestData, 0, arrRequestData.Length)
				Finally
					objRequestStream.Close()
				End Try

				m_clsMXLogging.UpdateActivityLog(922335, "Executing POST for uploading sentence model document to nVoq", 3, 4)
				objHTTPResponse = CType(objHTTPRequest.GetResponse(), HttpWebResponse)
				m_clsMXLogging.UpdateActivityLog(922336, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)
				Dim strSentenceModelDocumentURL As String
				' Only 201 Created is treated as success; a 200 reply returns an empty string like
				' a failure.
				If objHTTPResponse.StatusCode = HttpStatusCode.Created Then
					' Headers.Get returns Nothing when the Location header is absent, so a 201
					' reply without one yields Nothing rather than an empty string.
					strSentenceModelDocumentURL = objHTTPResponse.Headers.Get("location")
					m_clsMXLogging.UpdateActivityLog(922337, "Sentence model file URL:=" & strSentenceModelDocumentURL, 3, 4)
				Else
					objHTTPResponse.Close()
					m_clsMXLogging.UpdateActivityLog(922338, "Exit", 3, 4)
					Return ""
				End If

				m_clsMXLogging.UpdateActivityLog(922339, "Exit", 3, 4)
				objHTTPResponse.Close()
				Return strSentenceModelDocumentURL
			Catch ex As WebException
				' The error reply is closed before the account check so the connection is released
				' even on the early return.
				If ex.Response IsNot Nothing Then ex.Response.Close()
				If IsAccountIssue(ex) Then
					m_blnAccountIssueDetected = True
					RaiseEvent UnauthorizedException()
					Return ""
				Else
					If bytCount = m_bytInternetConnectionRetryAttempts Then
						m_clsMXLogging.UpdateActivityLog(922340, "Network connection issues. All retries failed. " & ex.Message.ToString(), 1, ex, 4)
						m_clsMXLogging.UpdateActivityLog(922341, "Exit", 3, 4)
						Return ""
					Else
						Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
						m_clsMXLogging.UpdateActivityLog(922342, "Network connection issue. Starting retry attempt " & (bytCount + 1) & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
					End If
				End If
			Catch ex As Exception
				m_clsMXLogging.UpdateActivityLog(922343, "Error occurred while uploading sentence model document to nVoq. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(922344, "Exit", 3, 4)
				Return ""
			Finally
				If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
				objHTTPResponse = Nothing
				objHTTPRequest = Nothing
			End Try
		Next

		Return ""
	End Function

End Class
