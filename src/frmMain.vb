' Main window of an audio-to-M4A converter. Files that are dropped, opened or passed on the
' command line are scanned into FileList, one AudioFileProperties entry per input, and
' UpdateTreeView rebuilds a tree of folder nodes and file nodes from that list. The tag textboxes
' act as the editor for the selected entry: BeforeSelect writes the boxes back into the entry that
' is losing selection, and AfterSelect loads the new one, while a folder node switches to a mode
' that applies checked tags to every file under it. Encoding takes its paths from GetNodeData and
' its tags straight from the textboxes, runs AudioFileReader into MP4Encoder into MP4Writer, and
' stores the outcome in the entry's "Encoded" property. While an encode runs, btnCancel is
' visible, and several handlers that change the list check it and do nothing.
Imports MediaFoundation.Transform
Imports System.IO
Imports System.Runtime.InteropServices

Public Class frmMain

    ''' <summary>
    ''' COM class id that IsAACEncoderPresent tries to instantiate; a failed instantiation is
    ''' treated as the encoder being unavailable.
    ''' </summary>
    Shared CLSID_AACMFTEncoder As New Guid("93AF0C51-2275-45D2-A35B-F2BA21CAED00")
    ''' <summary>
    ''' Cache for IsAACEncoderPresent: Nothing until the first probe, then True or False for the
    ''' rest of the process, because it is Shared.
    ''' </summary>
    Shared wIsAACEncoderPresent As Boolean?


    ''' <summary>
    ''' Semicolon-separated wildcard patterns. ScanFolder splits them into one GetFiles search each,
    ''' and btnInputFile_Click uses the whole string as the pattern part of the open dialog's
    ''' filter.
    ''' </summary>
    Private Const AudioFilesExtension As String = "*.mp3;*.wma;*.wav;*.ogg;*.flac;*.m4a;*.aiff;*.aif"
    Public SaveParsPath As String
    'Encode a file to disk
    Private WithEvents mp4EncoderObj As MP4Encoder
    Private CloseWhenDone As Boolean
    ''' <summary>
    ''' Progress window for file scans. It is created in frmMain_Shown, so ScanAndAdd_AudioFiles
    ''' needs the form to have been shown first.
    ''' </summary>
    Private frmStatusWrapperOBJ As frmStatusWrapper

    ''' <summary>
    ''' One entry per added input file, matched case-insensitively on InputFile. The tree is rebuilt
    ''' from this list, and each file node carries the lowercased path as its Tag so it can find its
    ''' entry again.
    ''' </summary>
    Public FileList As New List(Of AudioFileProperties)

    ''' <summary>
    ''' Player window kept between plays; StartPlayer reuses it while it is open and replaces it
    ''' after it has been closed.
    ''' </summary>
    Private WithEvents frmPlayerObj As frmPlayer
    ''' <summary>
    ''' Last failure message from EncodeFile, shown by btnEncodeSingleFile_Click when the result is
    ''' Error; EncodeFile resets it to empty before encoding starts.
    ''' </summary>
    Private mp4EncoderObj_ExMsg As String

    ''' <summary>
    ''' Turns the combo's text into an encoder bitrate by parsing its first space-separated word, so
    ''' an item whose text starts with "160 " gives 160 and kbps160. With nothing selected it first
    ''' selects index 1. Any number other than 96, 128, 160 or 192 falls back to kbps128. The first
    ''' word must be numeric for CInt to succeed.
    ''' </summary>
    Private Function GetSelectedBitRate() As MP4Encoder.AAC_AvgBytesPerSecondEnum
        If ComboBitrate.SelectedItem Is Nothing Then ComboBitrate.SelectedIndex = 1
        Dim s As String = ComboBitrate.SelectedItem.ToString
        Dim words() As String
        words = Split(s, " ")
        Dim wRate As Integer = CInt(words(0))
        Select Case wRate
            Case 96
                Return MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps96
            Case 128
                Return MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps128
            Case 160
                Return MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps160
            Case 192
                Return MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps192
            Case Else
                Return MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps128
        End Select
    End Function

    ''' <summary>
    ''' Outcome of EncodeFile. The encode handlers map OK, Error and Cancelled to the entry's
    ''' "Encoded" value (the output path, "{error}" or "") and to node icons 4 and 5.
    ''' </summary>
    Private Enum EncodeFileResult
        OK
        [Error]
        Cancelled
    End Enum

    Private Sub btnStartEncode_Click(sender As Object, e As EventArgs)


    End Sub

    ''' <summary>
    ''' Encodes one file and writes the M4A: AudioFileReader supplies the input, MP4Encoder consumes
    ''' it, and MP4Writer receives the encoded blocks plus the tags currently in the textboxes.
    ''' Failures while opening, encoding or writing are returned as Error, with the message in
    ''' mp4EncoderObj_ExMsg, instead of propagating. The results are read as soon as StartEncode
    ''' returns.
    ''' </summary>
    Private Function EncodeFile(ByVal InputFile As String, ByVal OutputFile As String) As EncodeFileResult

        ' Text comparison makes the check case-insensitive, so "C:\A\x.m4a" and "c:\a\X.M4A" count
        ' as the same path; otherwise the output would target the file being read.
        If StrComp(InputFile, OutputFile, CompareMethod.Text) = 0 Then
            mp4EncoderObj_ExMsg = "Output file has the same name as input"
            Return EncodeFileResult.Error
        End If

        Dim objAudioFileReader As AudioFileReader

        Try
            ' A constructor failure, for example on a file the reader cannot open, is reported as
            ' an Error result.
            objAudioFileReader = New AudioFileReader(InputFile)
        Catch ex As Exception
            mp4EncoderObj_ExMsg = ex.Message
            Return EncodeFileResult.Error
        End Try

        ' A new encoder is created for each file, so counters from the previous encode do not
        ' carry over. Because the field is WithEvents, assigning it moves the Start, Progress and
        ' Finished handlers onto this instance.
        mp4EncoderObj = New MP4Encoder
        mp4EncoderObj.AudioChannels = objAudioFileReader.AudioChannels
        mp4EncoderObj.AvgBytesPerSecond = GetSelectedBitRate()
        mp4EncoderObj.WaveInputStream = objAudioFileReader
        mp4EncoderObj_ExMsg = ""
        Dim objWriter As New MP4Writer
        ' Tags are read from the textboxes at this point, so the caller must already have loaded
        ' the target file's entry into them; btnEncodeAll_Click does this by selecting each node
        ' before encoding it.
        SetWriterTags(objWriter)
        Try
            ' While this runs, Progress calls DoEvents, which lets btnCancel_Click set
            ' CancelEncoding; EncodeFile checks that flag below to report Cancelled.
            mp4EncoderObj.StartEncode()
        Catch ex As Exception
            mp4EncoderObj_ExMsg = ex.Message
            Return EncodeFileResult.Error
        End Try

        ' A cancelled encode reaches the Else branch and writes nothing to OutputFile.
        If Not mp4EncoderObj.CancelEncoding Then
            objWriter.Channels = mp4EncoderObj.AudioChannels
            objWriter.AACData = mp4EncoderObj.outputData

            ' The per-block sizes and the count of valid bytes in outputData go to the writer
            ' together. CInt requires LastByteWrittenPos to fit in an Integer.
            objWriter.AACDataBlockSize_List = mp4EncoderObj.RawDataBlockSize_List
            objWriter.AACDataSizeBytes = CInt(mp4EncoderObj.LastByteWrittenPos)

            ' The writer takes bits per second, so each enum value becomes its kilobit figure
            ' times 1000; kbps160, for example, gives 160000.
            Select Case mp4EncoderObj.AvgBytesPerSecond
                Case MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps96
                    objWriter.AverageBitrate = 96000
                Case MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps128
                    objWriter.AverageBitrate = 128000
                Case MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps160
                    objWriter.AverageBitrate = 160000
                Case MP4Encoder.AAC_AvgBytesPerSecondEnum.kbps192
                    objWriter.AverageBitrate = 192000
            End Select

            ' Duration is the encoder's sample position after the last block, converted with CInt.
            objWriter.DurationInSamples = CInt(mp4EncoderObj.CurSamplePos)
            Try
                objWriter.WriteToFile(OutputFile)
            Catch ex As Exception
                mp4EncoderObj_ExMsg = ex.Message
                Return EncodeFileResult.Error
            End Try
            Return EncodeFileResult.OK
        Else
            Return EncodeFileResult.Cancelled
        End If


    End Function

    ''' <summary>
    ''' Copies the tag textboxes into the writer's tag object. The Track box accepts "n" or
    ''' "n/total": "3/12" gives track 3 of 12, and "3/x" gives track 3 with a total of 0, because
    ''' the failed CInt leaves the Integer at its default. A single non-numeric value leaves
    ''' tagTrackN unassigned. With more than one slash, as in "1/2/3", only the first two parts are
    ''' used.
    ''' </summary>
    Private Sub SetWriterTags(ByVal writer As MP4Writer)
        Dim TagsObj = writer.Tags

        TagsObj.tagTitle = Me.txtTitle.Text
        TagsObj.tagArtist = Me.txtArtist.Text
        TagsObj.tagAlbum = Me.txtAlbum.Text
        TagsObj.tagYear = Me.txtYear.Text
        TagsObj.tagGenre = Me.txtGenre.Text
        TagsObj.tagComment = Me.txtComment.Text
        Dim trackStr As String() = Split(Me.txtTrack.Text, "/")
        If trackStr.Count > 1 Then
            Dim trackTot As Integer, trackN As Integer
            Try
                trackN = CInt(trackStr(0))
            Catch ex As Exception
            End Try
            Try
                trackTot = CInt(trackStr(1))
            Catch ex As Exception
            End Try
            TagsObj.tagTrackN = trackN
            TagsObj.tagTotalTracks = trackTot
        Else
            Try
                TagsObj.tagTrackN = CInt(Me.txtTrack.Text)
            Catch ex As Exception
            End Try
        End If
        TagsObj = Nothing
    End Sub

    ''' <summary>
    ''' Enables or disables both file boxes, where they exist, together with every control on the
    ''' tag page.
    ''' </summary>
    Private Sub SetControlsStatus(ByVal Enabled As Boolean)
        If txtSrcFile IsNot Nothing Then Me.txtSrcFile.Enabled = Enabled
        If txtDestFile IsNot Nothing Then Me.txtDestFile.Enabled = Enabled
        Dim cntrl As Control
        For Each cntrl In TabPage1.Controls
            cntrl.Enabled = Enabled
        Next
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("http://mfnet.sourceforge.net/")
    End Sub

    ''' <summary>
    ''' Fills the tag page from a property list. The source box shows only the file name, with the
    ''' folder in a tooltip when the file exists. UpdateTreeView and btnTree_Collapse_Click call
    ''' this with a freshly created list to reset the boxes. It returns False only for Nothing.
    ''' </summary>
    Public Function LoadFileDataFromObj(ByVal p As PropertyListClass) As Boolean
        If p Is Nothing Then
            MsgBox("Error loading parameters")
            Return False
        End If
        Dim InputFilePath As String = p("Input file")
        txtSrcFile.Text = System.IO.Path.GetFileName(InputFilePath)
        If File.Exists(InputFilePath) Then ToolTip1.SetToolTip(Me.txtSrcFile, "Folder: " & vbCrLf & System.IO.Path.GetDirectoryName(p("Input file")))
        txtDestFile.Text = p("Output file")
        txtTitle.Text = p("Title")
        txtArtist.Text = p("Artist")
        txtAlbum.Text = p("Album")
        txtTrack.Text = p("Track")
        txtYear.Text = p("Year")
        txtGenre.Text = p("Genre")
        ' Reverses the "<br>" encoding done by SaveDataToFile and ReplaceFileDataObj, ignoring
        ' case, so multi-line comments round-trip through the stored property.
        txtComment.Text = Replace(p("Comment"), "<br>", vbCrLf, , , vbTextCompare)
        Return True
    End Function

    ''' <summary>
    ''' Loads a parameter file into the form: paths, tags, bitrate and flags. "Disable Input Box"
    ''' and "Disable Output Box" lock the matching box and mark it with the Tag "disabled".
    ''' "CloseWhenDone" is copied into the field of the same name. When LoadFromFile gives Nothing,
    ''' it shows a message and returns False.
    ''' </summary>
    Public Function LoadDataFromParameterFile(ByVal FilePath As String) As Boolean
        Dim p As PropertyListClass = PropertyListClass.LoadFromFile(FilePath)
        If p Is Nothing Then
            MsgBox("Error loading parameters")
            Return False
        End If
        txtSrcFile.Text = p("Input file")
        txtDestFile.Text = p("Output file")
        If p.PropertyExists("Disable Input Box") Then
            If p.GetPropertyObj("Disable Input Box").BooleanValue Then
                txtSrcFile.Enabled = False
                txtSrcFile.Tag = "disabled"
            End If
        End If
        If p.PropertyExists("Disable Output Box") Then
            If p.GetPropertyObj("Disable Output Box").BooleanValue Then
                txtDestFile.Enabled = False
                txtDestFile.Tag = "disabled"
            End If
        End If
        txtTitle.Text = p("Title")
        txtArtist.Text = p("Artist")
        txtAlbum.Text = p("Album")
        txtTrack.Text = p("Track")
        txtYear.Text = p("Year")
        txtGenre.Text = p("Genre")
        txtComment.Text = Replace(p("Comment"), "<br>", vbCrLf, , , vbTextCompare)
        ' Index 3 is the default when the file has no Bitrate. A value such as "192 kbps" or "192"
        ' is cut to its first word, and the first combo item whose text contains that word is
        ' selected; if none does, index 3 remains.
        Dim wbitrate As String = p("Bitrate")
        ComboBitrate.SelectedIndex = 3
        If wbitrate <> "" Then
            Dim words() As String
            words = Split(wbitrate, " ")
            Dim wBitrateKbps As String = words(0)
            With Me.ComboBitrate
                Dim P1 As Integer
                For P1 = 0 To .Items.Count - 1
                    If .Items(P1).ToString.Contains(wBitrateKbps) Then
                        .SelectedIndex = P1
                        Exit For
                    End If
                Next
            End With
        End If
        If p.PropertyExists("CloseWhenDone") Then
            CloseWhenDone = p.GetPropertyObj("CloseWhenDone").BooleanValue
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the tags, the selected bitrate text and, optionally, an EncodingFinished flag to a
    ''' parameter file in the form LoadDataFromParameterFile reads. The input and output paths are
    ''' not written.
    ''' </summary>
    Public Sub SaveDataToFile(ByVal FilePath As String, ByVal AddEncodingFinished As Boolean)
        Dim propClass As New PropertyListClass
        propClass.Add("Title", txtTitle.Text)
        propClass.Add("Artist", txtArtist.Text)
        propClass.Add("Album", txtAlbum.Text)
        propClass.Add("Track", txtTrack.Text)
        propClass.Add("Year", txtYear.Text)
        propClass.Add("Genre", txtGenre.Text)
        ' Order matters here. CRLF is replaced before lone CR and LF, so "a" CRLF "b" gives
        ' "a<br>b"; replacing CR first would give "a<br><br>b". Lone CR or LF characters, such as
        ' those from pasted text, are converted too.
        Dim [cStr] As String = Replace(txtComment.Text, vbCrLf, "<br>")
        [cStr] = Replace([cStr], vbCr, "<br>")
        [cStr] = Replace([cStr], vbLf, "<br>")
        propClass.Add("Comment", [cStr])
        If AddEncodingFinished Then propClass.Add("EncodingFinished", True)
        If ComboBitrate.SelectedItem IsNot Nothing Then
            propClass.Add("Bitrate", ComboBitrate.SelectedItem.ToString)
        End If
        propClass.SaveToFile(FilePath)
    End Sub


    ''' <summary>
    ''' Stores the textbox tags back into a file entry, using the same keys and comment encoding as
    ''' SaveDataToFile. Output File, InputFile and Encoded are not written here, so the entry keeps
    ''' its paths and encode status.
    ''' </summary>
    Public Sub ReplaceFileDataObj(ByVal p As PropertyListClass)
        p.Add("Title", txtTitle.Text)
        p.Add("Artist", txtArtist.Text)
        p.Add("Album", txtAlbum.Text)
        p.Add("Track", txtTrack.Text)
        p.Add("Year", txtYear.Text)
        p.Add("Genre", txtGenre.Text)
        Dim [cStr] As String = Replace(txtComment.Text, vbCrLf, "<br>")
        [cStr] = Replace([cStr], vbCr, "<br>")
        [cStr] = Replace([cStr], vbLf, "<br>")
        p.Add("Comment", [cStr])
    End Sub

    ''' <summary>
    ''' Writes a sample parameter file that sets either disable flag on request and always sets
    ''' CloseWhenDone; its track value "1/12" exercises the split in SetWriterTags, and the beep
    ''' gives an audible signal that the file was produced.
    ''' </summary>
    Private Sub dbgCreateTestParFile(ByVal FilePath As String, ByVal blockInFile As Boolean, ByVal BlockOutFile As Boolean)
        Beep()
        Dim objClass As New PropertyListClass
        If blockInFile Then objClass.Add("Disable Input Box", True)
        If BlockOutFile Then objClass.Add("Disable Output Box", True)
        objClass.Add("CloseWhenDone", True)
        objClass.Add("Input File", "d:\temp\mp4src.wav")
        objClass.Add("Output File", "d:\temp\mp4conv.m4a")
        objClass.Add("Title", "Song title")
        objClass.Add("Artist", "Sweet Cebada")
        objClass.Add("Album", "Whiskey and Roll")
        objClass.Add("Track", "1/12")
        objClass.Add("Year", "2016")
        objClass.Add("Genre", "Hard rock")
        objClass.Add("Comment", "Hi<br>How are you ?")
        objClass.Add("BitRate", 192)
        objClass.SaveToFile(FilePath)
    End Sub


    ''' <summary>
    ''' Releases the BASS library that frmMain_Load initialized.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Bass.BASS_Free()
    End Sub

    ''' <summary>
    ''' Startup checks run in order: first the AAC encoder probe, then BASS initialization on the
    ''' default device (-1) at 44100 Hz with this window's handle. Either failure shows a message
    ''' and ends the process with End. The bitrate then defaults to index 3, and the tag page starts
    ''' in single-file mode.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Not IsAACEncoderPresent() Then
            MsgBox("This program requires Windows 7 to run", MsgBoxStyle.Critical)
            End
        End If
        If Bass.BASS_Init(-1, 44100, 0, CInt(Me.Handle), 0) = 0 Then
            MsgBox("Error initializing Bass.dll", MsgBoxStyle.Critical)
            End
        End If

        Me.ComboBitrate.SelectedIndex = 3

        SetMultiTag(False, Nothing)

    End Sub

    ''' <summary>
    ''' Keeps PanelFiles beside PanelTag with a 4-pixel gap and leaves 40 pixels free below it, both
    ''' passed through DPI scaling; PanelFiles_Resize then lays out the panel's own children.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Me.PanelFiles.Width = ClientRectangle.Width - Me.PanelTag.Width - DPI.ScaleX(4)
        PanelFiles.Height = ClientRectangle.Height - DPI.ScaleY(40)
    End Sub

    ''' <summary>
    ''' Runs the resize layout once, creates the scan status window and then adds existing files
    ''' named on the command line. Argument 0 is the program path and is dropped by the ".exe" test,
    ''' as is any other .exe. Folder arguments fail File.Exists and are not scanned.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        frmMain_Resize(Me, EventArgs.Empty)
        frmStatusWrapperOBJ = New frmStatusWrapper(Me)
        If Environment.GetCommandLineArgs.Count > 1 Then
            Dim Params() As String = Environment.GetCommandLineArgs
            Dim AddFiles As New List(Of String)
            For Each F1 As String In Params
                If File.Exists(F1) AndAlso LCase(System.IO.Path.GetExtension(F1)) <> ".exe" Then
                    AddFiles.Add(F1)
                End If
            Next
            Me.ScanAndAdd_AudioFiles(AddFiles)
            UpdateTreeView()

        End If

    End Sub

    Private Sub mp4EncoderObj_Finished(ByVal Cancelled As Boolean) Handles mp4EncoderObj.Finished

    End Sub

    ''' <summary>
    ''' ProgressBar throws when Value exceeds Maximum, so the sample count is clamped first.
    ''' DoEvents repaints and lets a Cancel click run while the encode keeps this thread busy.
    ''' </summary>
    Private Sub mp4EncoderObj_Progress(ByVal CurSample As Integer) Handles mp4EncoderObj.Progress
        If CurSample > ProgressBar1.Maximum Then CurSample = ProgressBar1.Maximum
        ProgressBar1.Value = CurSample
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Maximum is set to the total sample count reported at start, so the sample positions from
    ''' Progress map directly onto the bar.
    ''' </summary>
    Private Sub mp4EncoderObj_Start(ByVal TotalSamples As Integer) Handles mp4EncoderObj.Start
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = TotalSamples
    End Sub

    ''' <summary>
    ''' The Try absorbs the exception raised when no encoder has been created yet.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Try
            mp4EncoderObj.CancelEncoding = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stretches the tree to the panel, leaving 4 pixels on the right and 32 below. It pins
    ''' btnListOptions to the bottom-right corner and lines the other three buttons up along the
    ''' bottom edge, 2 scaled pixels from it.
    ''' </summary>
    Private Sub PanelFiles_Resize(sender As Object, e As EventArgs) Handles PanelFiles.Resize
        Me.TreeView1.Width = Me.PanelFiles.ClientRectangle.Width - TreeView1.Left - DPI.ScaleX(4)
        TreeView1.Height = PanelFiles.ClientRectangle.Height - TreeView1.Top - DPI.ScaleY(32)

        btnListOptions.Left = PanelFiles.ClientRectangle.Width - btnListOptions.Width - DPI.ScaleX(4)
        btnListOptions.Top = PanelFiles.ClientRectangle.Height - btnListOptions.Height - DPI.ScaleX(2)

        btnTree_Expand.Top = PanelFiles.ClientRectangle.Height - btnTree_Expand.Height - DPI.ScaleX(2)
        btnTree_Collapse.Top = PanelFiles.ClientRectangle.Height - btnTree_Collapse.Height - DPI.ScaleX(2)
        btnPlaySelected.Top = PanelFiles.ClientRectangle.Height - btnPlaySelected.Height - DPI.ScaleX(2)

    End Sub

    ''' <summary>
    ''' BeforeSelect runs first, so edits in the tag boxes are saved into the selected entry before
    ''' UpdateTreeView resets them. Dropped folders are scanned recursively for the audio patterns,
    ''' while dropped files are passed on as they are; ScanAndAdd_AudioFiles skips any whose
    ''' TagReaderClass construction throws.
    ''' </summary>
    Private Sub frmMain_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            TreeView1_BeforeSelect(Nothing, Nothing)
            Me.Focus()
            Dim Files() As String = e.Data.GetData(DataFormats.FileDrop)
            Dim CurFiles As New List(Of String)
            For Each F1 As String In Files
                If IO.Directory.Exists(F1) Then
                    ScanFolder(F1, CurFiles)
                Else
                    CurFiles.Add(F1)
                End If
            Next
            Me.ScanAndAdd_AudioFiles(CurFiles)
            UpdateTreeView()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from the sorted FileList, with one top-level node per folder, keyed
    ''' by the lowercased folder path, and one child per file. Folder nodes have no Tag and file
    ''' nodes hold the lowercased input path, which is how other handlers tell the two apart.
    ''' Afterwards it restores the previous selection by Tag, or selects the only file when the list
    ''' holds one folder with one file.
    ''' </summary>
    Public Sub UpdateTreeView()

        FileList.Sort()
        Dim wSelectedNode As TreeNode = Me.TreeView1.SelectedNode
        TreeView1.BeginUpdate()
        Me.TreeView1.Nodes.Clear()
        Me.TreeView1.SelectedNode = Nothing
        Dim LastDir As String = ""
        Dim ParentNode As TreeNode
        For Each fp As AudioFileProperties In FileList
            Dim curDir As String = IO.Path.GetDirectoryName(fp.InputFile)
            ' Sorted entries from one folder are normally adjacent, but IndexOfKey still finds the
            ' existing folder node if that folder turns up again after another one; lowercasing
            ' the key makes paths that differ only in case share a node.
            If curDir <> LastDir Then
                LastDir = curDir
                Dim ShortDirName As String = System.IO.Path.GetFileName(curDir)
                Dim DirNodeIdx As Integer = Me.TreeView1.Nodes.IndexOfKey(LCase(curDir))
                If DirNodeIdx = -1 Then
                    ParentNode = Me.TreeView1.Nodes.Add(LCase(curDir), ShortDirName)
                    ParentNode.ToolTipText = curDir
                    ParentNode.ImageIndex = 0
                    ParentNode.SelectedImageIndex = 1
                    ParentNode.ContextMenuStrip = Me.mnuParentNode
                Else
                    ParentNode = Me.TreeView1.Nodes(DirNodeIdx)
                End If
            End If
            Dim wNode As TreeNode = ParentNode.Nodes.Add(Path.GetFileName(fp.InputFile))
            wNode.Tag = LCase(fp.InputFile)
            ' The "Encoded" property picks the icon: an empty value gives 2 and "{error}" gives 5.
            ' A path gives 4 only while that output file still exists, so a deleted output shows
            ' as not encoded again.
            Dim wEncodedProp As String = GetEncodedProperty(fp.InputFile)
            Dim wImageIdx As Integer
            'Image index: 0=folder closed, 1=folder open, 2=small circle, 3=green circle
            wImageIdx = 2
            Select Case wEncodedProp
                Case ""
                    wImageIdx = 2
                Case "{error}"
                    wImageIdx = 5
                Case Else
                    Try
                        If System.IO.File.Exists(wEncodedProp) Then
                            wImageIdx = 4
                        End If
                    Catch ex As Exception
                        wImageIdx = 2
                    End Try
            End Select
            wNode.ImageIndex = wImageIdx
            wNode.SelectedImageIndex = wImageIdx
            wNode.ContextMenuStrip = Me.mnuNode
        Next
        Me.TreeView1.EndUpdate()
        ' With exactly one folder holding one file, that file is selected and the method returns,
        ' so AfterSelect loads its tags instead of the reset below.
        If TreeView1.Nodes.Count = 1 Then
            TreeView1.ExpandAll()
            If TreeView1.Nodes(0).Nodes.Count = 1 Then
                TreeView1.SelectedNode = TreeView1.Nodes(0).Nodes(0)
                Exit Sub
            End If
        End If
        ' A new empty list resets the tag boxes, and then the old selection is selected again if
        ' it still exists, which makes AfterSelect reload its tags. Exit For leaves only the inner
        ' loop, so the remaining folders are still visited.
        Dim wClass As New PropertyListClass
        SetMultiTag(False, Nothing)
        LoadFileDataFromObj(wClass)
        Dim SelectTagvalue As String
        If wSelectedNode IsNot Nothing AndAlso wSelectedNode.Tag <> "" Then
            SelectTagvalue = wSelectedNode.Tag
            For Each tNode As TreeNode In Me.TreeView1.Nodes
                For Each tChildNode As TreeNode In tNode.Nodes
                    If tChildNode.Tag = SelectTagvalue Then
                        TreeView1.SelectedNode = tChildNode
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the entry's "Encoded" value, which holds an output path, "{error}" or an empty
    ''' value, or "" when no entry matches.
    ''' </summary>
    Private Function GetEncodedProperty(ByVal FilePath As String) As String
        Dim wProp As AudioFileProperties = GetAudioFileObj(FilePath)
        If wProp IsNot Nothing Then Return wProp("Encoded")
        Return ""
    End Function

    ''' <summary>
    ''' Membership test built on the case-insensitive search in GetFileListItemI.
    ''' </summary>
    Private Function pvFileListContains(ByVal FilePath As String) As Boolean
        If GetFileListItemI(FilePath) <> -1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Linear search with text comparison, so "C:\Music\A.mp3" matches the lowercased node Tag
    ''' "c:\music\a.mp3". It returns -1 when the path is absent.
    ''' </summary>
    Private Function GetFileListItemI(ByVal FilePath As String) As Integer
        Dim Idx As Integer = 0
        For Each fp As AudioFileProperties In FileList
            If StrComp(fp.InputFile, FilePath, CompareMethod.Text) = 0 Then Return Idx
            Idx += 1
        Next
        Return -1
    End Function


    ''' <summary>
    ''' Adds each path not already in FileList and reports progress through the status window. For
    ''' each new file, tags are read with TagReaderClass, and the default output name is the input
    ''' name with ".m4a", so "song.flac" gives "song.m4a" with no folder; GetNodeData picks the
    ''' folder at encode time. An exception while reading tags skips that file without a message.
    ''' Because FileList grows inside the loop, a path listed twice in CurFiles is added only once.
    ''' </summary>
    Public Sub ScanAndAdd_AudioFiles(ByVal CurFiles As List(Of String))
        frmStatusWrapperOBJ.InitScan(CurFiles.Count)
        Dim Idx As Integer = 0
        For Each F1 As String In CurFiles
            frmStatusWrapperOBJ.UpdateScan(Idx)
            If Not pvFileListContains(F1) Then
                Dim wFileProperties As AudioFileProperties = Nothing
                Try
                    Dim objTagReader As New TagReaderClass(F1)
                    Dim Filename As String = System.IO.Path.GetFileNameWithoutExtension(F1) & ".m4a"
                    wFileProperties = New AudioFileProperties
                    With wFileProperties
                        .InputFile = F1
                        .Add("Output File", Filename)
                        .Add("Title", objTagReader.Title)
                        .Add("Artist", objTagReader.Artist)
                        .Add("Album", objTagReader.Album)
                        .Add("Track", objTagReader.TrackNumber)
                        .Add("Year", objTagReader.Year)
                        .Add("Genre", objTagReader.Genre)
                        .Add("Comment", objTagReader.Comment)
                    End With
                    Me.FileList.Add(wFileProperties)
                Catch ex As Exception

                End Try

            End If
            Idx += 1
        Next
        frmStatusWrapperOBJ.EndScan()
    End Sub

    Private Function GetAudioFileObj(ByVal filePath As String) As AudioFileProperties
        Dim wi As Integer = GetFileListItemI(filePath)
        If wi <> -1 Then Return FileList(wi)
        Return Nothing
    End Function


    ''' <summary>
    ''' Collects matching files depth-first: this folder's files for each pattern in turn, then each
    ''' subfolder recursively. Listing errors are caught, so one unreadable folder does not stop the
    ''' scan. A GetFiles pattern with a three-letter extension, such as "*.aif", also matches longer
    ''' extensions like ".aiff", so a file can be collected twice; ScanAndAdd_AudioFiles adds it
    ''' once.
    ''' </summary>
    Private Sub ScanFolder(ByVal FolderPath As String, ByVal CurFiles As List(Of String))
        Dim FoldersList() As String
        Try
            FoldersList = IO.Directory.GetDirectories(FolderPath, "*.*", SearchOption.TopDirectoryOnly)
        Catch ex As Exception

        End Try
        Dim FileExtension() As String = Split(AudioFilesExtension, ";")
        For Each Extension As String In FileExtension
            Dim FileNames() As String
            Try
                FileNames = IO.Directory.GetFiles(FolderPath, Extension, SearchOption.TopDirectoryOnly)
            Catch ex As Exception

            End Try
            If FileNames IsNot Nothing Then
                CurFiles.AddRange(FileNames)
            End If
        Next
        If FoldersList IsNot Nothing Then
            For Each fp As String In FoldersList
                If IO.Directory.Exists(fp) Then ScanFolder(fp, CurFiles)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only file drops show the move cursor; any other data is refused.
    ''' </summary>
    Private Sub frmMain_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' A file node, with a non-empty Tag, loads its entry into the tag page and names the file in
    ''' the encode button's tooltip. A Tag of Nothing compares equal to "" in VB, so folder nodes
    ''' take the Else branch, and a top-level one switches the page to multi-file mode. Copying
    ''' ImageIndex keeps the icon from changing on selection.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        If e.Node.Tag <> "" Then
            e.Node.SelectedImageIndex = e.Node.ImageIndex
            Dim wFileProperties As AudioFileProperties = GetAudioFileObj(e.Node.Tag)
            If wFileProperties IsNot Nothing Then
                SetMultiTag(False, Nothing)
                LoadFileDataFromObj(wFileProperties)
                ToolTip1.SetToolTip(btnEncodeSingleFile, "Convert file:" & vbCrLf & System.IO.Path.GetFileName(wFileProperties.InputFile))
            End If
        Else
            If e.Node.Parent Is Nothing Then SetMultiTag(True, e.Node)
        End If
    End Sub

    ''' <summary>
    ''' Saves the tag boxes into the entry of the node that is about to lose selection, so edits
    ''' survive moving to another file. It ignores its arguments, which lets frmMain_DragDrop call
    ''' it with Nothing. A folder selection saves nothing, because in multi-file mode the boxes hold
    ''' common tags that are applied only through btnMultiSet.
    ''' </summary>
    Private Sub TreeView1_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect
        Dim wNode As TreeNode = TreeView1.SelectedNode
        If wNode IsNot Nothing AndAlso wNode.Tag <> "" Then
            Dim wFileProperties As AudioFileProperties = GetAudioFileObj(wNode.Tag)
            If wFileProperties IsNot Nothing Then
                ReplaceFileDataObj(wFileProperties)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches the tag page between single-file mode and folder mode; a Nothing node forces
    ''' single-file mode. Folder mode clears and disables Title and Track, since they differ per
    ''' file, shows the chkTag checkboxes and fills the boxes from utilGetCommonTags.
    ''' </summary>
    Private Sub SetMultiTag(ByVal Enabled As Boolean, ByVal wNode As TreeNode)
        If wNode Is Nothing Then Enabled = False
        Me.btnMultiSet.Visible = Enabled
        Me.txtTitle.Enabled = Not Enabled
        txtTrack.Enabled = Not Enabled
        If Not Enabled Then
            Me.TabPage1.Text = "Tags"
        Else
            Me.TabPage1.Text = "Common Tags for: " & wNode.Text
            txtTitle.Text = ""
            ToolTip1.SetToolTip(Me.btnMultiSet, "Set selected tags to files in: " & vbCrLf & wNode.ToolTipText & vbCrLf & "(This will affect only new encoded files)")
        End If
        For Each ctrl As Control In Me.TabPage1.Controls
            If TypeOf ctrl Is CheckBox AndAlso Strings.Left(ctrl.Name, 6) = "chkTag" Then ctrl.Visible = Enabled
        Next
        If Enabled Then
            Dim Common As PropertyListClass = utilGetCommonTags(wNode)

            Me.LoadFileDataFromObj(Common)
        End If
    End Sub

    ''' <summary>
    ''' Feeds each file's Artist, Album, Year, Genre and Comment into one TagCounterClass per tag
    ''' and returns the GetCommonTag result for each; Title and Track are not collected. Every file
    ''' node under the folder must have an entry in FileList.
    ''' </summary>
    Private Function utilGetCommonTags(ByVal ParentNode As TreeNode) As PropertyListClass

        Dim Output As PropertyListClass = New PropertyListClass
        Dim TagArtist As New TagCounterClass
        Dim TagAlbum As New TagCounterClass
        Dim TagYear As New TagCounterClass
        Dim TagGenre As New TagCounterClass
        Dim TagComment As New TagCounterClass
        For Each fNode As TreeNode In ParentNode.Nodes
            If fNode.Tag <> "" Then
                Dim wFileProperties As AudioFileProperties = GetAudioFileObj(fNode.Tag)
                TagArtist.AddTagValue(wFileProperties("Artist"))
                TagAlbum.AddTagValue(wFileProperties("Album"))
                TagYear.AddTagValue(wFileProperties("Year"))
                TagGenre.AddTagValue(wFileProperties("Genre"))
                TagComment.AddTagValue(wFileProperties("Comment"))

            End If
        Next
        With Output
            .Add("Artist", TagArtist.GetCommonTag)
            .Add("Album", TagAlbum.GetCommonTag)
            .Add("Year", TagYear.GetCommonTag)
            .Add("Genre", TagGenre.GetCommonTag)
            .Add("Comment", TagComment.GetCommonTag)
        End With
        Return Output

    End Function


    Private Sub btnMultiSet_Click(sender As Object, e As EventArgs) Handles btnMultiSet.Click
        'Sets the values of common tags to files selected in a parent node (folder node)
        If Me.btnCancel.Visible Then Exit Sub
        Dim wNode As TreeNode = Me.TreeView1.SelectedNode
        If wNode Is Nothing Then Exit Sub
        ' Only folder nodes, whose Tag is Nothing, are accepted, because file nodes hold their
        ' path in Tag.
        If wNode.Tag IsNot Nothing Then Exit Sub

        Dim tagList As New List(Of tagInfo)
        ' Each checked box names its textbox: "chkTagArtist" gives the tag name "Artist" and reads
        ' the value from "txtArtist".
        For Each wControl As Control In TabPage1.Controls
            If TypeOf wControl Is CheckBox Then
                Dim wCheckbox As CheckBox = wControl
                If wCheckbox.Checked Then
                    Dim mTagName As String = Replace(wCheckbox.Name, "chkTag", "")
                    Dim wTextbox As TextBox = TabPage1.Controls(TabPage1.Controls.IndexOfKey("txt" & mTagName))
                    Dim mTagValue As String = wTextbox.Text
                    Dim wTagInfo As New tagInfo With {.Name = mTagName, .Value = mTagValue}
                    tagList.Add(wTagInfo)
                End If
            End If
        Next
        If tagList.Count = 0 Then
            MsgBox("You need to check the fields you want to change", MsgBoxStyle.Information, "Set multiple tags")
            Exit Sub
        End If
        ' The chosen values are written into every file entry under the folder. They reach the
        ' output only through later encodes, which load these entries into the textboxes that
        ' EncodeFile reads.
        For Each fNode As TreeNode In wNode.Nodes
            If fNode.Tag <> "" Then
                Dim aFileProperties As AudioFileProperties = GetAudioFileObj(fNode.Tag)
                If aFileProperties IsNot Nothing Then
                    For Each wTagInfo As tagInfo In tagList
                        aFileProperties.Add(wTagInfo.Name, wTagInfo.Value)
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Name and value of one tag chosen in btnMultiSet_Click.
    ''' </summary>
    Private Class tagInfo
        Public Name As String
        Public Value As String
    End Class


    ''' <summary>
    ''' Picking a folder also unchecks chkDestFolder so the choice takes effect at once;
    ''' CheckedChanged then re-enables txtDestFolder.
    ''' </summary>
    Private Sub btnDestFolder_Click(sender As Object, e As EventArgs) Handles btnDestFolder.Click
        If destFolderDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Me.chkDestFolder.Checked = False
            txtDestFolder.Text = destFolderDialog.SelectedPath
        End If

    End Sub
    ''' <summary>
    ''' Checked means the output goes next to each input file, as GetNodeData handles it, so the
    ''' fixed-folder box is disabled.
    ''' </summary>
    Private Sub chkDestFolder_CheckedChanged(sender As Object, e As EventArgs) Handles chkDestFolder.CheckedChanged
        txtDestFolder.Enabled = Not chkDestFolder.Checked
    End Sub

    Private Sub mnuParentNode_Opened(sender As Object, e As EventArgs) Handles mnuParentNode.Opened

    End Sub

    Private Sub mnuParentNode_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles mnuParentNode.Closed

    End Sub

    ''' <summary>
    ''' Delete is ignored during an encode. A file node, with a non-Nothing Tag, removes one entry,
    ''' and a folder node removes all of its files.
    ''' </summary>
    Private Sub TreeView1_KeyDown(sender As Object, e As KeyEventArgs) Handles TreeView1.KeyDown

        Select Case e.KeyCode
            Case Keys.Delete
                If Me.btnCancel.Visible Then Exit Sub
                If TreeView1.SelectedNode IsNot Nothing Then
                    If TreeView1.SelectedNode.Tag IsNot Nothing Then
                        DeleteTreeNode(TreeView1.SelectedNode)
                    Else
                        DeleteTreeParentNode(TreeView1.SelectedNode)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Removes the entry and its node in place, without a rebuild, and also removes the folder node
    ''' once it becomes empty. A node with no matching entry is left alone.
    ''' </summary>
    Private Sub DeleteTreeNode(ByVal wNode As TreeNode)
        Dim wFileIdx As Integer = GetFileListItemI(wNode.Tag)
        If wFileIdx >= 0 Then
            FileList.RemoveAt(wFileIdx)
            Dim ParentNode As TreeNode = wNode.Parent
            ParentNode.Nodes.Remove(wNode)
            If ParentNode.Nodes.Count = 0 Then ParentNode.Remove()
        End If
    End Sub


    Private Sub TreeView1_MouseDown(sender As Object, e As MouseEventArgs) Handles TreeView1.MouseDown
        ' Return if the position is not in a  
        ' tree node. 
        Dim ht As TreeViewHitTestInfo = TreeView1.HitTest(e.Location)
        If ht.Node Is Nothing Then Exit Sub
        ' The node under the pointer is stored here on every press; the item handlers of both
        ' context menus read it from mnuParentNode.Tag.
        mnuParentNode.Tag = ht.Node
    End Sub

    Private Sub mnuParentNode_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles mnuParentNode.Opening
        If mnuParentNode Is Nothing Then e.Cancel = True
    End Sub


    ''' <summary>
    ''' With a fixed folder chosen, it opens txtDestFolder. Otherwise it opens the folder of the
    ''' selected file or folder node, taken from the folder node's tooltip, which holds the full
    ''' path. Nothing opens when no path was found, because Directory.Exists returns False for it.
    ''' </summary>
    Private Sub btnOpenDest_Click(sender As Object, e As EventArgs) Handles btnOpenDest.Click
        Dim dirName As String
        If Not chkDestFolder.Checked Then
            dirName = txtDestFolder.Text

        Else
            Dim wNode As TreeNode = TreeView1.SelectedNode
            If wNode IsNot Nothing Then
                Dim ParentNode As TreeNode = wNode
                If wNode.Tag <> "" Then
                    ParentNode = wNode.Parent
                End If
                dirName = ParentNode.ToolTipText
            End If
        End If
        If Directory.Exists(dirName) Then Process.Start(dirName)
    End Sub

    ''' <summary>
    ''' Encodes the selected file with the current tag boxes as its tags. For the duration, controls
    ''' that could change the list or settings are disabled and Cancel is shown. The outcome is
    ''' stored in the entry's "Encoded" property and icon before the controls are restored.
    ''' </summary>
    Private Sub btnEncodeSingleFile_Click(sender As Object, e As EventArgs) Handles btnEncodeSingleFile.Click
        Dim wNode As TreeNode = Me.TreeView1.SelectedNode
        If Not chkDestFolder.Checked AndAlso Not Directory.Exists(txtDestFolder.Text) Then
            MsgBox("Destination folder does not exist: " & vbCrLf & txtDestFolder.Text, MsgBoxStyle.Exclamation, "Encode")
            Exit Sub
        End If
        Dim InputFile As String
        Dim OutputFile As String
        If GetNodeData(wNode, InputFile, OutputFile) Then
            btnCancel.Visible = True
            btnEncodeAll.Enabled = False
            btnEncodeSingleFile.Enabled = False
            ComboBitrate.Enabled = False
            PanelFiles_Enabled(False)
            chkDestFolder.Enabled = False
            txtDestFolder.Enabled = False
            ' DoEvents lets the disabled controls and the Cancel button paint before the encode
            ' occupies this thread.
            Application.DoEvents()
            Dim EncodeResult As EncodeFileResult = EncodeFile(InputFile, OutputFile)
            Select Case EncodeResult
                Case EncodeFileResult.OK
                    SetNodeEncodedProperty(wNode, OutputFile)
                    wNode.ImageIndex = 4
                    wNode.SelectedImageIndex = wNode.ImageIndex
                    MsgBox("Done !", MsgBoxStyle.Information)
                Case EncodeFileResult.Error
                    SetNodeEncodedProperty(wNode, "{error}")
                    wNode.ImageIndex = 5
                    wNode.SelectedImageIndex = wNode.ImageIndex
                    MsgBox("Error during encoding" & vbCrLf & mp4EncoderObj_ExMsg, MsgBoxStyle.Critical)
                ' A cancel clears "Encoded" and leaves the icon unchanged, so the file counts as
                ' not encoded.
                Case EncodeFileResult.Cancelled
                    SetNodeEncodedProperty(wNode, "")
                    MsgBox("Cancelled by user", MsgBoxStyle.Exclamation)
            End Select
            btnEncodeAll.Enabled = True
            btnEncodeSingleFile.Enabled = True
            btnCancel.Visible = False
            ComboBitrate.Enabled = True
            PanelFiles_Enabled(True)
            ProgressBar1.Value = 0
            chkDestFolder.Enabled = True
            ' txtDestFolder follows the same rule as chkDestFolder_CheckedChanged.
            txtDestFolder.Enabled = Not chkDestFolder.Checked
        Else
            MsgBox("Please select a file", MsgBoxStyle.Exclamation, "Encode")
        End If

    End Sub

    ''' <summary>
    ''' Builds the output path from the entry's file name and a folder, which is either the input's
    ''' folder or txtDestFolder. Example: input C:\In\song.flac with Output File song.m4a gives
    ''' C:\In\song.m4a. For a root folder, "D:\" &amp; "\" &amp; "a.m4a" gives "D:\\a.m4a", which is
    ''' collapsed to "D:\a.m4a". The first character is kept out of that, so a share's leading "\\"
    ''' stays.
    ''' </summary>
    Private Function GetNodeData(ByVal wNode As TreeNode, ByRef InputFile As String, ByRef OutputFile As String) As Boolean
        If wNode IsNot Nothing AndAlso wNode.Tag <> "" Then
            Dim CurProperty As AudioFileProperties = GetAudioFileObj(wNode.Tag)
            InputFile = CurProperty.InputFile
            If chkDestFolder.Checked Then
                ' Only the file name of "Output File" is kept, so a stored "D:\x\out.m4a"
                ' contributes "out.m4a", and the folder comes from the branch taken.
                OutputFile = System.IO.Path.GetFileName(CurProperty("Output File"))
                Dim DirName As String = System.IO.Path.GetDirectoryName(InputFile)
                OutputFile = Strings.Left(DirName, 1) & Replace(Mid(DirName, 2) & "\" & OutputFile, "\\", "\")
            Else
                OutputFile = Path.GetFileName(CurProperty("Output File"))
                Dim DirName As String = txtDestFolder.Text
                OutputFile = Strings.Left(DirName, 1) & Replace(Mid(DirName, 2) & "\" & OutputFile, "\\", "\")

            End If
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Encodes every file node in tree order and skips entries whose recorded output still exists.
    ''' Selecting each node fires BeforeSelect and AfterSelect, which save the previous file's tag
    ''' edits and load this file's tags into the boxes that EncodeFile reads. An error marks the
    ''' file and the run continues; a cancel stops the whole run.
    ''' </summary>
    Private Sub btnEncodeAll_Click(sender As Object, e As EventArgs) Handles btnEncodeAll.Click
        If Not chkDestFolder.Checked AndAlso Not Directory.Exists((txtDestFolder.Text)) Then
            MsgBox("Destination folder does not exist: " & vbCrLf & txtDestFolder.Text, MsgBoxStyle.Exclamation, "Encode")
            Exit Sub
        End If
        btnCancel.Visible = True
        btnEncodeAll.Enabled = False
        btnEncodeSingleFile.Enabled = False
        ComboBitrate.Enabled = False
        PanelFiles_Enabled(False)
        chkDestFolder.Enabled = False
        txtDestFolder.Enabled = False
        btnDestFolder.Enabled = False
        lblFileN.Visible = True
        lblFileN.Text = ""

        Application.DoEvents()
        Dim EncodeResult As EncodeFileResult
        ' The counter also advances for skipped files, so "File: 3/10" counts positions in the
        ' list rather than files actually encoded.
        Dim FileCount As Integer = FileList.Count
        Dim curFile As Integer = 1
        Dim FoundErrorDuringEncode As Boolean = False
        For Each ParentNode As TreeNode In Me.TreeView1.Nodes
            For Each cNode As TreeNode In ParentNode.Nodes
                Dim InputFile As String
                Dim OutputFile As String
                lblFileN.Text = "File: " & curFile & "/" & FileCount
                curFile += 1
                TreeView1.SelectedNode = cNode
                Application.DoEvents()
                ' Only a recorded path to an existing file counts as encoded; an empty value,
                ' "{error}" and a deleted output are all encoded again.
                Dim wEncodedProp As String = GetEncodedProperty(cNode.Tag)
                Dim FileAlreadyEncoded As Boolean = False
                Try
                    If System.IO.File.Exists(wEncodedProp) Then FileAlreadyEncoded = True
                Catch ex As Exception
                End Try
                If Not FileAlreadyEncoded AndAlso GetNodeData(cNode, InputFile, OutputFile) Then
                    EncodeResult = EncodeFile(InputFile, OutputFile)
                    Select Case EncodeResult
                        Case EncodeFileResult.OK
                            SetNodeEncodedProperty(cNode, OutputFile)
                            cNode.ImageIndex = 4
                            cNode.SelectedImageIndex = cNode.ImageIndex
                        Case EncodeFileResult.Error
                            SetNodeEncodedProperty(cNode, "{error}")
                            cNode.ImageIndex = 5
                            cNode.SelectedImageIndex = cNode.ImageIndex
                            FoundErrorDuringEncode = True
                        Case EncodeFileResult.Cancelled
                            SetNodeEncodedProperty(cNode, "")
                            MsgBox("Cancelled by user", MsgBoxStyle.Exclamation)
                            ' GoTo leaves both loops at once, and EncodeResult keeps Cancelled, so
                            ' no summary is shown.
                            GoTo EncodeLoopEnd
                    End Select
                End If
            Next
        Next
EncodeLoopEnd:
        ' If no file was encoded, EncodeResult still holds its default, OK, so the summary is
        ' shown. wFilesError stays Nothing, and so adds nothing to the message, unless an error
        ' occurred.
        If EncodeResult <> EncodeFileResult.Cancelled Then
            Dim wFilesError As String
            If FoundErrorDuringEncode Then wFilesError = "(Some files could not be encoded)"
            MsgBox("Done !" & wFilesError, MsgBoxStyle.Information)
        End If
        btnEncodeAll.Enabled = True
        btnEncodeSingleFile.Enabled = True
        ComboBitrate.Enabled = True
        btnCancel.Visible = False
        ProgressBar1.Value = 0
        lblFileN.Visible = False
        PanelFiles_Enabled(True)
        chkDestFolder.Enabled = True
        btnDestFolder.Enabled = True
        txtDestFolder.Enabled = Not chkDestFolder.Checked
    End Sub

    ''' <summary>
    ''' Every control on the file panel except the tree is toggled, so the tree stays usable for
    ''' following progress; handlers that edit the list check btnCancel.Visible instead.
    ''' </summary>
    Private Sub PanelFiles_Enabled(ByVal Status As Boolean)
        For Each ctrl As Control In PanelFiles.Controls
            If TypeOf ctrl Is TreeView Then
            Else
                ctrl.Enabled = Status
            End If
        Next
    End Sub

    ''' <summary>
    ''' The node must have an entry in FileList. The value is the output path, "{error}" or "", as
    ''' set by the encode handlers.
    ''' </summary>
    Private Sub SetNodeEncodedProperty(ByVal wNode As TreeNode, ByVal NewValue As String)
        Dim wProp As AudioFileProperties = GetAudioFileObj(wNode.Tag)
        wProp.Add("Encoded", NewValue)
    End Sub


    Private Sub btnTree_Expand_Click(sender As Object, e As EventArgs) Handles btnTree_Expand.Click
        TreeView1.ExpandAll()
    End Sub

    Private Sub btnTree_Collapse_Click(sender As Object, e As EventArgs) Handles btnTree_Collapse.Click
        ' A fresh empty entry resets the tag boxes before the tree collapses.
        Dim wClass As New AudioFileProperties
        Me.LoadFileDataFromObj(wClass)
        TreeView1.CollapseAll()
    End Sub

    ''' <summary>
    ''' Removes entries whose "Encoded" value ends in ".m4a", using a case-sensitive test, and keeps
    ''' errors and unencoded files. The index advances only when nothing was removed, so the element
    ''' that shifts into place is checked as well.
    ''' </summary>
    Private Sub mnuClearEncodedFiles_Click(sender As Object, e As EventArgs) Handles mnuClearEncodedFiles.Click
        If Me.btnCancel.Visible Then Exit Sub
        Dim i As Integer = 0
        Do While i < FileList.Count
            Dim f As AudioFileProperties = FileList(i)
            Dim wEncodedFileName As String = f("Encoded")
            Dim wDeleteItem As Boolean = False
            Try
                If Strings.Right(wEncodedFileName, 4) = ".m4a" Then wDeleteItem = True
            Catch ex As Exception
            End Try
            If wDeleteItem Then
                FileList.RemoveAt(i)
            Else
                i += 1
            End If
        Loop
        UpdateTreeView()
    End Sub

    Private Sub mnuClearList_Click(sender As Object, e As EventArgs) Handles mnuClearList.Click
        If Me.btnCancel.Visible Then Exit Sub
        FileList.Clear()
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' The menu opens at the cursor position, converted into form client coordinates.
    ''' </summary>
    Private Sub btnListOptions_Click(sender As Object, e As EventArgs) Handles btnListOptions.Click
        mnuListOptions.Show(Me, Me.PointToClient(Cursor.Position))
    End Sub


    ''' <summary>
    ''' Only folder nodes, whose Tag is Nothing, have a folder path in their tooltip to open; a
    ''' failure to start it is ignored.
    ''' </summary>
    Private Sub mnuOpenFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenFolder.Click
        Dim wNode As TreeNode
        wNode = mnuParentNode.Tag
        If wNode IsNot Nothing AndAlso wNode.Tag Is Nothing Then
            Try
                Process.Start(wNode.ToolTipText)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub mnuRemovefromList_Click(sender As Object, e As EventArgs) Handles mnuRemovefromList.Click
        If Me.btnCancel.Visible Then Exit Sub
        Dim wNode As TreeNode
        wNode = mnuParentNode.Tag
        DeleteTreeParentNode(wNode)
    End Sub

    ''' <summary>
    ''' Removes each child's entry from FileList and then removes the folder node itself, without
    ''' rebuilding the tree.
    ''' </summary>
    Private Sub DeleteTreeParentNode(ByVal parentNode As TreeNode)
        For Each wNode As TreeNode In parentNode.Nodes
            Dim wFileIdx As Integer = GetFileListItemI(wNode.Tag)
            If wFileIdx <> -1 Then
                FileList.RemoveAt(wFileIdx)
            End If
        Next
        TreeView1.Nodes.Remove(parentNode)
    End Sub


    ''' <summary>
    ''' Decodes the selected input and writes the raw Short values to the output path plus ".raw".
    ''' The loop stops at the end of the input or once CurSample reaches 441000 (10 × 44100); the
    ''' test runs before each block, so the last block can go past that. Each block is copied 2
    ''' bytes per value, so 4096 values write 8192 bytes.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim InputFile As String
        Dim OutputFile As String
        Dim wNode As TreeNode = Me.TreeView1.SelectedNode
        If Not chkDestFolder.Checked AndAlso Not System.IO.Directory.Exists(txtDestFolder.Text) Then
            MsgBox("Destination folder does not exist: " & vbCrLf & txtDestFolder.Text, MsgBoxStyle.Exclamation, "Encode")
            Exit Sub
        End If
        If GetNodeData(wNode, InputFile, OutputFile) Then
            Dim objAudioFileReader As New AudioFileReader(InputFile)
            Dim mBuffer() As Short
            Dim fs As New System.IO.FileStream(OutputFile & ".raw", FileMode.Create)
            objAudioFileReader.Start()
            Do Until objAudioFileReader.EndReached = True Or objAudioFileReader.CurSample >= 10 * 44100
                mBuffer = objAudioFileReader.ReadData(8192)
                Dim DestBuffer((mBuffer.Count * 2) - 1) As Byte
                System.Buffer.BlockCopy(mBuffer, 0, DestBuffer, 0, mBuffer.Count * 2)
                fs.Write(DestBuffer, 0, DestBuffer.Count)

            Loop
            fs.Close()
            objAudioFileReader.Stop()
            objAudioFileReader.Free()

        End If

    End Sub

    ''' <summary>
    ''' For a folder node the first file is selected and the next pass plays it. The loop exits when
    ''' a folder has no files.
    ''' </summary>
    Private Sub btnPlaySelected_Click(sender As Object, e As EventArgs) Handles btnPlaySelected.Click
        Do While True
            Dim wNode As TreeNode = TreeView1.SelectedNode
            If wNode Is Nothing Then Exit Sub
            If wNode.Tag <> "" Then
                StartPlayer(wNode)
                Exit Do
            Else
                If wNode.Nodes.Count = 0 Then Exit Do
                TreeView1.SelectedNode = wNode.Nodes(0)
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Reuses the player while it is open and otherwise creates one centered over this form;
    ''' LoadAudio receives both the input path and the "Encoded" value. A new player whose LoadAudio
    ''' fails is discarded without being shown. For example, an 800-wide form at Left 100 with a
    ''' 400-wide player gives 800/2 − 400/2 + 100 = 300.
    ''' </summary>
    Private Sub StartPlayer(ByVal wNode As TreeNode)
        If wNode.Tag <> "" Then
            Dim wProperty = GetAudioFileObj(wNode.Tag)
            If wProperty IsNot Nothing Then
                If frmPlayerObj IsNot Nothing AndAlso Not frmPlayerObj.WasClosed Then
                    If frmPlayerObj.LoadAudio(wProperty.InputFile, wProperty("Encoded")) Then
                        frmPlayerObj.StartPlayback()
                    End If
                Else
                    frmPlayerObj = New frmPlayer
                    If frmPlayerObj.LoadAudio(wProperty.InputFile, wProperty("Encoded")) Then

                        Dim wLeft As Integer = CType(Me.Width / 2 - frmPlayerObj.Width / 2 + Me.Left, Integer)
                        Dim wTop As Integer = CType(Me.Height / 2 - frmPlayerObj.Height / 2 + Me.Top, Integer)
                        frmPlayerObj.Left = wLeft
                        frmPlayerObj.Top = wTop
                        frmPlayerObj.Show(Me)
                        frmPlayerObj.StartPlayback()
                    Else
                        frmPlayerObj = Nothing
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds the node of the file the player holds, moves the selection to its next sibling if
    ''' there is one, and plays the selection. At the last file of a folder, the selection is left
    ''' unchanged and whatever is selected is played.
    ''' </summary>
    Private Sub frmPlayerObj_JumpToNextFile() Handles frmPlayerObj.JumpToNextFile
        Dim InputFile As String = frmPlayerObj.InputFile
        Dim wNode As TreeNode = GetNode(InputFile)
        If wNode IsNot Nothing Then
            Try
                If wNode.NextNode IsNot Nothing Then TreeView1.SelectedNode = wNode.NextNode
            Catch ex As Exception
            End Try
            btnPlaySelected_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Tags are lowercased paths, so text comparison matches the player's path whatever its case.
    ''' It returns Nothing when no file node matches.
    ''' </summary>
    Private Function GetNode(ByVal InputFile As String) As TreeNode
        For Each ParentNode As TreeNode In Me.TreeView1.Nodes
            For Each cNode As TreeNode In ParentNode.Nodes
                If StrComp(cNode.Tag, InputFile, CompareMethod.Text) = 0 Then
                    Return cNode
                End If
            Next
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Mirror of frmPlayerObj_JumpToNextFile, using the previous sibling.
    ''' </summary>
    Private Sub frmPlayerObj_JumpToPreviousFile() Handles frmPlayerObj.JumpToPreviousFile
        Dim InputFile As String = frmPlayerObj.InputFile
        Dim wNode As TreeNode = GetNode(InputFile)
        If wNode IsNot Nothing Then
            Try
                If wNode.PrevNode IsNot Nothing Then TreeView1.SelectedNode = wNode.PrevNode
            Catch ex As Exception
            End Try
            btnPlaySelected_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Clears the encode status of every entry and rebuilds the tree, so all files show as not
    ''' encoded and btnEncodeAll_Click encodes them again.
    ''' </summary>
    Private Sub mnuResetEncodedStatus_Click(sender As Object, e As EventArgs) Handles mnuResetEncodedStatus.Click
        If Me.btnCancel.Visible Then Exit Sub
        For i As Integer = 0 To FileList.Count - 1
            Dim f As AudioFileProperties = FileList(i)
            f.DeleteProperty("Encoded")
        Next
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' The node comes from mnuParentNode.Tag, set in TreeView1_MouseDown. StartPlayer ignores
    ''' folder nodes, and exceptions are swallowed.
    ''' </summary>
    Private Sub mnuItemPlay_Click(sender As Object, e As EventArgs) Handles mnuItemPlay.Click
        If mnuParentNode.Tag IsNot Nothing Then
            Try
                Dim wNode As TreeNode = mnuParentNode.Tag
                StartPlayer(wNode)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Uses the same stored node; DeleteTreeNode removes the file's entry and its node.
    ''' </summary>
    Private Sub mnuItemRemoveFromList_Click(sender As Object, e As EventArgs) Handles mnuItemRemoveFromList.Click
        If mnuParentNode.Tag IsNot Nothing Then
            Try
                Dim wNode As TreeNode = mnuParentNode.Tag
                DeleteTreeNode(wNode)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears only this file's status and icon, without rebuilding the tree; the Tag test skips
    ''' folder nodes.
    ''' </summary>
    Private Sub mnuItemReset_Click(sender As Object, e As EventArgs) Handles mnuItemReset.Click
        If mnuParentNode.Tag IsNot Nothing Then
            Dim wNode As TreeNode
            Try
                wNode = mnuParentNode.Tag
            Catch ex As Exception
                Exit Sub
            End Try

            If wNode.Tag <> "" Then
                Dim wProp As AudioFileProperties = GetAudioFileObj(wNode.Tag)
                wProp.DeleteProperty("Encoded")
                wNode.ImageIndex = 2
                wNode.SelectedImageIndex = 2
            End If
        End If

    End Sub

    ''' <summary>
    ''' Blocks the file context menu during an encode so its items cannot change the list.
    ''' </summary>
    Private Sub mnuNode_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles mnuNode.Opening
        If btnCancel.Visible Then e.Cancel = True
    End Sub


    ''' <summary>
    ''' Probes for the AAC encoder by creating the COM object for CLSID_AACMFTEncoder; any
    ''' exception, such as one for an unregistered class, counts as absent. The answer is cached in
    ''' wIsAACEncoderPresent, so later calls return it without creating another object.
    ''' </summary>
    Public Shared Function IsAACEncoderPresent() As Boolean
        If wIsAACEncoderPresent IsNot Nothing Then Return wIsAACEncoderPresent
        Try
            Dim wObj = Activator.CreateInstance(Type.GetTypeFromCLSID(CLSID_AACMFTEncoder))
            If wObj Is Nothing Then
                wIsAACEncoderPresent = False
                Return False
            End If
        Catch ex As Exception
            wIsAACEncoderPresent = False
            Return False
        End Try
        wIsAACEncoderPresent = True
        Return True
    End Function

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        System.Diagnostics.Process.Start("http://www.audiotools.example/links/m4aconverterlinks.html")
    End Sub

    ''' <summary>
    ''' The filter is set only once, from the same pattern list ScanFolder uses. Every chosen file
    ''' is passed to ScanAndAdd_AudioFiles, and then the tree is rebuilt.
    ''' </summary>
    Private Sub btnInputFile_Click(sender As Object, e As EventArgs) Handles btnInputFile.Click

        If dlgBrowseInput.Filter.Count = 0 Then dlgBrowseInput.Filter = "Audio files" & "|" & AudioFilesExtension
        If dlgBrowseInput.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim wfiles As New List(Of String)
            For Each fls As String In dlgBrowseInput.FileNames
                wfiles.Add(fls)
            Next
            ScanAndAdd_AudioFiles(wfiles)
            UpdateTreeView()
        End If
    End Sub

    ''' <summary>
    ''' Opens help.html from the program's folder with its default handler.
    ''' </summary>
    Private Sub LinkLabel3_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Dim wLink As String = My.Application.Info.DirectoryPath & "\help.html"
        Process.Start(wLink)

    End Sub
End Class
