Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Friend MustInherit Partial Class AtlasSocket
    Private mSock As Socket
    ''' <summary>
    ''' Running totals shared by every instance; the receive and send paths add to them with
    ''' Interlocked.Add, and AllBytesIn and AllBytesOut read them and can reset them.
    ''' </summary>
    Private Shared AllSocketBytesIn As Long = 0, AllSocketBytesOut As Long = 0
    Private Shared Requests As New List(Of ReqInfo)
    Public Overridable Function IsMQL() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Builds one line per entry in Requests, using ReqInfo.ToString, each ending in CRLF; the list
    ''' is locked while it is read so the loop sees a stable list.
    ''' </summary>
    Public Shared Function ReqSummary() As String
        Dim s As String = ""
        SyncLock Requests
            For Each ri As ReqInfo In Requests
                s += ri.ToString() + vbCrLf
            Next
        End SyncLock
        Return s
    End Function

    ''' <summary>
    ''' Largest chunk handed to a single send; AddToSendQueue splits any longer frame into pieces of
    ''' this size.
    ''' </summary>
    Public Shared MaxPacketSize As Integer = 2048

    ''' <summary>
    ''' Shuts down only the sending direction and leaves the socket open; receiving goes on until a
    ''' read returns zero bytes or fails, and that path calls CleanUp.
    ''' </summary>
    Protected Friend Sub Disconnect()
        If mSock IsNot Nothing Then
            mSock.Shutdown(SocketShutdown.[Send])
        End If
    End Sub

    ''' <summary>
    ''' Errors from closing are ignored, so the Disconnected hook runs after every call, even when
    ''' there was no socket.
    ''' </summary>
    Protected Friend Sub CleanUp()
        Try
            If mSock IsNot Nothing Then
                mSock.Close()
                mSock = Nothing
            End If
        Catch e As Exception
        End Try

        Disconnected()
    End Sub
    ''' <summary>
    ''' Starts one asynchronous send of the given bytes. A pooled args object is used, and the
    ''' completion handler is attached only for this send. When SendAsync returns False the send
    ''' finished at once and raises no event, so the handler is called directly. If SendAsync
    ''' throws, the handler is detached and the args go back to the pool.
    ''' </summary>
    Private Sub DoASend(data As Byte())
        If mSock Is Nothing Then
            Return
        End If
        Dim args As SocketAsyncEventArgs = SocketArgPool.GetArg()
        AddHandler args.Completed, AddressOf mCurrentSend_Completed

        args.SetBuffer(data, 0, data.Length)
        Try
            If mSock.SendAsync(args) = False Then
                mCurrentSend_Completed(Nothing, args)
            End If
        Catch e As Exception
            RemoveHandler args.Completed, AddressOf mCurrentSend_Completed
            SocketArgPool.ReturnToPool(args)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after each send, whether it completed asynchronously or at once. The handler is removed
    ''' first so the pooled args carry no stale subscription. A failed send shuts down sending; a
    ''' good one moves on to the next queued chunk. The args always return to the pool.
    ''' </summary>
    Friend Sub mCurrentSend_Completed(sender As Object, e As SocketAsyncEventArgs)
        RemoveHandler e.Completed, AddressOf mCurrentSend_Completed

        Try
            If e.SocketError <> SocketError.Success Then
                ' could not send
                Disconnect()
                Return
            End If

            SendDataInQueue()
        Catch e2 As Exception
        Finally
            SocketArgPool.ReturnToPool(e)
        End Try
    End Sub

#Region "Data Reading"
    ' data reader
    Private mDataBuffer As Byte()
    ''' <summary>
    ''' Receive state: mDesiredReadAmount is the byte count of the part now being read (header,
    ''' length or payload), and mBufferOffset is how many of those bytes have arrived.
    ''' </summary>
    Private mDesiredReadAmount As Integer = 5, mBufferOffset As Integer = 0

    ''' <summary>
    ''' Posts one receive into the free tail of mDataBuffer. When the buffer is full but still
    ''' smaller than the wanted amount, it doubles, capped at the wanted size. For a 200000-byte
    ''' payload the buffer starts at 65535, grows to 131070, then to 200000.
    ''' </summary>
    Private Sub x_WaitForData()
        Dim ar As SocketAsyncEventArgs = SocketArgPool.GetArg()
        AddHandler ar.Completed, AddressOf reader_Completed

        If mBufferOffset = mDataBuffer.Length AndAlso mDataBuffer.Length < mDesiredReadAmount Then
            Array.Resize(mDataBuffer, CInt(Math.Min(CLng(mDataBuffer.Length) * 2, mDesiredReadAmount)))
        End If
        ar.SetBuffer(mDataBuffer, mBufferOffset, mDataBuffer.Length - mBufferOffset)
        Try
            If mSock.ReceiveAsync(ar) = False Then
                reader_Completed(Nothing, ar)
            End If
        Catch e As Exception
            Disconnect()
            RemoveHandler ar.Completed, AddressOf reader_Completed
            SocketArgPool.ReturnToPool(ar)
        End Try
    End Sub
    ''' <summary>
    ''' The receive loop. Zero bytes means the peer closed, so CleanUp runs. Otherwise the bytes are
    ''' counted, including header bytes. A complete part goes to x_ProcessPackage, and a partial
    ''' part posts another receive. Any exception, including one thrown by x_ProcessPackage, ends in
    ''' CleanUp.
    ''' </summary>
    Friend Sub reader_Completed(sender As Object, e As SocketAsyncEventArgs)
        RemoveHandler e.Completed, AddressOf reader_Completed

        Try
            Dim amount As Integer = e.BytesTransferred

            If amount = 0 Then
                ' disconnected
                CleanUp()
                Return
            End If

            mBufferOffset += amount
            mBytesReceived += amount
            Interlocked.Add(AllSocketBytesIn, amount)

            If mBufferOffset = mDesiredReadAmount Then
                ' got a whole piece
                Me.x_ProcessPackage()
                Return
            End If

            x_WaitForData()
        Catch e1 As ObjectDisposedException
            CleanUp()
        Catch e2 As SocketException
            CleanUp()
        Catch e3 As Exception
            CleanUp()
        Finally
            SocketArgPool.ReturnToPool(e)
        End Try
    End Sub
#End Region


#Region "Status info"
    ''' <summary>
    ''' Time the instance was created, not when a socket was attached.
    ''' </summary>
    Private mConnectionTime As DateTime = DateTime.Now

    Private mReceivedPackageCount As Integer = 0
    Protected mBytesReceived As Integer = 0
    Private mSentPackageCount As Integer = 0
    Protected mBytesSent As Integer = 0
    Protected mLastSentDPMain As Byte = 0, mLastSentDPSub As Byte = 0
    Protected mLastRecdDPMain As Byte = 0, mLastRecdDPSub As Byte = 0
    ''' <summary>
    ''' Timing and size record for one request; its Port field holds text, and ToString gives a line
    ''' like "port 3,7  10:15 enc 12 tot 40Len=100".
    ''' </summary>
    Protected Class ReqInfo
        Public aMainType As Integer, aSubType As Integer
        Public StartTime As DateTime = DateTime.Now
        Public EncrytDoneTime As DateTime? = Nothing

        Public EndTime As DateTime? = Nothing
        Public Bytes As Long = 0
        Public Port As String
        Public Overrides Function ToString() As String
            Dim msg As String = Port & " " & aMainType & "," & aSubType & "  " & StartTime.ToShortTimeString()
            If EncrytDoneTime IsNot Nothing Then
                msg += " enc " & CInt(EncrytDoneTime.Value.Subtract(StartTime).TotalMilliseconds)
            End If
            If EndTime IsNot Nothing Then
                msg += " tot " & CInt(EndTime.Value.Subtract(StartTime).TotalMilliseconds)
            End If
            msg += "Len=" & Bytes
            Return msg
        End Function
    End Class
    ''' <summary>
    ''' Per-connection record: SendData writes the last sent types into it, and HandleDataPackage
    ''' writes the end time and adds the received payload length.
    ''' </summary>
    Protected Info As New ReqInfo

    Public Shared Function AllBytesIn(reset As Boolean) As Long
        Dim res As Long = AllSocketBytesIn
        If reset Then
            AllSocketBytesIn = 0
        End If
        Return res
    End Function

    Public Shared Function AllBytesOut(reset As Boolean) As Long
        Dim res As Long = AllSocketBytesOut
        If reset Then
            AllSocketBytesOut = 0
        End If
        Return res
    End Function

    Public Function ConnectionTime() As DateTime
        Return mConnectionTime
    End Function

    Public Function BytesRecieved() As Integer
        Return mBytesReceived
    End Function

    Public Function DataPackagesRecieved() As Integer
        Return mReceivedPackageCount
    End Function

    Public Overrides Function ToString() As String
        Dim res As String = mConnectionTime.ToShortTimeString() + " in-" + mBytesReceived.ToString() + " out-" + mBytesSent.ToString()
        Return res
    End Function
#End Region

#Region "Data package handeling"

    ''' <summary>
    ''' Subtypes used with SpecialMainType; in this file only eStreamSend is acted on when received,
    ''' and eStreamReply is sent.
    ''' </summary>
    Private Enum eMsgType As Byte
        eHandshake = 1
        eHandshakeReturn = 2

        eEncryptedAndSignedData = 50
        eEncryptedAndSignedAndZippedData = 51

        ePooledDataPackages = 100
        eStreamSend = 101
        eStreamReply = 102
    End Enum
    Private Const SpecialMainType As Byte = 254
    ''' <summary>
    ''' Rebuilds one large package that arrives in numbered pieces. Each piece is asked for in turn,
    ''' and when the last one arrives the joined data is handed on as a single package of the
    ''' original MainType and SubType.
    ''' </summary>
    Private Class StreamInDP
        Public ID As Guid, MainType As Byte, SubType As Byte, dataLen As Integer, numPackets As Integer, nextPacketID As Integer = 0
        Private mSock As AtlasSocket
        Private mData As New MemoryStream
        Public Sub Start(aSock As AtlasSocket)
            mSock = aSock
            RequestNext()
        End Sub
        ''' <summary>
        ''' The request payload is the 16-byte stream ID followed by the Int32 index of the piece
        ''' wanted next.
        ''' </summary>
        Private Sub RequestNext()
            Dim dp As New AtlasDataPackage(SpecialMainType, eMsgType.eStreamReply)
            Using ms As New MemoryStream()
                Using bw As New BinaryWriter(ms)
                    bw.Write(ID.ToByteArray())
                    bw.Write(nextPacketID)

                    dp.data = ms.ToArray()
                    mSock.SendData(dp)
                End Using
            End Using


        End Sub
        ''' <summary>
        ''' A piece is accepted only when its index equals nextPacketID, and any other piece is
        ''' ignored. With numPackets = 3, pieces 0, 1 and 2 are asked for in turn. Once piece 2 is
        ''' written, nextPacketID becomes 3 and the whole data is delivered through
        ''' HandleDataPackage, as if it had arrived in one frame. Then the stream is removed from
        ''' the table.
        ''' </summary>
        Friend Sub DataIn(packID As Integer, aLen As Integer, Data() As Byte)
            If packID = nextPacketID Then
                mData.Write(Data, 0, aLen)
                nextPacketID += 1
                If nextPacketID = numPackets Then
                    Dim dp As New AtlasDataPackage(MainType, SubType)
                    dp.data = mData.ToArray()
                    mSock.HandleDataPackage(dp)
                    mSock.StreamInDone(Me)
                Else
                    RequestNext()
                End If

            End If

        End Sub
    End Class
    ''' <summary>
    ''' Only stream-send messages are dispatched; every other subtype under SpecialMainType is
    ''' dropped.
    ''' </summary>
    Private Sub HandleSpecialDP(dp As AtlasDataPackage)
        If dp.MainType = SpecialMainType Then
            Dim msgType As eMsgType = CType(dp.SubType, eMsgType)
            If msgType = eMsgType.eStreamSend Then
                HandleStreamInDP(dp)
            End If
        End If
    End Sub
#End Region

    Protected MustOverride Sub ProxyDPIn(dp As AtlasDataPackage)

    Public Sub SendPing()
        Dim dp As New AtlasServerDataPackage(AtlasServerDataPackage.eAtlasServerMessage.PingRequest)
        SendData(dp)
    End Sub

    Public Sub SendServerStatusRequest()
        Dim dp As New AtlasServerDataPackage(AtlasServerDataPackage.eAtlasServerMessage.ServerStatusRequest)
        SendData(dp)
    End Sub

    ''' <summary>
    ''' The incoming ping's content is not used; the reply is a fresh PingReply.
    ''' </summary>
    Private Sub SendPingReply(dp As AtlasDataPackage)
        Dim reply As New AtlasServerDataPackage(AtlasServerDataPackage.eAtlasServerMessage.PingReply)
        SendData(reply)
    End Sub

    ''' <summary>
    ''' Central dispatch for every received package, whether it came from the wire, from a finished
    ''' stream or from ProxyDataIn. Before dispatching, it records the received types, the end time
    ''' and the payload length.
    ''' </summary>
    Private Sub HandleDataPackage(dp As AtlasDataPackage)
        mLastRecdDPMain = dp.MainType
        mLastRecdDPSub = dp.SubType
        Info.EndTime = DateTime.Now
        If dp.data IsNot Nothing Then
            Info.Bytes += dp.data.Length
        End If
        If dp.mType = AtlasDataPackage.eSpecialTypes.eAtlasServerMessage Then
            Dim serverDP As New AtlasServerDataPackage(CType(dp.mSubType, AtlasServerDataPackage.eAtlasServerMessage))
            serverDP.data = dp.data

            ' A PingRequest is answered here and not passed on. Redirect matches an empty case and
            ' is dropped. Every other server message goes to ServerDataPackageIn.
            Select Case serverDP.ServerMessageType
                Case AtlasServerDataPackage.eAtlasServerMessage.PingRequest
                    SendPingReply(dp)
                    Return
                Case AtlasServerDataPackage.eAtlasServerMessage.Redirect
                Case Else
                    ServerDataPackageIn(serverDP)
                    Return
            End Select
        ElseIf dp.mType = AtlasSocket.SpecialMainType Then
            HandleSpecialDP(dp)
        ElseIf dp.mType = AtlasDataPackage.eSpecialTypes.eProxyMessage Then
            ProxyDPIn(dp)
        Else
            DataPackageIn(dp)
        End If
    End Sub

    Protected MustOverride Sub DataPackageIn(dp As AtlasDataPackage)
    Protected MustOverride Sub ServerDataPackageIn(dp As AtlasServerDataPackage)

    Protected Overridable Sub Disconnected()
    End Sub

#Region "Send Data package"

    ''' <summary>
    ''' mSendSync guards the queue and mSendIsOut, which is True while a send is in flight; at most
    ''' one DoASend is pending at a time, so chunks reach the socket in order.
    ''' </summary>
    Private mSendSync As New Object()
    Private mSendQueue As New Queue(Of Byte())()
    Private mSendIsOut As Boolean = False

    ''' <summary>
    ''' Packs several packages into one buffer, so they go out through a single AddToSendQueue call.
    ''' Only payload bytes are added to mBytesSent and the shared total here. Any failure shuts down
    ''' sending.
    ''' </summary>
    Protected Overridable Sub SendData(data As List(Of AtlasDataPackage))
        Try
            Using ms As New MemoryStream()
                Using bw As New BinaryWriter(ms)
                    For Each dp As AtlasDataPackage In data
                        mLastSentDPMain = dp.MainType
                        mLastSentDPSub = dp.SubType
                        Info.aMainType = mLastSentDPMain
                        Info.aSubType = mLastSentDPSub

                        bw.Write(dp.MainType)
                        bw.Write(dp.SubType)

                        ' Length field: UInt16 for payloads under 65535 bytes; otherwise the
                        ' marker 65535 followed by an Int32 length. A 65534-byte payload takes the
                        ' short form, but a 65535-byte one is written as 65535 then 65535 again as
                        ' Int32. x_ProcessPackage reads the same layout.
                        If dp.data Is Nothing Then
                            bw.Write(CUShort(0))
                        ElseIf dp.data.Length < UInt16.MaxValue Then
                            bw.Write(CUShort(dp.data.Length))
                        Else
                            bw.Write(UInt16.MaxValue)
                            bw.Write(dp.data.Length)
                        End If

                        If dp.data IsNot Nothing AndAlso dp.data.Length > 0 Then
                            bw.Write(dp.data)
                            mBytesSent += dp.data.Length
                            Interlocked.Add(AllSocketBytesOut, dp.data.Length)
                        End If
                        mSentPackageCount += 1
                    Next

                    Me.AddToSendQueue(ms.ToArray())
                End Using
            End Using
        Catch e As Exception
            Disconnect()
        End Try
    End Sub
    ''' <summary>
    ''' Writes one frame in the same layout as the list overload, but here the counters take the
    ''' whole frame length, header included.
    ''' </summary>
    Protected Overridable Sub SendData(dp As AtlasDataPackage)
        mLastSentDPMain = dp.MainType
        mLastSentDPSub = dp.SubType
        Info.aMainType = mLastSentDPMain
        Info.aSubType = mLastSentDPSub
        Try
            Using ms As New MemoryStream()
                Using bw As New BinaryWriter(ms)
                    bw.Write(dp.MainType)
                    bw.Write(dp.SubType)

                    If dp.data Is Nothing Then
                        bw.Write(CUShort(0))
                    ElseIf dp.data.Length < UInt16.MaxValue Then
                        bw.Write(CUShort(dp.data.Length))
                    Else
                        bw.Write(UInt16.MaxValue)
                        bw.Write(dp.data.Length)
                    End If

                    If dp.data IsNot Nothing AndAlso dp.data.Length > 0 Then
                        bw.Write(dp.data)
                    End If
                    mSentPackageCount += 1
                    mBytesSent = CInt(mBytesSent + ms.Length)
                    Interlocked.Add(AllSocketBytesOut, ms.Length)

                    Me.AddToSendQueue(ms.ToArray())
                End Using
            End Using
        Catch e As Exception
            Disconnect()
        End Try
    End Sub
    ''' <summary>
    ''' Frames longer than MaxPacketSize are cut into consecutive slices. With the default of 2048,
    ''' a 5000-byte frame becomes 2048, 2048 and 904 bytes. Each slice goes back through this method
    ''' and takes the short branch. The lock is held for the whole split, so the slices stay
    ''' together in the queue. This works because SyncLock is re-entrant on the same thread.
    ''' </summary>
    Private Sub AddToSendQueue(data As Byte())
        Dim maxSize As Integer = AtlasSocket.MaxPacketSize

        If data.Length > maxSize Then
            ' break up into small packets
            Dim origSize As Integer = data.Length, diffSize As Integer = 0
            SyncLock mSendSync
                Using ms As New MemoryStream()
                    While origSize > 0
                        ms.SetLength(0)
                        ms.Position = 0
                        If origSize > maxSize Then
                            ms.Write(data, diffSize, maxSize)
                            origSize -= maxSize
                            diffSize += maxSize
                        Else
                            ms.Write(data, diffSize, origSize)
                            origSize = 0
                        End If

                        AddToSendQueue(ms.ToArray())
                    End While
                End Using
            End SyncLock
        Else
            SyncLock mSendSync
                ' When nothing is in flight, the data is sent at once. Otherwise it waits in the
                ' queue until the running send completes.
                If Not mSendIsOut Then
                    mSendIsOut = True

                    DoASend(data)
                Else
                    mSendQueue.Enqueue(data)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Called from send completion: sends the next queued chunk after a brief pause, or clears
    ''' mSendIsOut when the queue is empty or the socket is no longer connected, so the next
    ''' AddToSendQueue starts a fresh send. Errors are swallowed.
    ''' </summary>
    Private Sub SendDataInQueue()
        Try
            SyncLock mSendSync
                If mSendQueue.Count > 0 Then
                    If mSock.Connected Then
                        Thread.Sleep(TimeSpan.FromMilliseconds(0.5))
                        Me.DoASend(mSendQueue.Dequeue())
                    Else
                        mSendIsOut = False
                    End If
                Else
                    mSendIsOut = False
                End If
            End SyncLock
        Catch e As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Subclasses return False to keep the socket's default NoDelay setting.
    ''' </summary>
    Protected Overridable Function DoNoDelay() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Attaches an already connected socket and begins reading frames; this must run before any
    ''' send, because DoASend returns at once while no socket is set.
    ''' </summary>
    Public Sub StartReceiving(aSock As Socket)
        mSock = aSock
        If Me.DoNoDelay() Then
            Try
                mSock.NoDelay = True
            Catch e As Exception
            End Try
        End If

        Me.x_WaitForNextDataPackage()
    End Sub

    ''' <summary>
    ''' Resets the reader to expect a 4-byte header: main type, subtype and a UInt16 length.
    ''' </summary>
    Private Sub x_WaitForNextDataPackage()
        mDataBuffer = New Byte(3) {}
        mDesiredReadAmount = 4
        mBufferOffset = 0
        x_WaitForData()
    End Sub
    Private mCurDataPackage As AtlasDataPackage
    ''' <summary>
    ''' State machine for one frame, driven by mCurDataPackage. When it is Nothing, the buffer holds
    ''' a header; otherwise it holds either the 4-byte extended length or the payload. Each branch
    ''' that needs more bytes sets the wanted size, allocates a fresh buffer and returns after
    ''' posting a read. A finished package is dispatched, and then the reader goes back to waiting
    ''' for a header.
    ''' </summary>
    Friend Overridable Sub x_ProcessPackage()
        If mCurDataPackage Is Nothing Then
            ' just got a header
            mCurDataPackage = New AtlasDataPackage()
            mCurDataPackage.mType = mDataBuffer(0)
            mCurDataPackage.mSubType = mDataBuffer(1)

            ' BitConverter uses machine byte order, which matches the little-endian BinaryWriter
            ' on little-endian hosts.
            mCurDataPackage.len = BitConverter.ToUInt16(mDataBuffer, 2)

            If mCurDataPackage.len = UInt16.MaxValue Then
                ' is extended size
                mCurDataPackage.mExtendedSizePending = True
                mDesiredReadAmount = 4
                mBufferOffset = 0
                mDataBuffer = New Byte(3) {}
                x_WaitForData()
                Return
            ElseIf mCurDataPackage.len > 0 Then
                ' get the data
                mDesiredReadAmount = mCurDataPackage.len
                mBufferOffset = 0
                mDataBuffer = New Byte(mCurDataPackage.len - 1) {}
                x_WaitForData()
                Return
            Else
                ' no data, return now
                mReceivedPackageCount += 1
                HandleDataPackage(mCurDataPackage)
            End If
        Else
            ' just got data
            If mCurDataPackage.mExtendedSizePending Then
                ' A negative length throws, and in reader_Completed that leads to CleanUp.
                Dim extLen As Integer = BitConverter.ToInt32(mDataBuffer, 0)
                If extLen < 0 Then
                    Throw New InvalidDataException("Invalid package length")
                End If
                mCurDataPackage.len = extLen
                mCurDataPackage.mExtendedSizePending = False
                mDesiredReadAmount = extLen
                mBufferOffset = 0
                ' the buffer grows as the data arrives
                mDataBuffer = New Byte(Math.Min(extLen, CInt(UInt16.MaxValue)) - 1) {}
                x_WaitForData()
                Return
            Else
                ' normal case
                mCurDataPackage.data = mDataBuffer
                mReceivedPackageCount += 1
                HandleDataPackage(mCurDataPackage)
            End If
        End If

        ' new data package
        mCurDataPackage = Nothing
        x_WaitForNextDataPackage()
    End Sub

    Protected Overridable Sub OnProxyConnect()
    End Sub
    Friend Sub ProxyConnected()
        OnProxyConnect()
    End Sub
    Friend Sub ProxyDataIn(dp As AtlasDataPackage)
        HandleDataPackage(dp)
    End Sub

    Public Sub New()

    End Sub

    Protected Overridable Sub OnStartStreamIn(ID As Guid, numPackets As Integer, Size As Integer)

    End Sub
    Protected Overridable Sub StreamProgressIn(ID As Guid, numPacketsDone As Integer, numPacketsTotal As Integer)
    End Sub
    ''' <summary>
    ''' Removes a finished stream from the table under its lock; the StreamInDP calls this after
    ''' delivering its data.
    ''' </summary>
    Private Sub StreamInDone(aStream As StreamInDP)

        SyncLock mStreamInItems
            mStreamInItems.Remove(aStream.ID)
        End SyncLock
    End Sub
    Private mStreamInItems As New Dictionary(Of Guid, StreamInDP)()

    ''' <summary>
    ''' Process-wide pool of async args shared by every socket. Taking one reuses the oldest pooled
    ''' object or makes a new one. Returning one keeps at most 20 and disposes any beyond that.
    ''' Callers detach their Completed handlers before returning args, so reused objects start
    ''' clean.
    ''' </summary>
    Private Class SocketArgPool
        Private Shared mPool As LinkedList(Of SocketAsyncEventArgs) = New LinkedList(Of SocketAsyncEventArgs)()

        Public Shared Function GetArg() As SocketAsyncEventArgs
            SyncLock mPool
                If mPool.Count > 0 Then
                    Dim res As SocketAsyncEventArgs = mPool.First.Value
                    mPool.RemoveFirst()
                    Return res
                End If
                Return New SocketAsyncEventArgs()
            End SyncLock
        End Function

        Public Shared Sub ReturnToPool(aArg As SocketAsyncEventArgs)
            SyncLock mPool
                If mPool.Count < 20 Then
                    mPool.AddLast(aArg)
                Else
                    aArg.Dispose()
                End If
            End SyncLock
        End Sub

    End Class
End Class
