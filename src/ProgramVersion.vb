' Stores a four-part version number that can be read from a file's version resource, compared,
' serialized and printed. Comparisons check Major, Minor, Revision and MinorRevision in that order
' and decide at the first part that differs. toBytes writes the four parts as 64-bit integers, 32
' bytes in all, and FromBytes or FromStream read them back in the same order.
Imports System.IO

Public Class ProgramVersion
    Public Major As Long
    Public Minor As Long
    Public Revision As Long
    Public MinorRevision As Long


    Public Sub New()

    End Sub

    Public Sub New(aMajor As Long, aMinor As Long, aRevision As Long, aMinorRevision As Long)
        Major = aMajor
        Minor = aMinor
        Revision = aRevision
        MinorRevision = aMinorRevision
    End Sub
    ''' <summary>
    ''' All parts stay at zero when the file has no version string, the string doesn't split into
    ''' exactly four parts, or a part fails to convert. Parts converted before a failing one keep
    ''' their values, so "1.2.x.4" yields 1.2.0.0.
    ''' </summary>
    Public Sub New(aFilePath As String)
        Dim fvI As FileVersionInfo = FileVersionInfo.GetVersionInfo(aFilePath)
        Dim full As String = If(fvI.FileVersion, "")
        Dim vers() As String = full.Split("."c)
        If vers.Count = 4 Then
            Try
                Major = CLng(vers(0))
                Minor = CLng(vers(1))
                Revision = CLng(vers(2))
                MinorRevision = CLng(vers(3))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Shared Operator >(x As ProgramVersion, y As ProgramVersion) As Boolean
        If x.Major > y.Major Then Return True
        If x.Major = y.Major Then
            If x.Minor > y.Minor Then Return True
            If x.Minor = y.Minor Then

                If x.Revision > y.Revision Then Return True

                If x.Revision = y.Revision Then

                    If x.MinorRevision > y.MinorRevision Then Return True

                End If
            End If
        End If
        Return False
    End Operator
    Public Shared Operator <(x As ProgramVersion, y As ProgramVersion) As Boolean
        If x.Major < y.Major Then Return True
        If x.Major = y.Major Then
            If x.Minor < y.Minor Then Return True
            If x.Minor = y.Minor Then

                If x.Revision < y.Revision Then Return True

                If x.Revision = y.Revision Then

                    If x.MinorRevision < y.MinorRevision Then Return True

                End If
            End If
        End If
        Return False
    End Operator
    Public Shared Operator =(x As ProgramVersion, y As ProgramVersion) As Boolean
        If x.Major <> y.Major Then Return False
        If x.Minor <> y.Minor Then Return False
        If x.Revision <> y.Revision Then Return False
        If x.MinorRevision <> y.MinorRevision Then Return False
        Return True
    End Operator
    Public Shared Operator <>(x As ProgramVersion, y As ProgramVersion) As Boolean
        If x.Major <> y.Major OrElse _
        x.Minor <> y.Minor OrElse x.Revision <> y.Revision _
        OrElse x.MinorRevision <> y.MinorRevision Then
            Return True 'not equal
        End If
        Return False 'Else, equal
    End Operator

    Public Function toBytes() As Byte()
        Using stream As New MemoryStream
            Using writer As New BinaryWriter(stream)
                writer.Write(Major)
                writer.Write(Minor)
                writer.Write(Revision)
                writer.Write(MinorRevision)
                Return stream.ToArray
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Reads from the start of dat. With fewer than 32 bytes, ReadInt64 throws EndOfStreamException
    ''' after the earlier parts have already been overwritten.
    ''' </summary>
    Public Sub FromBytes(dat() As Byte)
        Using stream As New MemoryStream(dat)
            Using reader As New BinaryReader(stream)
                Major = reader.ReadInt64
                Minor = reader.ReadInt64
                Revision = reader.ReadInt64
                MinorRevision = reader.ReadInt64
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Advances the caller's reader by 32 bytes and leaves it open, so the version can sit among
    ''' other fields of a larger stream.
    ''' </summary>
    Public Sub FromStream(reader As BinaryReader)
        Major = reader.ReadInt64
        Minor = reader.ReadInt64
        Revision = reader.ReadInt64
        MinorRevision = reader.ReadInt64
    End Sub
    Public Overrides Function ToString() As String
        Return Major & "." & Minor & "." & Revision & "." & MinorRevision
    End Function
    ''' <summary>
    ''' True only when all four parts are zero, which is also what the file constructor leaves when
    ''' it finds no usable version.
    ''' </summary>
    Public Function IsVersion0() As Boolean
        If Major <> 0 OrElse Minor <> 0 OrElse Revision <> 0 OrElse MinorRevision <> 0 Then Return False
        Return True
    End Function

End Class
