''' <summary>
''' Opens the main window the way program startup does and checks its starting state: title, empty
''' tree, default bitrate, encoder presence, no message boxes, and whether the file panel and List
''' options button fit the layout.
''' </summary>
Public Class StartTests
    Public Shared Sub MainWindowOpensAsTheProgramStartsIt()
        Dim Main As frmMain = OpenMain()
        Try
            Assert.IsTrue(Main.Visible, "main window shown")
            Assert.AreEqual("To M4A converter", Main.Text, "title")
            Assert.AreEqual(0, Main.TreeView1.Nodes.Count, "file tree nodes")
            Assert.AreEqual("192 Kbps (Higher quality)", Main.ComboBitrate.SelectedItem, "bitrate")
            Assert.IsTrue(frmMain.IsAACEncoderPresent(), "AAC encoder present")
            Assert.AreEqual(0, Messages.Count, "message boxes")
            Assert.IsTrue(Main.PanelFiles.Right <= Main.PanelTag.Left, "file list ends left of the tag panel")
            ' The button's bounds go to screen coordinates and back to the window's client
            ' coordinates, so the containment check works however deeply the button is nested.
            Dim ListOptions As Drawing.Rectangle = Main.RectangleToClient(Main.btnListOptions.RectangleToScreen(Main.btnListOptions.ClientRectangle))
            Assert.IsTrue(Main.ClientRectangle.Contains(ListOptions), "List options inside the window: " & ListOptions.ToString())
        Finally
            CloseMain(Main)
        End Try
    End Sub
End Class
