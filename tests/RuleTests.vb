Public Class ProgramVersionTests

    <Fact>
    Public Sub HigherPartOutranksEveryLowerPart()
        Dim high As New ProgramVersion(2, 0, 0, 0)
        Dim low As New ProgramVersion(1, 9, 9, 9)
        Assert.True(high > low)
        Assert.False(high < low)
        Assert.True(low < high)
        Assert.False(low > high)
        Assert.True(New ProgramVersion(1, 2, 3, 5) > New ProgramVersion(1, 2, 3, 4))
    End Sub

    <Fact>
    Public Sub EqualVersionsAreNeitherGreaterNorLess()
        Dim a As New ProgramVersion(1, 2, 3, 4)
        Dim b As New ProgramVersion(1, 2, 3, 4)
        Assert.False(a > b)
        Assert.False(a < b)
        Assert.True(a = b)
        Assert.False(a <> b)
    End Sub

    <Fact>
    Public Sub BytesReadBackByFromBytesAndFromStream()
        Dim original As New ProgramVersion(16, 3, 250, 7)
        Dim bytes = original.toBytes()

        Dim fromBytes As New ProgramVersion
        fromBytes.FromBytes(bytes)
        Assert.Equal("16.3.250.7", fromBytes.ToString())

        ' A byte 1 is appended after the version bytes, so reading it back as True proves
        ' FromStream consumes exactly the version's bytes and no more.
        Using reader As New IO.BinaryReader(New IO.MemoryStream(bytes.Concat({CByte(1)}).ToArray()))
            Dim fromStream As New ProgramVersion
            fromStream.FromStream(reader)
            Assert.True(fromStream = original)
            Assert.True(reader.ReadBoolean())
        End Using
    End Sub

    <Fact>
    Public Sub IsVersion0OnlyWhenEveryPartIsZero()
        Assert.True(New ProgramVersion().IsVersion0())
        Assert.False(New ProgramVersion(0, 0, 0, 1).IsVersion0())
        ' A file with no version resource has no file version at all.
        Dim noVersion = IO.Path.GetTempFileName()
        Try
            ' The path constructor reads the empty temp file's version, which must come out as all
            ' zeros; Finally deletes the file even when the assert fails.
            Assert.True(New ProgramVersion(noVersion).IsVersion0())
        Finally
            IO.File.Delete(noVersion)
        End Try
    End Sub

End Class

Public Class AtlasDataPackageTests

    Private Shared Function RoundTrip(dp As AtlasDataPackage) As AtlasDataPackage
        ' The result starts with types 9 and 9, so the later asserts show that fromBytes
        ' overwrites both types from the bytes.
        Dim back As New AtlasDataPackage(9, 9)
        back.fromBytes(dp.GetDPBytes())
        Return back
    End Function

    <Fact>
    Public Sub NoPayloadReadsBack()
        Dim dp As New AtlasDataPackage(1, 120)
        Dim bytes = dp.GetDPBytes()
        ' Main type, sub type, then a UInt16 length of zero and no payload bytes.
        Assert.Equal({CByte(1), CByte(120), CByte(0), CByte(0)}, bytes)
        Dim back = RoundTrip(dp)
        Assert.Equal(1, back.MainType)
        Assert.Equal(120, back.SubType)
        Assert.Null(back.data)
    End Sub

    <Fact>
    Public Sub PayloadOf65535OrMoreUsesExtendedLength()
        For Each size In {65535, 70000}
            Dim dp As New AtlasDataPackage(1, 121)
            dp.data = Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 251)).ToArray()
            Dim bytes = dp.GetDPBytes()
            ' 70000 gives 70008 bytes: two type bytes, the two-byte 65535 marker, the four-byte
            ' Int32 length, then the data.
            Assert.Equal(size + 8, bytes.Length)
            Assert.Equal(size, BitConverter.ToInt32(bytes, 4))
            Assert.Equal(dp.data, RoundTrip(dp).data)
        Next
    End Sub

    <Fact>
    Public Sub PublicConstructorRefusesMainType0()
        Assert.ThrowsAny(Of Exception)(Function() New AtlasDataPackage(0, 1))
        Assert.Equal(0, New AtlasServerDataPackage(AtlasServerDataPackage.eAtlasServerMessage.PingReply).MainType)
    End Sub

End Class

Public Class DirZipTests

    <Fact>
    Public Sub ZipWithSubfolderComesOutWhole()
        Dim target = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim zipped As Byte()
        Using zip As New Ionic.Zip.ZipFile, ms As New IO.MemoryStream
            zip.AddEntry("TMain.exe", "main")
            ' The slash in the entry name puts the file in a data subfolder, which extraction must
            ' create.
            zip.AddEntry("data/sub.txt", "inner")
            zip.Save(ms)
            zipped = ms.ToArray()
        End Using
        IO.Directory.CreateDirectory(target)
        Try
            dirZip.DecompressToDirectory(zipped, target)
            Assert.Equal("main", IO.File.ReadAllText(IO.Path.Combine(target, "TMain.exe")))
            Assert.Equal("inner", IO.File.ReadAllText(IO.Path.Combine(target, "data", "sub.txt")))
        Finally
            IO.Directory.Delete(target, True)
        End Try
    End Sub

End Class
