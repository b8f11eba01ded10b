''' <summary>
''' The launcher's sockets against the stand-in update server of stubs/, on 127.0.0.1.
''' </summary>
Public Class ServerTests
    Implements IDisposable

    Private Const ProgramID As String = "tcl567392"
    ''' <summary>
    ''' xUnit builds a new instance for each test and calls Dispose after it, so every test gets its
    ''' own data folder and server.
    ''' </summary>
    Private ReadOnly mDataDir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly mBuild As Byte() = New Byte(19999) {}
    Private ReadOnly mServer As Net.Sockets.TcpListener
    Private ReadOnly mPort As Integer

    Public Sub New()
        ' The fixed seed 7 makes the build the same on each run, and random bytes barely compress,
        ' so the zip stays above the 2 × 4096 bytes asserted later.
        Call New Random(7).NextBytes(mBuild)
        IO.Directory.CreateDirectory(IO.Path.Combine(mDataDir, ProgramID, "1.0.0.4"))
        IO.Directory.CreateDirectory(IO.Path.Combine(mDataDir, ProgramID, "1.0.0.5", "data"))
        IO.File.WriteAllBytes(IO.Path.Combine(mDataDir, ProgramID, "1.0.0.5", "data", "TMain.bin"), mBuild)
        mServer = UpdateServer.Listen(mDataDir, 0)
        mPort = CType(mServer.LocalEndpoint, Net.IPEndPoint).Port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Stop()
        IO.Directory.Delete(mDataDir, True)
    End Sub

    <Fact>
    Public Sub PingTestReportsWhetherTheServerAnswers()
        Dim results As New Concurrent.BlockingCollection(Of String)
        Dim callback As PingTest.PingSuccess = Sub(ok, ip, port) results.Add(ok & " " & ip & ":" & port)
        Dim result As String = Nothing

        Call New PingTest().Go("127.0.0.1", mPort, callback)
        Assert.True(results.TryTake(result, 10000))
        Assert.Equal("True 127.0.0.1:" & mPort, result)

        ' Binding a listener and stopping it at once yields a port with nothing listening, so the
        ' connect is refused and the callback must report False.
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        Dim closedPort = CType(closed.LocalEndpoint, Net.IPEndPoint).Port
        closed.Stop()
        Call New PingTest().Go("127.0.0.1", closedPort, callback)
        Assert.True(results.TryTake(result, 10000))
        Assert.Equal("False 127.0.0.1:" & closedPort, result)
    End Sub

    ''' <summary>
    ''' CheckSocket as the launcher uses it, keeping what reaches DataPackageIn.
    ''' </summary>
    Private Class RecordingCheckSocket
        Inherits CheckSocket
        Public Received As AtlasDataPackage
        Public ReadOnly Statuses As New List(Of String)

        Public Sub New()
            ' Each entry is the status name and its transfer percent, in the order raised; the
            ' lock serializes adds from whichever thread raises the event.
            AddHandler StatusChanged, Sub(s)
                                          SyncLock Statuses
                                              Statuses.Add(s.mStatus.ToString() & " " & s.mStatusTransferPercent)
                                          End SyncLock
                                      End Sub
        End Sub

        Protected Overrides Sub DataPackageIn(dp As AtlasDataPackage)
            ' Keeps the last package before the base class handles it; for a streamed response the
            ' tests expect the whole reassembled data here.
            Received = dp
            MyBase.DataPackageIn(dp)
        End Sub

        Public ReadOnly ServerMessages As New Concurrent.BlockingCollection(Of AtlasServerDataPackage.eAtlasServerMessage)

        Protected Overrides Sub ServerDataPackageIn(dp As AtlasServerDataPackage)
            ServerMessages.Add(dp.ServerMessageType)
            MyBase.ServerDataPackageIn(dp)
        End Sub

        Public Sub Send(dp As AtlasDataPackage)
            SendData(dp)
        End Sub
    End Class

    ''' <summary>
    ''' A RecordingCheckSocket connected to a plain listener that stands for the peer, with the
    ''' socket's ping already read off.
    ''' </summary>
    Private Shared Function ConnectToPeer(ByRef peer As IO.BinaryReader) As RecordingCheckSocket
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim sock As New RecordingCheckSocket
        sock.Go(ProgramID, New ProgramVersion, New ProgramVersion, False, True, "127.0.0.1", CType(listener.LocalEndpoint, Net.IPEndPoint).Port, "program data")
        Dim client = listener.AcceptTcpClient()
        listener.Stop()
        ' A ten second timeout turns a missing byte into a failed read instead of a hung test.
        client.ReceiveTimeout = 10000
        peer = New IO.BinaryReader(client.GetStream())
        ' The first thing the socket sends is four zero bytes: main type 0, sub type 0 and a zero
        ' UInt16 length.
        Assert.Equal({CByte(0), CByte(0), CByte(0), CByte(0)}, peer.ReadBytes(4))
        Return sock
    End Function

    <Fact>
    Public Sub ServerStatusMessagesReachTheHandler()
        Dim peer As IO.BinaryReader = Nothing
        Dim sock = ConnectToPeer(peer)
        Dim message As AtlasServerDataPackage.eAtlasServerMessage
        For Each sent In {AtlasServerDataPackage.eAtlasServerMessage.ServerStatusRequest, AtlasServerDataPackage.eAtlasServerMessage.ServerStatusReply}
            ' A bare server package: main type 0, the message as sub type, and a zero length.
            peer.BaseStream.Write({CByte(0), CByte(sent), CByte(0), CByte(0)}, 0, 4)
            Assert.True(sock.ServerMessages.TryTake(message, 10000))
            Assert.Equal(sent, message)
        Next
    End Sub

    <Fact>
    Public Sub LargeSendsFromTwoThreadsArriveWhole()
        Dim peer As IO.BinaryReader = Nothing
        Dim sock = ConnectToPeer(peer)
        ' The barrier releases both threads together, so that their 20 sends of 60000 bytes each
        ' overlap.
        Dim start As New Threading.Barrier(2)
        For Each fill In {CByte(1), CByte(2)}
            Call New Threading.Thread(Sub()
                                          start.SignalAndWait()
                                          For i = 1 To 20
                                              sock.Send(New AtlasDataPackage(1, fill) With {.data = Enumerable.Repeat(fill, 60000).ToArray()})
                                          Next
                                      End Sub).Start()
        Next
        For i = 1 To 40
            ' 40 whole packages must arrive; if the two threads' writes interleaved, a header
            ' would fall inside a payload and a type, length or fill check would fail.
            Assert.Equal(1, peer.ReadByte())
            Dim fill = peer.ReadByte()
            Assert.Equal(60000, peer.ReadUInt16())
            Assert.True(peer.ReadBytes(60000).All(Function(b) b = fill))
        Next
    End Sub

    Private Function RunCheck(maxVersion As ProgramVersion) As RecordingCheckSocket
        Dim sock As New RecordingCheckSocket
        ' No launcher folder exists under the data folder, so only a program build can come back.
        sock.Go(ProgramID, maxVersion, New ProgramVersion(1, 0, 0, 0), False, True, "127.0.0.1", mPort, "program data")
        Dim until = DateTime.Now.AddSeconds(20)
        ' Polls every 20 ms, for at most 20 seconds, until the socket is complete and its last
        ' status is eUnzipping; the further 100 ms leaves time for events raised after that.
        While DateTime.Now < until AndAlso Not (sock.isComplete AndAlso sock.Statuses.Last().StartsWith("eUnzipping"))
            Threading.Thread.Sleep(20)
        End While
        Threading.Thread.Sleep(100)
        Return sock
    End Function

    <Fact>
    Public Sub NewerBuildArrivesAsAStreamWholeAndInOrder()
        Dim sock = RunCheck(New ProgramVersion(1, 0, 0, 4))

        Assert.Equal("eConnected 0", sock.Statuses.First())
        Assert.Contains("eTransferring 1", sock.Statuses)
        Assert.StartsWith("eUnzipping", sock.Statuses.Last())

        ' The stream is several chunks long; put back together it is the response of eUpdateV2.
        Using br As New IO.BinaryReader(New IO.MemoryStream(sock.Received.data))
            Assert.Equal(3, br.ReadByte())
            Assert.Equal("1.0.0.5", br.ReadString())
            Dim version As New ProgramVersion
            version.FromBytes(br.ReadBytes(br.ReadInt32()))
            Assert.Equal("1.0.0.5", version.ToString())
            Assert.Equal("1.0.0.5", br.ReadString())
            Dim zipped = br.ReadBytes(br.ReadInt32())
            ' A zip over 8192 bytes means the response needed several 4096-byte stream packets, so
            ' passing this test checks reassembly across packets.
            Assert.True(zipped.Length > 2 * 4096)
            Dim target = IO.Path.Combine(mDataDir, "out")
            ' Extracting under mDataDir lets Dispose remove the output; equal bytes show the
            ' stream came back whole and in order.
            dirZip.DecompressToDirectory(zipped, target)
            Assert.Equal(mBuild, IO.File.ReadAllBytes(IO.Path.Combine(target, "data", "TMain.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub UpToDateAnswerIsASinglePackage()
        Dim sock = RunCheck(New ProgramVersion(1, 0, 0, 5))

        Assert.Equal({"eConnected 0", "eUnzipping 0"}, sock.Statuses)
        Assert.Equal({CByte(0)}, sock.Received.data)
    End Sub

End Class
