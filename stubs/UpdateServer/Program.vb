' Stand-in for the launcher's update server, which cannot be had here. It answers a PingRequest
' with a PingReply, and a GetWindowsUpdate from a data folder:
'   <data>\launcher\<a.b.c.d>\*.exe   newer launchers, sent as "uu" & the exe's name (eRunExe)
'   <data>\<program id>\<a.b.c.d>\    builds of a program, sent zipped (eUpdateV2)
' A response longer than one chunk goes as a stream, in the layout AtlasSocket.HandleStreamInDP reads.
Public Module Program

    Private Const ChunkSize As Integer = 4096
    Private Const UpdateMainType As Byte = 1, GetWindowsUpdate As Byte = 120, GetWindowsUpdateResp As Byte = 121
    Private Const StreamMainType As Byte = 254, eStreamSend As Byte = 101, eStreamReply As Byte = 102
    Private Const eNoUpdate As Byte = 0, eRunExe As Byte = 2, eUpdateV2 As Byte = 3

    ''' <summary>
    ''' Arguments: the data folder, then the port (default 4502).
    ''' </summary>
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 4502)
        Listen(args(0), port)
        Console.WriteLine("Update server stand-in on 127.0.0.1:" & port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 (port 0 picks a free one) and serves each connection on its own thread
    ''' until the listener is stopped.
    ''' </summary>
    Public Function Listen(dataDir As String, port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptLoop As New Thread(Sub()
                                         Try
                                             While True
                                                 Dim client = listener.AcceptTcpClient()
                                                 Dim serveOne As New Thread(Sub() Serve(client, dataDir)) With {.IsBackground = True}
                                                 serveOne.Start()
                                             End While
                                         Catch ex As SocketException
                                         End Try
                                     End Sub) With {.IsBackground = True}
        acceptLoop.Start()
        Return listener
    End Function

    ''' <summary>
    ''' Answers one launcher until it closes the connection.
    ''' </summary>
    Private Sub Serve(client As TcpClient, dataDir As String)
        Dim streams As New Dictionary(Of Guid, Byte())
        Using reader As New BinaryReader(client.GetStream())
            Dim net = reader.BaseStream
            Try
                While True
                    Dim dp = ReadPackage(reader)
                    If dp.MainType = 0 AndAlso dp.SubType = AtlasServerDataPackage.eAtlasServerMessage.PingRequest Then
                        Send(net, New AtlasServerDataPackage(AtlasServerDataPackage.eAtlasServerMessage.PingReply))
                    ElseIf dp.MainType = UpdateMainType AndAlso dp.SubType = GetWindowsUpdate Then
                        Dim response = UpdateResponse(dataDir, dp.data)
                        If response.Length <= ChunkSize Then
                            Send(net, New AtlasDataPackage(UpdateMainType, GetWindowsUpdateResp) With {.data = response})
                        Else
                            Dim id = Guid.NewGuid()
                            streams(id) = response
                            Send(net, StreamSend(id, -1, Sub(bw)
                                                             bw.Write(UpdateMainType)
                                                             bw.Write(GetWindowsUpdateResp)
                                                             bw.Write(response.Length)
                                                             bw.Write((response.Length + ChunkSize - 1) \ ChunkSize)
                                                         End Sub))
                        End If
                    ElseIf dp.MainType = StreamMainType AndAlso dp.SubType = eStreamReply Then
                        Dim id As New Guid(dp.data.Take(16).ToArray())
                        Dim packID = BitConverter.ToInt32(dp.data, 16)
                        Dim whole As Byte() = Nothing
                        If streams.TryGetValue(id, whole) Then
                            Dim start = packID * ChunkSize
                            Dim len = Math.Min(ChunkSize, whole.Length - start)
                            Send(net, StreamSend(id, packID, Sub(bw)
                                                                 bw.Write(len)
                                                                 bw.Write(whole, start, len)
                                                             End Sub))
                            If start + len = whole.Length Then streams.Remove(id)
                        End If
                    End If
                End While
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Byte main type, Byte sub type, UInt16 length, an Int32 length when that is 65535, the data.
    ''' </summary>
    Private Function ReadPackage(reader As BinaryReader) As AtlasDataPackage
        Dim dp As New AtlasDataPackage()
        dp.mType = reader.ReadByte()
        dp.mSubType = reader.ReadByte()
        Dim len As Integer = reader.ReadUInt16()
        If len = UInt16.MaxValue Then len = reader.ReadInt32()
        dp.data = reader.ReadBytes(len)
        Return dp
    End Function

    Private Sub Send(net As Stream, dp As AtlasDataPackage)
        Dim bytes = dp.GetDPBytes()
        net.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' eStreamSend data: the Guid's 16 bytes, the Int32 packet id, then what writeRest adds.
    ''' </summary>
    Private Function StreamSend(id As Guid, packID As Integer, writeRest As Action(Of BinaryWriter)) As AtlasDataPackage
        Using ms As New MemoryStream, bw As New BinaryWriter(ms)
            bw.Write(id.ToByteArray())
            bw.Write(packID)
            writeRest(bw)
            Return New AtlasDataPackage(StreamMainType, eStreamSend) With {.data = ms.ToArray()}
        End Using
    End Function

    ''' <summary>
    ''' Reads the request as CheckSocket.SendRequest writes it and builds the data that
    ''' CheckSocket.GetWindowsUpdateResp reads.
    ''' </summary>
    Private Function UpdateResponse(dataDir As String, request As Byte()) As Byte()
        Dim programID As String, allowLauncher As Boolean, allowProgram As Boolean
        Dim maxVersion As New ProgramVersion, launcherVersion As New ProgramVersion
        Using br As New BinaryReader(New MemoryStream(request))
            programID = br.ReadString()
            br.ReadInt64()
            br.ReadString()
            maxVersion.FromBytes(br.ReadBytes(br.ReadInt32()))
            launcherVersion.FromBytes(br.ReadBytes(br.ReadInt32()))
            allowLauncher = br.ReadBoolean()
            allowProgram = br.ReadBoolean()
        End Using

        Using ms As New MemoryStream, bw As New BinaryWriter(ms)
            Dim launcherDir = If(allowLauncher, NewestFolder(Path.Combine(dataDir, "launcher"), launcherVersion), Nothing)
            Dim programDir = If(allowProgram, NewestFolder(Path.Combine(dataDir, programID), maxVersion), Nothing)
            If launcherDir IsNot Nothing Then
                Dim exe = Directory.GetFiles(launcherDir, "*.exe")(0)
                Dim bytes = File.ReadAllBytes(exe)
                bw.Write(eRunExe)
                bw.Write("uu" & Path.GetFileName(exe))
                bw.Write(bytes.Length)
                bw.Write(bytes)
            ElseIf programDir IsNot Nothing Then
                Dim versionBytes = FolderVersion(programDir).toBytes()
                Dim zipped As Byte()
                Using zip As New Ionic.Zip.ZipFile, zipStream As New MemoryStream
                    zip.AddDirectory(programDir)
                    zip.Save(zipStream)
                    zipped = zipStream.ToArray()
                End Using
                bw.Write(eUpdateV2)
                bw.Write(Path.GetFileName(programDir))
                bw.Write(versionBytes.Length)
                bw.Write(versionBytes)
                bw.Write(Path.GetFileName(programDir))
                bw.Write(zipped.Length)
                bw.Write(zipped)
            Else
                bw.Write(eNoUpdate)
            End If
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The folder under root named a.b.c.d with the highest version above newerThan, or Nothing.
    ''' </summary>
    Private Function NewestFolder(root As String, newerThan As ProgramVersion) As String
        Dim best As String = Nothing
        If Not Directory.Exists(root) Then Return Nothing
        For Each folder In Directory.GetDirectories(root)
            Dim version = FolderVersion(folder)
            If version IsNot Nothing AndAlso version > newerThan Then
                best = folder
                newerThan = version
            End If
        Next
        Return best
    End Function

    Private Function FolderVersion(folder As String) As ProgramVersion
        Dim parts = Path.GetFileName(folder).Split("."c)
        Dim part As Long
        If parts.Length <> 4 OrElse Not parts.All(Function(p) Long.TryParse(p, part)) Then Return Nothing
        Return New ProgramVersion(CLng(parts(0)), CLng(parts(1)), CLng(parts(2)), CLng(parts(3)))
    End Function

End Module
