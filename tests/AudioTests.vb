''' <summary>
''' AudioFileReader (the encoder's input), WaveFileReader and SinWaveGenerator.
''' </summary>
Public Class AudioTests
    ''' <summary>
    ''' Reads the whole stream in pieces of at most 4096 samples, asking only for what is left on
    ''' the last piece so that no padding is added. For example, 88200 samples give 21 pieces of
    ''' 4096 and one of 2184. The loop ends only because each ReadData call advances CurSample.
    ''' </summary>
    Private Shared Function ReadAll(ByVal Reader As AudioFileReader) As List(Of Short)
        Dim Samples As New List(Of Short)
        Reader.Start()
        Do While Reader.CurSample < Reader.TotalSamples
            Samples.AddRange(Reader.ReadData(CInt(Math.Min(4096, Reader.TotalSamples - Reader.CurSample))))
        Loop
        Return Samples
    End Function

    ''' <summary>
    ''' Checks one channel of a 1 kHz tone: about 2000 zero crossings a second and no jump
    ''' between neighbours larger than the tone itself makes.
    ''' </summary>
    Private Shared Sub CheckTone(ByVal Samples As List(Of Short), ByVal Channels As Integer, ByVal Seconds As Double, ByVal What As String)
        ' Keeps every Channels-th value from index 0 of the interleaved data, which is the first
        ' channel. Callers pass the data shifted by one value to check the second channel.
        Dim Channel As List(Of Short) = Samples.Where(Function(v, i) i Mod Channels = 0).ToList()
        ' A sine changes sign twice a cycle, so 1 kHz gives about 2000 changes a second. Two
        ' seconds should count 4000, within 6.
        Dim Crossings As Integer = Enumerable.Range(1, Channel.Count - 1).Count(Function(i) (Channel(i - 1) < 0) <> (Channel(i) < 0))
        Assert.IsTrue(Math.Abs(Crossings - 2000 * Seconds) <= 6, What & ": " & Crossings & " zero crossings")
        Dim Peak As Integer = Channel.Max(Function(v) Math.Abs(CInt(v)))
        ' The range ends at index Count-8, so the last seven values are never compared. A sine of
        ' amplitude Peak at 1000 Hz moves at most Peak·2π·1000/44100 ≈ 0.1425·Peak per sample. For
        ' Peak 16000, the 20% margin allows steps up to about 2735.
        Dim MaxStep As Integer = Enumerable.Range(1, Channel.Count - 8).Max(Function(i) Math.Abs(CInt(Channel(i)) - Channel(i - 1)))
        ' Peak above 2000 rules out near-silence, which would pass the step check trivially.
        Assert.IsTrue(Peak > 2000 AndAlso MaxStep < Peak * 2 * Math.PI * 1000 / 44100 * 1.2, What & ": peak " & Peak & ", largest step " & MaxStep)
    End Sub

    ''' <summary>
    ''' Compares the reader with ffmpeg's own s16le decode of the same file, allowing ±1 per value.
    ''' It reads 44000 + 1000 samples from a file of 44100, so the last 900 stereo samples (1800
    ''' values) are expected to be 0.
    ''' </summary>
    Public Shared Sub A44100HzStereoFileIsReadAsItIs()
        Dim Folder As String = NewFolder()
        Dim Wav As String = MakeAudio(Path.Combine(Folder, "in.wav"), 1)
        Run("ffmpeg", "-v error -i """ & Wav & """ -f s16le """ & Path.Combine(Folder, "in.raw") & """")
        Dim Raw() As Byte = File.ReadAllBytes(Path.Combine(Folder, "in.raw"))

        Dim Reader As New AudioFileReader(Wav)
        Assert.AreEqual(2, Reader.AudioChannels, "channels")
        ' TotalSamples counts samples per channel, not values: one second at 44100 Hz.
        Assert.AreEqual(44100UI, Reader.TotalSamples, "samples")
        Reader.Start()
        Dim Samples As New List(Of Short)(Reader.ReadData(44000))
        Assert.IsTrue(Not Reader.EndReached, "not at the end yet")
        Samples.AddRange(Reader.ReadData(1000))
        Assert.IsTrue(Reader.EndReached, "end reached")
        For i As Integer = 0 To Samples.Count - 1
            ' Raw holds little-endian 16-bit pairs. Any index past Raw.Length \ 2 lies beyond the
            ' decoded file and must be silence.
            Dim Expected As Integer = If(i < Raw.Length \ 2, BitConverter.ToInt16(Raw, i * 2), 0)
            If Math.Abs(Samples(i) - Expected) > 1 Then Throw New Exception("value " & i & " differs")
        Next
        Reader.Free()
    End Sub

    ''' <summary>
    ''' Each rate is read back as 2 s at 44100 Hz, which is 88200 samples, allowing 2 samples of
    ''' rounding. The tone must survive resampling on both channels.
    ''' </summary>
    Public Shared Sub OtherRatesAreResampledTo44100Hz()
        Dim Folder As String = NewFolder()
        For Each Rate As Integer In {48000, 22050}
            Dim Reader As New AudioFileReader(MakeAudio(Path.Combine(Folder, Rate & ".flac"), 2, Rate:=Rate))
            Assert.AreEqual(2, Reader.AudioChannels, Rate & " channels")
            Assert.IsTrue(Math.Abs(CInt(Reader.TotalSamples) - 88200) <= 2, Rate & " samples: " & Reader.TotalSamples)
            Dim Samples As List(Of Short) = ReadAll(Reader)
            CheckTone(Samples, 2, 2, Rate & " Hz left")
            ' Skipping one value puts the right channel at index 0 for CheckTone's
            ' every-second-value filter.
            CheckTone(Samples.Skip(1).ToList(), 2, 2, Rate & " Hz right")
            Reader.Free()
        Next
    End Sub

    Public Shared Sub AMonoFileGivesOneChannel()
        Dim Folder As String = NewFolder()
        For Each Rate As Integer In {44100, 48000}
            Dim Reader As New AudioFileReader(MakeAudio(Path.Combine(Folder, Rate & ".mp3"), 2, Rate:=Rate, Channels:=1))
            Assert.AreEqual(1, Reader.AudioChannels, Rate & " channels")
            Dim Samples As List(Of Short) = ReadAll(Reader)
            Assert.AreEqual(CInt(Reader.TotalSamples), Samples.Count, Rate & " one value a sample")
            ' The expected crossing count is scaled from the decoded length rather than a fixed 2
            ' s.
            CheckTone(Samples, 1, Samples.Count / 44100, Rate & " Hz mono")
            Reader.Free()
        Next
    End Sub

    ''' <summary>
    ''' The "no exception" thrown inside Try does not start with "Error loading file". It therefore
    ''' passes the When filter and fails the test, as does any other message.
    ''' </summary>
    Public Shared Sub AFileThatCannotBeDecodedIsRefused()
        Dim Bad As String = Path.Combine(NewFolder(), "bad.mp3")
        File.WriteAllText(Bad, "not audio")
        Try
            Dim Reader As New AudioFileReader(Bad)
            Throw New Exception("no exception")
        Catch ex As Exception When ex.Message.StartsWith("Error loading file")
        End Try
    End Sub

    Public Shared Sub WaveFileReaderReadsOnlyStereo44100Hz16BitWav()
        Dim Folder As String = NewFolder()
        Dim Wav As String = Path.Combine(Folder, "in.wav")
        ' The bitexact flags and dropped metadata keep the header to the plain 44 bytes, so sample
        ' data starts at offset 44 (used below).
        Run("ffmpeg", "-v error -f lavfi -i sine=frequency=1000:duration=1 -ac 2 -fflags +bitexact -flags:a +bitexact -map_metadata -1 """ & Wav & """")
        Dim Data() As Byte = File.ReadAllBytes(Wav)
        Using Reader As New WaveFileReader(Wav)
            Assert.AreEqual(44100UI, Reader.TotalSamples, "samples")
            Dim Samples() As Short = Reader.ReadData(44000)
            Assert.AreEqual(88000, Samples.Length, "values")
            ' ReadData(44000) on stereo returns 88000 values, two per sample, and each must equal
            ' the file's bytes.
            Assert.IsTrue(Enumerable.Range(0, 88000).All(Function(i) Samples(i) = BitConverter.ToInt16(Data, 44 + i * 2)), "samples as in the file")
            Assert.IsTrue(Not Reader.EndReached, "not at the end")
            Samples = Reader.ReadData(200)
            ' Only 100 samples (200 values) remain. The request for 200 samples is filled with
            ' their real values followed by 200 zeros.
            Assert.IsTrue(Reader.EndReached AndAlso Samples.Skip(200).All(Function(v) v = 0), "end padded with silence")
        End Using

        Dim Mono As String = Path.Combine(Folder, "mono.wav")
        Run("ffmpeg", "-v error -f lavfi -i sine=duration=1 -ac 1 -fflags +bitexact -flags:a +bitexact -map_metadata -1 """ & Mono & """")
        ' Each pair is a file and the exact message its refusal must carry: the mono WAV fails on
        ' format, and the MP3 fails as not a wave file.
        For Each Refused As String() In {New String() {Mono, "Invalid audio format, should be: Stereo 44100 KHz 16 bits"},
                                         New String() {MakeAudio(Path.Combine(Folder, "x.mp3"), 1), "Invalid Wave file format"}}
            Try
                Dim Reader As New WaveFileReader(Refused(0))
                Throw New Exception("no exception for " & Refused(0))
            Catch ex As Exception When ex.Message = Refused(1)
            End Try
            ' Not left open: no other opening is refused.
            File.Open(Refused(0), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Next
    End Sub

    ''' <summary>
    ''' At 441 Hz and 44100 Hz one cycle lasts 100 samples, so sample 25 is the crest and sample 75
    ''' the trough. The buffer is interleaved stereo, so sample i sits at index 2·i.
    ''' </summary>
    Public Shared Sub SinWaveGeneratorKeepsThePhaseAcrossBuffers()
        Dim Generator As New SinWaveGenerator With {.WaveFreq = 441}
        Generator.Init(0, 150, 44100)
        Generator.FillBuffer(0, 150)
        ' The clone keeps the first fill, since the next FillBuffer writes into the same Buffer.
        Dim First() As Single = CType(Generator.Buffer.Clone(), Single())
        Assert.IsTrue(Math.Abs(First(0)) < 0.000001 AndAlso Math.Abs(First(2 * 25) - 1) < 0.000001 AndAlso Math.Abs(First(2 * 75) + 1) < 0.000001, "one cycle every 100 samples")
        Assert.IsTrue(Enumerable.Range(0, 150).All(Function(i) First(2 * i) = First(2 * i + 1)), "both channels alike")
        Generator.FillBuffer(150, 150)
        ' Sample 150 is 1.5 cycles in, the same phase as sample 50. Its value matches only if the
        ' phase carries over from the first call.
        Assert.IsTrue(Math.Abs(Generator.Buffer(0) - First(2 * 50)) < 0.000001, "phase goes on at sample 150")
        Generator.GenerateInt16Buffer()
        ' The +1 crest at sample 25 is expected as -32767: the 16-bit form is scaled by 32767 with
        ' its sign inverted.
        Assert.AreEqual(-32767S, Generator.BufferInt16(2 * 25), "16-bit peak")
    End Sub
End Class
