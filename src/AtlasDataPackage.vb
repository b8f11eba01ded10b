''' <summary>
''' Holds one message as a main type byte, a sub-type byte and an optional payload, and converts it
''' to and from a length-prefixed byte layout. GetDPBytes writes the two type bytes, then a UInt16
''' payload length, or the 65535 marker followed by an Int32 length for large payloads. fromBytes
''' reads that same layout back into the fields. The public constructor refuses main type 0, so
''' type-0 packages come from a derived class setting the fields itself or from parsed bytes.
''' </summary>
Public Class AtlasDataPackage

    ''' <summary>
    ''' Parameterless constructor lets derived classes skip the type-0 check and assign mType and
    ''' mSubType themselves.
    ''' </summary>
    Protected Friend Sub New()

    End Sub

    Public Sub New(ByVal aType As Byte, ByVal aSubType As Byte)

        mType = aType
        mSubType = aSubType

        ' Both fields are already assigned, but the exception aborts construction, so the caller
        ' never receives a type-0 object.
        If mType = 0 Then
            Throw New Exception("0 is only allowed for server messages")
        End If

    End Sub

    Public ReadOnly Property MainType() As Byte
        Get
            Return mType
        End Get
    End Property

    Public ReadOnly Property SubType() As Byte
        Get
            Return mSubType
        End Get
    End Property

    Friend mType As Byte
    Friend mSubType As Byte

    Public RecievedSecurely As Boolean = False

    Friend len As Integer

    Public data As Byte()

    Friend mExtendedSizePending As Boolean = False

    Public Sub fromBytes(ByVal dat As Byte())

        Using databuffer As New System.IO.MemoryStream(dat)
            Using bufferreader As New System.IO.BinaryReader(databuffer)
                mType = bufferreader.ReadByte()
                mSubType = bufferreader.ReadByte()
                Dim size As Integer = bufferreader.ReadUInt16()
                If size = UInt16.MaxValue Then
                    ' Have extended
                    size = bufferreader.ReadInt32()
                End If
                If size > 0 Then
                    ' Reads at most the bytes left in the buffer, so a truncated buffer gives a
                    ' shorter payload instead of an exception. With size 0, data keeps whatever it
                    ' held before.
                    data = bufferreader.ReadBytes(CInt(Math.Min(size, databuffer.Length - databuffer.Position)))
                End If
            End Using
        End Using

    End Sub

    Public Function GetDPBytes() As Byte()

        Dim bytes As Byte()

        'create a memorystream to convert all the data types to bytes
        Using databuffer As New IO.MemoryStream()
            'create a binarywriter to convert data types like integers
            'to bytes
            Using binarywriter As New IO.BinaryWriter(databuffer)

                'write the data package prefixes
                binarywriter.Write(mType)
                binarywriter.Write(mSubType)

                    If data Is Nothing Then
                        binarywriter.Write(CType(0, UInt16))
                    Else
                        ' Example: a 10-byte payload gives a 4-byte header, and 70000 bytes gives
                        ' FF FF then the Int32 70000, an 8-byte header. Exactly 65535 also takes
                        ' the extended form, because that short value is the marker.
                        If data.Length < UInt16.MaxValue Then
                            binarywriter.Write(CType(data.Length, UInt16))
                        Else
                            binarywriter.Write(UInt16.MaxValue)
                            binarywriter.Write(data.Length)
                        End If
                    End If




                If Not data Is Nothing AndAlso data.Length > 0 Then
                    binarywriter.Write(data)
                End If

                bytes = databuffer.ToArray()

            End Using
        End Using
        Return bytes
    End Function

    Public Enum eSpecialTypes As Byte
        eAtlasServerMessage = 0
        eProxyMessage = 255
    End Enum

    Public Enum eProxyMessageType As Byte
        eProxyConnected
        eProxyConnectFailed
        eProxyDisconnected
    End Enum

End Class
