''' <summary>
''' Connects to one address and port and reports through a callback whether the server answers a
''' ping. Go stores the target and callback, then connects. A Connected status sends the ping, a
''' failed connect reports False, and a PingReply server package reports True and disconnects.
''' </summary>
Friend Class PingTest
    Inherits BasicAtlasSocket

    Private mIP As String
    Private mPort As Integer
    Private mCallB As PingSuccess

    Public Delegate Sub PingSuccess(ByVal Success As Boolean, ByVal aIP As String, ByVal aPort As Integer)

    Public Sub Go(ByVal aIP As String, ByVal aPort As Integer, ByVal aCallB As PingSuccess)
        ' The fields are set before ConnectByIP so they are ready whenever the status callback
        ' runs.
        mIP = aIP
        mPort = aPort
        mCallB = aCallB
        ConnectByIP(New SocketConnectIP(aIP, aPort))
    End Sub

    Public Overrides Sub ConnectStatusChanged(ByVal status As ConnectedStatus, ByVal msg As String)
        ' Any other status is ignored, so the callback fires only on ConnectFailed here or on a
        ' PingReply.
        Select Case status
            Case BasicAtlasSocket.ConnectedStatus.Connected
                SendPing()
            Case BasicAtlasSocket.ConnectedStatus.ConnectFailed
                mCallB(False, mIP, mPort)
        End Select
    End Sub

    Protected Overrides Sub DataPackageIn(ByVal dp As AtlasDataPackage)
        'nothing
    End Sub

    Protected Overrides Sub ServerDataPackageIn(ByVal dp As AtlasServerDataPackage)
        Logger.AddLog("Ping Received")
        If dp.ServerMessageType = AtlasServerDataPackage.eAtlasServerMessage.PingReply Then
            mCallB(True, mIP, mPort)
            Disconnect()

        End If

    End Sub

End Class
