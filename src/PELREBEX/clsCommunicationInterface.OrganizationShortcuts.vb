Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class clsCommunicationInterface

#Region "Private variable declarations"

    'Specifies the URL or web address for the server
    'Specifies the client's UserID for secure server access
    'Specifies the Embedded class password for secure server access
    'Specifies the period of time that the interface should wait for a response from the server
    'Provides variable access to the logging class
    'Provides variable access to the utility class
    'Specifies the number of times an HTTP request will be retried if it fails due to connectivity issues.
    'Sets the number of milliseconds between internet connectivity issue retry attempts
#End Region

#Region "Public events"
#End Region

#Region "Public subs and functions"

    ''' <summary>Loads the available shortcuts for an organization from the nQCS server with a supplied search term</summary>
    ''' <param name="v_strOrganizationIdentifier">Identifier for the organization</param>
    ''' <param name="v_olOrganizationLevel">Specifies the organization level for which to load shortcuts - ONLY, BELOW, or ABOVE.</param>
    ''' <returns>Returns a list of organization shortcuts</returns>
    Public Function SearchOrganizationShortcuts(ByVal v_strOrganizationIdentifier As String, ByVal v_olOrganizationLevel As OrganizationLevel, ByVal v_blnIncludeWrittenForm As Boolean) As List(Of clsShortcutsAndFolders.clsShortcut)

#Region "Local variable declarations"

        ' The result is an empty list when the account is flagged, Nothing when the request
        ' fails before a successful parse, and otherwise the parsed list without HTML quick
        ' types.
        Dim clsHTTPRequest As HttpWebRequest
        Dim clsHTTPResponse As HttpWebResponse = Nothing
        Dim strResult As String = ""
        Dim lstOrganizationShortcuts As List(Of clsShortcutsAndFolders.clsShortcut) = Nothing
        Dim strShowParameter As String = ""
        Dim intCounter As Integer
        Dim bytInternetConnectionRetryCounter As Byte = 0
        Dim strWebRequestFields As String = ""

#End Region

        'Log the event
        m_clsMXLogging.UpdateActivityLog(921900, "Enter", 3, 4)

        'If there are issues with the user's account, then simply return an empty list of organization shortcuts.
        If m_blnAccountIssueDetected Then
            ' This is an empty list, not Nothing. Nothing is returned only when a request or
            ' parse fails, so callers can tell a blocked account from a failed call by the
            ' result.
            Return New List(Of clsShortcutsAndFolders.clsShortcut)
        End If

        ' The loop allows one first try plus m_bytInternetConnectionRetryAttempts retries. For
        ' example, 3 configured means up to 4 GETs and 3 sleeps between them.
        While bytInternetConnectionRetryCounter <= m_bytInternetConnectionRetryAttempts

            Try

                ' Any enum value not listed keeps strShowParameter as "", which sends "show="
                ' with no value.
                Select Case v_olOrganizationLevel
                    Case OrganizationLevel.only
                        strShowParameter = "only"
                    Case OrganizationLevel.below
                        strShowParameter = "below"
                    Case OrganizationLevel.above
                        strShowParameter = "above"
                End Select

                ' These fields go into the query string together with the show parameter. The
                ' "&" prefix relies on "?show=" being placed first in the URL.
                strWebRequestFields = "&fields=id,spokenForm,ownerId,ownerName,description,internalNotes,alternatives,name,active,ownerType,quickTypeName,visible,voiceEnabled"
                If v_blnIncludeWrittenForm Then
                    strWebRequestFields = strWebRequestFields & ",writtenForm"
                End If
                'Create the GET request
                clsHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts?show=" & strShowParameter & strWebRequestFields), HttpWebRequest)
                clsHTTPRequest.Method = "GET"
                ' In VB a Nothing string compares equal to "", so both an unset and an empty
                ' token fall back to Basic login.
                If m_strBearerToken <> "" Then
                    ' The bearer form carries the user ID and the session token joined by a
                    ' colon, not the token alone.
                    clsHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    ' Encoding.ASCII turns every non-ASCII character in the user ID or
                    ' password into "?" before Base64, so such credentials are sent altered.
                    clsHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                'Set the request timeout.   Timeout multiplier of 6 allows for more time for retrieving shortcuts
                clsHTTPRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND) * 6
                'Set the acceptable response to JSON
                clsHTTPRequest.Accept = "application/json"

                'Get the web response
                m_clsMXLogging.UpdateActivityLog(921901, "Executing GET for search organization shortcuts from nVoq", 3, 4)
                ' The GET above uses six times the configured timeout. For example, 30 seconds
                ' configured gives 30 * 1000 * 6 = 180000 ms, three minutes, before
                ' GetResponse gives up.
                clsHTTPResponse = CType(clsHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921902, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHTTPResponse.StatusCode), 3, 4)

                'If the web response indicates success, then process the results - otherwise exit the subroutine
                If clsHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    Dim clsResponseStream As StreamReader = New StreamReader(clsHTTPResponse.GetResponseStream(), Encoding.UTF8)
                    m_clsMXLogging.UpdateActivityLog(921903, "Reading data stream", 4, 4)
                    strResult = clsResponseStream.ReadToEnd()
                    'To improve the logging, don't log all of the shortcut data on the reading of the data
                    m_clsMXLogging.UpdateActivityLog(921904, "Completed reading data stream", 4, 4)

                    'De-serialize the JSON data into the shortcut list
                    lstOrganizationShortcuts = JsonConvert.DeserializeObject(Of List(Of clsShortcutsAndFolders.clsShortcut))(strResult)
                    'Iterate through the list of shortcuts and remove all HTML quick types because they can provide no information or actions.
                    'Loop from the end of the list to prevent array bounds issues after removing list entries
                    If Not lstOrganizationShortcuts Is Nothing Then
                        ' DeserializeObject returns Nothing for a body of "null" or an empty
                        ' body, so the filter is skipped and Nothing is returned.
                        For intCounter = lstOrganizationShortcuts.Count - 1 To 0 Step -1
                            ' The comparison ignores case, so "HTML", "Html" and
                            ' "html" entries are all dropped. Type 0 in
                            ' SaveOrganizationShortcut posts "HTML", so such shortcuts never
                            ' appear in these loads.
                            If String.Equals(lstOrganizationShortcuts(intCounter).QuickTypeName, "html", StringComparison.OrdinalIgnoreCase) Then
                                lstOrganizationShortcuts.RemoveAt(intCounter)
                            End If
                        Next
                    End If
                    ' Closing the reader also closes the response stream beneath it, and the
                    ' response itself is closed a few lines further down.
                    clsResponseStream.Close()
                    clsResponseStream = Nothing
                Else
                    ' GetResponse throws a WebException for 4xx and 5xx statuses, and
                    ' redirects are followed by default. So this branch only sees non-error
                    ' statuses other than 200, such as 204, and it returns Nothing.
                    clsHTTPResponse.Close()
                    clsHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921905, "Exit", 3, 4)
                    Return lstOrganizationShortcuts
                End If

                m_clsMXLogging.UpdateActivityLog(921906, "Exit", 3, 4)
                'Close out the response and request objects
                clsHTTPResponse.Close()
                clsHTTPResponse = Nothing
                Return lstOrganizationShortcuts


            Catch clsWebException As WebException
                If clsWebException.Response IsNot Nothing Then
                    clsWebException.Response.Close()
                End If

                ' Only a TLS channel failure or a 401 reply counts as an account problem. Any
                ' other WebException, including other HTTP error statuses such as 404 or 500,
                ' falls through to the retry path below.
                If IsAccountIssue(clsWebException) Then
                    ' Once this flag is set, every method in this class returns its empty
                    ' value before building a request, so one rejection stops all later server
                    ' calls from this instance.
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return lstOrganizationShortcuts
                End If

                ' The counter stops at m_bytInternetConnectionRetryAttempts and the method
                ' returns, so the Byte never wraps. With 0 configured, the first network
                ' failure returns at once with no sleep.
                If bytInternetConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'All retries failed - log the error and return no results
                    m_clsMXLogging.UpdateActivityLog(921907, "Network connection issues. All retries failed. " & clsWebException.Message.ToString, 1, clsWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921908, "Exit", 3, 4)
                    Return lstOrganizationShortcuts
                Else
                    'Increment the retry counter
                    bytInternetConnectionRetryCounter += 1

                    'Sleep for the specified amount of time before attempting a retry
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    ' For example, with 3 attempts configured, the first logged retry reads "1
                    ' of 3", and the sleep has already happened before this log entry.
                    m_clsMXLogging.UpdateActivityLog(921909, "Network connection issue. Starting retry attempt " & bytInternetConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If

            Catch clsException As Exception
                ' A non-network exception such as a JSON parse error ends the method at once
                ' without a retry.
                m_clsMXLogging.UpdateActivityLog(921910, "Error occurred while searching organization shortcuts from nVoq. " & clsException.Message.ToString, 1, clsException, 4)
                m_clsMXLogging.UpdateActivityLog(921911, "Exit", 3, 4)
                Return lstOrganizationShortcuts
            Finally
                If clsHTTPResponse IsNot Nothing Then
                    clsHTTPResponse.Close()
                End If
                clsHTTPResponse = Nothing
                clsHTTPRequest = Nothing
            End Try
        End While

        Return lstOrganizationShortcuts

    End Function

    ''' <summary>
    ''' Loads the available shortcuts for an organization.
    ''' </summary>
    ''' <param name="v_strOrganizationIdentifier">Identifier for the organization</param>
    ''' <param name="v_olOrganizationLevel">Specifies the organization level for which to load shortcuts - ONLY, BELOW, or ABOVE.</param>
    ''' <param name="r_blnFailure">Set to True if the shortcuts could not be loaded</param>
    ''' <returns>Returns a list of organization shortcuts</returns>
    Public Function GetOrganizationShortcuts(ByVal v_strOrganizationIdentifier As String, ByVal v_olOrganizationLevel As OrganizationLevel, ByRef r_blnFailure As Boolean) As List(Of clsOrganizationShortcut)

#Region "local variable declarations"
        ' Like SearchOrganizationShortcuts but without a field list, and r_blnFailure reports
        ' whether the load failed.
        Dim clsHTTPRequest As HttpWebRequest
        Dim clsHTTPResponse As HttpWebResponse = Nothing
        Dim strResult As String = ""
        Dim lstOrganizationShortcuts As List(Of clsOrganizationShortcut) = Nothing
        Dim strShowParameter As String = ""
        Dim intCounter As Integer
        Dim bytInternetConnectionRetryCounter As Byte = 0
#End Region
        m_clsMXLogging.UpdateActivityLog(921372, "Enter", 3, 4)

        'If there are issues with the user's account, then simply return an empty list of organization shortcuts.
        If m_blnAccountIssueDetected Then
            ' This returns before r_blnFailure is assigned, so the caller's variable keeps
            ' whatever value it held before the call.
            Return New List(Of clsOrganizationShortcut)
        End If

        'Initialize the failure return object to false.
        r_blnFailure = False
        ' One first try plus the configured number of retries. For example, 2 configured means
        ' at most 3 requests.
        While bytInternetConnectionRetryCounter <= m_bytInternetConnectionRetryAttempts

            Try


                ' An unlisted OrganizationLevel leaves "show=" empty in the URL.
                Select Case v_olOrganizationLevel
                    Case OrganizationLevel.only
                        strShowParameter = "only"
                    Case OrganizationLevel.below
                        strShowParameter = "below"
                    Case OrganizationLevel.above
                        strShowParameter = "above"
                End Select

                'Create the GET request
                clsHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts?show=" & strShowParameter), HttpWebRequest)
                clsHTTPRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    clsHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    ' The same Basic fallback as in the search method. Non-ASCII characters
                    ' become "?" in the encoded credentials.
                    clsHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                'Set the request timeout.   Timeout multiplier of 6 allows for more time for retrieving shortcuts
                clsHTTPRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND) * 6
                'Set the acceptable response to JSON
                clsHTTPRequest.Accept = "application/json"

                'Get the web response
                m_clsMXLogging.UpdateActivityLog(921373, "Executing GET for organization shortcuts from nVoq", 3, 4)
                ' As in the search method, the wait here is six times the configured seconds.
                ' For example, 20 seconds gives 120000 ms.
                clsHTTPResponse = CType(clsHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921374, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHTTPResponse.StatusCode), 3, 4)

                'If the web response indicates success, then process the results - otherwise exit the subroutine
                If clsHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    Dim clsResponseStream As StreamReader = New StreamReader(clsHTTPResponse.GetResponseStream(), Encoding.UTF8)
                    m_clsMXLogging.UpdateActivityLog(921682, "Reading data stream", 4, 4)
                    strResult = clsResponseStream.ReadToEnd()
                    'To improve the logging, don't log all of the shortcut data on the reading of the data
                    m_clsMXLogging.UpdateActivityLog(921683, "Completed reading data stream", 4, 4)

                    'De-serialize the JSON data into the shortcut list
                    lstOrganizationShortcuts = JsonConvert.DeserializeObject(Of List(Of clsOrganizationShortcut))(strResult)
                    'Iterate through the list of shortcuts and remove all HTML quick types because they can provide no information or actions.
                    'Loop from the end of the list to prevent array bounds issues after removing list entries
                    If Not lstOrganizationShortcuts Is Nothing Then
                        ' This walks from the last index down, so RemoveAt never shifts an
                        ' entry that has not been checked yet.
                        For intCounter = lstOrganizationShortcuts.Count - 1 To 0 Step -1
                            ' The same case-insensitive "html" filter as in the search method,
                            ' so HTML quick types saved through SaveOrganizationShortcut are
                            ' filtered out here too.
                            If String.Equals(lstOrganizationShortcuts(intCounter).quickTypeName, "html", StringComparison.OrdinalIgnoreCase) Then
                                lstOrganizationShortcuts.RemoveAt(intCounter)
                            End If
                        Next
                    End If
                    clsResponseStream.Close()
                    clsResponseStream = Nothing
                Else
                    ' Reached only for non-error statuses other than 200. The list is still
                    ' Nothing here and r_blnFailure stays False.
                    clsHTTPResponse.Close()
                    clsHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921375, "Exit", 3, 4)
                    Return lstOrganizationShortcuts
                End If

                m_clsMXLogging.UpdateActivityLog(921376, "Exit", 3, 4)
                'Close out the response and request objects
                clsHTTPResponse.Close()
                clsHTTPResponse = Nothing
                ' This sets the flag again on success so the result does not depend on any
                ' earlier pass of the loop.
                r_blnFailure = False
                Return lstOrganizationShortcuts

            Catch clsWebException As WebException
                If clsWebException.Response IsNot Nothing Then
                    clsWebException.Response.Close()
                End If

                ' The same account-issue test as in the search method decides between an account
                ' problem and a retryable network failure.
                If IsAccountIssue(clsWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    ' An account rejection also counts as a failure for the caller, as well as
                    ' blocking later calls.
                    r_blnFailure = True
                    Return lstOrganizationShortcuts
                End If

                If bytInternetConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'All retries failed - log the error and return no results
                    m_clsMXLogging.UpdateActivityLog(921377, "Network connection issues. All retries failed. " & clsWebException.Message.ToString, 1, clsWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921378, "Exit", 3, 4)
                    ' r_blnFailure is the caller's only way to tell a failed load from an
                    ' empty organization, since both can return Nothing or an empty list.
                    r_blnFailure = True
                    Return lstOrganizationShortcuts
                Else
                    'Increment the retry counter
                    bytInternetConnectionRetryCounter += 1

                    'Sleep for the specified amount of time before attempting a retry
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    m_clsMXLogging.UpdateActivityLog(921379, "Network connection issue. Starting retry attempt " & bytInternetConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If

            Catch clsException As Exception
                m_clsMXLogging.UpdateActivityLog(921381, "Error occurred while loading organization shortcuts from nVoq. " & clsException.Message.ToString, 1, clsException, 4)
                m_clsMXLogging.UpdateActivityLog(921380, "Exit", 3, 4)
                ' A parse or other non-network error is not retried. The caller gets whatever
                ' list had been assigned, with r_blnFailure set.
                r_blnFailure = True
                Return lstOrganizationShortcuts
            Finally
                If clsHTTPResponse IsNot Nothing Then
                    clsHTTPResponse.Close()
                End If
                clsHTTPResponse = Nothing
                clsHTTPRequest = Nothing
            End Try
        End While

        Return lstOrganizationShortcuts

    End Function

    ''' <summary>
    ''' Loads the specified organization shortcut from the server
    ''' </summary>
    ''' <param name="v_strOrganizationIdentifier">Identifier for the organization from which the shortcut will be loaded</param>
    ''' <param name="v_intShortcutID">Specifies the ID of the shortcut that will be loaded</param>
    ''' <returns>Returns the shortcut.   If the shortcut could not be loaded, Nothing is returned</returns>
    Public Function GetOrganizationShortcut(ByVal v_strOrganizationIdentifier As String, ByVal v_intShortcutID As Integer) As clsOrganizationShortcut

        ' One GET by shortcut ID with the base timeout. It returns Nothing on network, status
        ' or parse failure.
        Dim clsHTTPRequest As HttpWebRequest
        Dim clsHTTPResponse As HttpWebResponse = Nothing
        Dim strResult As String = ""
        Dim clsOrganizationShortcut As clsOrganizationShortcut = Nothing
        Dim bytInternetConnectionRetryCounter As Byte = 0


        'Log the event
        m_clsMXLogging.UpdateActivityLog(921382, "Enter", 3, 4)

        'If there are issues with the user's account, then simply return an empty shortcut.
        If m_blnAccountIssueDetected Then
            ' Unlike the other failure paths, which return Nothing, this returns a new,
            ' unfilled object. Callers cannot rely on Nothing alone to detect that no shortcut
            ' was loaded.
            Return New clsOrganizationShortcut()
        End If

        While bytInternetConnectionRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try

                'Create the GET request
                clsHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts/" & v_intShortcutID), HttpWebRequest)
                clsHTTPRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    clsHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    clsHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' A single shortcut uses the plain timeout with no multiplier. For example, 30
                ' seconds gives 30000 ms. The Short is widened to Integer by the
                ' multiplication, so it cannot overflow as a Short.
                clsHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                'Set the acceptable response to JSON
                clsHTTPRequest.Accept = "application/json"

                'Get the web response
                m_clsMXLogging.UpdateActivityLog(921383, "Executing GET for organization shortcut from nVoq", 3, 4)
                clsHTTPResponse = CType(clsHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921384, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHTTPResponse.StatusCode), 3, 4)

                'If the web response indicates success, then process the results - otherwise exit the subroutine
                If clsHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    Dim clsResponseStream As StreamReader = New StreamReader(clsHTTPResponse.GetResponseStream(), Encoding.UTF8)
                    strResult = clsResponseStream.ReadToEnd()
                    'De-serialize the JSON data into the shortcut structure
                    clsOrganizationShortcut = CType(JsonConvert.DeserializeObject(strResult, GetType(clsOrganizationShortcut)), clsOrganizationShortcut)
                    clsResponseStream.Close()
                    clsResponseStream = Nothing
                Else
                    ' Reached for non-error statuses other than 200, and returns Nothing.
                    clsHTTPResponse.Close()
                    clsHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921385, "Exit", 3, 4)
                    Return clsOrganizationShortcut
                End If

                m_clsMXLogging.UpdateActivityLog(921386, "Exit", 3, 4)
                'Close out the response and request objects
                clsHTTPResponse.Close()
                clsHTTPResponse = Nothing
                Return clsOrganizationShortcut

            Catch clsWebException As WebException
                If clsWebException.Response IsNot Nothing Then
                    clsWebException.Response.Close()
                End If

                ' The same account-issue test as the list methods. A 401 here also blocks the list
                ' and save calls that follow.
                If IsAccountIssue(clsWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return clsOrganizationShortcut
                End If

                If bytInternetConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'All retries failed - log the error and return no results
                    m_clsMXLogging.UpdateActivityLog(921387, "Network connection issues. All retries failed. " & clsWebException.Message.ToString, 1, clsWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921388, "Exit", 3, 4)
                    Return clsOrganizationShortcut
                Else
                    'Increment the retry counter
                    bytInternetConnectionRetryCounter += 1

                    'Sleep for the specified amount of time before attempting a retry
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    m_clsMXLogging.UpdateActivityLog(921389, "Network connection issue. Starting retry attempt " & bytInternetConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If

            Catch clsException As Exception
                ' A malformed body ends the load at once. The result is Nothing, unless
                ' deserialization had already produced an object.
                m_clsMXLogging.UpdateActivityLog(921390, "Error occurred while loading organization shortcut from nVoq. " & clsException.Message.ToString, 1, clsException, 4)
                m_clsMXLogging.UpdateActivityLog(921391, "Exit", 3, 4)
                Return clsOrganizationShortcut
            Finally
                If clsHTTPResponse IsNot Nothing Then
                    clsHTTPResponse.Close()
                End If
                clsHTTPResponse = Nothing
                clsHTTPRequest = Nothing
            End Try
        End While

        Return clsOrganizationShortcut
    End Function

    ''' <summary>
    ''' Saves the organization shortcut to the server.
    ''' </summary>
    ''' <param name="v_strSpokenForm">Specifies the spoken form of the shortcut</param>
    ''' <param name="v_strWrittenForm">Specifies the written form of the shortcut</param>
    ''' <param name="v_strDescription">Specifies the description for the shortcut</param>
    ''' <param name="v_strArguments">Specifies the application arguments for saving the shortcut</param>
    ''' <param name="v_strOrganizationName">Specifies the name of the organization to which the shortcut will be saved</param>
    ''' <param name="v_blnActive">Specifies if the shortcut is active</param>
    ''' <param name="v_intParentID">Specifies the parent ID.  Set to 0 to save the shortcut to the root folder of the organization</param>
    ''' <param name="v_shtType">Specifies the shortcut type</param>
    ''' <param name="v_strInternalNotes">Specifies the notes associated with the shortcut</param>
    ''' <param name="v_clsAlternates">Specifies a list of alternates for the macro</param>
    ''' <returns>Returns the ID of the saved shortcut, or 0 if the shortcut could not be saved</returns>
    Public Function SaveOrganizationShortcut(ByVal v_strOrganizationIdentifier As String, ByVal v_strSpokenForm As String, ByVal v_strWrittenForm As String, ByVal v_strDescription As String, ByVal v_strArguments As String, ByVal v_strOrganizationName As String, ByVal v_blnActive As Boolean, ByVal v_blnVisible As Boolean, ByVal v_blnVoiceEnabled As Boolean, ByVal v_intParentID As Integer, ByVal v_shtType As Short, ByVal v_strInternalNotes As String, ByVal v_clsAlternates As List(Of clsShortcutAlternate)) As Integer

        ' One POST that creates the shortcut. It returns the new ID from the 201 response, or
        ' 0 on any failure or a blocked account.
        Dim clsHTTPRequest As HttpWebRequest
        Dim clsHTTPResponse As HttpWebResponse = Nothing
        Dim strResult As String = ""
        Dim clsOrganizationShortcut As clsOrganizationShortcut = Nothing
        Dim clsOrganizationShortcutResult As clsOrganizationShortcutReturnData = Nothing
        ' This object is created once, outside the retry loop, and its fields are set again on
        ' each pass.
        Dim clsPostShortcut As New clsOrganizationShortcut
        Dim intShortcutID As Integer = 0
        Dim bytInternetConnectionRetryCounter As Byte = 0

        'Log the event
        m_clsMXLogging.UpdateActivityLog(921392, "Enter", 3, 4)

        'If there are issues with the user's account, then simply return a shortcut ID of 0.
        If m_blnAccountIssueDetected Then
            ' 0 is the same value returned for every failed save, so callers cannot tell a
            ' blocked account from a network or server failure by the result.
            Return 0
        End If

        ' Each pass rebuilds the request and reposts the body, because an HttpWebRequest
        ' cannot be sent twice.
        While bytInternetConnectionRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try

                'Create the POST request
                clsHTTPRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts"), HttpWebRequest)
                clsHTTPRequest.Method = "POST"
                If m_strBearerToken <> "" Then
                    clsHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    clsHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' The save uses the same unmultiplied timeout as the single-shortcut GET.
                clsHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                clsHTTPRequest.ContentType = "application/json"
                'Set the acceptable response to JSON
                clsHTTPRequest.Accept = "application/json"

                'Set the shortcut parameters
                'Set the shortcut quick type
                Dim strPostWrittenForm As String = v_strWrittenForm
                Select Case v_shtType
                    ' This maps the caller's numeric type onto the service's quick type names.
                    ' Types 3–5 share "Keyboard" and the listed 8–19 share "Workflow". 14 and
                    ' values outside 0–19 match no case and leave quickTypeName as the new
                    ' object holds it.
                    Case 0
                        clsPostShortcut.quickTypeName = "HTML"
                    Case 1
                        clsPostShortcut.quickTypeName = "Template"
                    Case 2
                        clsPostShortcut.quickTypeName = "Insert"
                    Case 3, 4, 5
                        clsPostShortcut.quickTypeName = "Keyboard"
                    Case 6
                        clsPostShortcut.quickTypeName = "Open File"
                    Case 7
                        clsPostShortcut.quickTypeName = "Open Web"
                    Case 8, 9, 10, 11, 12, 13, 15, 16, 17, 18, 19
                        ' Only the Workflow types pass the written form through
                        ' WrapWithComments before it is placed in the request body.
                        clsPostShortcut.quickTypeName = "Workflow"
                        'Add code for saving written form as code for a function call
                        strPostWrittenForm = WrapWithComments(v_strWrittenForm)
                End Select
                'Resume setting shortcut parameters
                clsPostShortcut.spokenForm = v_strSpokenForm
                clsPostShortcut.writtenForm = strPostWrittenForm
                clsPostShortcut.description = v_strDescription
                clsPostShortcut.applicationParameters = v_strArguments
                clsPostShortcut.ownerName = v_strOrganizationName
                clsPostShortcut.active = v_blnActive
                clsPostShortcut.visible = v_blnVisible
                clsPostShortcut.voiceEnabled = v_blnVoiceEnabled
                clsPostShortcut.parentId = v_intParentID
                ' Every save is posted with ownerType "organization", whatever the caller
                ' passes.
                clsPostShortcut.ownerType = "organization"
                clsPostShortcut.internalNotes = v_strInternalNotes

                'Add the data to the request stream
                strResult = JsonConvert.SerializeObject(clsPostShortcut)
                ' The body is sent as UTF-8 to match the "application/json" ContentType set
                ' above.
                Dim bytPostData As Byte() = Encoding.UTF8.GetBytes(strResult)

                'Write the request data
                Dim clsRequestStream As Stream = clsHTTPRequest.GetRequestStream()
                Try
                    clsRequestStream.Write(bytPostData, 0, bytPostData.Length)
                Finally
                    ' The request stream must be closed to finish the body before GetResponse
                    ' sends the POST.
                    clsRequestStream.Close()
                End Try

                'Get the web response
                m_clsMXLogging.UpdateActivityLog(921393, "Executing POST for organization shortcut to nVoq", 3, 4)
                ' Only 201 Created counts as a save. A 200 or other success status that does
                ' not throw takes the Else branch and returns 0.
                clsHTTPResponse = CType(clsHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921394, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHTTPResponse.StatusCode), 3, 4)

                'If the web response indicates success, then process the results - otherwise exit the subroutine
                If clsHTTPResponse.StatusCode = HttpStatusCode.Created Then
                    Dim clsResponseStream As StreamReader = New StreamReader(clsHTTPResponse.GetResponseStream(), Encoding.UTF8)
                    strResult = clsResponseStream.ReadToEnd()
                    'De-serialize the JSON data into the shortcut structure
                    clsOrganizationShortcutResult = CType(JsonConvert.DeserializeObject(strResult, GetType(clsOrganizationShortcutReturnData)), clsOrganizationShortcutReturnData)
                    ' If the body deserializes to Nothing, for example an empty body, reading
                    ' id throws and the general catch returns 0.
                    intShortcutID = clsOrganizationShortcutResult.id
                    clsResponseStream.Close()
                    clsResponseStream = Nothing
                Else
                    ' Reached for non-error statuses other than 201. intShortcutID is still 0
                    ' here.
                    clsHTTPResponse.Close()
                    clsHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921395, "Exit", 3, 4)
                    Return intShortcutID
                End If

                m_clsMXLogging.UpdateActivityLog(921396, "Exit", 3, 4)
                'Close out the response and request objects
                clsHTTPResponse.Close()
                clsHTTPResponse = Nothing
                Return intShortcutID

            Catch clsWebException As WebException
                If clsWebException.Response IsNot Nothing Then
                    clsWebException.Response.Close()
                End If

                ' A rejected save sets the same flag, so later loads from this instance return
                ' empty values without contacting the server.
                If IsAccountIssue(clsWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return intShortcutID
                End If

                If bytInternetConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'All retries failed - log the error and return no results
                    m_clsMXLogging.UpdateActivityLog(921397, "Network connection issues. All retries failed. " & clsWebException.Message.ToString, 1, clsWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921398, "Exit", 3, 4)
                    Return intShortcutID
                Else
                    'Increment the retry counter
                    bytInternetConnectionRetryCounter += 1

                    'Sleep for the specified amount of time before attempting a retry
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    m_clsMXLogging.UpdateActivityLog(921399, "Network connection issue. Starting retry attempt " & bytInternetConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If

            Catch clsException As Exception
                ' A serialization or parse error is not retried, and 0 is returned.
                m_clsMXLogging.UpdateActivityLog(921400, "Error occurred while saving organization shortcut to nVoq. " & clsException.Message.ToString, 1, clsException, 4)
                m_clsMXLogging.UpdateActivityLog(921401, "Exit", 3, 4)
                Return intShortcutID
            Finally
                If clsHTTPResponse IsNot Nothing Then
                    clsHTTPResponse.Close()
                End If
                clsHTTPResponse = Nothing
                clsHTTPRequest = Nothing
            End Try
        End While

        Return intShortcutID
    End Function

#End Region

End Class
