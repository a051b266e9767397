''' <summary>
''' The atoms MP4Writer writes, read back as a box tree.
''' </summary>
Public Class MP4WriterTests
    ''' <summary>
    ''' Block sizes are 100 + ((i·37) Mod 300), from 100 to 399; for example, i = 9 gives 100 + 33 =
    ''' 133. Each data byte equals its offset modulo 256, so a byte read from the file shows which
    ''' offset of the AAC data it came from. An empty title also sets track 0, which writes no tags.
    ''' </summary>
    Private Shared Function WriteSample(ByVal BlockCount As Integer, ByVal Title As String, ByRef Sizes As List(Of Integer)) As Byte()
        Dim Writer As New MP4Writer
        Sizes = Enumerable.Range(0, BlockCount).Select(Function(i) 100 + (i * 37) Mod 300).ToList()
        Writer.AACDataBlockSize_List = Sizes
        Writer.AACDataSizeBytes = Sizes.Sum()
        Writer.AACData = Enumerable.Range(0, Writer.AACDataSizeBytes).Select(Function(i) CByte(i And &HFF)).ToArray()
        Writer.DurationInSamples = BlockCount * 1024
        Writer.Channels = 1
        Writer.AverageBitrate = 128000
        Writer.Tags.tagTitle = Title
        Writer.Tags.tagTrackN = If(Title = "", 0, 3)
        Writer.Tags.tagTotalTracks = 12
        Dim FilePath As String = Path.Combine(NewFolder(), "out.m4a")
        Writer.WriteToFile(FilePath)
        Return File.ReadAllBytes(FilePath)
    End Function

    Private Shared Function Find(ByVal Tree As List(Of String), ByVal Name As String) As Integer()
        Dim Entry As String = Tree.First(Function(b) b.StartsWith(Name & "="))
        Dim SizeAt() As String = Entry.Substring(Name.Length + 1).Split("@"c)
        Return {CInt(SizeAt(0)), CInt(SizeAt(1))}
    End Function

    Public Shared Sub BoxesNestAndTheTablesDescribeTheBlocks()
        Dim Sizes As List(Of Integer) = Nothing
        Dim Data() As Byte = WriteSample(50, "Song", Sizes)
        Dim Tree As List(Of String) = Boxes(Data)
        Assert.IsTrue(Not Tree.Any(Function(b) b.Contains("boxes end")), "box sizes add up: " & String.Join(" ", Tree))
        ' Entries without "/" are top-level boxes, and their first four characters are the box
        ' type.
        Assert.AreEqual("ftyp moov free mdat", String.Join(" ", Tree.Where(Function(b) Not b.Contains("/")).Select(Function(b) b.Substring(0, 4))), "top level")
        For Each Name As String In {"moov/mvhd", "moov/trak/tkhd", "moov/trak/mdia/mdhd", "moov/trak/mdia/hdlr", "moov/trak/mdia/minf/smhd",
                                    "moov/trak/mdia/minf/dinf/dref", "moov/trak/mdia/minf/stbl/stsd", "moov/trak/mdia/minf/stbl/stts",
                                    "moov/udta/meta/ilst/" & ChrW(&HA9) & "nam", "moov/udta/meta/ilst/trkn"}
            Find(Tree, Name)
        Next

        Dim mdhd As Integer = Find(Tree, "moov/trak/mdia/mdhd")(1)
        ' In the version 0 mdhd, the 8-byte header, 4 bytes of version and flags, and two 4-byte
        ' times come before the time scale at +20, and the duration follows at +24.
        Assert.AreEqual(44100, BigEndian(Data, mdhd + 20), "mdhd time scale")
        Assert.AreEqual(50 * 1024, BigEndian(Data, mdhd + 24), "mdhd duration")

        Dim stsz As Integer = Find(Tree, "moov/trak/mdia/minf/stbl/stsz")(1)
        ' stsz holds version and flags, then a fixed size of 0 at +12, the count at +16, and one
        ' size per block from +20.
        Assert.AreEqual(50, BigEndian(Data, stsz + 16), "stsz count")
        Assert.AreEqual(String.Join(",", Sizes), String.Join(",", Enumerable.Range(0, 50).Select(Function(i) BigEndian(Data, stsz + 20 + 4 * i))), "stsz sizes")

        ' Chunks of 21 blocks, at file offsets inside mdat.
        Dim stco As Integer = Find(Tree, "moov/trak/mdia/minf/stbl/stco")(1)
        Dim mdat As Integer = Find(Tree, "mdat")(1)
        ' Chunk offsets are file positions. The first chunk starts just past mdat's 8-byte header.
        Assert.AreEqual(mdat + 8, BigEndian(Data, stco + 16), "first chunk offset")
        Assert.AreEqual(mdat + 8 + Sizes.Take(21).Sum(), BigEndian(Data, stco + 20), "second chunk offset")
        ' The second chunk's first byte must be the data byte at offset sum-of-21-sizes, which is
        ' that sum modulo 256.
        Assert.AreEqual(Data(mdat + 8 + Sizes.Take(21).Sum()), CByte(Sizes.Take(21).Sum() And &HFF), "second chunk's first byte")

        Dim stsc As Integer = Find(Tree, "moov/trak/mdia/minf/stbl/stsc")(1)
        ' stsc has an entry count at +12, then 12-byte entries of first chunk, blocks per chunk
        ' and description index. 50 blocks = 21 + 21 + 8, giving a run starting at chunk 1 with 21
        ' blocks and a run starting at chunk 3 with 8.
        Assert.AreEqual("2:1,21:3,8", BigEndian(Data, stsc + 12) & ":" & BigEndian(Data, stsc + 16) & "," & BigEndian(Data, stsc + 20) & ":" &
                        BigEndian(Data, stsc + 28) & "," & BigEndian(Data, stsc + 32), "stsc runs")
    End Sub

    Public Shared Sub NoTagsWriteNoUserData()
        Dim Sizes As List(Of Integer) = Nothing
        Dim Tree As List(Of String) = Boxes(WriteSample(21, "", Sizes))
        ' An empty title and track 0 leave no tag to write, so no udta box is written at all.
        Assert.IsTrue(Not Tree.Any(Function(b) b.Contains("udta")), "no udta")
        Assert.IsTrue(Not Tree.Any(Function(b) b.Contains("boxes end")), "box sizes add up")
    End Sub

    ''' <summary>
    ''' Data and a block list are set but DurationInSamples is not, so the write must fail on the
    ''' duration.
    ''' </summary>
    Public Shared Sub MissingDataOrDurationIsRefused()
        Dim Writer As New MP4Writer
        Writer.AACData = New Byte(9) {}
        Writer.AACDataBlockSize_List = New List(Of Integer) From {10}
        Try
            Writer.WriteToFile(Path.Combine(NewFolder(), "x.m4a"))
            Throw New Exception("no exception")
        Catch ex As Exception When ex.Message.Contains("Duration is empty")
        End Try
    End Sub
End Class
