''' <summary>
''' Converting to .m4a through the main window, and the encoder's own rules.
''' </summary>
Public Class ConvertTests
    ''' <summary>
    ''' Checks a converted file with ffprobe and ffmpeg: AAC at 44100 Hz, channels, duration,
    ''' bitrate, a clean decode and a 1 kHz tone.
    ''' </summary>
    Private Shared Function CheckM4A(ByVal FilePath As String, ByVal Channels As Integer, ByVal Seconds As Double, ByVal Kbps As Integer) As Dictionary(Of String, String)
        ' Info holds the stream fields and tags read back by Probe, keyed by ffprobe's names.
        Dim Info As Dictionary(Of String, String) = Probe(FilePath)
        Dim What As String = Path.GetFileName(FilePath) & ": "
        Assert.AreEqual("aac|44100|" & Channels, Info("codec_name") & "|" & Info("sample_rate") & "|" & Info("channels"), What & "stream")
        Dim Duration As Double = Double.Parse(Info("duration"), Globalization.CultureInfo.InvariantCulture)
        ' The duration may differ by two AAC frames of 1024 samples, about 0.046 s.
        Assert.IsTrue(Math.Abs(Duration - Seconds) <= 2 * 1024 / 44100, What & "duration " & Duration)
        Dim Bitrate As Double = Double.Parse(Info("bit_rate"), Globalization.CultureInfo.InvariantCulture) / 1000
        ' A 20% margin: at 128 kbps any rate from 102.4 to 153.6 passes.
        Assert.IsTrue(Math.Abs(Bitrate - Kbps) <= Kbps * 0.2, What & "bitrate " & Bitrate)
        ' With -v error, a clean decode to the null muxer prints nothing, so any text is a decode
        ' error.
        Assert.AreEqual("", Run("ffmpeg", "-v error -i """ & FilePath & """ -f null -").Trim(), What & "decode errors")

        Dim Raw As String = FilePath & ".raw"
        ' Mixing to mono and low-passing at 3000 Hz quiets the hiss some inputs carry, so that the
        ' 1 kHz tone decides the sign changes.
        Run("ffmpeg", "-v error -y -i """ & FilePath & """ -ac 1 -af lowpass=3000 -f s16le """ & Raw & """")
        Dim Data() As Byte = File.ReadAllBytes(Raw)
        ' Range(4096, n - 8192) drops 4096 values at each end, leaving out the encoder's start-up
        ' and the padded tail.
        Dim Values As List(Of Short) = Enumerable.Range(4096, Data.Length \ 2 - 8192).Select(Function(i) BitConverter.ToInt16(Data, i * 2)).ToList()
        Dim Crossings As Integer = Enumerable.Range(1, Values.Count - 1).Count(Function(i) (Values(i - 1) < 0) <> (Values(i) < 0))
        ' Two sign changes a cycle, so 2000 ± 20 changes a second means 990–1010 Hz. The message
        ' shows half that rate as the tone.
        Assert.IsTrue(Math.Abs(Crossings / (Values.Count / 44100) - 2000) < 20, What & "tone of " & (Crossings / (Values.Count / 44100) / 2) & " Hz")
        Return Info
    End Function

    ''' <summary>
    ''' The title typed in the panel replaces the file's own "Old", while the artist is not typed
    ''' and "Band" is expected to carry over from the file. ComboBitrate index 1 is expected to give
    ''' 128 kbps.
    ''' </summary>
    Public Shared Sub ConvertSelectedFileWritesTheM4AWithThePanelsTags()
        Dim Folder As String = NewFolder()
        Dim Wav As String = MakeAudio(Path.Combine(Folder, "song.wav"), 3, Tags:={"title=Old", "artist=Band"}, Hiss:=True)
        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, Wav)
            Main.TreeView1.SelectedNode = FileNode(Main, "song.wav")
            ' Pumping lets the selection fill the tag panel before the boxes are overwritten.
            Pump(20)
            Main.txtTitle.Text = "New title"
            Main.txtAlbum.Text = "Album"
            Main.txtTrack.Text = "4/9"
            Main.txtYear.Text = "2016"
            Main.txtGenre.Text = "Rock"
            Main.txtComment.Text = "Note"
            Main.ComboBitrate.SelectedIndex = 1
            Main.btnEncodeSingleFile.PerformClick()
            Pump()
            Assert.AreEqual("Done ! [Information]", String.Join(";", Messages), "messages")
            Dim Info As Dictionary(Of String, String) = CheckM4A(Path.Combine(Folder, "song.m4a"), 2, 3, 128)
            ' The year box is read back under ffprobe's "date" key, and a missing tag compares as
            ' an empty string.
            Assert.AreEqual("New title|Band|Album|4/9|2016|Rock|Note", String.Join("|", {"title", "artist", "album", "track", "date", "genre", "comment"}.Select(Function(k) If(Info.ContainsKey(k), Info(k), ""))), "tags")
            Assert.AreEqual(4, FileNode(Main, "song.wav").ImageIndex, "check icon")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    ''' <summary>
    ''' With the tick cleared, every output goes to the typed folder. The mono 48 kHz MP3 comes out
    ''' mono, and all three at 192 kbps, since no bitrate is picked here.
    ''' </summary>
    Public Shared Sub ConvertAllWritesEachFileOnceIntoTheDestinationFolder()
        Dim Folder As String = NewFolder()
        Dim Output As String = Directory.CreateDirectory(Path.Combine(Folder, "out")).FullName
        Dim Inputs() As String = {MakeAudio(Path.Combine(Folder, "a.wav"), 2, Hiss:=True), MakeAudio(Path.Combine(Folder, "b.mp3"), 2, Rate:=48000, Channels:=1, Hiss:=True),
                                  MakeAudio(Path.Combine(Folder, "c.flac"), 2, Hiss:=True)}
        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, Inputs)
            Main.chkDestFolder.Checked = False
            Main.txtDestFolder.Text = Output
            Dim Counter As New List(Of String)
            Dim BarMaximum As Integer
            ' OnTick samples the window while the conversion runs. Counter keeps each distinct
            ' "File: n/3" text once, and BarMaximum records the bar's range once it moves.
            OnTick = Sub()
                         If Main.lblFileN.Text <> "" AndAlso Not Counter.Contains(Main.lblFileN.Text) Then Counter.Add(Main.lblFileN.Text)
                         If Main.ProgressBar1.Value > 0 Then BarMaximum = Main.ProgressBar1.Maximum
                     End Sub
            Main.btnEncodeAll.PerformClick()
            Pump()
            Assert.AreEqual("Done ! [Information]", String.Join(";", Messages), "messages")
            Assert.AreEqual("File: 1/3,File: 2/3,File: 3/3", String.Join(",", Counter), "counter")
            ' 2 s at 44100 Hz is 88200 samples. The resampled 48 kHz file shows no different
            ' maximum in this check.
            Assert.AreEqual(88200, BarMaximum, "progress bar range: the samples of a 2 s file")
            CheckM4A(Path.Combine(Output, "a.m4a"), 2, 2, 192)
            CheckM4A(Path.Combine(Output, "b.m4a"), 1, 2, 192)
            CheckM4A(Path.Combine(Output, "c.m4a"), 2, 2, 192)

            ' Again: the files whose .m4a exists are skipped, and a deleted one is converted anew.
            Dim Written As Date = File.GetLastWriteTimeUtc(Path.Combine(Output, "a.m4a"))
            ' Deleting c.m4a makes it the only output missing.
            File.Delete(Path.Combine(Output, "c.m4a"))
            ' Waiting over a second means a rewrite of a.m4a would show a different write time.
            Threading.Thread.Sleep(1100)
            Messages.Clear()
            ' The folder's "Remove from list" is refused while converting.
            OnTick = Sub()
                         ' Nodes.Count = 1 means the single folder node holding all three files.
                         ' Its removal is attempted while Cancel shows, and FileList must still
                         ' hold 3 afterwards.
                         If Main.btnCancel.Visible AndAlso Main.TreeView1.Nodes.Count = 1 Then
                             RightClick(Main, Main.TreeView1.Nodes(0))
                             Main.mnuRemovefromList.PerformClick()
                         End If
                     End Sub
            Main.btnEncodeAll.PerformClick()
            Pump()
            Assert.AreEqual("Done ! [Information]|3", String.Join(";", Messages) & "|" & Main.FileList.Count, "second run")
            Assert.AreEqual(Written, File.GetLastWriteTimeUtc(Path.Combine(Output, "a.m4a")), "a.m4a not written again")
            Assert.IsTrue(File.Exists(Path.Combine(Output, "c.m4a")), "c.m4a written again")
        Finally
            OnTick = Nothing
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub CancelStopsTheConversionAndWritesNothing()
        Dim Folder As String = NewFolder()
        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, MakeAudio(Path.Combine(Folder, "long.flac"), 60))
            ' Cancel is clicked as soon as the bar moves, well before the 60 s file is done.
            OnTick = Sub() If Main.ProgressBar1.Value > 0 AndAlso Main.btnCancel.Visible Then Main.btnCancel.PerformClick()
            Main.btnEncodeSingleFile.PerformClick()
            Pump()
            Assert.AreEqual("Cancelled by user [Warning]", String.Join(";", Messages), "messages")
            Assert.IsTrue(Not File.Exists(Path.Combine(Folder, "long.m4a")), "no file written")
            Assert.IsTrue(Main.btnEncodeSingleFile.Enabled AndAlso Not Main.btnCancel.Visible, "buttons back")
        Finally
            OnTick = Nothing
            CloseMain(Main)
        End Try
    End Sub

    ''' <summary>
    ''' The steps are: no selection; a missing destination for Convert and again for Convert All; an
    ''' input overwritten with text after it was added; and an output name taken by a folder. Each
    ''' step adds one message.
    ''' </summary>
    Public Shared Sub MissingFolderNoSelectionUnreadableInputAndUnwritableOutputEachGiveTheirMessage()
        Dim Folder As String = NewFolder()
        Dim Wav As String = MakeAudio(Path.Combine(Folder, "gone.wav"), 1)
        Dim Main As frmMain = OpenMain()
        Try
            Main.btnEncodeSingleFile.PerformClick()
            Pump()
            DropOn(Main, Wav, MakeAudio(Path.Combine(Folder, "other.wav"), 1))
            Main.chkDestFolder.Checked = False
            Main.txtDestFolder.Text = Path.Combine(Folder, "nowhere")
            Main.btnEncodeSingleFile.PerformClick()
            Main.btnEncodeAll.PerformClick()
            Pump()
            ' Ticking again sends the output beside the input, where the folder holding
            ' other.m4a's name is then created.
            Main.chkDestFolder.Checked = True
            Main.TreeView1.SelectedNode = FileNode(Main, "gone.wav")
            File.WriteAllText(Wav, "no longer audio")
            Main.btnEncodeSingleFile.PerformClick()
            Pump()
            ' A folder holds the output's name.
            Directory.CreateDirectory(Path.Combine(Folder, "other.m4a"))
            Main.TreeView1.SelectedNode = FileNode(Main, "other.wav")
            Main.btnEncodeSingleFile.PerformClick()
            Pump()
            ' Only the start of the access message is fixed here. Messages.RemoveAt(4) then drops
            ' this fifth message so that the other four can be compared exactly.
            Assert.IsTrue(Messages.Last().StartsWith("Error during encoding" & vbCrLf & "Access to the path") AndAlso Main.btnEncodeSingleFile.Enabled, "unwritable: " & Messages.Last())
            Messages.RemoveAt(4)
            Assert.AreEqual("Please select a file [Warning];" &
                            "Destination folder does not exist: " & vbCrLf & Path.Combine(Folder, "nowhere") & " [Warning];" &
                            "Destination folder does not exist: " & vbCrLf & Path.Combine(Folder, "nowhere") & " [Warning];" &
                            "Error during encoding" & vbCrLf & "Error loading file: " & Wav & " [Error]", String.Join(";", Messages), "messages")
            ' Both failed files carry image index 5.
            Assert.AreEqual("5 5", FileNode(Main, "gone.wav").ImageIndex & " " & FileNode(Main, "other.wav").ImageIndex, "error icons")
        Finally
            CloseMain(Main)
        End Try
    End Sub
End Class

Public Class EncoderTests
    ''' <summary>
    ''' Encodes the WAV at one bitrate and records the Start and Finished events. Progress sets
    ''' CancelEncoding once the reported sample reaches CancelAt, and the default of -1 never
    ''' cancels. Every input is 2 s, so Start must report 88200.
    ''' </summary>
    Private Shared Function Encode(ByVal Wav As String, ByVal Rate As MP4Encoder.AAC_AvgBytesPerSecondEnum, Optional ByVal CancelAt As Integer = -1) As MP4Encoder
        Dim Encoder As New MP4Encoder With {.AudioChannels = 2, .AvgBytesPerSecond = Rate, .WaveInputStream = New WaveFileReader(Wav)}
        Dim Events As New List(Of String)
        AddHandler Encoder.Start, Sub(Total) Events.Add("start " & Total)
        AddHandler Encoder.Progress, Sub(Sample)
                                         If Sample >= CancelAt AndAlso CancelAt >= 0 Then Encoder.CancelEncoding = True
                                     End Sub
        AddHandler Encoder.Finished, Sub(Cancelled) Events.Add("finished " & Cancelled)
        Encoder.StartEncode()
        Assert.AreEqual("start 88200,finished " & (CancelAt >= 0), String.Join(",", Events), "events")
        Return Encoder
    End Function

    Public Shared Sub BlocksMatchTheDataAtEachBitrate()
        Dim Wav As String = Path.Combine(NewFolder(), "in.wav")
        ' A tone mixed with noise on both channels gives the encoder content that uses its whole
        ' bitrate.
        Run("ffmpeg", "-v error -f lavfi -i sine=frequency=1000:duration=2 -f lavfi -i anoisesrc=duration=2:amplitude=0.3 -filter_complex amerge -ac 2 -fflags +bitexact -flags:a +bitexact -map_metadata -1 """ & Wav & """")
        Dim Sizes As New List(Of Long)
        For Each Rate As MP4Encoder.AAC_AvgBytesPerSecondEnum In {MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps96, MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps128,
                                                                  MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps160, MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps192}
            Dim Encoder As MP4Encoder = Encode(Wav, Rate)
            Assert.AreEqual(88200L, Encoder.CurSamplePos, "samples")
            ' The listed block sizes must add up to the bytes written. 88200 / 1024 ≈ 86.1 blocks,
            ' allowing 3 either way.
            Assert.AreEqual(Encoder.LastByteWrittenPos, CLng(Encoder.RawDataBlockSize_List.Sum()), "block sizes add up")
            Assert.IsTrue(Math.Abs(Encoder.RawDataBlockSize_List.Count - 88200 / 1024) <= 3, "one block per 1024 samples: " & Encoder.RawDataBlockSize_List.Count)
            ' An ADTS frame would begin with the 12-bit sync 0xFFF.
            Assert.IsTrue(Encoder.outputData(0) <> &HFF OrElse (Encoder.outputData(1) And &HF0) <> &HF0, "raw blocks, no ADTS header")
            Dim Kbps As Double = Encoder.LastByteWrittenPos * 8 / 2 / 1000
            ' The enum's value is read as bytes per second, so ·8/1000 gives kbps. The measured
            ' rate is bytes·8 over the 2 s, and must be within 20%.
            Assert.IsTrue(Math.Abs(Kbps - CInt(Rate) * 8 / 1000) < CInt(Rate) * 8 / 1000 * 0.2, Rate.ToString() & " gives " & Kbps & " kbps")
            Sizes.Add(Encoder.LastByteWrittenPos)
        Next
    End Sub

    Public Shared Sub CancelEndsEarlyWithNoBlocks()
        Dim Wav As String = Path.Combine(NewFolder(), "in.wav")
        Run("ffmpeg", "-v error -f lavfi -i sine=duration=2 -ac 2 -fflags +bitexact -flags:a +bitexact -map_metadata -1 """ & Wav & """")
        ' Progress first reaches 8192 at the point where the encoder stops. By then no block has
        ' been listed, and CurSamplePos stays at 8192.
        Dim Encoder As MP4Encoder = Encode(Wav, MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps128, CancelAt:=8192)
        Assert.IsTrue(Encoder.CancelEncoding AndAlso Encoder.CurSamplePos = 8192, "stopped after the first block: " & Encoder.CurSamplePos)
        Assert.AreEqual(0, Encoder.RawDataBlockSize_List.Count, "no blocks")
    End Sub
End Class
