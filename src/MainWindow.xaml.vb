' Runs a startup window that picks a reachable update server, brings the locally installed program
' builds up to date through CheckSocket, and then starts the newest build's TMain.exe or lets the
' user choose between the current build and a newer pre-release build. Control starts in Loaded
' and passes through DoPingTest to StartUpdate, which runs on whichever thread delivers the first
' successful ping reply or the ping timeout. From there it goes to LauncherUpdateComplete,
' UpdateAllBuilds and one CheckSocket per program id; their completions are counted down before
' ShowBetaOrLaunch decides what to start. A background Timeout loop watches the shared fields
' mLaunchCalled, mNumCompletesRemaining, mFailedConnectShowTryAgain and mTimeoutSinceLastDP, and
' calls Launch if updating stalls. Launch and RunPreRelease share one lock and one flag, so
' neither starts a program once the flag is set, and UI changes made from worker threads go
' through Dispatcher.BeginInvoke.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media

Class MainWindow

    'list for finding most recent live directory
    Dim mPath As String
    ''' <summary>
    ''' Inside GetMax, that method's parameter of the same name hides this field.
    ''' </summary>
    Dim MaxV As Integer = 0
    ''' <summary>
    ''' Program ids are passed to CheckSocket.Go and mapped to a folder by BinRoot and to a progress
    ''' label by ProgressDesc. Ids that neither Select Case names fall back to the Live folder and
    ''' the "program data" label.
    ''' </summary>
    Const progTFLIVE As String = "tfl65784"
    Const progTFBETA As String = "tfb5389"
    Const progTFCT As String = "tfct4523"
    Const progTFDEV As String = "tfd09235"
    Const progTFLAUNCH As String = "tfl14569"

    Const progTCLIVE As String = "tcl56292"
    Const progTCBETA As String = "tcb78390"
    Const progTCCT As String = "tcct76523"
    Const progTCDEV As String = "tcd98774"
    Const progTCLAUNCH As String = "tcl98639"

    ''' <summary>
    ''' In BinRoot these three ids map to the \v16, \v16NewLive and \v16Beta folders.
    ''' </summary>
    Const progTC16LIVE As String = "tcl567392"
    Const progTC16PREREL As String = "tcb095824"
    Const progTC16BETA As String = "tcb587341"

    Dim mAllowDev As Boolean = False
    Dim mIsFirstRun As Boolean = False


    Private WithEvents mSingleSock As CheckSocket

#If TCNext
    ''' <summary>
    ''' With TCNext defined, progID equals progTC16PREREL, so UpdateAllBuilds requests the same id
    ''' twice and ShowBetaOrLaunch compares the same folder with itself.
    ''' </summary>
    Const progID As String = progTC16PREREL '"tcb095824"
#Else
    Const progID As String = progTC16LIVE '"tcl567392"
#End If

    ''' <summary>
    ''' Two endpoints are pinged in parallel, and the first to answer becomes mUseMainIP and
    ''' mUseMainPort. A Server.dat file replaces all of them with one host and port.
    ''' </summary>
    Dim MainIP1 = "203.0.113.10"
    Dim MainPort1 = 80
    Dim MainIP2 = "203.0.113.11"
    Dim MainPort2 = 4502

    ''' <summary>
    ''' Guarded by mPingSync. It is set once, either by the first successful ping reply or by
    ''' PingTimeout, so StartUpdate runs from only one of them.
    ''' </summary>
    Dim mPingSuccess As Boolean = False

    ''' <summary>
    ''' Every CheckSocket connects here. It keeps this default, or the Server.dat value, when no
    ''' ping answers within PingTimeout's wait.
    ''' </summary>
    Dim mUseMainIP = "203.0.113.10"
    Dim mUseMainPort = 80
    Dim mPingSync As New Object
    ''' <summary>
    ''' Timeout keeps waiting while now is before this time. Each status change that SetStatus
    ''' shows, of mSingleSock or a build socket, moves it 10 seconds ahead.
    ''' </summary>
    Dim mTimeoutSinceLastDP As DateTime = DateTime.Now

    ''' <summary>
    ''' SetStatus sets this on the UI thread when a socket reports eFailedConnect. Timeout's worker
    ''' thread polls it, clears it and shows the try-again link.
    ''' </summary>
    Dim mFailedConnectShowTryAgain As Boolean = False
    ''' <summary>
    ''' UpdateAllBuilds raises this to 2 and MultiUpdateComplete counts it down. Timeout stops
    ''' waiting once it reaches 0.
    ''' </summary>
    Dim mNumCompletesRemaining As Integer = 1 ' on launch we expect one complete

    ''' <summary>
    ''' Lets SetStatus pass its socket argument through Dispatcher.BeginInvoke when it is called off
    ''' the UI thread.
    ''' </summary>
    Friend Delegate Sub delSetStatus(ByVal aSock As CheckSocket)

    Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' No qualifying version folder under the v16 folder leaves aMax at version 0, which marks
        ' this as a first run.
        Dim aMax As New ProgramVersion
        Dim DirPath As String = ""
        GetMax(aMax, DirPath, progTC16LIVE)

        mIsFirstRun = aMax.IsVersion0

        stackBeta.Visibility = Windows.Visibility.Collapsed
        Logger.Start(LauncherVersion)

        ' AllowsTransparency must be set before a WPF window is first shown. The window stays
        ' invisible at opacity 0 until MakeVis sets it to 1, so a quick launch never shows it.
        Me.AllowsTransparency = True
        Me.Opacity = 0
        imgMainTC.Visibility = Windows.Visibility.Visible

    End Sub
    Private Sub MainWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Clearing the fixed height and sizing to content lets the window grow or shrink as panels
        ' are shown or collapsed.
        Me.Height = Double.NaN
        Me.SizeToContent = SizeToContent.Height

        Dim aName = Path.GetFileName(Reflection.Assembly.GetEntryAssembly.Location)
        ' A copy whose file name starts with "uu" only replaces the launcher in the parent folder,
        ' then closes, whether or not that worked. It does no update check.
        If aName.StartsWith("uu") Then
            ReplaceOldLauncher()
            DoShutdown()
            Exit Sub
        End If
        ' Everything else in the update flow starts from the ping replies and the ping timeout,
        ' off the UI thread.
        DoPingTest()

    End Sub
    Private Sub DoPingTest()
        ' An optional Server.dat beside the launcher, holding host:port, replaces both endpoints
        ' and the fallback.
        Dim ServerPath = My.Application.Info.DirectoryPath & "\Server.dat"
        ' The file must hold host:port. The text before the first colon becomes the host, and the
        ' text after it is converted with CInt to the port.
        If File.Exists(ServerPath) Then
            Dim aServer = My.Computer.FileSystem.ReadAllText(ServerPath).Trim.Split(":")
            MainIP1 = aServer(0)
            MainIP2 = aServer(0)
            mUseMainIP = aServer(0)
            MainPort1 = CInt(aServer(1))
            MainPort2 = MainPort1
            mUseMainPort = MainPort1
        End If
        Dim P1 = New PingTest
        Dim P2 = New PingTest

        ' Both pings report through PingTestIn, possibly on different threads at the same time,
        ' which is why that method takes mPingSync.
        P1.Go(MainIP1, MainPort1, AddressOf PingTestIn)
        P2.Go(MainIP2, MainPort2, AddressOf PingTestIn)
        Logger.AddLog("Pings Sent")
        ' Runs on the thread pool so that its sleeps do not block the UI thread.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          PingTimeout()
                                                      End Sub)
    End Sub
    Private Sub PingTestIn(ByVal Success As Boolean, ByVal aIP As String, ByVal aPort As Integer)

        Logger.AddLog("Ping Reply " & Success.ToString & " " & aIP & " " & aPort.ToString)


        ' Failed replies are only logged. If both endpoints fail, PingTimeout eventually starts
        ' the update with the default endpoint.
        If Success Then
            SyncLock mPingSync
                ' Only the first success records its endpoint and starts the update. A second,
                ' later success finds the flag already set and does nothing.
                If Not mPingSuccess Then
                    mPingSuccess = True
                    mUseMainIP = aIP
                    mUseMainPort = aPort
                    StartUpdate()

                End If
            End SyncLock

        End If


    End Sub
    ''' <summary>
    ''' Waits 300 ms, then reveals the window if no ping has succeeded. After 10 more seconds with
    ''' no success, it claims mPingSuccess itself and starts the update with the current default
    ''' endpoint. A reply that arrives after that is ignored.
    ''' </summary>
    Private Sub PingTimeout()
        Thread.Sleep(300)

        SyncLock mPingSync
            If mPingSuccess Then
                Exit Sub
            End If
        End SyncLock
        MakeVis()

        Thread.Sleep(TimeSpan.FromSeconds(10))
        SyncLock mPingSync
            If Not mPingSuccess Then
                mPingSuccess = True
                StartUpdate()
            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Called from the winning ping reply, from PingTimeout, or from the try-again link, so it can
    ''' run on a worker thread or on the UI thread.
    ''' </summary>
    Private Sub StartUpdate()
        If IsLauncher() Then

            Dim DevPath = My.Application.Info.DirectoryPath & "\Dev.dat"
            If File.Exists(DevPath) Then
                ' Dev builds are listed only when Dev.dat exists and its whole text equals the
                ' literal here.
                mAllowDev = My.Computer.FileSystem.ReadAllText(DevPath) = "12Dev98"
            End If

            MakeVis()

            Dim aMax As New ProgramVersion
            Dim aSock As New CheckSocket
            AddHandler aSock.Complete, AddressOf LauncherUpdateComplete
            Dim aLaunchVersion = LauncherVersion()
            aSock.Go(progID, aMax, aLaunchVersion, True, False, mUseMainIP, mUseMainPort, "new launcher")

        Else
            ' the aim is to launch a new version as soon as we know that 
            ' there is one and only have to wait for an update that is not needed
            ' to launch on the event of a timemout
            Logger.AddLog("Requesting Launcher")
            Dim aMax As New ProgramVersion
            Dim aSock As New CheckSocket
            AddHandler aSock.Complete, AddressOf LauncherUpdateComplete
            ' Assigning to the WithEvents field connects mSingleSock_StatusChanged, so this
            ' socket's progress goes through SetStatus without an AddHandler.
            mSingleSock = aSock

            Dim aLaunchVersion = LauncherVersion()

            ' The watchdog starts before Go. A socket that finishes or fails quickly is still
            ' covered by the 60-second window.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                              Timeout()
                                                          End Sub)

            Logger.AddLog("Connecting 1")
            aSock.Go(progID, aMax, aLaunchVersion, True, False, mUseMainIP, mUseMainPort, "new version")


        End If
    End Sub
    ''' <summary>
    ''' Runs on a worker thread and ends the wait in one of four ways. It returns quietly when a
    ''' launch or shutdown was already called or when all build updates are complete. It returns
    ''' after showing try-again on a failed connect. Otherwise it calls Launch once the time runs
    ''' out.
    ''' </summary>
    Private Sub Timeout()
        Dim aStop As New Nullable(Of Date)
        If Not IsLauncher() Then
            ' if version 0 then ignore the stop because until you get the launcher you wont know
            ' what program version you have installed and choose a launcher
            Dim aVersionCheck As New ProgramVersion
            Dim aDir As String = ""
            GetMax(aVersionCheck, aDir, progID)
            ' The skip link is offered after 30 seconds only when some version is already
            ' installed, because otherwise there would be nothing to skip to.
            If Not aVersionCheck.IsVersion0 Then
                aStop = DateTime.Now.AddSeconds(30)
            End If
        End If
        System.Threading.Thread.Sleep(TimeSpan.FromSeconds(0.3))
        MakeVis()
        Dim aSecToCheck = DateTime.Now.AddSeconds(60)
        ' The loop lasts at least 60 seconds, and longer while socket status keeps changing. For
        ' example, a last status change at 75 s sets the deadline to 85 s, so Launch runs about
        ' then.
        While DateTime.Now < aSecToCheck OrElse DateTime.Now < mTimeoutSinceLastDP
            System.Threading.Thread.Sleep(TimeSpan.FromSeconds(0.1))

            If mLaunchCalled Then Exit Sub

            If mNumCompletesRemaining = 0 Then
                Exit Sub
            End If

            ' Once 30 seconds have passed, this queues ShowSkipLink on every 100 ms pass.
            ' Repeating it only sets the same visibility again.
            If aStop IsNot Nothing AndAlso aStop.Value < DateTime.Now Then
                ShowSkipLink()
            End If

            If mFailedConnectShowTryAgain Then
                mFailedConnectShowTryAgain = False
                ShowFailedConnect()
                Exit Sub
            End If
        End While
        Logger.AddLog("Timeout ")
        Launch()
    End Sub
    ''' <summary>
    ''' Can be called from any worker thread; it re-posts itself to the dispatcher and then makes
    ''' the window opaque.
    ''' </summary>
    Private Sub MakeVis()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf MakeVis))
            Exit Sub
        End If
        If IsLauncher() Then
            UpdateBuildList()
        End If
        Me.Opacity = 1

    End Sub
    Private Sub ShowFailedConnect()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf ShowFailedConnect))
            Exit Sub
        End If

        Dim aMax As New ProgramVersion
        Dim aPath = ""
        GetMax(aMax, aPath, progID)
        ' Skipping needs an installed build to start, so without one only the try-again link
        ' appears.
        If Not aMax.IsVersion0 Then
            linkSkip.Visibility = Windows.Visibility.Visible
        End If
        linkTryAgain.Visibility = Windows.Visibility.Visible
    End Sub

    Private mLaunchCalled As Boolean = False
    Private mLaunchSync As New Object
    ''' <summary>
    ''' Detaches itself so that a socket completing more than once triggers it only once.
    ''' </summary>
    Private Sub UpdateComplete(ByVal Sender As CheckSocket, ByVal CloseNow As Boolean)
        RemoveHandler Sender.Complete, AddressOf UpdateComplete
        Logger.AddLog("Complete doClose=" & CloseNow.ToString)
        If CloseNow Then
            ' The flag is set before shutting down so that the Timeout loop exits and no later
            ' Launch starts the program.
            mLaunchCalled = True
            DoShutdown()
        Else
            Launch()
        End If
    End Sub
    ''' <summary>
    ''' Starts TMain.exe from the highest version folder for progID and shuts down. The lock and
    ''' flag make only the first caller act. When no version folder exists, nothing starts, and the
    ''' flag still blocks every later Launch or RunPreRelease call.
    ''' </summary>
    Private Sub Launch()
        SyncLock mLaunchSync
            If mLaunchCalled Then
                Exit Sub
            End If
            mLaunchCalled = True

            Dim aMax As New ProgramVersion
            Dim aPath = ""
            GetMax(aMax, aPath, progID)
            If Not String.IsNullOrEmpty(aPath) Then
                Logger.AddLog("Starting " & aPath & "\TMain.exe")
                LaunchIt(aPath & "\TMain.exe")
            Else
                Logger.AddLog("Launching no file")
            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' A CloseNow result shuts the window without launching. Any other result moves on to updating
    ''' the program builds.
    ''' </summary>
    Private Sub LauncherUpdateComplete(ByVal Sender As CheckSocket, ByVal CloseNow As Boolean)
        RemoveHandler Sender.Complete, AddressOf LauncherUpdateComplete
        If CloseNow Then
            mLaunchCalled = True
            DoShutdown()
        Else
            UpdateAllBuilds()
        End If
    End Sub
    ''' <summary>
    ''' The count must be set before either socket can complete, or an early completion could
    ''' decrement the older value and call ShowBetaOrLaunch too soon.
    ''' </summary>
    Private Sub UpdateAllBuilds()
        mNumCompletesRemaining = 2
        AddBinUpdate(progID)
        AddBinUpdate(progTC16PREREL)
    End Sub
    ''' <summary>
    ''' Sends the highest installed version for the id, or an empty one if none is installed, so the
    ''' server side of CheckSocket can compare it. Its status changes feed SetStatus, which shows
    ''' one progress row per socket.
    ''' </summary>
    Private Sub AddBinUpdate(ByVal aProgID As String)
        Dim aMax As New ProgramVersion
        Dim aPath = ""
        GetMax(aMax, aPath, aProgID)

        Dim aSock As New CheckSocket
        AddHandler aSock.Complete, AddressOf MultiUpdateComplete
        AddHandler aSock.StatusChanged, AddressOf SetStatus

        Dim aLaunchVersion = LauncherVersion()

        ' ProgressDesc supplies the label, and the id decides the target folder through BinRoot.
        aSock.Go(aProgID, aMax, aLaunchVersion, False, True, mUseMainIP, mUseMainPort, ProgressDesc(aProgID))


    End Sub
    Private Sub MultiUpdateComplete(ByVal Sender As CheckSocket, ByVal CloseNow As Boolean)
        RemoveHandler Sender.Complete, AddressOf MultiUpdateComplete
        ' The sockets can complete on different threads, so the atomic decrement ensures that
        ' exactly the one reaching zero calls ShowBetaOrLaunch.
        If Interlocked.Decrement(mNumCompletesRemaining) = 0 Then
            ShowBetaOrLaunch()
        End If
    End Sub
    ''' <summary>
    ''' Replaces the splash panel with a freshly built list of BuildButton controls, one for each
    ''' build folder found.
    ''' </summary>
    Private Sub UpdateBuildList()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateBuildList))
            Exit Sub
        End If
        stackSplash.Visibility = Windows.Visibility.Collapsed
        borderMulti.Visibility = Windows.Visibility.Visible
        stackItems.Children.Clear()

        For Each aItem In GetAllBuilds()
            Dim aButton = New BuildButton(aItem)
            stackItems.Children.Add(aButton)
        Next
    End Sub
    ''' <summary>
    ''' Collects builds from the Beta, CT, optional Dev and Live folders under the application
    ''' folder, then sorts them with BuildItem.Sorter. No duplicate filtering is asked for, so one
    ''' version in two folders appears twice.
    ''' </summary>
    Private Function GetAllBuilds() As List(Of BuildItem)
        Dim aRet As New List(Of BuildItem)
        Dim aDir As String = My.Application.Info.DirectoryPath

        AddBuildsFromPath(aDir & "\Beta", "Beta", aRet)
        AddBuildsFromPath(aDir & "\CT", "CT", aRet)
        If mAllowDev Then
            AddBuildsFromPath(aDir & "\Dev", "Dev", aRet)
        End If
        AddBuildsFromPath(aDir & "\Live", "Live", aRet)

        aRet.Sort(New BuildItem.Sorter)

        Return aRet

    End Function
    Private Sub AddBuildsFromPath(ByVal aPath As String, ByVal aType As String, ByVal AddTo As List(Of BuildItem), Optional ByVal OnlyIfNotExists As Boolean = False)
        ' A failed create is swallowed, and GetDirectories below then throws for the missing
        ' folder.
        If Not System.IO.Directory.Exists(aPath) Then
            Try
                System.IO.Directory.CreateDirectory(aPath)

            Catch ex As Exception

            End Try
        End If

        Dim aItemDirs = System.IO.Directory.GetDirectories(aPath)

        For Each aDir In aItemDirs

            Dim aDirInfo = New DirectoryInfo(aDir)
            Dim aSplit = aDirInfo.Name.Split(".")
            If aSplit.Count = 4 AndAlso _
                IsNumeric(aSplit(0)) AndAlso _
                IsNumeric(aSplit(1)) AndAlso _
                IsNumeric(aSplit(2)) AndAlso _
                IsNumeric(aSplit(3)) Then

                Dim aVersion = New ProgramVersion(aSplit(0), aSplit(1), aSplit(2), aSplit(3))

                Dim aItem = New BuildItem
                aItem.aType = aType
                aItem.aVersion = aVersion
                aItem.path = aDir
                Dim aEXEPath = aDir & "\TMain.exe"
                ' When TMain.exe is missing or unreadable, aDate keeps its default value and the
                ' build is still listed.
                Try
                    aItem.aDate = New IO.FileInfo(aEXEPath).CreationTime
                Catch ex As Exception
                End Try

                Dim aDup As Boolean = False
                ' With OnlyIfNotExists, a version already in the list is skipped whatever folder
                ' type it came from.
                If OnlyIfNotExists Then
                    For Each aCheck In AddTo
                        If aCheck.aVersion = aVersion Then
                            aDup = True
                            Exit For
                        End If
                    Next
                End If
                If Not aDup Then
                    AddTo.Add(aItem)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Decides what to start once both build updates are done. If the pre-release build is newer
    ''' than the current one, a remembered choice from StartSettings.dat either launches the chosen
    ''' build or, when the current version has moved past the version saved with that choice, the
    ''' two-version choice panel is shown.
    ''' </summary>
    Private Sub ShowBetaOrLaunch()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf ShowBetaOrLaunch))
            Exit Sub
        End If

        stackProg.Visibility = Windows.Visibility.Collapsed

        Dim aCurrent As New ProgramVersion
        Dim aCurrPath = ""
        GetMax(aCurrent, aCurrPath, progID)

        Dim aNew As New ProgramVersion
        Dim aNewPath As String = ""
        GetMax(aNew, aNewPath, progTC16PREREL)

        ' When nothing newer is installed in the pre-release folder, the current build starts with
        ' no question asked.
        If aCurrent < aNew Then
            Dim aBeta As Boolean
            If mIsFirstRun Then

            End If
            ' aBeta stays False unless the settings file holds a saved choice, so a missing or
            ' unreadable file leads to the plain Launch branch unless the version check shows the
            ' panel.
            Dim aMax = MaxNeverAsk(aBeta)
            If aCurrent > aMax Then


                MakeVis()
                stackStatus.Visibility = Windows.Visibility.Collapsed
                stackBeta.Visibility = Windows.Visibility.Visible
                linkCurrentVersion.Text = "Version " & aCurrent.ToString
                linkNewVersion.Text = "Version " & aNew.ToString
            ElseIf aBeta Then
                RunPreRelease()
            Else
                Launch()
            End If

        Else
            Launch()
        End If
    End Sub
    ''' <summary>
    ''' Returns the rep subfolder of the application folder, creating the folder and subfolder if
    ''' needed.
    ''' </summary>
    Friend Shared Function UpdateYourselfRoot() As String
        Dim aDir As String = My.Application.Info.DirectoryPath
        If Not Directory.Exists(aDir) Then
            Directory.CreateDirectory(aDir)
        End If
        aDir = aDir & "\rep"
        If Not Directory.Exists(aDir) Then
            Directory.CreateDirectory(aDir)
        End If
        Return aDir
    End Function
    ''' <summary>
    ''' Maps a program id to its install subfolder under the application folder, with unknown ids
    ''' going to \Live, and creates the folder so that callers can enumerate it at once.
    ''' </summary>
    Friend Shared Function BinRoot(ByVal aProgID As String) As String
        Dim aDir As String = My.Application.Info.DirectoryPath
        If Not Directory.Exists(aDir) Then
            Directory.CreateDirectory(aDir)
        End If

        Dim aTyPath = "\Live"
        Select Case aProgID
            Case progTFBETA
                aTyPath = "\Beta"
            Case progTFCT
                aTyPath = "\CT"
            Case progTFDEV
                aTyPath = "\Dev"
            Case progTFLAUNCH
                aTyPath = "\Launch"
            Case progTFLIVE
                aTyPath = "\Live"


            Case progTCBETA
                aTyPath = "\Beta"
            Case progTCCT
                aTyPath = "\CT"
            Case progTCDEV
                aTyPath = "\Dev"
            Case progTCLAUNCH
                aTyPath = "\Launch"
            Case progTCLIVE
                aTyPath = "\Live"

            Case progTC16LIVE
                aTyPath = "\v16"
            Case progTC16BETA
                aTyPath = "\v16Beta"
            Case progTC16PREREL
                aTyPath = "\v16NewLive"

        End Select
        aDir = aDir & aTyPath

        If Not Directory.Exists(aDir) Then
            Directory.CreateDirectory(aDir)
        End If
        Return aDir
    End Function
    ''' <summary>
    ''' Gives the progress label for an id; any id not listed gets "program data".
    ''' </summary>
    Friend Shared Function ProgressDesc(ByVal aProgID As String) As String
        Dim aRet As String = "program data"
        Select Case aProgID
            Case progTFBETA
                aRet = "new beta"
            Case progTFCT
                aRet = "new CT"
            Case progTFDEV
                aRet = "new Dev"
            Case progTFLIVE
                aRet = "program data"


            Case progTCBETA
                aRet = "new beta"
            Case progTCCT
                aRet = "new CT"
            Case progTCDEV
                aRet = "new dev"
            Case progTCLIVE
                aRet = "program data"

            Case progTC16LIVE
                aRet = "program data"
            Case progTC16BETA
                aRet = "new beta"
            Case progTC16PREREL
                aRet = "program data"

        End Select
        Return aRet

    End Function
    ''' <summary>
    ''' Returns a fixed False, which selects the non-launcher branches in StartUpdate, Timeout,
    ''' MakeVis and SetStatus.
    ''' </summary>
    Friend Shared Function IsLauncher() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Scans BinRoot(ProgID) for four-part numeric folder names and keeps the one ProgramVersion's
    ''' &gt; operator ranks highest. The incoming MaxV is the starting floor, and a tie keeps the
    ''' earlier folder. aDirPath is left as passed when nothing beats the floor, and callers treat
    ''' an empty path as nothing installed. As a side effect it overwrites mPath.
    ''' </summary>
    Private Sub GetMax(ByRef MaxV As ProgramVersion, ByRef aDirPath As String, ByVal ProgID As String)


        ' BinRoot creates the folder if it is missing, so GetDirectories below always has a folder
        ' to read.
        mPath = BinRoot(ProgID)

        For Each aDir In System.IO.Directory.GetDirectories(mPath)

            Dim aDirInfo = New DirectoryInfo(aDir)
            Dim aSplit = aDirInfo.Name.Split(".")
            If aSplit.Count = 4 AndAlso _
                IsNumeric(aSplit(0)) AndAlso _
                IsNumeric(aSplit(1)) AndAlso _
                IsNumeric(aSplit(2)) AndAlso _
                IsNumeric(aSplit(3)) Then

                Dim aVersion = New ProgramVersion(aSplit(0), aSplit(1), aSplit(2), aSplit(3))
                If aVersion > MaxV Then
                    MaxV = aVersion
                    aDirPath = aDir


                End If
            End If
        Next

    End Sub
    Private Sub VersionInfo(ByVal aEXEPath As String)
        Dim i As FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(aEXEPath)
        Dim aFullVersion As String = i.ProductVersion
    End Sub
    ''' <summary>
    ''' Builds a ProgramVersion from this assembly's four-part version, which is sent with every
    ''' update request.
    ''' </summary>
    Private Function LauncherVersion() As ProgramVersion
        Dim aVersion As Version = My.Application.Info.Version
        Dim aRet = New ProgramVersion(aVersion.Major, aVersion.Minor, aVersion.Build, aVersion.Revision)
        Return aRet
    End Function
    ''' <summary>
    ''' The "FromLauncher" argument is passed to the started program, and the launcher then closes.
    ''' </summary>
    Private Sub LaunchIt(ByVal aPath As String)


        Process.Start(aPath, "FromLauncher")
        DoShutdown()


    End Sub
    ''' <summary>
    ''' Marshals onto the UI thread, because Application.Shutdown must be called there.
    ''' </summary>
    Private Sub DoShutdown()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf DoShutdown))
            Exit Sub
        End If
        ' CheckSocket.WaitForOKToClose is called first, so whatever it waits on finishes before
        ' the application ends.
        WaitForZipsToShutdown()

    End Sub
    ''' <summary>
    ''' Installs this copy as the launcher in the parent folder. The target is the file named like
    ''' this one minus its first two characters, so "uuStart.exe" replaces "Start.exe". The old file
    ''' is renamed to .old, this file is moved into its place, and the new launcher is started; if
    ''' the move fails, the old file is renamed back.
    ''' </summary>
    Private Sub ReplaceOldLauncher()

        Dim aThisDir As New DirectoryInfo(My.Application.Info.DirectoryPath)
        Dim aCurrentName = Path.GetFileName(Reflection.Assembly.GetEntryAssembly.Location)

        Dim aExistingLauncher As System.IO.FileInfo = Nothing
        For Each aFile In aThisDir.Parent.GetFiles
            If aFile.Name = aCurrentName.Substring(2) Then
                aExistingLauncher = aFile
                Exit For
            End If
        Next
        Try
            ' A leftover .old file from an earlier replacement would block the rename below, so it
            ' is deleted first. Errors are only logged.
            If My.Computer.FileSystem.FileExists(aExistingLauncher.FullName & ".old") Then
                My.Computer.FileSystem.DeleteFile(aExistingLauncher.FullName & ".old")
            End If
        Catch ex As Exception
            Logger.AddLog("Repl err 1 " & ex.ToString)
        End Try

        If aExistingLauncher IsNot Nothing Then

            Dim aOriginalName = aExistingLauncher.FullName
            Dim aDone As Boolean = False
            Dim aEndTime As DateTime = DateTime.Now.AddSeconds(10)
            ' Retries every 50 ms for up to 10 seconds, allowing for the old launcher still
            ' holding its file, and gives up with nothing changed if the time runs out.
            While Not aDone AndAlso DateTime.Now < aEndTime
                Try
                    System.Threading.Thread.Sleep(50)
                    aExistingLauncher.MoveTo(aExistingLauncher.FullName & ".old")
                    aDone = True
                Catch ex As Exception
                    Logger.AddLog("Repl err 2 " & ex.ToString)

                End Try
            End While
            If Not aDone Then
                Exit Sub
            End If
            'We need a lock on existingLauncher?

            aDone = False
            aEndTime = DateTime.Now.AddSeconds(10)
            Dim aCurrentFile = New System.IO.FileInfo(Reflection.Assembly.GetEntryAssembly.Location)
            While Not aDone AndAlso DateTime.Now < aEndTime
                Try
                    System.Threading.Thread.Sleep(50)
                    aCurrentFile.MoveTo(aThisDir.Parent.FullName & "\" & aCurrentName.Substring(2))
                    aDone = True
                Catch ex As Exception
                    Logger.AddLog("Repl err 3 " & ex.ToString)
                End Try
            End While
            ' When this copy could not be moved, renaming the .old file back leaves the parent
            ' folder with its original launcher.
            If Not aDone Then
                If My.Computer.FileSystem.FileExists(aOriginalName & ".old") Then
                    Try
                        aExistingLauncher.MoveTo(aOriginalName)
                    Catch ex As Exception
                        Logger.AddLog("Repl err 4 " & ex.ToString)
                    End Try
                End If
            Else
                Process.Start(aThisDir.Parent.FullName & "\" & aCurrentName.Substring(2))
                ' The flag is set before shutting down so that no Launch call can start the
                ' program as well.
                mLaunchCalled = True
                DoShutdown()

            End If
        End If

    End Sub
    Private Sub WaitForZipsToShutdown()

        CheckSocket.WaitForOKToClose()
        System.Windows.Application.Current.Shutdown()

    End Sub
    ''' <summary>
    ''' Raised through the WithEvents field for the first update socket only. The build sockets
    ''' reach SetStatus through AddHandler instead.
    ''' </summary>
    Private Sub mSingleSock_StatusChanged() Handles mSingleSock.StatusChanged
        SetStatus(mSingleSock)
    End Sub

    ''' <summary>
    ''' Holds one progress row per socket; it is touched only on the UI thread.
    ''' </summary>
    Private mCurrentProgs As New Dictionary(Of CheckSocket, ctrlProgressStatus)
    ''' <summary>
    ''' Empties the progress rows before a retry so that rows from failed sockets do not remain.
    ''' </summary>
    Private Sub ClearStatus()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf ClearStatus))
            Exit Sub
        End If
        mCurrentProgs.Clear()
        stackProg.Children.Clear()
    End Sub
    ''' <summary>
    ''' Each call pushes the Timeout deadline 10 seconds ahead. A completed socket loses its row and
    ''' its handler, and any other status creates the socket's row on first sight and refreshes it.
    ''' </summary>
    Private Sub SetStatus(ByVal aSock As CheckSocket)
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New delSetStatus(AddressOf SetStatus), aSock)
            Exit Sub
        End If
        mTimeoutSinceLastDP = DateTime.Now.AddSeconds(10)

        Dim aProgress As ctrlProgressStatus = Nothing
        If aSock.mStatus = CheckSocket.eStatus.eFailedConnect AndAlso Not IsLauncher() Then
            mFailedConnectShowTryAgain = True
        End If
        Select Case aSock.mStatus
            Case CheckSocket.eStatus.eComplete
                If mCurrentProgs.TryGetValue(aSock, aProgress) Then
                    stackProg.Children.Remove(aProgress)
                    mCurrentProgs.Remove(aSock)
                    RemoveHandler aSock.StatusChanged, AddressOf SetStatus
                End If

            Case Else

                If Not mCurrentProgs.TryGetValue(aSock, aProgress) Then
                    aProgress = New ctrlProgressStatus
                    mCurrentProgs(aSock) = aProgress
                    stackProg.Children.Add(aProgress)
                End If
                aProgress.Update(aSock)

        End Select

    End Sub
    ''' <summary>
    ''' Closes without starting any build. The click runs on the UI thread, so no marshalling is
    ''' needed.
    ''' </summary>
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        WaitForZipsToShutdown()

    End Sub

    Private Sub ShowSkipLink()
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf ShowSkipLink))
            Exit Sub
        End If
        linkSkip.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub linkSkip_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkSkip.MouseEnter
        linkSkip.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub linkSkip_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkSkip.MouseLeave
        linkSkip.TextDecorations = Nothing
    End Sub
    Private Sub linkSkip_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles linkSkip.MouseLeftButtonDown
        ' ClickCount < 2 ignores the second press of a double-click so that the action runs once.
        If e.ClickCount < 2 Then
            Logger.AddLog("Skipped ")
            linkSkip.Visibility = Windows.Visibility.Collapsed
            linkTryAgain.Visibility = Windows.Visibility.Collapsed
            ' Launch's flag keeps this from starting a second program if Timeout or
            ' ShowBetaOrLaunch already launched.
            Launch()
        End If
    End Sub

    Private Sub linkTryAgain_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkTryAgain.MouseEnter
        linkTryAgain.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub linkTryAgain_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkTryAgain.MouseLeave
        linkTryAgain.TextDecorations = Nothing
    End Sub
    Private Sub linkTryAgain_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles linkTryAgain.MouseLeftButtonDown
        If e.ClickCount < 2 Then
            Logger.AddLog("Retry ")
            linkSkip.Visibility = Windows.Visibility.Collapsed
            linkTryAgain.Visibility = Windows.Visibility.Collapsed
            ClearStatus()
            ' Starts a new socket and a new Timeout watcher with the endpoint already chosen. The
            ' pings are not repeated.
            StartUpdate()
        End If
    End Sub
    Private Sub linkWhatsNew_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles linkWhatsNew.MouseEnter
        linkWhatsNew.TextDecorations = TextDecorations.Underline
        linkWhatsNew.Foreground = Brushes.Gainsboro
    End Sub

    Private Sub linkWhatsNew_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles linkWhatsNew.MouseLeave
        linkWhatsNew.TextDecorations = Nothing
        linkWhatsNew.Foreground = Brushes.LightGray
    End Sub

    ''' <summary>
    ''' Opens the what's-new web page with the system's default handler for the address.
    ''' </summary>
    Private Sub linkWhatsNew_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles linkWhatsNew.MouseLeftButtonDown
        If e.ClickCount < 2 Then
            Process.Start("http://www.vendor.example/features/whatsnew")
        End If
    End Sub

    Private Sub linkCurrentVersion_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkCurrentVersion.MouseEnter
        linkCurrentVersion.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub linkCurrentVersion_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkCurrentVersion.MouseLeave
        linkCurrentVersion.TextDecorations = Nothing
    End Sub
    Private Sub linkCurrentVersion_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles linkCurrentVersion.MouseLeftButtonDown
        If e.ClickCount < 2 Then
            ' IsChecked is a nullable Boolean; an unset value counts as not checked here.
            If chkRemember.IsChecked Then
                ' Saving False records the current build as the remembered choice, which
                ' ShowBetaOrLaunch honours until a newer current version appears.
                SetToNeverAsk(False)
            End If
            Launch()
        End If
    End Sub
    Private Sub linkNewVersion_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkNewVersion.MouseEnter
        linkNewVersion.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub linkNewVersion_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles linkNewVersion.MouseLeave
        linkNewVersion.TextDecorations = Nothing
    End Sub
    Private Sub linkNewVersion_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles linkNewVersion.MouseLeftButtonDown
        If e.ClickCount < 2 Then
            If chkRemember.IsChecked Then
                SetToNeverAsk(True)
            End If
            RunPreRelease()


        End If
    End Sub
    ''' <summary>
    ''' Writes StartSettings.dat as the serialized highest v16 live version followed by one Boolean,
    ''' replacing any earlier file. Any error is swallowed, so a failed write only means the user is
    ''' asked again.
    ''' </summary>
    Private Sub SetToNeverAsk(ByVal IsBeta As Boolean)
        Try
            Dim aSettingsPath = My.Application.Info.DirectoryPath & "\StartSettings.dat"
            Dim aMax As New ProgramVersion
            Dim aDirPath As String = ""
            GetMax(aMax, aDirPath, progTC16LIVE)
            Using aBS As New MemoryStream
                Using aBW = New BinaryWriter(aBS)
                    aBW.Write(aMax.toBytes)
                    aBW.Write(IsBeta)
                    My.Computer.FileSystem.WriteAllBytes(aSettingsPath, aBS.ToArray, False)
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads back what SetToNeverAsk wrote. A file that ends right after the version yields a new
    ''' ProgramVersion and leaves IsBeta unchanged, and on a read error aRet is returned as it
    ''' stood.
    ''' </summary>
    Private Function MaxNeverAsk(ByRef IsBeta As Boolean) As ProgramVersion
        Dim aRet As New ProgramVersion
        Try
            Dim aSettingsPath = My.Application.Info.DirectoryPath & "\StartSettings.dat"
            If File.Exists(aSettingsPath) Then
                Dim aBytes As Byte() = My.Computer.FileSystem.ReadAllBytes(aSettingsPath)
                Using aBS As New MemoryStream(aBytes)
                    Using aBR = New BinaryReader(aBS)
                        aRet.FromStream(aBR)
                        If aBS.Position < aBS.Length Then
                            IsBeta = aBR.ReadBoolean
                        Else
                            Return New ProgramVersion
                        End If
                    End Using
                End Using
            End If
        Catch ex As Exception

        End Try
        Return aRet
    End Function
    ''' <summary>
    ''' Same as Launch but starts the highest build in the pre-release folder. Sharing mLaunchSync
    ''' and mLaunchCalled with Launch means that only one of the two ever starts a program.
    ''' </summary>
    Private Sub RunPreRelease()
        SyncLock mLaunchSync
            If mLaunchCalled Then
                Exit Sub
            End If
            mLaunchCalled = True

            Dim aMax As New ProgramVersion
            Dim aPath = ""
            GetMax(aMax, aPath, progTC16PREREL)
            If Not String.IsNullOrEmpty(aPath) Then
                Logger.AddLog("Starting " & aPath & "\TMain.exe")
                LaunchIt(aPath & "\TMain.exe")
            Else
                Logger.AddLog("Launching no file")
            End If
        End SyncLock
    End Sub
End Class
