' Sends a user's substitution changes to the server by HTTP POST. One PostSubstitution overload
' builds a JSON body from add, update and remove lists for the account's substitutions REST path,
' and the other posts caller-supplied XML to a fixed path. Both skip at once when the shared
' account-issue flag is set. Both authenticate with a bearer token when one is held and Basic
' credentials otherwise, retry only generic web failures after a fixed sleep, and report through a
' SubstitutionReturnInternal. An account failure sets that flag, so later posts from this instance
' return Nothing. SubstitutionsGet only reads the locally held substitutions.
Imports MXLOGGING
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class clsCommunicationInterface

#Region "Declarations"
    'Variables initialized at time of instantiation of the object.

#End Region

#Region "External Events"
    'Event to notify the user interface that the account is not authorized.

#End Region

#Region "Internal Routines"
	''' <summary>
	''' Each attempt rebuilds the request and JSON body from the three lists, so the lists must stay
	''' unchanged and non-null during the call. A Nothing list throws inside the Try and ends in the
	''' generic catch with no retry.
	''' </summary>
	Private Function PostSubstitution(ByVal v_lstSubstitutionAdd As List(Of clsSubstitutionsJSON),
										  ByVal v_lstSubstitutionUpdate As List(Of clsSubstitutionsJSON),
										  ByVal v_lstSubstitutionRemove As List(Of String)) As SubstitutionReturnInternal

		'******************************************************************
		'Posts substitution additions, updates and removals to the server.
		'******************************************************************
		m_clsMXLogging.UpdateActivityLog(922181, "Enter", 3, 4)

		' Once an account failure has been seen, no request is made and the caller gets Nothing
		' rather than a result object, with no Exit log entry.
		If m_blnAccountIssueDetected = True Then
			Return Nothing
		End If

		Dim strResponse As String
		Dim h_webRequest As HttpWebRequest
		Dim h_responseData As HttpWebResponse = Nothing
		Dim bytLoopCount As Byte = 0
		Dim rData As SubstitutionReturnInternal
		Dim clsSubstitutionJSONPost As clsSubstitutionModifyJSON

		' The result starts as a success with an empty note ID; the paths below overwrite only the
		' fields they need.
		rData = New SubstitutionReturnInternal
		rData.blnSuccess = True
		rData.blnWebException = False
		rData.exException = Nothing
		rData.strNoteID = ""

		' The bound is inclusive, so with 3 retry attempts the counter runs 0 to 3: one first try
		' plus three retries, each retry preceded by a sleep.
		While bytLoopCount <= m_bytInternetConnectionRetryAttempts

			Try
				h_webRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/substitutions"), HttpWebRequest)
				h_webRequest.Method = "POST"

				'Uses username and password to get the authorization.
				If m_strBearerToken <> "" Then
					' The bearer header carries the user ID and the token joined by a colon, not
					' the token alone.
					h_webRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					' Basic credentials are the ASCII bytes of user:password, Base64 encoded.
					h_webRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				' The setting is kept in seconds and scaled to the milliseconds that
				' HttpWebRequest.Timeout expects.
				h_webRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
				h_webRequest.ContentType = "application/json"
				h_webRequest.Accept = "application/json"

				Dim settings = New JsonSerializerSettings()
				' Null members are left out of the JSON instead of being sent as null.
				settings.NullValueHandling = NullValueHandling.Ignore

				clsSubstitutionJSONPost = New clsSubstitutionModifyJSON

				For Each clsSubAdd As clsSubstitutionsJSON In v_lstSubstitutionAdd
					clsSubstitutionJSONPost.add.Add(clsSubAdd)
				Next
				For Each clsSubModify As clsSubstitutionsJSON In v_lstSubstitutionUpdate
					clsSubstitutionJSONPost.update.Add(clsSubModify)
				Next
				For Each clsSubDelete As String In v_lstSubstitutionRemove
					clsSubstitutionJSONPost.remove.Add(clsSubDelete)
				Next

				' The body is UTF-8 encoded. GetRequestStream opens the connection, so a network
				' failure can surface there as a WebException and enter the retry path.
				Dim jsonPost As String = JsonConvert.SerializeObject(clsSubstitutionJSONPost, settings)
				Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonPost)
				Dim dataStream As Stream = h_webRequest.GetRequestStream()

				Try
					dataStream.Write(byteArray, 0, byteArray.Length)
				Finally
					dataStream.Close()
				End Try

				m_clsMXLogging.UpdateActivityLog(922182, "Executing POST for substitution add/modify/delete to nVoq", 3, 4)


				' GetResponse throws WebException for error statuses, so only success statuses
				' reach the code below.
				h_responseData = DirectCast(h_webRequest.GetResponse, HttpWebResponse)

				m_clsMXLogging.UpdateActivityLog(922183, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(h_responseData.StatusCode), 3, 4)


				' A success status other than 200 skips the body read but still returns success
				' with an empty note ID, because rData keeps its initial values.
				If h_responseData.StatusCode = HttpStatusCode.OK Then
					Dim reader As StreamReader = New StreamReader(h_responseData.GetResponseStream(), Encoding.UTF8)
					strResponse = reader.ReadToEnd()
					reader.Close()
					reader = Nothing
					' The whole response body, unparsed, becomes the note ID.
					rData.strNoteID = strResponse

					'Post to nVoq was successful. Set results in the appropriate structures.
					m_clsMXLogging.UpdateActivityLog(922184, "Substitution saved.", 3, 4)
					rData.blnSuccess = True
					rData.blnWebException = False
					rData.exException = Nothing
				End If

				' Closing and clearing here keeps the Finally block from closing the same response
				' twice.
				h_responseData.Close()
				h_responseData = Nothing
				m_clsMXLogging.UpdateActivityLog(922185, "Exit", 3, 4)

				Return rData

			Catch webException As WebException
				' The error response is closed before any branch, so its connection is released
				' whether or not a retry follows.
				If webException.Response IsNot Nothing Then webException.Response.Close()

				' A TLS channel failure is treated like a 401: the account flag is set, the
				' interface is notified, the result is marked as failed, and no retry is made.
				If IsAccountIssue(webException) Then
					'Check for account issue. Don't need to try again until account is fixed.
					m_blnAccountIssueDetected = True
					' The flag is set before the event is raised, so a handler that posts again
					' gets Nothing at once. This path returns without an Exit log and leaves
					' blnWebException False.
					RaiseEvent UnauthorizedException()
					rData.blnSuccess = False
					Return rData
				ElseIf webException.Message.ToString.Contains("(412)") Then
					'Most likely a duplicate substitution.
					rData.blnSuccess = False
					' The 412 case is found by text in the exception message, not by the response
					' status. It is never retried, and the result carries no exception.
					rData.blnWebException = False
					rData.exException = Nothing
					m_clsMXLogging.UpdateActivityLog(922186, "Error occurred while saving substitution. Possible duplicate spoken/written form. " & webException.Message.ToString, 1, webException, 4)
					m_clsMXLogging.UpdateActivityLog(922187, "Exit", 3, 4)
					Return rData
				Else
					' Only on the final attempt does a generic web error become the result, with
					' blnWebException True and the exception kept for the caller.
					If bytLoopCount = m_bytInternetConnectionRetryAttempts Then
						rData.blnSuccess = False
						rData.blnWebException = True
						rData.exException = webException
						m_clsMXLogging.UpdateActivityLog(922188, "Network connection issues. All retries failed. " & webException.Message.ToString, 1, webException, 4)
						m_clsMXLogging.UpdateActivityLog(922189, "Exit", 3, 4)
						Return rData
					Else
						' The counter goes up before the log, so the first retry reads as attempt
						' 1 of N.
						bytLoopCount = bytLoopCount + 1
						System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
						m_clsMXLogging.UpdateActivityLog(922190, "Network connection issue. Starting retry attempt " & bytLoopCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
					End If
				End If

			Catch ex As Exception

				' Any non-web error, including one raised while building the body, ends the call
				' at once with no retry.
				rData.blnSuccess = False
				rData.blnWebException = False
				rData.exException = ex
				m_clsMXLogging.UpdateActivityLog(922191, "Error occurred while saving substitution. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(922192, "Exit", 3, 4)
				Return rData


			Finally
				' This also runs on every Return. It closes a response left open only when an
				' exception struck after GetResponse, such as while reading the body.
				If h_responseData IsNot Nothing Then h_responseData.Close()
				h_responseData = Nothing
				h_webRequest = Nothing
			End Try
		End While

		' Fallback after the loop, returning rData as last set.
		Return rData

	End Function
#End Region

#Region "Exposed Routines"
	''' <summary>
	''' Reads from the locally held substitutions object; no request is sent and the account-issue
	''' flag is not checked.
	''' </summary>
	Public Function SubstitutionsGet() As List(Of clsSubstitutions.clsSubstitution)

		Return m_clsSubstitutions.GetSubstitutions
	End Function
#End Region

#Region "substitutions Rest API"
	''' <summary>
	''' Same flow as the list overload, but it posts the caller's XML text unchanged as text/xml, to
	''' a fixed path with no user ID in it, and sets no Accept header. Retry, 412 and account
	''' handling match.
	''' </summary>
	Private Function PostSubstitution(ByVal v_strXMLPost As String) As SubstitutionReturnInternal

		m_clsMXLogging.UpdateActivityLog(920090, "Enter", 3, 4)

		' As in the list overload, a set account flag returns Nothing without sending a request.
		If m_blnAccountIssueDetected = True Then
			Return Nothing
		End If

		Dim strResponse As String
		Dim h_webRequest As HttpWebRequest
		Dim h_responseData As HttpWebResponse = Nothing
		Dim bytLoopCount As Byte = 0
		Dim rData As SubstitutionReturnInternal

		rData = New SubstitutionReturnInternal
		rData.blnSuccess = True
		rData.blnWebException = False
		rData.exException = Nothing
		rData.strNoteID = ""

		While bytLoopCount <= m_bytInternetConnectionRetryAttempts

			Try
				h_webRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/sayItAccountQuickNoteModify"), HttpWebRequest)
				h_webRequest.Method = "POST"

				'Uses username and password to get the authorization.
				If m_strBearerToken <> "" Then
					h_webRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
				Else
					h_webRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
				End If
				h_webRequest.ContentType = "text/xml"
				h_webRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

				' The XML string is sent as UTF-8 bytes; nothing here checks that it is well
				' formed before posting.
				Dim byteArray As Byte() = Encoding.UTF8.GetBytes(v_strXMLPost)
				Dim dataStream As Stream = h_webRequest.GetRequestStream()

				Try
					dataStream.Write(byteArray, 0, byteArray.Length)
				Finally
					dataStream.Close()
				End Try

				m_clsMXLogging.UpdateActivityLog(920385, "Executing POST for substitutions add/modify/delete to nVoq", 3, 4)


				h_responseData = DirectCast(h_webRequest.GetResponse, HttpWebResponse)

				m_clsMXLogging.UpdateActivityLog(920386, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(h_responseData.StatusCode), 3, 4)


				If h_responseData.StatusCode = HttpStatusCode.OK Then
					Dim reader As StreamReader = New StreamReader(h_responseData.GetResponseStream(), Encoding.UTF8)
					strResponse = reader.ReadToEnd()
					reader.Close()
					reader = Nothing
					' As in the JSON overload, the raw body becomes the note ID, and a success
					' status other than 200 returns success with the note ID empty.
					rData.strNoteID = strResponse

					'Post to nVoq was successful. Set results in the appropriate structures.
					m_clsMXLogging.UpdateActivityLog(921080, "Substitutions saved.", 3, 4)
					rData.blnSuccess = True
					rData.blnWebException = False
					rData.exException = Nothing
				End If

				h_responseData.Close()
				h_responseData = Nothing
				m_clsMXLogging.UpdateActivityLog(920091, "Exit", 3, 4)

				Return rData

			Catch webException As WebException
				If webException.Response IsNot Nothing Then webException.Response.Close()

				' The account branch returns before the 412 and retry checks, so an account
				' failure is never retried.
				If IsAccountIssue(webException) Then
					'Check for account issue. Don't need to try again until account is fixed.
					m_blnAccountIssueDetected = True
					RaiseEvent UnauthorizedException()
					rData.blnSuccess = False
					Return rData
				ElseIf webException.Message.ToString.Contains("(412)") Then
					'Most likely a duplicate substitution.
					rData.blnSuccess = False
					rData.blnWebException = False
					rData.exException = Nothing
					m_clsMXLogging.UpdateActivityLog(920094, "Error occurred while saving substitutions. Possible duplicate spoken/written form. " & webException.Message.ToString, 1, webException, 4)
					m_clsMXLogging.UpdateActivityLog(920095, "Exit", 3, 4)
					Return rData
				Else
					' With zero retry attempts configured, the first generic web failure lands
					' here and ends the call.
					If bytLoopCount = m_bytInternetConnectionRetryAttempts Then
						rData.blnSuccess = False
						rData.blnWebException = True
						rData.exException = webException
						m_clsMXLogging.UpdateActivityLog(920096, "Network connection issues. All retries failed. " & webException.Message.ToString, 1, webException, 4)
						m_clsMXLogging.UpdateActivityLog(920097, "Exit", 3, 4)
						Return rData
					Else
						bytLoopCount = bytLoopCount + 1
						System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
						m_clsMXLogging.UpdateActivityLog(920098, "Network connection issue. Starting retry attempt " & bytLoopCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
					End If
				End If

			Catch ex As Exception

				rData.blnSuccess = False
				rData.blnWebException = False
				rData.exException = ex
				m_clsMXLogging.UpdateActivityLog(920099, "Error occurred while saving substitutions. " & ex.Message.ToString, 1, ex, 4)
				m_clsMXLogging.UpdateActivityLog(920100, "Exit", 3, 4)
				Return rData


			Finally
				' Same cleanup role as in the list overload: it closes only a response left open
				' by an exception.
				If h_responseData IsNot Nothing Then h_responseData.Close()
				h_responseData = Nothing
				h_webRequest = Nothing
			End Try
		End While


		' Fallback after the loop; returns rData as last set.
		Return rData

	End Function
#End Region

End Class
