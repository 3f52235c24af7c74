' Builds a speech-recognition grammar in W3C SRGS XML that lists every voice command available for
' the current window, posts it to the server's grammar endpoint, and stores the URL the server
' returns in m_strGrammarURLLocation. The single function first waits briefly for a pending
' grammar update so that m_strSelectAndSayTextForGrammar is current. It then emits a ROOT rule of
' fixed editing and navigation commands, optional select-and-say commands over the WORDS and
' PHRASES rules, topic commands, and the shortcut, dynamic and option-box commands held in class
' fields. Network failures are retried up to m_bytInternetConnectionRetryAttempts times with a
' fixed pause, while an account failure sets m_blnAccountIssueDetected, which stops every later
' call at its start. Callers learn of failure through the False result and the
' UnauthorizedException or ShortcutMatchingOnError events.
Imports System.IO
Imports System.Net
Imports System.Security
Imports Newtonsoft.Json
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Imports MXLOGGING
Imports System.Threading

Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Returns True only when the server answers 201 Created, and in that case
    ''' m_strGrammarURLLocation holds the Location header value. Every other outcome returns False.
    ''' The call blocks its thread for the grammar-update wait, each request timeout and each retry
    ''' pause, so the worst case is the sum of all of these across N+1 attempts.
    ''' </summary>
    Public Function GenerateGrammarWithSelectAndSayForMatchingService() As Boolean

        Dim strSelectAndSayText As String = ""

        m_clsMXLogging.UpdateActivityLog(920816, "Enter", MXLOGGING.eTraceType.MethodStartEnd, eTracingLayers.Logic)

        ' The grammar URL is cleared first, so any failure below leaves it empty rather than
        ' the previous utterance's.
        m_strGrammarURLLocation = ""
        ' Once the WebException handler below has set this flag, each call returns False here
        ' without waiting, building or sending anything.
        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        'Wait on update grammar task to complete so that select and say text is not empty
        Dim intWaitPollCount As Integer = 0
        ' This method only reads m_blnWaitForGrammarUpdate, so other code must clear it. The loop
        ' polls every 50 ms and gives up once count times 50 exceeds 1500. A count of 30 gives
        ' 1500, which is not over, and a count of 31 gives 1550, so there are at most 31 sleeps,
        ' about 1.55 s, after which the current text is used as it is.
        Do While m_blnWaitForGrammarUpdate = True
            System.Threading.Thread.Sleep(50)
            m_clsMXLogging.UpdateActivityLog(921207, "Waiting for Grammar Update", MXLOGGING.eTraceType.Low, eTracingLayers.Logic)
            intWaitPollCount = intWaitPollCount + 1
            If intWaitPollCount * 50 > 1500 Then
                m_clsMXLogging.UpdateActivityLog(921208, "Stop waiting for grammar update", MXLOGGING.eTraceType.Warning, eTracingLayers.Logic)
                Exit Do
            End If
        Loop

        'Get select and say text from select and say grammar tracking class
        'This text is derived from the available performance text for the current window from the Window Grammar Dictionary class
        strSelectAndSayText = m_strSelectAndSayTextForGrammar

        ' The flag is computed once, before the retry loop, so every attempt emits the same
        ' sections. The same flag guards both the items that refer to #WORDS and #PHRASES and the
        ' later definitions of those rules, so the grammar never refers to a rule it leaves out.
        Dim blnNoSelectAndSayText As Boolean = False

        'if there are no select and say text (no performance text for the window) do not include the select and say for commands
        If FullRightAndLeftTrim(strSelectAndSayText) = "" Then
            m_clsMXLogging.UpdateActivityLog(921677, "No text for select and say commands", MXLOGGING.eTraceType.Informational, eTracingLayers.Logic)
            blnNoSelectAndSayText = True
        End If

        ' Attempts are numbered 0 through m_bytInternetConnectionRetryAttempts inclusive. With a
        ' setting of 3, attempts 0, 1, 2 and 3 make four POSTs with three pauses between them, and
        ' the handler below returns on the attempt equal to the setting.
        Dim bytSaveGrammarAttempt As Byte = 0
        Do Until bytSaveGrammarAttempt > m_bytInternetConnectionRetryAttempts
            Dim responseGrammar As HttpWebResponse = Nothing
            Dim request As HttpWebRequest = Nothing
            Try
                ' A new HttpWebRequest is created on every attempt because an instance whose
                ' request stream has been written cannot be sent again. The target is a fixed
                ' grammar path under m_strServerURL.
                request = CType(WebRequest.Create($"{m_strServerURL}/scgrammar/NUANCE"), HttpWebRequest)
                request.Method = "POST"
                'Use Beaerer token instead of username and password if bearer token is not empty string
                'Else use username and password
                If m_strBearerToken <> "" Then
                    ' The Bearer value carries the user ID and token joined by a colon, not the
                    ' token alone. Any non-empty token takes precedence over the password.
                    request.Headers.Add("Authorization", $"Bearer {m_strUserID}:{m_strBearerToken}")
                Else
                    ' Basic credentials are the Base64 of the ASCII bytes of user, colon and
                    ' password. For user ab and password cd, five bytes "ab:cd" are encoded.
                    request.Headers.Add("Authorization", $"Basic {Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{m_strUserID}:{m_strPassword}"))}")
                End If

                request.ContentType = "text/xml"
                ' HttpWebRequest.Timeout is in milliseconds and applies to GetRequestStream and
                ' GetResponse. A timeout surfaces as a WebException and goes through the same
                ' retry path as other network failures.
                request.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                m_clsMXLogging.UpdateActivityLog(920817, "Building grammar xml document for select and say matching service.", MXLOGGING.eTraceType.MethodStartEnd, eTracingLayers.Logic)

                '------------------------------------------------------------------------
                ' Start put XML data on body of request
                '------------------------------------------------------------------------
                Dim strGrammarXML As New System.Text.StringBuilder
                ' The declared UTF-8 encoding matches the Encoding.UTF8 conversion used when the
                ' builder is turned into the request body.
                strGrammarXML.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                strGrammarXML.AppendLine("<!--   Select and Say Grammar for Nuance   -->")
                ' root="ROOT" makes the rule opened next the entry point. The PHRASES, WORDS and
                ' other rules appended after ROOT are reached only where ROOT refers to them.
                strGrammarXML.AppendLine($"<grammar xml:lang=""{GetSetting("recognizerLocale", "en-us")}"" version=""1.0"" root=""ROOT"" xmlns=""http://www.w3.org/2001/06/grammar"">")
                strGrammarXML.AppendLine("<rule scope=""public"" id=""ROOT"">")
                ' This one-of stays open until after the option-box commands. Every item appended
                ' in between is one whole alternative utterance, so the order of appends does not
                ' change what is accepted, but the open and close tags of each nested item must
                ' stay balanced.
                strGrammarXML.AppendLine("<one-of>")


                ' This command is emitted even when there is no select-and-say text, unlike the
                ' targeted forms that follow.
                strGrammarXML.AppendLine("<item>select all text</item>")

                'only add select and say commands if there are select and say text (performance text for the window)

                If blnNoSelectAndSayText = False Then


                    ' An outer item holding several inner items is a sequence: the speaker must
                    ' say "select", a word from WORDS, "through", and another word. The tags build
                    ' cmd as "select" + " " + word + " through" + " " + word, so "select alpha
                    ' through beta" gives cmd "select alpha through beta", provided WORDS outputs
                    ' the spoken word.
                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("select")
                    strGrammarXML.AppendLine("<tag>cmd=""select""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("through")
                    strGrammarXML.AppendLine("<tag>cmd += "" through""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    ' This block has the same four-part range shape as the select block, with only
                    ' the first literal and the starting cmd value changed. A change to the range
                    ' shape has to be repeated in each copy.
                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("delete")
                    strGrammarXML.AppendLine("<tag>cmd=""delete""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("through")
                    strGrammarXML.AppendLine("<tag>cmd += "" through""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    ' This is the all-caps range form. Its cmd starts with "all caps" and grows
                    ' exactly as in the select example above.
                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("all caps")
                    strGrammarXML.AppendLine("<tag>cmd=""all caps""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("through")
                    strGrammarXML.AppendLine("<tag>cmd += "" through""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("insert before")
                    strGrammarXML.AppendLine("<tag>cmd=""insert before""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("insert after")
                    strGrammarXML.AppendLine("<tag>cmd=""insert after""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("go to")
                    strGrammarXML.AppendLine("<tag>cmd=""go to""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    ' This single-target form has no through part: "capitalize" plus one WORDS
                    ' entry, giving for example cmd "capitalize alpha".
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("capitalize")
                    strGrammarXML.AppendLine("<tag>cmd=""capitalize""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#WORDS"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + WORDS.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    ' From here the targets come from the PHRASES rule, whose XML
                    ' SelectAndSayGenerateGrammarPhrases builds further down, instead of from
                    ' single WORDS entries. The cmd is the command word, a space, and PHRASES.out.
                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("select")
                    strGrammarXML.AppendLine("<tag>cmd=""select""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#PHRASES"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + PHRASES.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("delete")
                    strGrammarXML.AppendLine("<tag>cmd=""delete""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#PHRASES"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + PHRASES.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("insert before")
                    strGrammarXML.AppendLine("<tag>cmd=""insert before""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#PHRASES"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + PHRASES.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("all caps")
                    strGrammarXML.AppendLine("<tag>cmd=""all caps""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#PHRASES"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + PHRASES.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("insert after")
                    strGrammarXML.AppendLine("<tag>cmd=""insert after""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#PHRASES"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + PHRASES.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                    strGrammarXML.AppendLine("<item>")

                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("go to")
                    strGrammarXML.AppendLine("<tag>cmd=""go to""</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("<item>")
                    strGrammarXML.AppendLine("<ruleref uri=""#PHRASES"" />")
                    strGrammarXML.AppendLine("<tag>cmd += "" "" + PHRASES.out</tag>")
                    strGrammarXML.AppendLine("</item>")
                    strGrammarXML.AppendLine("</item>")

                End If

                ' From here on the items do not depend on the select-and-say text and carry no
                ' tag, unlike the targeted items above.
                strGrammarXML.AppendLine("<item>unselect that</item>")
                strGrammarXML.AppendLine("<item>undo that</item>")
                strGrammarXML.AppendLine("<item>delete that</item>")
                strGrammarXML.AppendLine("<item>insert last text</item>")
                strGrammarXML.AppendLine("<item>reinsert text</item>")
                strGrammarXML.AppendLine("<item>scratch that</item>")
                strGrammarXML.AppendLine("<item>undo scratch that</item>")
                strGrammarXML.AppendLine("<item>dismiss all</item>")
                strGrammarXML.AppendLine("<item>Show Shortcuts</item>")
                strGrammarXML.AppendLine("<item>Hide Shortcuts</item>")
                strGrammarXML.AppendLine("<item>Enable Speech Window</item>")
                strGrammarXML.AppendLine("<item>Disable Speech Window</item>")

                strGrammarXML.AppendLine("<item>Show Fusion Narrate</item>")
                strGrammarXML.AppendLine("<item>Minimize Fusion Narrate</item>")
                strGrammarXML.AppendLine("<item>Manage Shortcuts</item>")
                strGrammarXML.AppendLine("<item>Complete Dictation</item>")
                strGrammarXML.AppendLine("<item>Insert Text</item>")

                strGrammarXML.AppendLine("<item>Enable Cursor Context</item>")
                strGrammarXML.AppendLine("<item>Disable Cursor Context</item>")
                strGrammarXML.AppendLine("<item>Insert Dictation</item>")
                strGrammarXML.AppendLine("<item>New Dictation</item>")
                strGrammarXML.AppendLine("<item>Exit Standard Mode</item>")

                'Perform CAPD commands
                strGrammarXML.AppendLine("<item>Perform CAPD</item>")
                ' Each spacing of the letters is a separate literal alternative. Nothing in the
                ' grammar joins spaced letters, so a spacing not listed here is not accepted.
                strGrammarXML.AppendLine("<item>Perform C A P D</item>")
                strGrammarXML.AppendLine("<item>Perform C APD</item>")
                strGrammarXML.AppendLine("<item>Perform CA PD</item>")
                strGrammarXML.AppendLine("<item>Perform CAP D</item>")
                strGrammarXML.AppendLine("<item>Perform C A PD</item>")
                strGrammarXML.AppendLine("<item>Perform CA P D</item>")

                'Open CAPD Document commands
                strGrammarXML.AppendLine("<item>Open CAPD Document</item>")
                strGrammarXML.AppendLine("<item>Open C A P D Document</item>")
                strGrammarXML.AppendLine("<item>Open C APD Document</item>")
                strGrammarXML.AppendLine("<item>Open CA PD Document</item>")
                strGrammarXML.AppendLine("<item>Open CAP D Document</item>")
                strGrammarXML.AppendLine("<item>Open C A PD Document</item>")
                strGrammarXML.AppendLine("<item>Open CA P D Document</item>")

                'Topic commands
                '- Only add current speech topic list
                '- speech topic list is pipe" delimited list of speech topics
                '- like GASTROENTEROLOGY|TEST
                If m_strSpeechTopicList.ToUpper.Contains("|") Then
                    'multiple topics enabled for this user
                    If m_strSpeechTopicList.ToUpper.Contains("GASTROENTEROLOGY") Then strGrammarXML.AppendLine("<item>Topic Gastroenterology</item>")
                    ' These checks run only when the list contains a pipe, so a user with a single
                    ' topic gets no Topic commands. Each check but Surgery's is a substring test
                    ' against the upper-cased list.
                    If m_strSpeechTopicList.ToUpper.Contains("HOME HEALTHCARE AND HOSPICE") Then strGrammarXML.AppendLine("<item>Topic Home Healthcare and Hospice</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("NEUROSURGERY") Then strGrammarXML.AppendLine("<item>Topic Neurosurgery</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("ONCOLOGY") Then strGrammarXML.AppendLine("<item>Topic Oncology</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("OBSTETRICS AND GYNECOLOGY") Then strGrammarXML.AppendLine("<item>Topic Obstetrics and Gynecology</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("BEHAVIORAL HEALTH") Then strGrammarXML.AppendLine("<item>Topic Behavioral Health</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("CARDIOLOGY") Then strGrammarXML.AppendLine("<item>Topic Cardiology</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("CHIROPRACTIC") Then strGrammarXML.AppendLine("<item>Topic Chiropractic</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("GENERAL MEDICINE") Then strGrammarXML.AppendLine("<item>Topic General Medicine</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("NARRATIVE") Then strGrammarXML.AppendLine("<item>Topic Narrative</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("ORTHOPEDICS") Then strGrammarXML.AppendLine("<item>Topic Orthopedics</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("PATHOLOGY") Then strGrammarXML.AppendLine("<item>Topic Pathology</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("RADIOLOGY") Then strGrammarXML.AppendLine("<item>Topic Radiology</item>")
                    ' Surgery is matched against whole list entries, so a list containing only
                    ' NEUROSURGERY does not add Topic Surgery.
                    If Array.Exists(m_strSpeechTopicList.ToUpper.Split("|"c), Function(strTopic) strTopic.Trim = "SURGERY") Then strGrammarXML.AppendLine("<item>Topic Surgery</item>")
                    If m_strSpeechTopicList.ToUpper.Contains("VETERINARY") Then strGrammarXML.AppendLine("<item>Topic Veterinary</item>")
                End If

                'Enable and Disable CAPD
                strGrammarXML.AppendLine("<item>Enable CAPD</item>")
                ' Enable and Disable each list the same seven spellings used for Perform and Open
                ' above: the joined form plus six spaced forms.
                strGrammarXML.AppendLine("<item>Enable C A P D</item>")
                strGrammarXML.AppendLine("<item>Enable C APD</item>")
                strGrammarXML.AppendLine("<item>Enable CA PD</item>")
                strGrammarXML.AppendLine("<item>Enable CAP D</item>")
                strGrammarXML.AppendLine("<item>Enable C A PD</item>")
                strGrammarXML.AppendLine("<item>Enable CA P D</item>")

                strGrammarXML.AppendLine("<item>Disable CAPD</item>")
                strGrammarXML.AppendLine("<item>Disable C A P D</item>")
                strGrammarXML.AppendLine("<item>Disable C APD</item>")
                strGrammarXML.AppendLine("<item>Disable CA PD</item>")
                strGrammarXML.AppendLine("<item>Disable CAP D</item>")
                strGrammarXML.AppendLine("<item>Disable C A PD</item>")
                strGrammarXML.AppendLine("<item>Disable CA P D</item>")

                strGrammarXML.AppendLine("<item>Open Speech Window</item>")
                strGrammarXML.AppendLine("<item>Remove Field Markers</item>")
                strGrammarXML.AppendLine("<item>Manage Vocabulary</item>")
                strGrammarXML.AppendLine("<item>Manage Substitutions</item>")

                ' DELETE <n> WORDS
                strGrammarXML.AppendLine("<item>delete next word</item>")
                ' Counts are fixed literals from 1 to 4, with "word" only for the count of one. A
                ' phrase such as "delete next 5 words" or "delete next 1 word" is not accepted.
                strGrammarXML.AppendLine("<item>delete next 2 words</item>")
                strGrammarXML.AppendLine("<item>delete next 3 words</item>")
                strGrammarXML.AppendLine("<item>delete next 4 words</item>")
                strGrammarXML.AppendLine("<item>delete previous word</item>")
                strGrammarXML.AppendLine("<item>delete previous 2 words</item>")
                strGrammarXML.AppendLine("<item>delete previous 3 words</item>")
                strGrammarXML.AppendLine("<item>delete previous 4 words</item>")
                strGrammarXML.AppendLine("<item>caps lock on</item>")
                strGrammarXML.AppendLine("<item>caps lock off</item>")
                ' The "last" forms mirror the "previous" forms above, with the same fixed 1 to 4
                ' range and the same singular and plural wording.
                strGrammarXML.AppendLine("<item>delete last word</item>")
                strGrammarXML.AppendLine("<item>delete last 2 words</item>")
                strGrammarXML.AppendLine("<item>delete last 3 words</item>")
                strGrammarXML.AppendLine("<item>delete last 4 words</item>")
                ' Each synonym is its own literal item. Some of the "go to" forms here are
                ' accepted a second time by the composed "go to" sequence further down, which is
                ' harmless because duplicate alternatives match the same utterance.
                strGrammarXML.AppendLine("<item>go to top</item>")
                strGrammarXML.AppendLine("<item>go to beginning</item>")
                strGrammarXML.AppendLine("<item>go to top of document</item>")
                strGrammarXML.AppendLine("<item>go to beginning of document</item>")
                strGrammarXML.AppendLine("<item>top of document</item>")
                strGrammarXML.AppendLine("<item>beginning of document</item>")
                strGrammarXML.AppendLine("<item>go to start of line</item>")
                strGrammarXML.AppendLine("<item>go to beginning of line</item>")
                strGrammarXML.AppendLine("<item>start of line</item>")
                strGrammarXML.AppendLine("<item>beginning of line</item>")
                strGrammarXML.AppendLine("<item>go to end</item>")
                strGrammarXML.AppendLine("<item>go to bottom</item>")
                strGrammarXML.AppendLine("<item>go to bottom of document</item>")
                strGrammarXML.AppendLine("<item>go to end of document</item>")
                strGrammarXML.AppendLine("<item>bottom of document</item>")
                strGrammarXML.AppendLine("<item>end of document</item>")
                strGrammarXML.AppendLine("<item>go to end of line</item>")
                strGrammarXML.AppendLine("<item>end of line</item>")
                strGrammarXML.AppendLine("<item>first field</item>")
                strGrammarXML.AppendLine("<item>last field</item>")
                strGrammarXML.AppendLine("<item>undo</item>")
                strGrammarXML.AppendLine("<item>cap that</item>")
                strGrammarXML.AppendLine("<item>lower case that</item>")
                strGrammarXML.AppendLine("<item>page up</item>")
                strGrammarXML.AppendLine("<item>page down</item>")
                strGrammarXML.AppendLine("<item>unselect</item>")


                'MOVE UP n LINES
                strGrammarXML.AppendLine("<item>move up 1 line</item>")
                strGrammarXML.AppendLine("<item>move up 2 lines</item>")
                strGrammarXML.AppendLine("<item>move up 3 lines</item>")
                strGrammarXML.AppendLine("<item>move up 4 lines</item>")
                strGrammarXML.AppendLine("<item>move up 5 lines</item>")
                strGrammarXML.AppendLine("<item>move up 6 lines</item>")
                strGrammarXML.AppendLine("<item>move up 7 lines</item>")
                strGrammarXML.AppendLine("<item>move up 8 lines</item>")
                strGrammarXML.AppendLine("<item>move up 9 lines</item>")
                strGrammarXML.AppendLine("<item>move up 10 lines</item>")
                strGrammarXML.AppendLine("<item>move up 11 lines</item>")
                strGrammarXML.AppendLine("<item>move up 12 lines</item>")
                strGrammarXML.AppendLine("<item>move up 13 lines</item>")
                strGrammarXML.AppendLine("<item>move up 14 lines</item>")
                strGrammarXML.AppendLine("<item>move up 15 lines</item>")
                strGrammarXML.AppendLine("<item>move up 16 lines</item>")
                strGrammarXML.AppendLine("<item>move up 17 lines</item>")
                strGrammarXML.AppendLine("<item>move up 18 lines</item>")
                strGrammarXML.AppendLine("<item>move up 19 lines</item>")
                strGrammarXML.AppendLine("<item>move up 20 lines</item>")


                'MOVE DOWN n LINES
                strGrammarXML.AppendLine("<item>move down 1 line</item>")
                ' The move-down list has the same 1 to 20 range and wording as the move-up list
                ' above it.
                strGrammarXML.AppendLine("<item>move down 2 lines</item>")
                strGrammarXML.AppendLine("<item>move down 3 lines</item>")
                strGrammarXML.AppendLine("<item>move down 4 lines</item>")
                strGrammarXML.AppendLine("<item>move down 5 lines</item>")
                strGrammarXML.AppendLine("<item>move down 6 lines</item>")
                strGrammarXML.AppendLine("<item>move down 7 lines</item>")
                strGrammarXML.AppendLine("<item>move down 8 lines</item>")
                strGrammarXML.AppendLine("<item>move down 9 lines</item>")
                strGrammarXML.AppendLine("<item>move down 10 lines</item>")
                strGrammarXML.AppendLine("<item>move down 11 lines</item>")
                strGrammarXML.AppendLine("<item>move down 12 lines</item>")
                strGrammarXML.AppendLine("<item>move down 13 lines</item>")
                strGrammarXML.AppendLine("<item>move down 14 lines</item>")
                strGrammarXML.AppendLine("<item>move down 15 lines</item>")
                strGrammarXML.AppendLine("<item>move down 16 lines</item>")
                strGrammarXML.AppendLine("<item>move down 17 lines</item>")
                strGrammarXML.AppendLine("<item>move down 18 lines</item>")
                strGrammarXML.AppendLine("<item>move down 19 lines</item>")
                strGrammarXML.AppendLine("<item>move down 20 lines</item>")

                strGrammarXML.AppendLine("<item>add vision shortcut</item>")
                strGrammarXML.AppendLine("<item>add text shortcut</item>")
                strGrammarXML.AppendLine("<item>add shortcut</item>")
                strGrammarXML.AppendLine("<item>add substitution</item>")
                strGrammarXML.AppendLine("<item>add new word</item>")


                ' This item is a sequence of three one-of groups: direction, a number from 1 to
                ' 20, and "line" or "lines". That gives 2 × 20 × 2 = 80 utterances, for example
                ' "move down 7 line", and it overlaps the correctly worded literals above.
                strGrammarXML.AppendLine("<item>")

                strGrammarXML.AppendLine("<one-of>")

                strGrammarXML.AppendLine("<item>move up</item>")
                strGrammarXML.AppendLine("<item>move down</item>")

                strGrammarXML.AppendLine("</one-of>")
                strGrammarXML.AppendLine("<one-of>")

                strGrammarXML.AppendLine("<item>1</item>")
                strGrammarXML.AppendLine("<item>2</item>")
                strGrammarXML.AppendLine("<item>3</item>")
                strGrammarXML.AppendLine("<item>4</item>")
                strGrammarXML.AppendLine("<item>5</item>")
                strGrammarXML.AppendLine("<item>6</item>")
                strGrammarXML.AppendLine("<item>7</item>")
                strGrammarXML.AppendLine("<item>8</item>")
                strGrammarXML.AppendLine("<item>9</item>")
                strGrammarXML.AppendLine("<item>10</item>")
                strGrammarXML.AppendLine("<item>11</item>")
                strGrammarXML.AppendLine("<item>12</item>")
                strGrammarXML.AppendLine("<item>13</item>")
                strGrammarXML.AppendLine("<item>14</item>")
                strGrammarXML.AppendLine("<item>15</item>")
                strGrammarXML.AppendLine("<item>16</item>")
                strGrammarXML.AppendLine("<item>17</item>")
                strGrammarXML.AppendLine("<item>18</item>")
                strGrammarXML.AppendLine("<item>19</item>")
                strGrammarXML.AppendLine("<item>20</item>")

                strGrammarXML.AppendLine("</one-of>")
                strGrammarXML.AppendLine("<one-of>")

                strGrammarXML.AppendLine("<item>line</item>")
                strGrammarXML.AppendLine("<item>lines</item>")

                strGrammarXML.AppendLine("</one-of>")

                strGrammarXML.AppendLine("</item>")


                ' "go to" followed by one of four targets accepts "go to top", "go to bottom", "go
                ' to beginning of line" and "go to end of line". All four are also listed as
                ' literals above.
                strGrammarXML.AppendLine("<item>")

                strGrammarXML.AppendLine("<item>go to</item>")

                strGrammarXML.AppendLine("<one-of>")

                strGrammarXML.AppendLine("<item>beginning of line</item>")
                strGrammarXML.AppendLine("<item>end of line</item>")
                strGrammarXML.AppendLine("<item>bottom</item>")
                strGrammarXML.AppendLine("<item>top</item>")

                strGrammarXML.AppendLine("</one-of>")

                strGrammarXML.AppendLine("</item>")


                ' The bare "all caps" and "capitalize" are accepted next to the targeted
                ' select-and-say forms that add a word or phrase after them.
                strGrammarXML.AppendLine("<item>all caps that</item>")
                strGrammarXML.AppendLine("<item>all caps</item>")
                strGrammarXML.AppendLine("<item>capitalize that</item>")
                strGrammarXML.AppendLine("<item>capitalize</item>")

                'delete, previous, next, last paragraph
                strGrammarXML.AppendLine("<item>delete paragraph</item>")
                strGrammarXML.AppendLine("<item>select paragraph</item>")
                strGrammarXML.AppendLine("<item>insert after paragraph</item>")
                strGrammarXML.AppendLine("<item>insert before paragraph</item>")
                strGrammarXML.AppendLine("<item>go to end of paragraph</item>")
                strGrammarXML.AppendLine("<item>go to beginning of paragraph</item>")
                strGrammarXML.AppendLine("<item>all caps paragraph</item>")
                strGrammarXML.AppendLine("<item>bold paragraph</item>")
                strGrammarXML.AppendLine("<item>unbold paragraph</item>")
                strGrammarXML.AppendLine("<item>delete next paragraph</item>")
                strGrammarXML.AppendLine("<item>select next paragraph</item>")
                strGrammarXML.AppendLine("<item>all caps next paragraph</item>")
                strGrammarXML.AppendLine("<item>bold next paragraph</item>")
                strGrammarXML.AppendLine("<item>unbold next paragraph</item>")
                strGrammarXML.AppendLine("<item>delete last paragraph</item>")
                strGrammarXML.AppendLine("<item>select last paragraph</item>")
                strGrammarXML.AppendLine("<item>all caps last paragraph</item>")
                strGrammarXML.AppendLine("<item>bold last paragraph</item>")
                strGrammarXML.AppendLine("<item>unbold last paragraph</item>")
                strGrammarXML.AppendLine("<item>delete previous paragraph</item>")
                strGrammarXML.AppendLine("<item>select previous paragraph</item>")
                strGrammarXML.AppendLine("<item>all caps previous paragraph</item>")
                strGrammarXML.AppendLine("<item>bold previous paragraph</item>")
                strGrammarXML.AppendLine("<item>unbold previous paragraph</item>")

                'delete, previous, next, last sentence
                strGrammarXML.AppendLine("<item>delete sentence</item>")
                strGrammarXML.AppendLine("<item>select sentence</item>")
                strGrammarXML.AppendLine("<item>insert after sentence</item>")
                strGrammarXML.AppendLine("<item>insert before sentence</item>")
                strGrammarXML.AppendLine("<item>go to end of sentence</item>")
                strGrammarXML.AppendLine("<item>go to beginning of sentence</item>")
                strGrammarXML.AppendLine("<item>all caps sentence</item>")
                strGrammarXML.AppendLine("<item>bold sentence</item>")
                strGrammarXML.AppendLine("<item>unbold sentence</item>")
                strGrammarXML.AppendLine("<item>delete next sentence</item>")
                strGrammarXML.AppendLine("<item>select next sentence</item>")
                strGrammarXML.AppendLine("<item>all caps next sentence</item>")
                strGrammarXML.AppendLine("<item>bold next sentence</item>")
                strGrammarXML.AppendLine("<item>unbold next sentence</item>")
                strGrammarXML.AppendLine("<item>delete last sentence</item>")
                strGrammarXML.AppendLine("<item>select last sentence</item>")
                strGrammarXML.AppendLine("<item>all caps last sentence</item>")
                strGrammarXML.AppendLine("<item>bold last sentence</item>")
                strGrammarXML.AppendLine("<item>unbold last sentence</item>")
                strGrammarXML.AppendLine("<item>delete previous sentence</item>")
                strGrammarXML.AppendLine("<item>select previous sentence</item>")
                strGrammarXML.AppendLine("<item>all caps previous sentence</item>")
                strGrammarXML.AppendLine("<item>bold previous sentence</item>")
                strGrammarXML.AppendLine("<item>unbold previous sentence</item>")

                strGrammarXML.AppendLine("<item>spelling mode</item>")

                strGrammarXML.AppendLine("<!-- DO NOT MODIFY THE LINE BELOW, it is used in java code to insert quick note list.  -->")
                strGrammarXML.AppendLine("<!-- Quick note list.  -->")

                ' This counter numbers shortcuts by their position in the full ShortcutsGet
                ' sequence. It is incremented before the active-application check, so skipped
                ' shortcuts still use up a number. For example, if shortcut 3 is inactive and
                ' shortcut 4 is active with insert-text grammar, shortcut 4 uses number 4 here and
                ' again in the second pass, provided ShortcutsGet returns the same sequence both
                ' times.
                Dim intGrammarSortOrder As Integer = 0

                For Each shctShortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()

                    Dim blnFoundCommandForAllColumn As Boolean = False

                    ' This is a case-insensitive linear scan of the active shortcuts for the
                    ' current application, so it costs shortcuts × active entries. It stops at the
                    ' first spoken form that matches.
                    For Each ActiveShortcut As clsActiveShortcutsForActiveApplication In m_lstActiveShortcutsForActiveApplication
                        If shctShortcut.SpokenForm.ToLower = ActiveShortcut.SpokenForm.ToLower Then
                            blnFoundCommandForAllColumn = True
                            Exit For
                        End If
                    Next

                    intGrammarSortOrder = intGrammarSortOrder + 1

                    ' A shortcut is emitted only when its spoken form matches an active shortcut,
                    ' and then only if it is voice enabled.
                    If blnFoundCommandForAllColumn = False Then
                        Continue For
                    End If

                    If CBool(shctShortcut.IsVoiceEnabled) = True Then
                        If shctShortcut.ContainsInsertTextGrammar = False Then
                            ' SecurityElement.Escape replaces <, >, &, double and single quotes
                            ' with XML entities, so a spoken form cannot break the document. For
                            ' example, "A&B" becomes "A&amp;B".
                            strGrammarXML.AppendLine($"<item>{SecurityElement.Escape(shctShortcut.SpokenForm)}</item>")
                        Else
                            ' An insert-text-grammar shortcut gets the fragment returned by
                            ' GetInsertTextGrammarRule instead of a plain item. It is passed the
                            ' same number that the second pass below gives
                            ' GetInsertTextGrammarRuleScope for this shortcut.
                            strGrammarXML.AppendLine(GetInsertTextGrammarRule(shctShortcut.SpokenForm, shctShortcut.WrittenFormITG, intGrammarSortOrder))
                        End If

                        ' Alternates reuse the parent's ContainsInsertTextGrammar flag,
                        ' WrittenFormITG and number, so every alternate of an insert-text shortcut
                        ' shares its parent's rule number.
                        For Each alternate As clsShortcutAlternate In shctShortcut.Alternates
                            If shctShortcut.ContainsInsertTextGrammar = False Then
                                strGrammarXML.AppendLine($"<item>{SecurityElement.Escape(alternate.name)}</item>")
                            Else
                                strGrammarXML.AppendLine(GetInsertTextGrammarRule(alternate.name, shctShortcut.WrittenFormITG, intGrammarSortOrder))
                            End If
                        Next
                    End If
                Next


                ' Dynamic commands are added without the active-application filter used for
                ' shortcuts, and each one is escaped the same way.
                For Each strSpokenForm As String In m_lstDynamicCommandList
                    strGrammarXML.AppendLine($"<item>{SecurityElement.Escape(strSpokenForm)}</item>")
                Next

                'Add Option List Commands
                For Each comboBoxCmd As ComboBoxCommand In m_colOptionBoxCommands
                    ' Option-box spoken forms are also escaped. They are the last alternatives
                    ' placed inside ROOT.
                    strGrammarXML.AppendLine($"<item>{SecurityElement.Escape(comboBoxCmd.SpokenForm)}</item>")
                Next

                ' This closes ROOT's one-of and then the rule itself. Every command item must be
                ' appended before these two lines.
                strGrammarXML.AppendLine("</one-of>")
                strGrammarXML.AppendLine("</rule>")

                ' Both lists are generated on every attempt, even when the select-and-say sections
                ' are left out. The phrase list is built from the word list's
                ' strListOfWordsForPhrases, so the word list has to be generated first.
                Dim wordList As SelectAndSayWordList = SelectAndSayGenerateGrammarWordList(strSelectAndSayText)
                Dim phraseList As SelectAndSayPhraseList = SelectAndSayGenerateGrammarPhrases(wordList.strListOfWordsForPhrases)


                ' PHRASES and WORDS are written as sibling rules after ROOT, under the same flag
                ' that guarded the items referring to them.
                If blnNoSelectAndSayText = False Then
                    strGrammarXML.AppendLine("<!--   DO NOT MODIFY THE LINE BELOW   -->")
                    strGrammarXML.AppendLine("<rule scope=""public"" id=""PHRASES"">")
                    If strSelectAndSayText.Trim <> "" Then
                        strGrammarXML.AppendLine(phraseList.strPhraseListXML)
                    Else
                        strGrammarXML.AppendLine("<one-of>")
                        strGrammarXML.AppendLine("<item>")
                        strGrammarXML.AppendLine("</item>")
                        strGrammarXML.AppendLine("</one-of>")
                    End If
                    strGrammarXML.AppendLine("</rule>")
                    strGrammarXML.AppendLine("<!--   DO NOT MODIFY THE LINE BELOW   -->")
                    strGrammarXML.AppendLine("<rule scope=""public"" id=""WORDS"">")
                    If strSelectAndSayText.Trim <> "" Then
                        strGrammarXML.AppendLine(wordList.strWordListXML)
                    Else
                        strGrammarXML.AppendLine("<one-of>")
                        strGrammarXML.AppendLine("<item>")
                        strGrammarXML.AppendLine("</item>")
                        strGrammarXML.AppendLine("</one-of>")
                    End If
                    strGrammarXML.AppendLine("</rule>")
                End If

                ' The second pass restarts numbering from zero so that it assigns the same
                ' position numbers as the first pass. It defines a rule scope for every
                ' voice-enabled insert-text shortcut, whether or not the first pass matched it to
                ' the active application, and places these rules after PHRASES and WORDS, just
                ' before the grammar closes.
                intGrammarSortOrder = 0
                For Each shctShortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()
                    intGrammarSortOrder = intGrammarSortOrder + 1
                    If CBool(shctShortcut.IsVoiceEnabled) = True Then
                        If shctShortcut.ContainsInsertTextGrammar = True Then
                            strGrammarXML.AppendLine(GetInsertTextGrammarRuleScope(shctShortcut.WrittenFormITG, intGrammarSortOrder))
                        End If
                    End If
                Next

                strGrammarXML.AppendLine("</grammar>")

                ' The whole document becomes one UTF-8 byte array, and its length is the count
                ' written to the body.
                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(strGrammarXML.ToString)

                ' The body must be fully written and the stream closed before GetResponse. The
                ' Finally block closes the stream even if Write throws, and that exception then
                ' reaches the handlers below, where a WebException is retried.
                Dim streamGrammar As System.IO.Stream = request.GetRequestStream
                Try
                    streamGrammar.Write(byteArray, 0, byteArray.Length)
                Finally
                    streamGrammar.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(920818, "Shortcut Command Grammar Sent to Server", MXLOGGING.eTraceType.Warning, eTracingLayers.Logic)

                '---------------------------------
                'End put XML data on body of request
                '---------------------------------

                responseGrammar = CType(request.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(920819,
                                                 $"Shortcut Command Grammar Response from Server:={m_clsUtility.WebResponseStatusCodeToString(responseGrammar.StatusCode)}",
                                                 MXLOGGING.eTraceType.Warning,
                                                 eTracingLayers.Logic)

                ' Only 201 Created counts as success, and its Location header becomes the grammar
                ' URL. HttpWebRequest throws a WebException for error statuses such as 4xx and
                ' 5xx, so the Else branch sees other non-error statuses such as 200, and these end
                ' the call with False without a retry.
                If responseGrammar.StatusCode = HttpStatusCode.Created Then

                    'Set Grammar URL for customer grammar
                    m_strGrammarURLLocation = responseGrammar.Headers.Get("location")
                    streamGrammar = Nothing
                    byteArray = Nothing
                    strGrammarXML = Nothing
                    ' The response is closed and cleared here, so the Finally block finds Nothing
                    ' and does not close it a second time.
                    responseGrammar.Close()
                    responseGrammar = Nothing
                Else
                    responseGrammar.Close()
                    responseGrammar = Nothing
                    m_strGrammarURLLocation = ""
                    m_clsMXLogging.UpdateActivityLog(920820, "Exit", eTraceType.MethodStartEnd, eTracingLayers.Logic)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(920821, $"Select And Say Grammar URL: {m_strGrammarURLLocation}", MXLOGGING.eTraceType.Informational, MXLOGGING.eTracingLayers.Logic)
                m_clsMXLogging.UpdateActivityLog(920822, "Exit", eTraceType.MethodStartEnd, eTracingLayers.Logic)
                Return True
            Catch ex As WebException
                ' Closing the error response releases its connection before the account check or
                ' the next attempt.
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' A TLS channel failure or a 401 is treated as an account problem. The flag stops
                ' all later calls at the top of this method, the event tells the owner, and no
                ' retry is attempted.
                If IsAccountIssue(ex) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If
                ' On the final attempt the failure is reported with True as the first event
                ' argument, which sets it apart from the non-network path below.
                ' m_strGrammarURLLocation was cleared on entry, so it stays empty on every
                ' exception path.
                If bytSaveGrammarAttempt = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(eventID:=920823,
                                                     entryDescription:=$"Network connection issues. All retries failed. {ex.Message.ToString}",
                                                     eventType:=MXLOGGING.eTraceType.Errors,
                                                     addExceptionInfo:=ex)
                    RaiseEvent ShortcutMatchingOnError(True, ex)
                    m_clsMXLogging.UpdateActivityLog(eventID:=920824,
                                                     entryDescription:="Exit",
                                                     eventType:=MXLOGGING.eTraceType.MethodStartEnd)
                    Return False
                Else
                    ' The counter is advanced before the pause and the log entry, so the first
                    ' retry is logged as "attempt 1 of N". Control then leaves the handler through
                    ' Finally and returns to the loop test. With N = 2, attempts 0 and 1 fail and
                    ' retry, and attempt 2 equals N and takes the final-failure branch, giving
                    ' three POSTs in all.
                    bytSaveGrammarAttempt += 1
                    ' Thread.Sleep blocks the calling thread for
                    ' m_intInternetConnectionRetryIntervalMilliseconds, so N retries add N times
                    ' that interval on top of any request timeouts.
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(eventID:=920825,
                                                     entryDescription:=$"Network connection issue. Starting retry attempt {bytSaveGrammarAttempt} of {m_bytInternetConnectionRetryAttempts}",
                                                     eventType:=MXLOGGING.eTraceType.MethodStartEnd)
                End If

                'End check if last attempt
            Catch ex As Exception

                ' Exceptions other than WebException, for example from the grammar-building
                ' helpers, are not retried. They report False as the first event argument and end
                ' the call at once.
                m_clsMXLogging.UpdateActivityLog(eventID:=920826,
                                                 entryDescription:=$"Error occurred while saving select and say grammar. {ex.Message.ToString}",
                                                 eventType:=MXLOGGING.eTraceType.Errors, addExceptionInfo:=ex)
                RaiseEvent ShortcutMatchingOnError(False, ex)
                m_clsMXLogging.UpdateActivityLog(eventID:=920827,
                                                 entryDescription:="Exit",
                                                 eventType:=MXLOGGING.eTraceType.MethodStartEnd)
                Return False
            Finally
                ' Finally runs on every exit from the Try block, including the Return statements,
                ' so the response is released on each path. After the 201 and non-201 branches it
                ' is already Nothing.
                If responseGrammar IsNot Nothing Then responseGrammar.Close()
                responseGrammar = Nothing
                request = Nothing
            End Try
        Loop
        Return False
    End Function

End Class
