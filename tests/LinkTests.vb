''' <summary>
''' The destination folder and the help file. (What the links and the folder buttons hand to the
''' desktop's opener is not tested: Debian's Mono runtime never starts an opener, see README.)
''' </summary>
Public Class LinkTests
    Public Shared Sub TheDestinationFolderIsPickedAndFollowsItsTick()
        Dim Dest As String = NewFolder()
        Dim Main As frmMain = OpenMain()
        Try
            Assert.IsTrue(Main.chkDestFolder.Checked AndAlso Not Main.txtDestFolder.Enabled, "same as input at the start")
            OnDialog = Sub(Dialog As Form)
                           Main.destFolderDialog.SelectedPath = Dest
                           Dialog.DialogResult = DialogResult.OK
                       End Sub
            Main.btnDestFolder.PerformClick()
            Pump()
            Assert.AreEqual(Dest & "|False|True", Main.txtDestFolder.Text & "|" & Main.chkDestFolder.Checked & "|" & Main.txtDestFolder.Enabled, "picked folder")
            Main.chkDestFolder.Checked = True
            Assert.IsTrue(Not Main.txtDestFolder.Enabled, "box follows the tick")
        Finally
            OnDialog = Nothing
            CloseMain(Main)
        End Try
    End Sub

    Public Shared Sub HelpLiesBesideTheProgram()
        Dim Help As String = Path.Combine(Path.GetDirectoryName(GetType(frmMain).Assembly.Location), "help.html")
        Assert.IsTrue(File.ReadAllText(Help).Contains("Convert"), "help.html beside the program")
    End Sub
End Class
