Imports System.Threading

''' <summary>
''' The dictation service stand-in (stubs/DictationServer) for the tests: its setup script starts it when
''' nothing answers, and SignIn gives a clsCommunicationInterface signed in to it as the program joins one.
''' </summary>
Public Module Service
    ''' <summary>
    ''' Every client signs in to this address, and the sentence model tests expect upload locations
    ''' to start with it.
    ''' </summary>
    Public Const BaseUrl As String = "https://localhost"
    ''' <summary>
    ''' The lock and flag make the setup script run at most once per test process, even when test
    ''' classes run in parallel. The flag is set only after a zero exit code, so a failed start
    ''' throws and the next call tries again.
    ''' </summary>
    Private ReadOnly s_objLock As New Object
    Private s_blnRunning As Boolean

    Public ReadOnly Property Root As String
        Get
            ' This walks up from the test binaries' folder until it reaches the folder holding
            ' DictationClient.sln. The loop's only exit is finding that file.
            Dim strDir = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(strDir, "DictationClient.sln"))
                ' TrimEnd is needed because GetDirectoryName on a path ending in "/" returns the
                ' same folder, which would loop forever.
                strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
            Loop
            Return strDir
        End Get
    End Property

    Public Sub EnsureRunning()
        SyncLock s_objLock
            If s_blnRunning Then Return
            ' The script runs under bash directly, without the shell, and the caller blocks until
            ' it exits.
            Dim objSetup = Process.Start(New ProcessStartInfo("bash", Path.Combine(Root, "stubs/DictationServer/setup.sh")) With {.UseShellExecute = False})
            objSetup.WaitForExit()
            If objSetup.ExitCode <> 0 Then Throw New InvalidOperationException("the dictation service stand-in did not start")
            s_blnRunning = True
        End SyncLock
    End Sub

    ''' <summary>Initializes a new client against the stand-in and signs in; the response is the one AuthenticationCompleted carried.</summary>
    Public Function SignIn(ByVal strUser As String, ByVal strPassword As String, ByRef r_atrResponse As clsCommunicationInterface.AuthenticationResponse, Optional ByVal strApiKey As String = "") As clsCommunicationInterface
        EnsureRunning()
        Dim clsClient As New clsCommunicationInterface()
        Assert.True(clsClient.Initialize(BaseUrl, 15, TestLog.Directory, Logger, 1, 100))
        ' An API key, when given, is set as the bearer token before Authenticate runs. An empty
        ' key leaves the client as Initialize left it.
        If strApiKey <> "" Then clsClient.BearerToken = strApiKey
        Dim evtDone As New ManualResetEvent(False)
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        ' The handler writes to a local rather than to r_atrResponse, because a lambda cannot
        ' capture a ByRef parameter. The local is copied out after the wait.
        Dim delHandler As clsCommunicationInterface.AuthenticationCompletedEventHandler = Sub(r)
                                                                                              atrResponse = r
                                                                                              evtDone.Set()
                                                                                          End Sub
        ' The handler is attached before Authenticate so that a completion raised quickly is not
        ' missed. It is removed afterwards so later sign-ins do not fire it again.
        AddHandler clsClient.AuthenticationCompleted, delHandler
        Assert.True(clsClient.Authenticate(strUser, strPassword))
        Assert.True(evtDone.WaitOne(60000), "AuthenticationCompleted was not raised")
        RemoveHandler clsClient.AuthenticationCompleted, delHandler
        r_atrResponse = atrResponse
        Return clsClient
    End Function

    ''' <summary>
    ''' This overload is for callers that only need a signed-in client: it fails the test unless the
    ''' login succeeded.
    ''' </summary>
    Public Function SignIn(ByVal strUser As String, ByVal strPassword As String) As clsCommunicationInterface
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        Dim clsClient = SignIn(strUser, strPassword, atrResponse)
        Assert.True(atrResponse.blnLoginSuccessful, "sign-in failed")
        Return clsClient
    End Function
End Module
