''' <summary>
''' Server-level package whose main type is fixed at 0, with the eAtlasServerMessage value stored in
''' the sub-type byte and read back by ServerMessageType.
''' </summary>
Public Class AtlasServerDataPackage
    Inherits AtlasDataPackage


    Public Sub New(ByVal ServerMessageType As eAtlasServerMessage)

        mType = 0
        mSubType = ServerMessageType

    End Sub

    Public ReadOnly Property ServerMessageType() As eAtlasServerMessage
        Get
            Return mSubType
        End Get
    End Property

    Public Enum eAtlasServerMessage As Byte
        PingRequest
        PingReply
        Redirect
        ServerStatusRequest
        ServerStatusReply
        Tracking
    End Enum
End Class
