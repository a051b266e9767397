''' <summary>
''' Adding files, the tag panel, folder tags and the list, through the main window.
''' </summary>
Public Class ReadingTests
    Private Shared Function FileNode(ByVal Main As frmMain, ByVal Name As String) As TreeNode
        Return Main.TreeView1.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Text = Name)
    End Function

    Private Shared Function Tree(ByVal Main As frmMain) As String
        Return String.Join(" ", Main.TreeView1.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text & "(" & String.Join(",", n.Nodes.Cast(Of TreeNode).Select(Function(c) c.Text)) & ")"))
    End Function

    Public Shared Sub DroppedFilesAndFoldersAreGroupedByFolderWithTheirTags()
        Dim Root As String = NewFolder()
        Dim Rock As String = Directory.CreateDirectory(Path.Combine(Root, "Rock")).FullName
        Dim Deep As String = Directory.CreateDirectory(Path.Combine(Root, "Rock", "Live")).FullName
        Dim Formats() As String = {"mp3", "wma", "wav", "ogg", "flac", "m4a", "aiff"}
        For Each Ext As String In Formats
            MakeAudio(Path.Combine(Rock, "song." & Ext), 1, Tags:={"title=Title " & Ext, "artist=Band", "album=Album", "genre=Rock", "date=2016", "track=3/12", "comment=Note"})
        Next
        MakeAudio(Path.Combine(Deep, "live.mp3"), 1)
        File.WriteAllText(Path.Combine(Rock, "notes.mp3"), "not audio")
        Dim Loose As String = MakeAudio(Path.Combine(Root, "loose.flac"), 1, Tags:={"title=Loose"})

        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, Rock, Loose)
            Assert.AreEqual(Path.GetFileName(Root) & "(loose.flac) Live(live.mp3) Rock(song.aiff,song.flac,song.m4a,song.mp3,song.ogg,song.wav,song.wma)", Tree(Main), "tree")
            For Each Ext As String In Formats
                Main.TreeView1.SelectedNode = FileNode(Main, "song." & Ext)
                Pump(20)
                Dim Panel As String = String.Join("|", Main.txtTitle.Text, Main.txtArtist.Text, Main.txtAlbum.Text, Main.txtGenre.Text, Main.txtYear.Text, Main.txtComment.Text, Main.txtSrcFile.Text, Main.txtDestFile.Text)
                Assert.AreEqual("Title " & Ext & "|Band|Album|Rock|2016|Note|song." & Ext & "|song.m4a", Panel, Ext & " panel")
                Assert.IsTrue(Main.txtTrack.Text.StartsWith("3"), Ext & " track: " & Main.txtTrack.Text)
            Next
            ' A file with no tags: the title is the tag format's "-" and the artist "No artist".
            Main.TreeView1.SelectedNode = FileNode(Main, "live.mp3")
            Pump(20)
            Assert.AreEqual("-|No artist", Main.txtTitle.Text & "|" & Main.txtArtist.Text, "untagged file")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub EditsStayWithTheirFileAcrossSelectionAndNewFiles()
        Dim Folder As String = NewFolder()
        Dim One As String = MakeAudio(Path.Combine(Folder, "one.mp3"), 1, Tags:={"title=One"})
        MakeAudio(Path.Combine(Folder, "two.mp3"), 1, Tags:={"title=Two"})
        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, One, Path.Combine(Folder, "two.mp3"))
            Main.TreeView1.SelectedNode = FileNode(Main, "one.mp3")
            Pump(20)
            Main.txtTitle.Text = "Edited"
            Main.TreeView1.SelectedNode = FileNode(Main, "two.mp3")
            Pump(20)
            Assert.AreEqual("Two", Main.txtTitle.Text, "second file's title")
            DropOn(Main, MakeAudio(Path.Combine(Folder, "three.mp3"), 1))
            Main.TreeView1.SelectedNode = FileNode(Main, "one.mp3")
            Pump(20)
            Assert.AreEqual("Edited", Main.txtTitle.Text, "edit kept")
            Main.TreeView1.SelectedNode = FileNode(Main, "two.mp3")
            Pump(20)
            Assert.AreEqual("Two", Main.txtTitle.Text, "second file kept its title")
        Finally
            CloseMain(Main)
        End Try
    End Sub
End Class
