''' <summary>
''' frmMain's public calls for a parameter file of tags and bitrate.
''' </summary>
Public Class ParameterFileTests
    ''' <summary>
    ''' Saves the panel with the finished flag set, clears every box and resets the bitrate, then
    ''' loads the file back. Every value must return, including the two-line comment, and index 1
    ''' must read "128 kbps".
    ''' </summary>
    Public Shared Sub SavedTagsAndBitrateLoadBack()
        Dim FilePath As String = Path.Combine(NewFolder(), "pars.xml")
        Dim Main As frmMain = OpenMain()
        Try
            Main.txtTitle.Text = "Song"
            Main.txtArtist.Text = "Band"
            Main.txtAlbum.Text = "Album"
            Main.txtTrack.Text = "3/12"
            Main.txtYear.Text = "2016"
            Main.txtGenre.Text = "Rock"
            Main.txtComment.Text = "Line one" & vbCrLf & "Line two"
            Main.ComboBitrate.SelectedIndex = 1
            Main.SaveDataToFile(FilePath, True)
            Assert.IsTrue(PropertyListClass.LoadFromFile(FilePath).GetPropertyObj("EncodingFinished").BooleanValue, "encoding finished")

            For Each Box As TextBox In {Main.txtTitle, Main.txtArtist, Main.txtAlbum, Main.txtTrack, Main.txtYear, Main.txtGenre, Main.txtComment}
                Box.Text = ""
            Next
            Main.ComboBitrate.SelectedIndex = 0
            Assert.IsTrue(Main.LoadDataFromParameterFile(FilePath), "loaded")
            Assert.AreEqual("Song|Band|Album|3/12|2016|Rock|Line one" & vbCrLf & "Line two|128 kbps",
                            String.Join("|", Main.txtTitle.Text, Main.txtArtist.Text, Main.txtAlbum.Text, Main.txtTrack.Text, Main.txtYear.Text,
                                        Main.txtGenre.Text, Main.txtComment.Text, Main.ComboBitrate.SelectedItem), "panel")
            ' The saved file carries no disable flags, so loading leaves the source and
            ' destination boxes enabled.
            Assert.IsTrue(Main.txtSrcFile.Enabled AndAlso Main.txtDestFile.Enabled, "boxes left enabled")
        Finally
            CloseMain(Main)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter file is built by hand. Both disable flags switch off the file boxes, and the
    ''' bitrate "96" picks the 96 Kbps item.
    ''' </summary>
    Public Shared Sub AParameterFileCanDisableTheBoxesAndAMissingOneIsRefused()
        Dim Folder As String = NewFolder()
        Dim Pars As New PropertyListClass
        Pars.Add("Input File", "in.wav")
        Pars.Add("Output File", "out.m4a")
        Pars.Add("Disable Input Box", True)
        Pars.Add("Disable Output Box", True)
        Pars.Add("Bitrate", "96")
        Pars.SaveToFile(Path.Combine(Folder, "pars.xml"))
        Dim Main As frmMain = OpenMain()
        Try
            Assert.IsTrue(Main.LoadDataFromParameterFile(Path.Combine(Folder, "pars.xml")), "loaded")
            Assert.AreEqual("in.wav|out.m4a|False|False|96 Kbps (Lower quality)", String.Join("|", Main.txtSrcFile.Text, Main.txtDestFile.Text,
                            Main.txtSrcFile.Enabled, Main.txtDestFile.Enabled, Main.ComboBitrate.SelectedItem), "boxes")
            ' A missing file returns False. Pumping lets its message reach Messages, which is
            ' shown with the Default icon.
            Assert.IsTrue(Not Main.LoadDataFromParameterFile(Path.Combine(Folder, "none.xml")), "missing file")
            Pump()
            Assert.AreEqual("Error loading parameters [Default]", Messages.LastOrDefault(), "message")
        Finally
            CloseMain(Main)
        End Try
    End Sub
End Class
