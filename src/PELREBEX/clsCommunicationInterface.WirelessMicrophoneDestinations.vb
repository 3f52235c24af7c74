Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security
Imports System.Threading
Imports System.Xml
Imports RaldeRen
Imports MXLOGGING
Imports Newtonsoft.Json
Imports PELREBEX.clsWirelessMicrophones

Partial Public Class clsCommunicationInterface
#Region "Private Declarations"
#End Region

#Region "Events"
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Builds the select and say word list. It holds the word array by position and a
    ''' &lt;one-of&gt; grammar fragment with one item per unique word, plus repeated punctuation
    ''' items.
    ''' </summary>
    Private Function SelectAndSayGenerateGrammarWordList(v_strTranscribedText As String) As SelectAndSayWordList
        m_clsMXLogging.UpdateActivityLog(920795, "Enter", eMessageType.TRACE, 4)

        Dim l_objWordList As New SelectAndSayWordList
        Dim l_strTranscribedText As String = v_strTranscribedText
        Dim l_lstWordList = New List(Of String)
        Dim l_sbGrammarWordData As New StringBuilder

        Try
            'remove <>/\@#^*=[]{}`~'" special characters for select and say
            l_strTranscribedText = l_strTranscribedText.Replace(">", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("<", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("/", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("\", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("@", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("#", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("^", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("*", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("=", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("[", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("]", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("{", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("}", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("`", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("~", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("'", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("""", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("|", " ")

            'remove foreign characters
            l_strTranscribedText = l_strTranscribedText.Replace("À", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Á", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Â", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Â", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ã", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ä", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Å", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Æ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ç", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("È", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("É", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ê", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ë", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ì", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Í", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Î", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ï", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ð", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ñ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ò", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ó", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ô", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Õ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ö", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ø", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ù", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ú", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Û", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ü", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Ý", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("Þ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ß", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("à", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("á", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("â", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ã", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ä", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("å", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("æ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ç", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("è", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("é", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ê", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ë", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ì", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("í", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("î", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ï", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ð", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ñ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ò", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ó", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ô", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("õ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ö", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ø", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ù", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ú", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("û", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ü", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ý", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("þ", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("ÿ", " ")

            'remove some additional high ASCII characters
            l_strTranscribedText = l_strTranscribedText.Replace("±", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("°", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("÷", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("¢", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("¼", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("½", " ")
            l_strTranscribedText = l_strTranscribedText.Replace("¾", " ")

            'replace supported punctuations with special text so that will not be removed when random string of words are generated during grammar creation
            l_strTranscribedText = l_strTranscribedText.Replace("+", " <plus>")
            l_strTranscribedText = l_strTranscribedText.Replace("$", " <dollars>")
            l_strTranscribedText = l_strTranscribedText.Replace("%", " <percent>")
            l_strTranscribedText = l_strTranscribedText.Replace("&", " <ampersand> ")
            l_strTranscribedText = l_strTranscribedText.Replace("_", " <underscore>")
            l_strTranscribedText = l_strTranscribedText.Replace("!", " <exclamation_mark>")
            l_strTranscribedText = l_strTranscribedText.Replace("?", " <question_mark>")
            l_strTranscribedText = l_strTranscribedText.Replace(",", " <comma> ")
            l_strTranscribedText = l_strTranscribedText.Replace(":", " <colon> ")
            l_strTranscribedText = l_strTranscribedText.Replace(";", " <semi_colon>")
            l_strTranscribedText = l_strTranscribedText.Replace("-", " <hyphen> ")
            l_strTranscribedText = l_strTranscribedText.Replace("(", "<open_paren> ")
            l_strTranscribedText = l_strTranscribedText.Replace(")", " <close_paren>")

            'Take out periods which are the last character as itendend to be punctuation in string and also take out when period is used to delimit numbers
            'that included decimals and multiple sections
            Dim l_strPeriod As String = "((\w+|\s+|\b+|\v+|\f+|\n+)\.(\w*|\s*|\b*|\v*|\f*|\n*))"
            Dim l_regExIsDecimalOrMultipleSections As New Regex("(([0-9]+|\s+)\.[0-9]+)\.*")
            For Each l_mtcPeriod As Match In Regex.Matches(l_strTranscribedText, l_strPeriod, RegexOptions.IgnoreCase)
                If l_regExIsDecimalOrMultipleSections.IsMatch(l_mtcPeriod.Value.ToString()) Then
                    l_strTranscribedText = l_strTranscribedText.Remove(l_mtcPeriod.Groups(1).Index, l_mtcPeriod.Groups(1).Length)
                    l_strTranscribedText = l_strTranscribedText.Insert(l_mtcPeriod.Groups(1).Index, l_mtcPeriod.Groups(1).ToString.Replace(".", Chr(2)))
                End If
            Next

            If l_strTranscribedText = "." Then l_strTranscribedText = " <period> "
            l_strTranscribedText = l_strTranscribedText.Replace(".", " <period> ")
            ' Return any <chr(2)> placeholders back to a "."
            If l_strTranscribedText <> "" Then l_strTranscribedText = Replace(l_strTranscribedText, Chr(2), ".")

            'Remove all carriage returns and line feed
            l_strTranscribedText = l_strTranscribedText.Replace(vbCrLf, " ")
            l_strTranscribedText = l_strTranscribedText.Replace(vbLf, " ")
            l_strTranscribedText = l_strTranscribedText.Replace(vbCr, " ")

            'remove multiple spaces
            l_strTranscribedText = l_strTranscribedText.Replace("  ", " ")

            'split all the words with space delimination to list
            Dim l_strWords = l_strTranscribedText.Trim().Split(" "c)
            l_strWords = CleanUpSelectAndSayWordsArray(l_strWords)
            'Take out all words that begin with numeric characters immediately followed by alphabet and also alphabet character followed by digits characters, like n250, 1a, a1.2 etc and also sections that begin with number and immediately followed by a period.  Like 2.3 section 4.1.2, 4.1.2(a) etc.
            Dim l_regExIsWordNotCompatible As New Regex("(([a-zA-Z]+)([0-9]+\.+[0-9]+))|(([0-9]*\.+[0-9]+)([a-zA-Z]+))|(([0-9]+\.+[0-9]+)\()")
            For intIndex As Integer = 0 To l_strWords.Count - 1
                If l_regExIsWordNotCompatible.IsMatch(l_strWords(intIndex)) Then
                    ' Words are blanked rather than removed, so the phrase array keeps its length
                    ' and positions.
                    l_strWords(intIndex) = ""
                End If
            Next

            'set empty word to NonBasicMode
            If l_strWords(0) = "" Then l_strWords(0) = "NONBASICMODE"

            'populate list of word used for select and say
            l_objWordList.strListOfWordsForPhrases = l_strWords

            For intIndex As Integer = 0 To l_strWords.Count - 1
                ' And binds tighter than Or here, so the test reads (not yet listed And not empty)
                ' Or punctuation. Punctuation tokens skip the duplicate check, so each "<comma>"
                ' in the text adds its own item.
                If l_lstWordList.Contains(l_strWords(intIndex)) = False And l_strWords(intIndex) <> "" Or SelectAndSayIsGrammarWordPunctuation(l_strWords(intIndex)) Then
                    l_lstWordList.Add(l_strWords(intIndex))
                End If
            Next
            'clean up word list for select and say grammar
            l_lstWordList = CleanUpSelectAndSayWords(l_lstWordList)

            'assemble grammar rule for the selected words if word is not a punctuation
            l_sbGrammarWordData.AppendLine("<one-of>")
            For Each strWord In l_lstWordList
                l_sbGrammarWordData.AppendLine("<item>")
                If SelectAndSayIsGrammarWordPunctuation(strWord.ToString) Then
                    l_sbGrammarWordData.AppendLine(SelectAndSayGrammarPunctuationToLiteralFullString(strWord.ToString))
                    ' The tag word is mapped to its literal character before the escape is
                    ' applied.
                    l_sbGrammarWordData.AppendLine("<tag>out=""" & SecurityElement.Escape(SelectAndSayGrammarPunctuationToLiteralCharacter(strWord.ToString)) & """</tag>")
                Else
                    'dictation adds a space for word that is in all uppercase and the transcribed text only includes the individual uppercase letters like CFH for cash flow hedge.  When that happens nvoq returns results with spaces in between letters with the transcribed text as CFH.  To make select and say work for such scenario will generate the word in the grammar as CFH the grammar, but as an option it will also add "C F H" as an option if one chooses to say the word that way
                    If strWord.ToString.ToUpper() = strWord.ToString And IsNumericNonLanguageSpecific(strWord.ToString) = False Then
                        l_sbGrammarWordData.AppendLine("<one-of>")
                        l_sbGrammarWordData.AppendLine("<item>" & strWord.ToString & "</item>")
                        'append [C F H] option
                        Dim l_strLetters As String = ""
                        ' A Short index means a word longer than 32,767 characters overflows here.
                        ' The outer handler then returns whatever has been built so far.
                        For intIndex As Short = 0 To strWord.ToString.Length - 1
                            l_strLetters = l_strLetters & strWord.ToString.Substring(intIndex, 1) & " "
                        Next
                        l_strLetters = l_strLetters.Trim
                        l_sbGrammarWordData.AppendLine("<item>" & l_strLetters & "</item>")
                        l_sbGrammarWordData.AppendLine("</one-of>")
                        l_sbGrammarWordData.AppendLine("<tag>out=""" & strWord.ToString & """</tag>")
                    Else
                        l_sbGrammarWordData.AppendLine(strWord.ToString)
                        l_sbGrammarWordData.AppendLine("<tag>out=""" & strWord.ToString & """</tag>")
                    End If
                End If
                l_sbGrammarWordData.AppendLine("</item>")
            Next
            l_sbGrammarWordData.AppendLine("</one-of>")

            l_objWordList.strWordListXML = l_sbGrammarWordData.ToString
            l_sbGrammarWordData = Nothing

            m_clsMXLogging.UpdateActivityLog(920796, "Exit", eMessageType.TRACE, 4)
            SelectAndSayGenerateGrammarWordList = l_objWordList

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920797, "Error occurred while generating select and say grammar word list. " & ex.Message.ToString(), eMessageType.ERROR_MSG, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920798, "Exit", eMessageType.TRACE, 4)
            ' No exception reaches the caller. The same object comes back, possibly with the word
            ' array set and strWordListXML still unset.
            SelectAndSayGenerateGrammarWordList = l_objWordList
        End Try
    End Function
#Region "Wireless Microphones"

    Public Property EnableWirelessMicrophoneWebsockets() As Boolean
        Get
            Return m_blnEnableWirelessMicrophoneWebsockets
        End Get
        Set(ByVal Value As Boolean)
            m_blnEnableWirelessMicrophoneWebsockets = Value
        End Set
    End Property


    Public Property EnableWirelessMicrophoneDoubleEventing() As Boolean
        Get
            Return m_blnEnableWirelessMicrophoneDoubleEventing
        End Get
        Set(ByVal Value As Boolean)
            m_blnEnableWirelessMicrophoneDoubleEventing = Value
        End Set
    End Property


#Region "Private Function"
    Private Function DeregisterAllDestinations() As Boolean
        Dim l_lstWirelessMicrophone As List(Of clsMicrophone)

        Try
            m_clsMXLogging.UpdateActivityLog(922431, "Enter", eMessageType.TRACE, 4)
            ' ToList iterates a copy, so changes to the stored list during deregistration cannot
            ' break the loop. Individual deregistration results are ignored, and True means only
            ' that no exception was thrown.
            l_lstWirelessMicrophone = WirelessMicrophonesGet().ToList
            For Each l_clsMic As clsMicrophone In l_lstWirelessMicrophone
                WirelessMicrophoneDeregisterDestination(l_clsMic.UniqueID)
            Next
            m_clsMXLogging.UpdateActivityLog(922432, "Exit", eMessageType.TRACE, 4)
            Return True
        Catch exW As Exception
            m_clsMXLogging.UpdateActivityLog(922433, "Error occurred while deregistering all destinations. " & exW.Message.ToString(), eMessageType.ERROR_MSG, exW, 4)
            Return False
        End Try
    End Function
#End Region '#Region "Private Function"
#Region "Public Function"
    Public Function LoadWirelessMicrophones() As Boolean
        m_clsMXLogging.UpdateActivityLog(920849, "Enter", eMessageType.TRACE, 4)

        Try
            ' This is a foreground thread, so it keeps the process alive until the load ends. Its
            ' Boolean result is discarded, and True here only means the thread started.
            Dim l_thdLoadWirelessMicrophonesThread As New Threading.Thread(Sub() LoadWirelessMicrophonesThreaded())
            l_thdLoadWirelessMicrophonesThread.Start()
            m_clsMXLogging.UpdateActivityLog(920850, "Exit", eMessageType.TRACE, 4)
            LoadWirelessMicrophones = True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920851, "Error occurred while starting load wireless microphones thread. " & ex.Message.ToString(), eMessageType.ERROR_MSG, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920852, "Exit", eMessageType.TRACE, 4)
            LoadWirelessMicrophones = False
        End Try
    End Function

    ''' <summary>
    ''' Total tries are the retry setting plus one: with 3 retries there are up to 4 GET requests
    ''' and 3 sleeps. Results reach listeners through LoadWirelessMicrophonesCompleted. The
    ''' exceptions are a non-200 reply, which returns False with no event, and an account error,
    ''' which raises UnauthorizedException instead.
    ''' </summary>
    Public Function LoadWirelessMicrophonesThreaded() As Boolean
        m_clsMXLogging.UpdateActivityLog(920838, "Enter", eMessageType.TRACE, 4)

        ' Once a 401 or TLS failure sets this flag, every later call returns False at once, with
        ' no request, no event and no Exit log entry.
        If m_blnAccountIssueDetected = True Then Return False

        Dim byteCurrentConnectionRetryAttempt As Byte = 0
        Dim strDisplayName As String = ""
        Dim strWirelessMicrophoneUniqueID As String = ""
        ' The counter never passes the setting, because it is only incremented while below the
        ' maximum. The loop therefore ends only through a Return, even when the setting is 255.
        Do While byteCurrentConnectionRetryAttempt <= m_bytInternetConnectionRetryAttempts
            Try
                Dim l_objHttpWebRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/registration"), HttpWebRequest)
                l_objHttpWebRequest.Method = "GET"
                'If we have a bearer token use that for validation
                If Not m_strBearerToken = "" Then
                    ' The bearer token takes precedence, and the header carries "user:token" after
                    ' "Bearer". Basic credentials are encoded as ASCII, so a non-ASCII character
                    ' in the user ID or password is sent as "?".
                    l_objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    l_objHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' Converts seconds to milliseconds. The Short is widened to Integer, so 30 gives
                ' 30000 and even 32767 fits. A negative setting makes this assignment throw, which
                ' ends the method through the general handler.
                l_objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                l_objHttpWebRequest.Accept = "application/xml"

                m_clsMXLogging.UpdateActivityLog(920839, "Executing GET for wireless microphones from nVoq", eMessageType.TRACE, 4)

                Dim l_objHttpWebResponse As HttpWebResponse = DirectCast(l_objHttpWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920840, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(l_objHttpWebResponse.StatusCode), eMessageType.TRACE, 4)

                ' GetResponse throws a WebException for 4xx and 5xx replies, so this test only
                ' separates 200 from other success or redirect codes.
                If l_objHttpWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim l_srWirelessMicrophone = New StreamReader(l_objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)

                    ' DTDs are parsed, but with no resolver no external DTD or entity is fetched.
                    Dim l_CustomSettings = New XmlReaderSettings With {
                    .DtdProcessing = DtdProcessing.Parse,
                    .XmlResolver = Nothing
                    }
                    Dim l_objXMLReader = XmlReader.Create(l_srWirelessMicrophone, l_CustomSettings)

                    Try
                        m_clsMXLogging.UpdateActivityLog(920841, "Building wireless microphone class structure from xml.", eMessageType.TRACE, 4)
                        ' The list is cleared before parsing, so it holds only this reply. A failure
                        ' part-way through leaves it partly filled while the Completed event reports
                        ' the error.
                        m_clsWirelessMicrophones.ClearWirelessMicrophones()
                        'Loop through the xml to populate the display name and id of each wireless microphone
                        While (l_objXMLReader.Read())
                            If l_objXMLReader.IsStartElement() Then
                                ' The display name carries over between entries, so each "id" is
                                ' paired with the latest "displayName" before it. An entry without one
                                ' reuses the previous name, or "" for the first entry.
                                If l_objXMLReader.Name = "displayName" Then
                                    strDisplayName = l_objXMLReader.ReadString
                                ElseIf l_objXMLReader.Name = "id" Then
                                    strWirelessMicrophoneUniqueID = l_objXMLReader.ReadString
                                    m_clsWirelessMicrophones.LoadWirelessMicrophoneDestinations(strDisplayName, strWirelessMicrophoneUniqueID)
                                End If
                            End If
                        End While
                    Finally
                        l_srWirelessMicrophone.Close()
                        l_srWirelessMicrophone = Nothing
                        l_CustomSettings = Nothing
                        l_objXMLReader.Close()
                        l_objXMLReader = Nothing
                        l_objHttpWebResponse.Close()
                    End Try
                Else
                    l_objHttpWebResponse.Close()
                    l_objHttpWebResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(920842, "Exit", eMessageType.TRACE, 4)
                    Return False
                End If

                ' Success is reported as (True, False, Nothing). When started through
                ' LoadWirelessMicrophones this runs on the worker thread, so handlers run there
                ' too.
                RaiseEvent LoadWirelessMicrophonesCompleted(True, False, Nothing)
                m_clsMXLogging.UpdateActivityLog(920843, "Exit", eMessageType.TRACE, 4)

                l_objHttpWebResponse.Close()
                l_objHttpWebResponse = Nothing
                l_objHttpWebRequest = Nothing

                Return True
            Catch exwcWebConnection As WebException
                If exwcWebConnection.Response IsNot Nothing Then exwcWebConnection.Response.Close()
                'Internet connectivity issue was detected
                If IsAccountIssue(exwcWebConnection) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    'Check to see if we have reached the maximum number of retry attempts
                    If byteCurrentConnectionRetryAttempt = m_bytInternetConnectionRetryAttempts Then
                        'Log the error as we do not wish to keep trying to send this request
                        m_clsMXLogging.UpdateActivityLog(920844, "Network connection issues. All retries failed. " & exwcWebConnection.Message.ToString(), eMessageType.ERROR_MSG, exwcWebConnection, 4)
                        RaiseEvent LoadWirelessMicrophonesCompleted(False, True, exwcWebConnection)
                        m_clsMXLogging.UpdateActivityLog(920845, "Exit", eMessageType.TRACE, 4)
                        Return False
                    Else
                        'Increment the connection retry attempts
                        byteCurrentConnectionRetryAttempt = byteCurrentConnectionRetryAttempt + 1
                        'Sleep for the specified retry interval
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(920846, "Network connection issue. Starting retry attempt " & byteCurrentConnectionRetryAttempt & " of " & m_bytInternetConnectionRetryAttempts, eMessageType.TRACE, 4)
                    End If
                End If
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(920847, "Error occurred while loading wireless microphones from nVoq. " & ex.Message.ToString(), eMessageType.ERROR_MSG, ex, 4)
                RaiseEvent LoadWirelessMicrophonesCompleted(False, False, ex)
                m_clsMXLogging.UpdateActivityLog(920848, "Exit", eMessageType.TRACE, 4)
                Return False
            End Try
        Loop
        Return True 'We should never get here but need a return value to compile
    End Function

    Public Function WirelessMicrophonesGet() As List(Of clsMicrophone)
        Return m_clsWirelessMicrophones.GetWirelessMicrophones()
    End Function

    Public Function WirelessMicrophoneCheckIfDisplayNameExist(v_strDisplayName As String) As Boolean
        Return m_clsWirelessMicrophones.CheckIfDisplayNameExists(v_strDisplayName)
    End Function

    ''' <summary>
    ''' Returns True only after the server answers 200 and the local add succeeds. An empty ID is
    ''' replaced by a new GUID.
    ''' </summary>
    Public Function WirelessMicrophoneRegisterDestination(v_strWirelessMicrophoneDisplayName As String, v_strWirelessMicrophoneUniqueID As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(920861, "Enter", eMessageType.TRACE, 4)

        If m_blnAccountIssueDetected = True Then Return False

        Dim byteCurrentConnectionRetryAttempt As Byte = 0
        Dim strWirelessMicrophoneUniqueID = v_strWirelessMicrophoneUniqueID
        Dim l_dicPostData = New Dictionary(Of String, String)

        ' The GUID is made once, before the loop, so every retry registers the same destination
        ' ID.
        If strWirelessMicrophoneUniqueID = "" Then strWirelessMicrophoneUniqueID = Guid.NewGuid.ToString

        Do While byteCurrentConnectionRetryAttempt <= m_bytInternetConnectionRetryAttempts
            Try
                'Once we create a wireless microphone destinations a "Registration is then created.  This registration is how SCDictation subscriptions are matched up to destinations.
                'A registration can be created with an ID of your choosing or nVoq will assign an ID for you.  Caution should be given if you choice your own registration ID.  As 
                'Registration IDs need to be unique there could be a collision.  In addition, if you assign an ID when the device is rebooted or application restarted.  If you assign 
                'an ID you will need to re-create a registration and update your subscriptions.
                Dim l_httpwrHttpRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/registration"), HttpWebRequest)
                l_httpwrHttpRequest.Method = "POST"
                If Not m_strBearerToken = "" Then
                    l_httpwrHttpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    l_httpwrHttpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                l_httpwrHttpRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                l_httpwrHttpRequest.ContentType = "application/x-www-form-urlencoded"
                ' The dictionary is rebuilt on each attempt, because reusing the one from a failed
                ' try would throw on the duplicate Add.
                l_dicPostData = New Dictionary(Of String, String)
                l_dicPostData.Add("displayName", v_strWirelessMicrophoneDisplayName)
                l_dicPostData.Add("destinationId", strWirelessMicrophoneUniqueID)

                ' A stored Android version name switches websockets off for the rest of this
                ' instance's life, not just for this request. It does so by clearing the
                ' property's backing field.
                If m_dicSettings.ContainsKey("android wMic Version Name") AndAlso m_dicSettings("android wMic Version Name") <> "" Then
                    m_clsMXLogging.UpdateActivityLog(922496, "Android wireless microphone has been used previously, disabling wireless microphone websockets.", eMessageType.WARNING, 4)
                    m_blnEnableWirelessMicrophoneWebsockets = False
                End If

                ' The two features strings differ only in "splitObserverKey:true".
                ' m_blnUseWirelessMicrophoneWebsocketDoubleEvent records which one was sent, and
                ' it is False whenever no features are sent. clientVersion is four dot-separated
                ' numbers: Major.Minor.Build.Revision.
                If Me.m_blnEnableWirelessMicrophoneWebsockets AndAlso DoesWirelessMicrophoneSupportWebsockets() Then

                    'Add support as a websocket client by specifying the feature on registration, we also want to specify that we want to return Subscriptions for all of the available event types, and that we will consume ALL events through websockets and
                    'not through the Callback URI.  Since Subscriptions are essentially the SCDictation equivalent of an Event Handler, this is necessary or you will only receive events to the Callback URI instead of through the websocket connection.
                    'We then map the prior Post Me Data and add successful status.  Finally, we set the PostData = to all of the parameters and convert them to an Encoded Byte Array which we will then send as part of the Post.
                    If m_blnEnableWirelessMicrophoneDoubleEventing AndAlso DoesWirelessMicrophoneSupportWebsocketDoubleEvent() Then
                        l_dicPostData.Add("features", "clientVendor:Velvavan|clientProduct:" & Me.m_strClientProduct & "|clientVersion:" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString & "|shortcut_types:insert,page,action,script,application,template,workflow|shortcut_voice:true|preferredCommProtocol:websocket|splitObserverKey:true|returnSubscriptions:HYPOTHESISTEXT,STABLETEXT")
                        m_blnUseWirelessMicrophoneWebsocketDoubleEvent = True
                    Else
                        l_dicPostData.Add("features", "clientVendor:Velvavan|clientProduct:" & Me.m_strClientProduct & "|clientVersion:" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString & "|shortcut_types:insert,page,action,script,application,template,workflow|shortcut_voice:true|preferredCommProtocol:websocket|returnSubscriptions:HYPOTHESISTEXT,STABLETEXT")
                        m_blnUseWirelessMicrophoneWebsocketDoubleEvent = False
                    End If
                Else
                    m_blnUseWirelessMicrophoneWebsocketDoubleEvent = False
                End If

                ' The form body goes out as ASCII bytes, so any non-ASCII character left by the
                ' encoder would be sent as "?".
                Dim l_arrPostData As Byte() = Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(l_dicPostData))
                ' Opening the request stream connects to the server, so failures here also take
                ' the retry path below.
                Dim l_stmDataStream As Stream = l_httpwrHttpRequest.GetRequestStream()
                Try
                    l_stmDataStream.Write(l_arrPostData, 0, l_arrPostData.Length)
                Finally
                    l_stmDataStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(920862, "Executing POST for registering wireless microphone destination", eMessageType.TRACE, 4)

                Dim l_httpwrHTTPResponse As HttpWebResponse = DirectCast(l_httpwrHttpRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920863, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(l_httpwrHTTPResponse.StatusCode), eMessageType.TRACE, 4)

                If l_httpwrHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    Try
                        'Store the registration ID for later functionality and ultimately use when sending audio
                        Dim l_srResponseStream As New StreamReader(l_httpwrHTTPResponse.GetResponseStream, System.Text.Encoding.UTF8)
                        Dim l_strAddData As String = l_srResponseStream.ReadToEnd
                        l_srResponseStream.Close()
                        l_srResponseStream = Nothing
                        ' The server has already accepted the registration at this point. A False from
                        ' the local add still makes the method return False.
                        If m_clsWirelessMicrophones.AddWirelessMicrophone(v_strWirelessMicrophoneDisplayName, strWirelessMicrophoneUniqueID) = False Then
                            l_httpwrHTTPResponse.Close()
                            l_httpwrHTTPResponse = Nothing
                            m_clsMXLogging.UpdateActivityLog(920871, "Exit", eMessageType.TRACE, 4)
                            Return False
                        End If
                    Finally
                        If l_httpwrHTTPResponse IsNot Nothing Then l_httpwrHTTPResponse.Close()
                    End Try
                Else
                    l_httpwrHTTPResponse.Close()
                    l_httpwrHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(920864, "Exit", eMessageType.TRACE, 4)
                    Return False
                End If
                m_clsMXLogging.UpdateActivityLog(920865, "Exit", eMessageType.TRACE, 4)

                l_httpwrHTTPResponse.Close()
                l_httpwrHTTPResponse = Nothing
                l_httpwrHttpRequest = Nothing

                Return True
            Catch exwcWebConnection As WebException
                If exwcWebConnection.Response IsNot Nothing Then exwcWebConnection.Response.Close()
                'Internet connectivity issue was detected
                If IsAccountIssue(exwcWebConnection) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    'Check to see if we have reached the maximum number of retry attempts
                    If byteCurrentConnectionRetryAttempt = m_bytInternetConnectionRetryAttempts Then
                        'Log the error as we do not wish to keep trying to send this request
                        m_clsMXLogging.UpdateActivityLog(920866, "Network connection issues. All retries failed. " & exwcWebConnection.Message.ToString(), eMessageType.ERROR_MSG, exwcWebConnection, 4)
                        m_clsMXLogging.UpdateActivityLog(920867, "Exit", eMessageType.TRACE, 4)
                        Return False
                    Else
                        'Increment the connection retry attempts
                        byteCurrentConnectionRetryAttempt = byteCurrentConnectionRetryAttempt + 1
                        'Sleep for the specified retry interval
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(920868, "Network connection issue. Starting retry attempt " & byteCurrentConnectionRetryAttempt & " of " & m_bytInternetConnectionRetryAttempts, eMessageType.TRACE, 4)
                    End If
                End If
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(920869, "Error occurred while registering wireless microphone destination. " & ex.Message.ToString(), eMessageType.ERROR_MSG, ex, 4)
                m_clsMXLogging.UpdateActivityLog(920870, "Exit", eMessageType.TRACE, 4)
                Return False
            End Try
        Loop

        Return True 'We should never get here but need a return value to compile
    End Function

#End Region '#Region "Public Function"

#End Region '#Region "Wireless Microphones"

#End Region

End Class
