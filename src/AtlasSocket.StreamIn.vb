Partial Class AtlasSocket

    ''' <summary>
    ''' Data of eStreamSend: the Guid's 16 bytes, then an Int32 packet id. Id -1 announces a stream
    ''' (Byte main type, Byte sub type, Int32 total length, Int32 number of packets); any other id
    ''' carries an Int32 length and that many bytes of the stream. Packets of an unknown stream are
    ''' ignored.
    ''' </summary>
    Private Sub HandleStreamInDP(dp As AtlasDataPackage)
        Using br As New IO.BinaryReader(New IO.MemoryStream(dp.data))
            Dim id As New Guid(br.ReadBytes(16))
            Dim packID As Integer = br.ReadInt32()
            Dim item As StreamInDP = Nothing
            If packID = -1 Then
                item = New StreamInDP With {.ID = id, .MainType = br.ReadByte(), .SubType = br.ReadByte(),
                                            .dataLen = br.ReadInt32(), .numPackets = br.ReadInt32()}
                SyncLock mStreamInItems
                    mStreamInItems(id) = item
                End SyncLock
                OnStartStreamIn(id, item.numPackets, item.dataLen)
                item.Start(Me)
            Else
                SyncLock mStreamInItems
                    If Not mStreamInItems.TryGetValue(id, item) Then Return
                End SyncLock
                Dim len As Integer = br.ReadInt32()
                ' Reported before the last packet is handed on, so the handler's status comes last.
                StreamProgressIn(id, packID + 1, item.numPackets)
                item.DataIn(packID, len, br.ReadBytes(len))
            End If
        End Using
    End Sub

End Class
