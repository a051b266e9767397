''' <summary>
''' The player, opened from the main window as the user opens it.
''' </summary>
Public Class PlayerTests
    ''' <summary>
    ''' SingleOrDefault gives Nothing once the player is closed, and throws if two players are open.
    ''' </summary>
    Private Shared Function Player() As frmPlayer
        Return Application.OpenForms.OfType(Of frmPlayer).SingleOrDefault()
    End Function

    ''' <summary>
    ''' Raises OnMouseDown then OnMouseUp at (3, 3) rather than calling PerformClick.
    ''' </summary>
    Private Shared Sub Click(ByVal Button As ctrlFlatButton)
        Raise(Button, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 3, 3, 0))
        Raise(Button, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 3, 3, 0))
    End Sub

    ''' <summary>
    ''' Where a stream of the player is, in seconds.
    ''' </summary>
    Private Shared Function Position(ByVal Stream As String) As Double
        ' PrivateField reads the player's stream handle by field name. Mode 0 is BASS_POS_BYTE, so
        ' the byte position is turned into seconds.
        Dim Handle As Integer = CInt(PrivateField(Player(), Stream))
        Return Bass.BASS_ChannelBytes2Seconds(Handle, Bass.BASS_ChannelGetPosition(Handle, 0))
    End Function

    ''' <summary>
    ''' One folder with a.wav, converted to a.m4a, and b.flac, each 20 s long.
    ''' </summary>
    Private Shared Function OpenWithTwoFiles() As frmMain
        Dim Folder As String = NewFolder()
        Dim A As String = MakeAudio(Path.Combine(Folder, "a.wav"), 20)
        Dim Main As frmMain = OpenMain()
        DropOn(Main, A, MakeAudio(Path.Combine(Folder, "b.flac"), 20))
        ' a.m4a is made directly and attached as a.wav's "Encoded" entry, so the player has a
        ' converted file without running the encoder.
        Main.FileList(0).Add("Encoded", MakeAudio(Path.Combine(Folder, "a.m4a"), 20))
        Main.TreeView1.SelectedNode = FileNode(Main, "a.wav")
        Pump(20)
        Return Main
    End Function

    Public Shared Sub PlayOpensThePlayerCentredAndItsTimeFollowsPlayback()
        Dim Main As frmMain = OpenWithTwoFiles()
        Try
            Main.btnPlaySelected.PerformClick()
            ' Just over a second of playback, so the display reads 00:01 and the scroll bar 1.
            Pump(1150)
            Assert.AreEqual("Player [a.wav]", Player().Text, "title")
            ' The player's centre must be within 1 pixel of the main window's, allowing for the
            ' integer halving.
            Assert.IsTrue(Math.Abs(Player().Left + Player().Width \ 2 - (Main.Left + Main.Width \ 2)) <= 1 AndAlso
                          Math.Abs(Player().Top + Player().Height \ 2 - (Main.Top + Main.Height \ 2)) <= 1, "centred on the main window")
            Assert.IsTrue(Player().RadioButton2.Enabled AndAlso Player().RadioButton1.Checked, "source playing, converted file offered")
            Assert.AreEqual("00:01|1|Length: 00:20", Player().TimeDisplay.Text & "|" & Player().HScrollBar1.Value & "|" & Player().lblLength.Text, "time display")

            ' Space pauses and resumes.
            Raise(Player(), "OnKeyDown", New KeyEventArgs(Keys.Space))
            Dim Paused As Double = Position("srcStream")
            Pump(500)
            ' An unchanged position after 500 ms shows the stream is paused, not just slowed.
            Assert.AreEqual(Paused, Position("srcStream"), "paused")
            Raise(Player(), "OnKeyDown", New KeyEventArgs(Keys.Space))
            Pump(300)
            Assert.IsTrue(Position("srcStream") > Paused + 0.2, "playing again")

            ' Stop closes the player; the next play opens a new one.
            Dim First As frmPlayer = Player()
            Click(First.flatBtnSTOP)
            ' Stop closes the player rather than only halting playback.
            Assert.IsTrue(First.WasClosed AndAlso Player() Is Nothing, "closed by stop")
            Main.btnPlaySelected.PerformClick()
            Pump(100)
            Assert.IsTrue(Player() IsNot Nothing AndAlso Player() IsNot First, "a new player")
            Raise(Player(), "OnKeyDown", New KeyEventArgs(Keys.Escape))
            Assert.IsTrue(Player() Is Nothing, "closed by Escape")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub SeekingBackForwardAndSwitchingKeepBothFilesInStep()
        Dim Main As frmMain = OpenWithTwoFiles()
        Try
            Main.btnPlaySelected.PerformClick()
            Pump(300)
            Player().HScrollBar1.Value = 10
            Pump(50)
            ' Dragging the bar moves both the source and the converted stream to 10 s.
            Assert.IsTrue(Math.Abs(Position("srcStream") - 10) < 0.3 AndAlso Math.Abs(Position("mp4Stream") - 10) < 0.3, "dragged to 10 s")
            Click(Player().flatBtnBACK)
            Assert.IsTrue(Math.Abs(Position("srcStream") - 5) < 0.3, "back 5 s: " & Position("srcStream"))
            Click(Player().flatBtnFORWARD)
            Click(Player().flatBtnFORWARD)
            ' One back step of 5 s and two forward steps of 5 s: 10 − 5 + 10 = 15.
            Assert.IsTrue(Math.Abs(Position("srcStream") - 15) < 0.3, "forward 10 s: " & Position("srcStream"))

            Player().RadioButton2.Checked = True
            Pump(50)
            Assert.AreEqual(".m4a", Player().lblExtension.Text, "converted file playing")
            ' Switching to the converted file keeps it within 0.05 s of the source.
            Assert.IsTrue(Math.Abs(Position("srcStream") - Position("mp4Stream")) < 0.05, "same position in both")

            Player().TrkBarVolume.Value = 50
            Raise(Player(), "OnKeyDown", New KeyEventArgs(Keys.Up))
            ' Up raises the volume from 50 to 55, and the global stream volume is set to 5500 on
            ' BASS's 0–10000 scale.
            Assert.AreEqual(5500, Bass.BASS_GetConfig(Bass.BASS_CONFIG_GVOL_STREAM), "volume")
            Raise(Player(), "OnKeyDown", New KeyEventArgs(Keys.Down))
            Raise(Player(), "OnKeyDown", New KeyEventArgs(Keys.Down))
            ' Each Down lowers the volume by 5: 55 → 50 → 45.
            Assert.AreEqual(45, Player().TrkBarVolume.Value, "volume down")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub NextPreviousAndTheContextMenuPlayTheirFile()
        Dim Main As frmMain = OpenWithTwoFiles()
        Try
            ' Selecting the folder node makes Play start its first file.
            Main.TreeView1.SelectedNode = Main.TreeView1.Nodes(0)
            Pump(20)
            Main.btnPlaySelected.PerformClick()
            Pump(100)
            Assert.AreEqual("Player [a.wav]", Player().Text, "a folder plays its first file")
            Player().RadioButton2.Checked = True
            Click(Player().flatBtnNEXT)
            ' b.flac has no converted file, so the converted choice is disabled and the source is
            ' played, even though the converted choice was checked a moment before.
            Assert.AreEqual("Player [b.flac]|False|True", Player().Text & "|" & Player().RadioButton2.Enabled & "|" & Player().RadioButton1.Checked, "next, not converted: its source")
            Assert.AreEqual("b.flac", Main.TreeView1.SelectedNode.Text, "selected in the list")
            Click(Player().flatBtnREWIND)
            Assert.AreEqual("Player [a.wav]", Player().Text, "previous")
            Click(Player().flatBtnSTOP)

            Dim Node As TreeNode = FileNode(Main, "b.flac")
            RightClick(Main, Node)
            Main.mnuItemPlay.PerformClick()
            Pump(100)
            Assert.AreEqual("Player [b.flac]", Player().Text, "Play in the context menu")
            Assert.AreEqual(Bass.BASS_ACTIVE_PLAYING, Bass.BASS_ChannelIsActive(CInt(PrivateField(Player(), "srcStream"))), "playing")

            ' With a.wav deleted, only its attached a.m4a can be played.
            File.Delete(Main.FileList(0).InputFile)
            Main.TreeView1.SelectedNode = FileNode(Main, "a.wav")
            Main.btnPlaySelected.PerformClick()
            Assert.AreEqual("Player [a.m4a]|True", Player().Text & "|" & Player().RadioButton2.Checked, "only the converted file left")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    ''' <summary>
    ''' 12300 s × 44100 Hz × 4 bytes = 2,169,720,000 bytes, above 2,147,483,647.
    ''' </summary>
    Public Shared Sub AFileOfHoursIsAddedAndPlayed()
        ' 205 minutes: more bytes of 16-bit stereo than an Integer counts.
        Dim Hours As String = Path.Combine(NewFolder(), "hours.flac")
        Run("ffmpeg", "-v error -f lavfi -i anullsrc=r=44100:cl=stereo -t 12300 -compression_level 0 """ & Hours & """")
        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, Hours)
            Main.TreeView1.SelectedNode = FileNode(Main, "hours.flac")
            Main.btnPlaySelected.PerformClick()
            Pump(1150)
            ' The length is shown in minutes without an hour field, hence 205:00.
            Assert.AreEqual("Length: 205:00|00:01", Player().lblLength.Text & "|" & Player().TimeDisplay.Text, "length and time")
        Finally
            CloseMain(Main)
        End Try
    End Sub
End Class
