Imports System.Net
Imports MXLOGGING

''' <summary>
''' The PELREBEX example: signs in to the dictation service through clsCommunicationInterface, loads the
''' account's settings, substitutions and shortcuts, and prints them.
''' Usage: PELREBEX.Example.exe [user] [password] [base URL] [audio.wav]   (defaults: dictuser Dictate#2024 https://localhost;
''' with a 16 kHz mono WAV file the program also dictates it and prints the text)
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim strUser = If(args.Length > 0, args(0), "dictuser")
        Dim strPassword = If(args.Length > 1, args(1), "Dictate#2024")
        Dim strUrl = If(args.Length > 2, args(2), "https://localhost")
        ' The work folder sits under the temp path and is created if missing. It holds the log,
        ' the copied WAV and its encoded and encrypted forms, and CreateDirectory does nothing
        ' when the folder already exists.
        Dim strWorkDir = Path.Combine(Path.GetTempPath(), "PELREBEX.Example")
        Directory.CreateDirectory(strWorkDir)

        ' Only a base URL on localhost is probed. Answers treats any HTTP reply, even an error
        ' status, as a live server, so the setup script runs only when nothing replies at all.
        If strUrl.StartsWith("https://localhost") AndAlso Not Answers(strUrl) Then StartStandIn()

        Dim clsLog As New clsLogging(strWorkDir)
        Dim clsClient As New clsCommunicationInterface()
        ' If Initialize returns False, the program exits with code 1 before any sign-in is tried.
        If Not clsClient.Initialize(strUrl, 15, strWorkDir, clsLog, 2, 1000) Then
            Console.Error.WriteLine("Initialize failed; see the log in " & strWorkDir)
            Return 1
        End If

        ' Sign in and wait for AuthenticationCompleted.
        Dim evtDone As New ManualResetEvent(False)
        ' The lambda sets atrSignIn on the event's thread. The one ManualResetEvent is reused for
        ' every step below and is Reset before each request.
        Dim atrSignIn As clsCommunicationInterface.AuthenticationResponse
        AddHandler clsClient.AuthenticationCompleted, Sub(r)
                                                          atrSignIn = r
                                                          evtDone.Set()
                                                      End Sub
        clsClient.Authenticate(strUser, strPassword)
        ' This waits at most 120000 ms, which is two minutes. OrElse makes a timeout fail at once,
        ' without testing blnLoginSuccessful.
        If Not evtDone.WaitOne(120000) OrElse Not atrSignIn.blnLoginSuccessful Then
            Console.Error.WriteLine("Sign-in failed: unauthorized={0} disabled={1} locked={2} expired={3} no connection={4}",
                                    atrSignIn.blnUnauthorized, atrSignIn.blnDisabledAccount, atrSignIn.blnLockedFromToManyLoginAttempts,
                                    atrSignIn.blnPasswordExpired, atrSignIn.blnConnectionToHostFailed)
            Return 1
        End If
        Console.WriteLine("Signed in to {0} as {1} (password {2}, server time {3})", strUrl, clsClient.UserID, atrSignIn.strPasswordStrength, clsClient.LocalTimeBasedOnServer)
        Console.WriteLine("Organization: {0} / {1} / {2} / {3}", clsClient.TenantName, clsClient.CompanyName, clsClient.DivisionName, clsClient.GroupName)
        Dim clsRoles = clsClient.UserRoles
        Console.WriteLine("Roles: dictation={0} customeradmin={1} readonly={2} shortcutdesigner={3} transcriber={4}",
                          clsRoles.dictation, clsRoles.customeradmin, clsRoles.readonly, clsRoles.shortcutdesigner, clsRoles.transcriber)

        ' Settings.
        evtDone.Reset()
        Dim blnLoaded As Boolean
        ' Handlers added here stay attached for the rest of the run. blnLoaded is shared with the
        ' substitutions handler, which overwrites it before setting the event.
        AddHandler clsClient.LoadSettingsCompleted, Sub(b, n, e)
                                                        blnLoaded = b
                                                        evtDone.Set()
                                                    End Sub
        clsClient.LoadSettings()
        ' This waits at most 60000 ms, which is one minute. A timeout and a False load flag both
        ' land in the Else branch and only print a message.
        If evtDone.WaitOne(60000) AndAlso blnLoaded Then
            Console.WriteLine("Settings ({0}):", clsClient.ListSettings().Count)
            For Each kvp In clsClient.ListSettings()
                ' Newlines in a value become spaces so that each setting prints on one line.
                Console.WriteLine("  {0} = {1}", kvp.Key, kvp.Value.Replace(vbLf, " "))
            Next
        Else
            Console.Error.WriteLine("Loading the settings failed.")
        End If

        ' Substitutions.
        evtDone.Reset()
        AddHandler clsClient.LoadSubstitutionsCompleted, Sub(b, n, e)
                                                             blnLoaded = b
                                                             evtDone.Set()
                                                         End Sub
        clsClient.LoadSubstitutions()
        If evtDone.WaitOne(60000) AndAlso blnLoaded Then
            Console.WriteLine("Substitutions ({0}):", clsClient.SubstitutionsGet().Count)
            For Each clsEntry In clsClient.SubstitutionsGet()
                Console.WriteLine("  [{0}] {1} -> {2}", clsEntry.Category, clsEntry.SpokenForm, clsEntry.WrittenForm)
            Next
        Else
            Console.Error.WriteLine("Loading the substitutions failed.")
        End If

        ' Shortcuts and their folders.
        If clsClient.LoadShortcutsAndFolders() Then
            Console.WriteLine("Shortcut folders ({0}):", clsClient.ShortcutFoldersGet().Count)
            For Each clsFolder In clsClient.ShortcutFoldersGet()
                Console.WriteLine("  [{0}] {1}", clsFolder.Category, clsFolder.FolderName)
            Next
            Console.WriteLine("Shortcuts ({0}):", clsClient.ShortcutsGet().Count)
            For Each clsShortcut In clsClient.ShortcutsGet()
                Console.WriteLine("  [{0}] {1} -> {2}", clsShortcut.Category, clsShortcut.SpokenForm, clsShortcut.WrittenForm.Replace(vbLf, " "))
            Next
        Else
            Console.Error.WriteLine("Loading the shortcuts failed.")
        End If

        ' Batch dictation of the audio file named on the command line (16 kHz mono 16-bit WAV): encoded to Ogg and
        ' encrypted as a dictation program leaves it, sent, and the recognized text printed.
        If args.Length > 3 Then
            Dim strAudio = Path.Combine(strWorkDir, "dictation.wav")
            ' The source file is copied with overwrite allowed, so a file left by an earlier run
            ' is replaced and the caller's file is never changed.
            File.Copy(args(3), strAudio, True)
            Dim clsCrypto As New clsFileEncryptorDecryptor(clsLog)
            ' OrElse runs the steps in order and stops at the first failure: encode, initialise
            ' the encryptor, then encrypt. The path passed to the encryptor assumes the encoder
            ' writes dictation.ogg next to the WAV.
            If Not New RALDEREN.clsRaldeRen(clsLog).EncodeOGGFile(strAudio) OrElse Not clsCrypto.Initialize() OrElse
               Not clsCrypto.EncryptOrDecryptFile(Path.ChangeExtension(strAudio, ".ogg"), clsFileEncryptorDecryptor.CryptoAction.ActionEncrypt) Then
                Console.Error.WriteLine("The audio file could not be encoded; see the log in " & strWorkDir)
                Return 1
            End If
            clsClient.Topic = "General Medicine"
            clsClient.SetDictationDemographics(New Dictionary(Of String, String))
            evtDone.Reset()
            ' The completion and error handlers set the same event, so the wait below ends on
            ' either outcome.
            AddHandler clsClient.BatchDictationCompleted, Sub(b, strText, id)
                                                              Console.WriteLine("Dictation {0}: {1}", id, strText)
                                                              evtDone.Set()
                                                          End Sub
            AddHandler clsClient.BatchDictationOnError, Sub(b, ex, id)
                                                            Console.Error.WriteLine("Dictation {0} failed: {1}", id, ex.Message)
                                                            evtDone.Set()
                                                        End Sub
            ' The file sent is dictation.ogg.encrypted: ChangeExtension gives the .ogg name and
            ' ".encrypted" is appended to it.
            clsClient.StartBatchDictation(Path.ChangeExtension(strAudio, ".ogg") & ".encrypted", "Example,1", True, "")
            ' This waits at most 300000 ms, which is five minutes.
            If Not evtDone.WaitOne(300000) Then Console.Error.WriteLine("The dictation did not finish.")
            ' The batch worker finishes its clean-up (and logs) just after the completion event; give it a moment before DeInitialize.
            Thread.Sleep(1000)
        End If

        ' The early Return 1 paths leave Main without reaching this call.
        clsClient.DeInitialize()
        Return 0
    End Function

    ''' <summary>True when something answers HTTP at the base URL (any status).</summary>
    Private Function Answers(strUrl As String) As Boolean
        Try
            Dim objRequest = WebRequest.Create(strUrl & "/SCVmcServices/login")
            objRequest.Timeout = 5000
            ' Closing the response releases its connection. Any successful reply counts as an
            ' answer.
            objRequest.GetResponse().Close()
            Return True
        Catch ex As WebException
            ' Error replies such as 404 or 500 carry a Response, so they count as an answer.
            ' Timeouts and refused connections have none.
            Return ex.Response IsNot Nothing
        End Try
    End Function

    ''' <summary>Starts the dictation service stand-in with its setup script (found above this program's folder).</summary>
    Private Sub StartStandIn()
        Dim strDir = AppDomain.CurrentDomain.BaseDirectory
        ' The search starts at the base directory and climbs one level per pass. For example,
        ' "/a/b/bin/" is checked first, then "/a/b", then "/a". At the root GetDirectoryName
        ' returns Nothing, which ends the loop.
        Do Until strDir Is Nothing OrElse File.Exists(Path.Combine(strDir, "stubs/DictationServer/setup.sh"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
        Loop
        ' If the script is never found, nothing is started, and Main carries on against whatever
        ' answers at the URL.
        If strDir Is Nothing Then Return
        Console.WriteLine("Starting the dictation service stand-in ...")
        ' With UseShellExecute False, bash is started directly. WaitForExit blocks until the
        ' script finishes, so the server is set up before sign-in.
        Process.Start(New ProcessStartInfo("bash", Path.Combine(strDir, "stubs/DictationServer/setup.sh")) With {.UseShellExecute = False}).WaitForExit()
    End Sub
End Module
