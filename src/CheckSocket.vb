Imports System.IO

''' <summary>
''' Drives one update check: it connects, pings, sends one request after the ping reply, then hands
''' the response to a thread-pool worker that unpacks it and raises Complete and StatusChanged.
''' </summary>
Class CheckSocket
    Inherits BasicAtlasSocket
    ''' <summary>
    ''' These are sub-type codes carried under MyMainMessageType, and DataPackageIn acts only on the
    ''' response code.
    ''' </summary>
    Private Enum MessageType As Byte
        GetWindowsUpdate = 120
        GetWindowsUpdateResp = 121
    End Enum
    ''' <summary>
    ''' The outgoing request is stamped with this main type, and incoming packages must carry it
    ''' before their sub-type is examined.
    ''' </summary>
    Friend Shared MyMainMessageType As Integer = 1
    Private mProgramID As String
    Private mMaxVersion As ProgramVersion
    Private mLauncherVersion As ProgramVersion
    Private mAllowLauncher As Boolean = True
    Private mAllowProgram As Boolean = True
    Private mProgIDDesc As String = "new version"
    ''' <summary>
    ''' Stays 0 unless TryGetContactID finds a numeric file name, and is sent as the final Int32 of
    ''' the request.
    ''' </summary>
    Private mContactID As Integer = 0
    Public Event Complete(ByVal Sender As CheckSocket, ByVal CloseNow As Boolean)
    ''' <summary>
    ''' The first byte of a response payload, which selects how GetWindowsUpdateResp reads the rest.
    ''' </summary>
    Private Enum eUpdateType As Byte
        eNoUpdate = 0
        eUpdate = 1
        eRunExe = 2
        eUpdateV2 = 3
    End Enum
    Public Enum eStatus As Integer
        eConnecting
        eConnected
        eTransferring
        eUnzipping
        eComplete
        eFailedConnect
    End Enum
    ''' <summary>
    ''' ctrlProgressStatus reads this directly, and every assignment in this class is followed by a
    ''' StatusChanged event.
    ''' </summary>
    Friend mStatus As eStatus = eStatus.eConnecting
    ''' <summary>
    ''' Holds a fraction from 0 to 1, not a percentage, which matches the 0 to 1 range the progress
    ''' bar is given.
    ''' </summary>
    Friend mStatusTransferPercent As Single = 0
    Private mGotData As Boolean = False
    Public Event StatusChanged(ByVal aSock As CheckSocket)
    ''' <summary>
    ''' Both GetWindowsUpdateResp and DPRunner's Finally set this, so it becomes True even when the
    ''' response is skipped or its handling throws.
    ''' </summary>
    Public isComplete As Boolean = False
    ''' <summary>
    ''' Prevents a second request from being sent if more than one ping reply arrives.
    ''' </summary>
    Private mRequestSent As Boolean = False


    ''' <summary>
    ''' Moves response handling onto the thread pool; the constructor queues the work itself, so
    ''' creating an instance is enough to start it.
    ''' </summary>
    Private Class DPRunner
        Private mDP As AtlasDataPackage
        Private mSock As CheckSocket
        Sub New(ByVal aDP As AtlasDataPackage, ByVal aSock As CheckSocket)
            mDP = aDP
            mSock = aSock
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Go)
        End Sub
        Private Sub Go()
            Try
                mSock.GetWindowsUpdateResp(mDP)
            Catch ex As Exception

            Finally
                ' This runs whether GetWindowsUpdateResp returns early, finishes or throws, and
                ' the Catch above discards its exceptions, including those from Complete and
                ' StatusChanged handlers.
                mSock.isComplete = True
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' The settings are stored before connecting because SendRequest reads them later from the
    ''' connection callbacks, and the contact ID is looked up once here.
    ''' </summary>
    Public Sub Go(ByVal ProgramID As String, ByVal MaxVersion As ProgramVersion, ByVal LauncherVersion As ProgramVersion, _
                  ByVal AllowLauncher As Boolean, ByVal AllowProgram As Boolean, ByVal aIP As String, ByVal aPort As Integer, _
                  ByVal ProgDesc As String)
        mProgIDDesc = ProgDesc
        mProgramID = ProgramID
        mMaxVersion = MaxVersion
        mLauncherVersion = LauncherVersion
        mAllowLauncher = AllowLauncher
        mAllowProgram = AllowProgram
        TryGetContactID()
        Logger.AddLog("Connecting " & aIP & ":" & aPort)
        ConnectByIP(New SocketConnectIP(aIP, aPort))
    End Sub
    Public Function AllowLauncher() As Boolean
        Return mAllowLauncher
    End Function
    Public Function AllowProgram() As Boolean
        Return mAllowProgram
    End Function
    Public Function ProgIDDesc() As String
        Return mProgIDDesc
    End Function

    ''' <summary>
    ''' Picks the newest *.dsk* file in Documents\TC\User by LastWriteTime and uses its name without
    ''' extension as the contact ID, so 1234.dsk gives 1234. A missing folder, a non-numeric name or
    ''' any exception leaves mContactID unchanged.
    ''' </summary>
    Private Sub TryGetContactID()
        Try
            Dim dir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & _
                "\TC\User"

            Dim di As New DirectoryInfo(dir)

            Dim last As Date, newfile As IO.FileInfo = Nothing
            If (di.Exists) Then
                For Each fi In di.GetFiles("*.dsk*")
                    Dim test As Date = fi.LastWriteTime
                    ' The newfile Is Nothing test seeds the comparison with the first file, since
                    ' last starts at the default Date.
                    If (newfile Is Nothing OrElse test > last) Then
                        newfile = fi
                        last = test
                    End If
                Next
            End If

            If newfile IsNot Nothing Then
                Dim nm As String = Path.GetFileNameWithoutExtension(newfile.FullName)
                If IsNumeric(nm) Then
                    mContactID = CInt(nm)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Overloads Overrides Sub OnStartStreamIn(ByVal ID As System.Guid, ByVal numPackets As Integer, ByVal Size As Integer)
        mStatus = eStatus.eTransferring
        Logger.AddLog("SPack " & ID.ToString & " Ps " & numPackets.ToString & " tot " & Size.ToString)
        ' Handler exceptions are swallowed so that a failing subscriber cannot break the socket
        ' callback; the same pattern repeats below.
        Try
            RaiseEvent StatusChanged(Me)
        Catch ex As Exception

        End Try
    End Sub
    Protected Overloads Overrides Sub StreamProgressIn(ByVal ID As System.Guid, ByVal numPacketsDone As Integer, ByVal numPacketsTotal As Integer)
        mStatus = eStatus.eTransferring
        ' The / operator divides as floating point, so 3 of 8 packets gives 0.375 rather than 0.
        mStatusTransferPercent = numPacketsDone / numPacketsTotal
        ' Logs packets 0 to 9 and every tenth after that, so 15 is skipped and 20 is logged.
        If numPacketsDone Mod 10 = 0 OrElse numPacketsDone < 10 Then
            Logger.AddLog("Pack " & ID.ToString & " Done " & numPacketsDone.ToString)
        End If
        Try
            RaiseEvent StatusChanged(Me)
        Catch ex As Exception

        End Try
    End Sub
    Public Overloads Overrides Sub ConnectStatusChanged(ByVal status As ConnectedStatus, ByVal msg As String)
        Select Case status
            Case ConnectedStatus.Connected
                Logger.AddLog("Connected")
                ' The request is not sent here; it waits for the ping reply in
                ' ServerDataPackageIn.
                SendPing()
                Logger.AddLog("Sent Ping")
                mStatus = eStatus.eConnected
                Try
                    RaiseEvent StatusChanged(Me)
                Catch ex As Exception

                End Try
            Case ConnectedStatus.ConnectFailed
                Logger.AddLog("Failed Connect - " & msg)
                mStatus = eStatus.eFailedConnect
                Try
                    RaiseEvent StatusChanged(Me)
                Catch ex As Exception

                End Try
            ' A disconnect is only logged and mStatus is left as it was, so a drop before the
            ' response keeps the last status shown.
            Case ConnectedStatus.Disconnected
                Logger.AddLog("Disconnect gotData=" & mGotData.ToString)
        End Select
    End Sub
    ''' <summary>
    ''' The payload order is the program ID string, a constant Int64 zero and empty string,
    ''' length-prefixed max and launcher version bytes, the two allow flags, a constant True, then
    ''' the contact ID. The receiving side must read the fields in this exact order.
    ''' </summary>
    Private Sub SendRequest()
        Dim DP As New AtlasDataPackage(MyMainMessageType, MessageType.GetWindowsUpdate)
        Using ms = New MemoryStream
            Using bw As New BinaryWriter(ms)
                bw.Write(mProgramID)
                bw.Write(0L)
                bw.Write("")
                Dim tmp() As Byte = mMaxVersion.toBytes
                bw.Write(tmp.Length)
                bw.Write(tmp)
                tmp = mLauncherVersion.toBytes
                bw.Write(tmp.Length)
                bw.Write(tmp)
                bw.Write(mAllowLauncher)
                bw.Write(mAllowProgram)
                bw.Write(True)
                bw.Write(mContactID)
                DP.data = ms.ToArray
            End Using
        End Using
        SendData(DP)
        Logger.AddLog("Request Sent " & mProgramID & " " & mMaxVersion.ToString & " " & mLauncherVersion.ToString & " " & _
                      mAllowLauncher.ToString & " " & mAllowProgram.ToString)
    End Sub
    ''' <summary>
    ''' Only the response sub-type under the main type is handled, and other packages are ignored.
    ''' Parsing is queued on a worker, so the connection is closed right after, with the package
    ''' already held by the runner.
    ''' </summary>
    Protected Overloads Overrides Sub DataPackageIn(ByVal dp As AtlasDataPackage)
        If dp.MainType = MyMainMessageType Then
            Select Case CType(dp.SubType, MessageType)
                Case MessageType.GetWindowsUpdateResp
                    If dp.data Is Nothing Then
                        Logger.AddLog("Data In - Empty")
                    Else
                        Logger.AddLog("Data In " & dp.data.Length)
                    End If
                    mStatus = eStatus.eUnzipping
                    Try
                        RaiseEvent StatusChanged(Me)
                    Catch ex As Exception

                    End Try
                    Dim dpR As New DPRunner(dp, Me)
                    mGotData = True
                    Disconnect()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' These flags are shared by all instances: mShuttingDown makes GetSync refuse new work, and
    ''' IsZipping marks that some instance is unpacking and is changed only under mSync.
    ''' </summary>
    Public Shared mShuttingDown As Boolean = False
    Public Shared IsZipping As Boolean = False
    Private Shared mSync As New Object
    ''' <summary>
    ''' Sets the shutdown flag first, then polls every 10 ms until no unpacking is in progress or 30
    ''' seconds pass. It returns either way, so a long unpack can still be running after the
    ''' timeout.
    ''' </summary>
    Public Shared Sub WaitForOKToClose()
        Dim done As Boolean = False
        Dim after As DateTime = DateTime.Now.AddSeconds(30)
        mShuttingDown = True
        While Not done AndAlso DateTime.Now < after
            SyncLock mSync
                If Not IsZipping Then done = True
            End SyncLock
            If Not done Then System.Threading.Thread.Sleep(10)
        End While

    End Sub
    ''' <summary>
    ''' Spins until this instance owns IsZipping, so only one response is unpacked at a time across
    ''' all sockets. Once shutdown has begun it returns False without taking the flag.
    ''' </summary>
    Private Function GetSync() As Boolean
        Dim got As Boolean = False
        While Not got
            SyncLock mSync
                If mShuttingDown Then Return False
                If Not IsZipping Then
                    'got one
                    IsZipping = True
                    got = True
                End If
            End SyncLock
            If Not got Then System.Threading.Thread.Sleep(10)
        End While
        Return True
    End Function
    Private Sub ReleaseSync()
        SyncLock mSync
            IsZipping = False
        End SyncLock
    End Sub
    ''' <summary>
    ''' Throws when root joined with name resolves outside root. For example, root C:\Bin with name
    ''' ..\x resolves to C:\x, which lacks the C:\Bin\ prefix. The trailing separator on the base
    ''' stops C:\Bin2 from passing as inside C:\Bin.
    ''' </summary>
    Private Shared Sub EnsureInsideFolder(ByVal root As String, ByVal name As String)
        Dim baseFull As String = Path.GetFullPath(root & "\")
        Dim target As String = Path.GetFullPath(root & "\" & name)
        If Not target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Name outside folder: " & name)
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread and exits without raising Complete when GetSync refuses. Any read
    ''' or validation error is logged and still ends with Complete(Me, False).
    ''' </summary>
    Private Sub GetWindowsUpdateResp(ByVal dp As AtlasDataPackage)
        If Not GetSync() Then Exit Sub
        Dim updateLaunchExe As Boolean = False
        Try
            Using ms = New MemoryStream(dp.data)
                Using br As New System.IO.BinaryReader(ms)


                    ' Values outside the enum match no case, so nothing is written, yet Complete
                    ' is still raised.
                    Dim ret As eUpdateType = br.ReadByte()
                    Select Case ret
                        Case eUpdateType.eNoUpdate
                            Logger.AddLog("Up to date")
                        Case eUpdateType.eUpdate
                            Dim ver As String = br.ReadString
                            ' Only the sign of this Int64 is checked; the number of bytes actually
                            ' read comes from the Int32 that follows.
                            Dim compressedSize As Long = br.ReadInt64
                            If compressedSize > 0 Then
                                Dim objDirName As String = br.ReadString
                                Dim cbytes As Integer = br.ReadInt32
                                Dim compressed() As Byte = br.ReadBytes(cbytes)
                                Dim binRoot As String = MainWindow.BinRoot(mProgramID)
                                EnsureInsideFolder(binRoot, objDirName)

                                ' A failed decompression deletes the whole target folder,
                                ' including files that were already there, so no partial extract
                                ' is left behind.
                                Try
                                    If Not Directory.Exists(binRoot & "\" & objDirName) Then
                                        Directory.CreateDirectory(binRoot & "\" & objDirName)
                                    End If
                                    dirZip.DecompressToDirectory(compressed, binRoot & "\" & objDirName)
                                Catch ex As Exception
                                    Logger.AddLog("Err eUpdate " & ex.ToString)
                                    Try
                                        If Directory.Exists(binRoot & "\" & objDirName) Then
                                            Directory.Delete(binRoot & "\" & objDirName, True)
                                        End If
                                    Catch ex2 As Exception

                                    End Try
                                End Try
                            End If
                        Case eUpdateType.eRunExe
                            Logger.AddLog("Replace Launch Start")
                            ' Here the name is a file, not a folder: the received bytes are
                            ' written unchanged and then started as a process.
                            Dim objDirName As String = br.ReadString
                            Dim cbytes As Integer = br.ReadInt32
                            Dim compressed() As Byte = br.ReadBytes(cbytes)
                            Dim updateRoot As String = MainWindow.UpdateYourselfRoot()
                            EnsureInsideFolder(updateRoot, objDirName)

                            If File.Exists(updateRoot & "\" & objDirName) Then
                                Try
                                    File.Delete(updateRoot & "\" & objDirName)
                                Catch ex As Exception
                                    Logger.AddLog("Err eRun " & ex.ToString)
                                End Try
                            End If
                            ' With append False an existing file is overwritten. If the file is
                            ' locked, this throws to the outer Catch and nothing is started.
                            My.Computer.FileSystem.WriteAllBytes(updateRoot & "\" & objDirName, compressed, False)
                            System.Diagnostics.Process.Start(updateRoot & "\" & objDirName)
                            ' This becomes the CloseNow argument of Complete and is set only after
                            ' Process.Start returns.
                            updateLaunchExe = True
                        Case eUpdateType.eUpdateV2
                            Dim ver As String = br.ReadString
                            ' A length-prefixed version is read between the version string and the
                            ' folder name, which keeps the reader aligned.
                            Dim nuver As New ProgramVersion
                            nuver.FromBytes(br.ReadBytes(br.ReadInt32))
                            Dim objDirName As String = br.ReadString
                            Dim cbytes As Integer = br.ReadInt32
                            Dim compressed() As Byte = br.ReadBytes(cbytes)

                            Dim binRoot As String = MainWindow.BinRoot(mProgramID)
                            EnsureInsideFolder(binRoot, objDirName)

                            Try
                                If Not Directory.Exists(binRoot & "\" & objDirName) Then
                                    Directory.CreateDirectory(binRoot & "\" & objDirName)
                                End If
                                dirZip.DecompressToDirectory(compressed, binRoot & "\" & objDirName)
                            Catch ex As Exception
                                Logger.AddLog("Err eV2 " & ex.ToString)
                                Try
                                    If Directory.Exists(binRoot & "\" & objDirName) Then
                                        Directory.Delete(binRoot & "\" & objDirName, True)
                                    End If
                                Catch ex2 As Exception

                                End Try
                            End Try

                    End Select

                End Using
            End Using
        Catch ex As Exception
            Logger.AddLog("Err Resp " & ex.ToString)
        Finally
            ' ReleaseSync runs only when GetSync succeeded, because the early exit happens before
            ' this Try.
            ReleaseSync()

        End Try
        RaiseEvent Complete(Me, updateLaunchExe)
        isComplete = True
        mStatus = eStatus.eComplete
        RaiseEvent StatusChanged(Me)
    End Sub
    ''' <summary>
    ''' The request is sent once, on the first ping reply; every server package, whatever its type,
    ''' is logged as a ping.
    ''' </summary>
    Protected Overrides Sub ServerDataPackageIn(ByVal dp As AtlasServerDataPackage)
        Logger.AddLog("Ping Received")
        If Not mRequestSent AndAlso dp.ServerMessageType = AtlasServerDataPackage.eAtlasServerMessage.PingReply Then
            mRequestSent = True
            SendRequest()

        End If
    End Sub
End Class
