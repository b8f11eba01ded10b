Imports System.IO
Imports System.IO.Compression

Friend Class dirZip

    ''' <summary>
    ''' Writes one record: a 4-byte count of path characters, each character as 2 bytes, a 4-byte
    ''' content length, then the raw content, all in machine byte order. For example, "a.txt" with 3
    ''' bytes of content gives 4+10+4+3 = 21 bytes before compression.
    ''' </summary>
    Friend Shared Sub CompressFile(ByVal sDir As String, ByVal sRelativePath As String, ByVal zipStream As GZipStream)
        'Compress file name
        Dim chars As Char() = sRelativePath.ToCharArray
        zipStream.Write(BitConverter.GetBytes(chars.Length), 0, 4)
        Dim c As Char
        For Each c In chars
            zipStream.Write(BitConverter.GetBytes(c), 0, 2)
        Next

        'Compress file content
        Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(sDir, sRelativePath))
        zipStream.Write(BitConverter.GetBytes(bytes.Length), 0, 4)
        zipStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Reads one record in the layout CompressFile writes. It returns False only when fewer than 4
    ''' bytes remain for the name length, which marks the end of the stream, so a caller can loop
    ''' until False.
    ''' </summary>
    Friend Shared Function DecompressFile(ByVal sDir As String, ByVal zipStream As GZipStream) As Boolean
        'Decompress file name
        Dim bytes As Byte() = New Byte(3) {}
        Dim Length, nLength As Integer
        Dim count As Integer = zipStream.Read(bytes, 0, 4)

        If count < 4 Then
            Return False
        End If

        Length = BitConverter.ToInt32(bytes, 0)

        bytes = New Byte(1) {}
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To Length - 1
            zipStream.Read(bytes, 0, 2)
            Dim ch As Char = BitConverter.ToChar(bytes, 0)
            sb.Append(ch)
        Next
        Dim sRelativePath As String = sb.ToString()

        'Decompress file content
        bytes = New Byte(3) {}
        Call New BinaryReader(zipStream).ReadBytes(4).CopyTo(bytes, 0)
        nLength = BitConverter.ToInt32(bytes, 0)

        bytes = New Byte(nLength - 1) {}
        Call New BinaryReader(zipStream).ReadBytes(nLength).CopyTo(bytes, 0)

        Dim sFileName As String = Path.Combine(sDir, sRelativePath)
        ' Paths that resolve outside sDir are not written. True is still returned, because the
        ' record's content has already been read and the next record can follow.
        If Not IsInsideDirectory(sDir, sFileName) Then
            Return True
        End If
        Dim sFilePath As String = Path.GetDirectoryName(sFileName)

        If Not Directory.Exists(sFilePath) Then
            Directory.CreateDirectory(sFilePath)
        End If

        Using outFile As New IO.FileStream(sFileName, FileMode.Create, FileAccess.Write, FileShare.None)
            outFile.Write(bytes, 0, nLength)
        End Using

        Return True
    End Function

    Friend Shared Function CompressDirectory(ByVal sInDir As String) As Byte()
        ' Get The files
        Dim sFiles As String() = Directory.GetFiles(sInDir, "*.*", SearchOption.AllDirectories)
        Dim sRelativePath As String
        ' prefix is the index where the relative path begins, skipping the separator: for "C:\in"
        ' it is 6, and for "C:\in\" it is also 6.
        Dim prefix As Integer = If(sInDir.Chars(sInDir.Length - 1) = Path.DirectorySeparatorChar, sInDir.Length, sInDir.Length + 1)
        Using destMemoryStream = New IO.MemoryStream
            Using zipStream = New GZipStream(destMemoryStream, CompressionMode.Compress)
                Dim sFile As String
                For Each sFile In sFiles
                    sRelativePath = sFile.Substring(prefix)
                    CompressFile(sInDir, sRelativePath, zipStream)
                Next
            End Using
            ' This runs after the GZipStream block ends, so all compressed data has been flushed
            ' into the memory stream. ToArray still works on a closed MemoryStream.
            Return destMemoryStream.ToArray()
        End Using

    End Function

    ''' <summary>
    ''' Reads data as a zip archive through Ionic.Zip and extracts every entry into sDir, rather
    ''' than the record layout that DecompressFile reads.
    ''' </summary>
    Friend Shared Sub DecompressToDirectory(ByVal data As Byte(), ByVal sDir As String)

        Using memstream As Stream = New MemoryStream(data)

            Using archive As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(memstream)
                archive.ExtractAll(sDir)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Both paths are made absolute before comparing them. The added trailing separator stops
    ''' "C:\out" from matching "C:\outside\x". An empty sDir means the current directory, and the
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideDirectory(ByVal sDir As String, ByVal sFileName As String) As Boolean
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sDir), ".", sDir))
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase &= Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(sFileName).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Delegate Sub ProgressDelegate(ByVal sMessage As String)

End Class
