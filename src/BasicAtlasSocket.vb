Imports System.Net
Imports System.Net.Sockets
Friend MustInherit Class BasicAtlasSocket
    Inherits AtlasSocket

#Region "Connected/Disconnect"


    ''' <summary>
    ''' Status values passed to the hook and the event; Encrypted is not raised in this file.
    ''' </summary>
    Public Enum ConnectedStatus

        Connected
        ConnectFailed
        Disconnected
        Encrypted
    End Enum

    Public Event ConnectedStatusChanged(status As ConnectedStatus, msg As String)

    ''' <summary>
    ''' Exceptions thrown by event handlers are swallowed, so a faulty subscriber cannot break the
    ''' caller.
    ''' </summary>
    Protected Sub RaiseConnectedStatusChanged(val As ConnectedStatus)
        Try
            RaiseEvent ConnectedStatusChanged(val, "")
        Catch e As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Every status change goes out twice: first to the overridable ConnectStatusChanged, then to
    ''' ConnectedStatusChanged subscribers. Both report Disconnected after CleanUp.
    ''' </summary>
    Protected Overrides Sub Disconnected()
        MyBase.Disconnected()
        ConnectStatusChanged(ConnectedStatus.Disconnected, "")
        RaiseEvent ConnectedStatusChanged(ConnectedStatus.Disconnected, "")
    End Sub
    Public Overridable Sub ConnectStatusChanged(status As ConnectedStatus, msg As String)
    End Sub
    Public Class SocketConnectIP
        Public Sub New(aIP As String, aPort As Integer)
            Me.IP = aIP
            Me.Port = aPort
        End Sub
        Public IP As String
        Public Port As Integer
    End Class
    Private mPendingPort As Integer
    Public IgnoreProxy As Boolean = False
    ''' <summary>
    ''' Starts an IPv4 TCP connect. A literal address is parsed directly; if parsing fails, the text
    ''' is treated as a host name through DnsEndPoint. A Nothing target throws inside the Try and is
    ''' reported as ConnectFailed with the exception text. The address and port are stored before
    ''' the attempt; the port is stored as text in Info.
    ''' </summary>
    Public Sub ConnectByIP(aTarget As SocketConnectIP)
        If aTarget IsNot Nothing Then
            Me.mConIP = aTarget.IP
            Me.mConPort = aTarget.Port
            Info.Port = aTarget.Port
        End If
        Dim ip As String, port As Integer
        Dim cs As Socket
        Try

            ip = aTarget.IP
            port = aTarget.Port

            cs = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            Dim ipe As EndPoint = Nothing
            Try
                ipe = New IPEndPoint(IPAddress.Parse(ip), port)
            Catch e As Exception
            End Try

            If ipe Is Nothing Then
                ipe = New DnsEndPoint(ip, port)
            End If
            If ipe Is Nothing Then
                ConnectStatusChanged(ConnectedStatus.ConnectFailed, "Invalid Address")
                RaiseEvent ConnectedStatusChanged(ConnectedStatus.ConnectFailed, "Invalid Address")
            End If

            Dim conArgs As New SocketAsyncEventArgs()
            conArgs.UserToken = cs
            conArgs.RemoteEndPoint = ipe
            AddHandler conArgs.Completed, AddressOf conArgs_Completed
            ' When ConnectAsync returns False the connect finished at once and raises no event, so
            ' the handler is called directly.
            If cs.ConnectAsync(conArgs) = False Then
                ' connected
                conArgs_Completed(Nothing, conArgs)
            End If
        Catch e As Exception
            ConnectStatusChanged(ConnectedStatus.ConnectFailed, e.ToString())
            RaiseEvent ConnectedStatusChanged(ConnectedStatus.ConnectFailed, e.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' On failure, the new socket is closed and the SocketError name is reported. On success,
    ''' receiving starts before Connected is reported, so a handler that sends already finds the
    ''' socket attached. The args are disposed, not pooled.
    ''' </summary>
    Friend Sub conArgs_Completed(sender As Object, e As SocketAsyncEventArgs)
        RemoveHandler e.Completed, AddressOf conArgs_Completed
        Try
            If e.SocketError <> SocketError.Success Then
                DirectCast(e.UserToken, Socket).Close()
                ConnectStatusChanged(ConnectedStatus.ConnectFailed, e.SocketError.ToString())
                RaiseEvent ConnectedStatusChanged(ConnectedStatus.ConnectFailed, e.SocketError.ToString())
                Return
            End If

            StartReceiving(DirectCast(e.UserToken, Socket))

            ConnectStatusChanged(ConnectedStatus.Connected, "")
            RaiseEvent ConnectedStatusChanged(ConnectedStatus.Connected, "")
        Catch e2 As Exception
        Finally
            e.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Maps proxy subtypes to statuses; eProxyDisconnected takes no action here.
    ''' </summary>
    Protected Overrides Sub ProxyDPIn(dp As AtlasDataPackage)
        If dp.SubType = AtlasDataPackage.eProxyMessageType.eProxyConnected Then
            ConnectStatusChanged(ConnectedStatus.Connected, "")
            RaiseEvent ConnectedStatusChanged(ConnectedStatus.Connected, "")
        ElseIf dp.SubType = AtlasDataPackage.eProxyMessageType.eProxyConnectFailed Then
            ConnectStatusChanged(ConnectedStatus.ConnectFailed, "Proxy Connect Failed")
            RaiseEvent ConnectedStatusChanged(ConnectedStatus.ConnectFailed, "Proxy Connect Failed")
        ElseIf dp.SubType = AtlasDataPackage.eProxyMessageType.eProxyDisconnected Then
        End If
    End Sub
    Private mConIP As String
    Private mConPort As Integer
    ''' <summary>
    ''' Reports Connected through both channels when ProxyConnected is called.
    ''' </summary>
    Protected Overrides Sub OnProxyConnect()
        MyBase.OnProxyConnect()
        ConnectStatusChanged(ConnectedStatus.Connected, "")
        RaiseEvent ConnectedStatusChanged(ConnectedStatus.Connected, "")
    End Sub
#End Region

End Class
