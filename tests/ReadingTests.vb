''' <summary>
''' Adding files, the tag panel, folder tags and the list, through the main window.
''' </summary>
Public Class ReadingTests
    ''' <summary>
    ''' Writes each top-level node as "Text(child,child)" and joins them with spaces, e.g.
    ''' "Rock(song.mp3,song.wav)", so one comparison checks both grouping and order; only two levels
    ''' are read.
    ''' </summary>
    Private Shared Function Tree(ByVal Main As frmMain) As String
        Return String.Join(" ", Main.TreeView1.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text & "(" & String.Join(",", n.Nodes.Cast(Of TreeNode).Select(Function(c) c.Text)) & ")"))
    End Function

    Public Shared Sub DroppedFilesAndFoldersAreGroupedByFolderWithTheirTags()
        Dim Root As String = NewFolder()
        Dim Rock As String = Directory.CreateDirectory(Path.Combine(Root, "Rock")).FullName
        Dim Deep As String = Directory.CreateDirectory(Path.Combine(Root, "Rock", "Live")).FullName
        Dim Formats() As String = {"mp3", "wma", "wav", "ogg", "flac", "m4a", "aiff"}
        For Each Ext As String In Formats
            ' Each format gets the same tags except the title, so the panel check tells the files
            ' apart by title alone.
            MakeAudio(Path.Combine(Rock, "song." & Ext), 1, Tags:={"title=Title " & Ext, "artist=Band", "album=Album", "genre=Rock", "date=2016", "track=3/12", "comment=Note"})
        Next
        MakeAudio(Path.Combine(Deep, "live.mp3"), 1)
        ' The file has an audio extension but no audio in it, and the expected tree leaves it out.
        File.WriteAllText(Path.Combine(Rock, "notes.mp3"), "not audio")
        Dim Loose As String = MakeAudio(Path.Combine(Root, "loose.flac"), 1, Tags:={"title=Loose"})

        Dim Main As frmMain = OpenMain()
        Try
            ' Rock is dropped together with its Live subfolder, and the expected tree shows Live
            ' as its own top-level group, so files are grouped by their immediate folder. The
            ' loose file is grouped under the root folder's name.
            DropOn(Main, Rock, Loose)
            ' Groups and files are listed by name with case ignored, which places the temporary
            ' folder's lowercase "m4atest-" name between Live and Rock.
            Assert.AreEqual(Path.GetFileName(Root) & "(loose.flac) Live(live.mp3) Rock(song.aiff,song.flac,song.m4a,song.mp3,song.ogg,song.wav,song.wma)", Tree(Main), "tree")
            For Each Ext As String In Formats
                Main.TreeView1.SelectedNode = FileNode(Main, "song." & Ext)
                ' Pump gives the selection handler time to fill the panel before the fields are
                ' read.
                Pump(20)
                Dim Panel As String = String.Join("|", Main.txtTitle.Text, Main.txtArtist.Text, Main.txtAlbum.Text, Main.txtGenre.Text, Main.txtYear.Text, Main.txtComment.Text, Main.txtSrcFile.Text, Main.txtDestFile.Text)
                ' The destination is the source name with its extension changed to .m4a, so every
                ' source gives song.m4a, including song.m4a itself.
                Assert.AreEqual("Title " & Ext & "|Band|Album|Rock|2016|Note|song." & Ext & "|song.m4a", Panel, Ext & " panel")
                ' Only the leading digit is checked, so both "3" and "3/12" pass.
                Assert.IsTrue(Main.txtTrack.Text.StartsWith("3"), Ext & " track: " & Main.txtTrack.Text)
            Next
            ' A file with no tags: the title is the file's name and the artist empty.
            Main.TreeView1.SelectedNode = FileNode(Main, "live.mp3")
            Pump(20)
            ' An untagged file takes its title from the file name without the extension, so
            ' "live.mp3" gives "live".
            Assert.AreEqual("live|", Main.txtTitle.Text & "|" & Main.txtArtist.Text, "untagged file")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that a panel edit, made with no explicit save, stays with its file when the selection
    ''' changes and when more files are dropped.
    ''' </summary>
    Public Shared Sub EditsStayWithTheirFileAcrossSelectionAndNewFiles()
        Dim Folder As String = NewFolder()
        Dim One As String = MakeAudio(Path.Combine(Folder, "one.mp3"), 1, Tags:={"title=One"})
        MakeAudio(Path.Combine(Folder, "two.mp3"), 1, Tags:={"title=Two"})
        Dim Main As frmMain = OpenMain()
        Try
            DropOn(Main, One, Path.Combine(Folder, "two.mp3"))
            Main.TreeView1.SelectedNode = FileNode(Main, "one.mp3")
            Pump(20)
            ' The text box is set directly, so moving the selection to another file is what must
            ' store the edit.
            Main.txtTitle.Text = "Edited"
            Main.TreeView1.SelectedNode = FileNode(Main, "two.mp3")
            Pump(20)
            Assert.AreEqual("Two", Main.txtTitle.Text, "second file's title")
            ' Dropping a third file rebuilds the list, and the edit to one.mp3 must survive the
            ' rebuild.
            DropOn(Main, MakeAudio(Path.Combine(Folder, "three.mp3"), 1))
            Main.TreeView1.SelectedNode = FileNode(Main, "one.mp3")
            Pump(20)
            Assert.AreEqual("Edited", Main.txtTitle.Text, "edit kept")
            Main.TreeView1.SelectedNode = FileNode(Main, "two.mp3")
            Pump(20)
            ' The edit must also not spread to the other file.
            Assert.AreEqual("Two", Main.txtTitle.Text, "second file kept its title")
        Finally
            CloseMain(Main)
        End Try
    End Sub
End Class

''' <summary>
''' Drives the file list through the main window: selecting a folder and setting ticked tags on its
''' files, removing entries by key and by context menu, handling converted status, and adding files
''' by browsing. Each test closes the window in Finally, so the next test starts with no leftover
''' forms.
''' </summary>
Public Class ListTests
    ''' <summary>
    ''' Two folders: A (a1, a2, a3 with artists Band, Band, Other) and B (b1, b2).
    ''' </summary>
    Private Shared Function OpenWithTwoFolders(ByRef Root As String) As frmMain
        Root = NewFolder()
        Dim A As String = Directory.CreateDirectory(Path.Combine(Root, "A")).FullName
        Dim B As String = Directory.CreateDirectory(Path.Combine(Root, "B")).FullName
        MakeAudio(Path.Combine(A, "a1.mp3"), 1, Tags:={"title=A1", "artist=Band", "genre=Rock"})
        ' This artist differs from a1's only in case, and the folder check later expects "Band" as
        ' the common artist.
        MakeAudio(Path.Combine(A, "a2.mp3"), 1, Tags:={"title=A2", "artist=band", "genre=Pop"})
        MakeAudio(Path.Combine(A, "a3.mp3"), 1, Tags:={"title=A3", "artist=Other"})
        MakeAudio(Path.Combine(B, "b1.flac"), 1)
        MakeAudio(Path.Combine(B, "b2.flac"), 1)
        Dim Main As frmMain = OpenMain()
        DropOn(Main, A, B)
        Return Main
    End Function

    Public Shared Sub AFolderShowsCommonTagsAndSetGivesTickedFieldsToItsFiles()
        Dim Root As String = Nothing
        Dim Main As frmMain = OpenWithTwoFolders(Root)
        Try
            Main.TreeView1.SelectedNode = FolderNode(Main, "A")
            Pump(20)
            Assert.AreEqual("Common Tags for: A", Main.TabPage1.Text, "tab")
            Assert.AreEqual("Band", Main.txtArtist.Text, "most common artist")
            ' In folder mode the per-file title box is disabled, and the Set button and the tick
            ' boxes are shown.
            Assert.IsTrue(Not Main.txtTitle.Enabled AndAlso Main.btnMultiSet.Visible AndAlso Main.chkTagGenre.Visible, "folder mode")

            Main.btnMultiSet.PerformClick()
            Pump(100)
            ' The Answerer timer records each message box as its text plus " [Information]" and
            ' closes it; Pump(100) gives the timer time to tick.
            Assert.AreEqual("You need to check the fields you want to change [Information]", Messages.LastOrDefault(), "nothing ticked")

            Main.chkTagGenre.Checked = True
            Main.txtGenre.Text = "Jazz"
            ' The album is changed but its box is not ticked, so the files must keep their empty
            ' album.
            Main.txtAlbum.Text = "Not ticked"
            Main.btnMultiSet.PerformClick()
            For Each Name As String In {"a1.mp3", "a2.mp3", "a3.mp3"}
                Main.TreeView1.SelectedNode = FileNode(Main, Name)
                Pump(20)
                ' The ticked genre reaches all three files, including a3, which had no genre; the
                ' album stays empty.
                Assert.AreEqual("Jazz|", Main.txtGenre.Text & "|" & Main.txtAlbum.Text, Name)
            Next
            ' Selecting a single file must switch the panel back to file mode.
            Assert.IsTrue(Main.txtTitle.Enabled AndAlso Not Main.btnMultiSet.Visible, "file mode again")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub DeleteKeyAndContextMenusRemoveFilesAndFolders()
        Dim Root As String = Nothing
        Dim Main As frmMain = OpenWithTwoFolders(Root)
        Try
            Main.TreeView1.SelectedNode = FileNode(Main, "a1.mp3")
            ' Raise calls the protected OnKeyDown directly, so the tree handles Delete as it would
            ' a real key press.
            Raise(Main.TreeView1, "OnKeyDown", New KeyEventArgs(Keys.Delete))
            Main.TreeView1.SelectedNode = FolderNode(Main, "B")
            ' Deleting the folder node removes both of B's files at once.
            Raise(Main.TreeView1, "OnKeyDown", New KeyEventArgs(Keys.Delete))
            Assert.AreEqual("a2.mp3,a3.mp3", ListedFiles(Main), "after Delete")

            Dim Node As TreeNode = FileNode(Main, "a2.mp3")
            RightClick(Main, Node)
            ' This is the file menu's command; mnuRemovefromList below is the folder menu's
            ' command. Each one follows a right-click on a node of the matching kind.
            Main.mnuItemRemoveFromList.PerformClick()
            Assert.AreEqual("a3.mp3", ListedFiles(Main), "after Remove from list")
            Node = FolderNode(Main, "A")
            RightClick(Main, Node)
            Main.mnuRemovefromList.PerformClick()
            Assert.AreEqual(0, Main.FileList.Count, "after removing the folder")
            Assert.AreEqual(0, Main.TreeView1.Nodes.Count, "empty tree")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub ListOptionsClearAndResetByConvertedStatus()
        Dim Root As String = Nothing
        Dim Main As frmMain = OpenWithTwoFolders(Root)
        Try
            Dim Converted As String = MakeAudio(Path.Combine(Root, "a1.m4a"), 1)
            ' A's files come first in the list, so entry 0 is a1. An Encoded value naming an
            ' existing file marks it converted; "{error}" marks entry 1, a2, as failed.
            Main.FileList(0).Add("Encoded", Converted)
            Main.FileList(1).Add("Encoded", "{error}")
            ' The properties were set directly on the list entries, so the tree is rebuilt before
            ' its icons are read.
            Main.UpdateTreeView()
            Pump()
            ' The test expects index 4 for the converted a1, 5 for the failed a2 and 2 for the
            ' untouched a3.
            Assert.AreEqual("4,5,2", String.Join(",", FolderNode(Main, "A").Nodes.Cast(Of TreeNode).Select(Function(n) n.ImageIndex)), "status icons")

            Dim Node As TreeNode = FileNode(Main, "a2.mp3")
            RightClick(Main, Node)
            Main.mnuItemReset.PerformClick()
            ' After a reset, a2 shows the same icon as an untouched file.
            Assert.AreEqual("2", CStr(FileNode(Main, "a2.mp3").ImageIndex), "reset status")

            ' Only a1, whose Encoded value names an existing file, is removed, because a2 has been
            ' reset.
            Main.mnuClearEncodedFiles.PerformClick()
            Assert.AreEqual("a2.mp3,a3.mp3,b1.flac,b2.flac", ListedFiles(Main), "converted file cleared")

            ' With a1 gone, entry 0 is now a2.
            Main.FileList(0).Add("Encoded", Converted)
            Main.mnuResetEncodedStatus.PerformClick()
            Assert.AreEqual("", Main.FileList(0)("Encoded"), "all status reset")

            Main.btnTree_Collapse.PerformClick()
            Assert.IsTrue(Not FolderNode(Main, "A").IsExpanded, "collapsed")
            Main.btnTree_Expand.PerformClick()
            Assert.IsTrue(FolderNode(Main, "A").IsExpanded AndAlso FolderNode(Main, "B").IsExpanded, "expanded")

            Main.mnuClearList.PerformClick()
            Assert.AreEqual(0, Main.FileList.Count + Main.TreeView1.Nodes.Count, "list cleared")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub BrowseAddsTheChosenFiles()
        Dim Folder As String = NewFolder()
        Dim One As String = MakeAudio(Path.Combine(Folder, "one.wav"), 1)
        Dim Two As String = MakeAudio(Path.Combine(Folder, "two.ogg"), 1)
        Dim Main As frmMain = OpenMain()
        Try
            ' The Answerer timer calls this once, when the open-file dialog appears as a modal
            ' form. It types both paths into the dialog's private name box and presses its Open
            ' button.
            OnDialog = Sub(Dialog As Form)
                           ' Each path is quoted and the two are separated by a space, the form
                           ' the name box accepts for several files.
                           CType(PrivateField(Main.dlgBrowseInput, "fileNameComboBox", GetType(FileDialog)), ComboBox).Text = """" & One & """ """ & Two & """"
                           CType(PrivateField(Main.dlgBrowseInput, "openSaveButton", GetType(FileDialog)), Button).PerformClick()
                       End Sub
            Main.dlgBrowseInput.InitialDirectory = Folder
            Main.btnInputFile.PerformClick()
            Pump()
            Assert.AreEqual("one.wav,two.ogg", ListedFiles(Main), "added")
        Finally
            ' Clearing OnDialog stops an unused answer from firing on a later test's dialog.
            OnDialog = Nothing
            CloseMain(Main)
        End Try
    End Sub
End Class
