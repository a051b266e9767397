' Plays a source audio file and its encoded M4A counterpart side by side through BASS so the user
' can switch between them. LoadAudio opens whichever of the two files exist as streams and picks
' one, wStream, to supply length, position and play state to the UI. The play button starts or
' pauses both streams together, and the radio buttons only swap their volumes between 1 and 0, so
' switching does not restart playback. A timer moves the scroll bar and time label while playing,
' a lock flag keeps those updates from seeking, and user seeks move both streams to the same
' second.
Option Strict On
Option Explicit On

Imports System.Math
Imports System.IO
Imports To_Mp4a_Converter.Bass

Public Class frmPlayer

    Dim srcStream As Integer
    Dim mp4Stream As Integer
    ''' <summary>
    ''' Stream whose length, position and activity drive the UI: the source stream when it opened,
    ''' otherwise the encoded one.
    ''' </summary>
    Dim wStream As Integer

    ''' <summary>
    ''' Starts True, so seeks are ignored until the first timer tick during playback clears it; the
    ''' timer sets it around its own scroll bar updates.
    ''' </summary>
    Dim HscrollBar_Locked As Boolean = True
    ''' <summary>
    ''' Set in FormClosed and exposed through WasClosed, so the owner can tell the form is gone.
    ''' </summary>
    Dim wClosed As Boolean = False

    '///BROWSE FILE IN FOLDER EVENTS
    Public Event JumpToNextFile()
    Public Event JumpToPreviousFile()

    Dim curInputFile As String
    Dim curOutputFile As String
    Public ReadOnly Property InputFile() As String
        Get
            Return curInputFile
        End Get
    End Property

    Public ReadOnly Property WasClosed() As Boolean
        Get
            Return wClosed
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when neither file yields a stream. The title prefers the source file
    ''' name, and the radio button handler is called directly because the checked state may not
    ''' change and volumes must still be applied.
    ''' </summary>
    Public Function LoadAudio(ByVal InputFile As String, ByVal OutputFile As String) As Boolean
        curInputFile = InputFile
        curOutputFile = OutputFile

        CloseStreams()
        ' Cleared so a handle from an earlier load is never reused as the fallback below.
        wStream = 0

        '///SOURCE
        Try
            If File.Exists(InputFile) = True Then
                ' The prescan flag makes BASS scan the whole file first, which gives an exact
                ' length and accurate seeking.
                srcStream = BASS_StreamCreateFileEX(0, InputFile, 0, 0, BASS_STREAM_PRESCAN)

                wStream = srcStream
                Dim FS As Long = FileLen(InputFile)
                ' Integer division gives whole kilobytes, e.g. 5,300,000 bytes shows as 5175 KB.
                RadioButton1.Text = "Source (" & CStr(FS \ 1024) & " KB)"
                Try
                    Me.Text = "Player [" & Path.GetFileName(InputFile) & "]"
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

        '///ENCODED
        Try
            If File.Exists(OutputFile) = True Then
                mp4Stream = BASS_StreamCreateFileEX(0, OutputFile, 0, 0, BASS_STREAM_PRESCAN)

                ' The encoded stream becomes the driving stream only when the source could not be
                ' opened.
                If wStream = 0 Then
                    wStream = mp4Stream
                End If
                Dim FS As Long = FileLen(OutputFile)
                RadioButton2.Text = "Encoded M4A (" & CStr(FS \ 1024) & " KB)"
                If srcStream = 0 Then
                    Try
                        Me.Text = "Player [" & Path.GetFileName(OutputFile) & "]"
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try

        If (srcStream = 0 And mp4Stream = 0) = True Then Return False

        Dim Len As Long
        Dim sLen As Double
        Len = BASS_ChannelGetLength(wStream, BASS_POS_BYTES)
        sLen = BASS_ChannelBytes2Seconds(wStream, Len)
        lblLength.Text = "Length: " & UTIL_GetTimeDisplay(sLen)

        ' The scroll bar works in whole seconds, e.g. a length of 185.6 s sets Maximum to 186;
        ' clips of a second or less disable seeking.
        If sLen > 1 Then
            HScrollBar1.Enabled = True
            HScrollBar1.Maximum = CInt(sLen)
        Else
            HScrollBar1.Enabled = False
        End If

        UpdateRadiobuttons()
        RadioButton1_CheckedChanged(Nothing, Nothing)

        tmrPlayback.Enabled = True

        Return True
    End Function

    ''' <summary>
    ''' A missing stream's button is disabled and the other one checked; when both exist the earlier
    ''' choice is kept.
    ''' </summary>
    Sub UpdateRadiobuttons()
        RadioButton1.Enabled = (Not srcStream = 0)
        RadioButton2.Enabled = (Not mp4Stream = 0)
        If srcStream = 0 Then RadioButton2.Checked = True
        If mp4Stream = 0 Then RadioButton1.Checked = True
    End Sub

    '///MANAGE STREAMS
    Private Sub CloseStreams()
        ' wStream is not reset here, so after a stop it still holds the freed handle until
        ' LoadAudio clears it.
        BASS_StreamFree(srcStream)
        BASS_StreamFree(mp4Stream)
        srcStream = 0
        mp4Stream = 0
    End Sub

    '///BUTTONS
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged, RadioButton2.CheckedChanged
        ' Handles both buttons; both streams keep running and only their volumes swap, and the
        ' label shows the extension, e.g. ".m4a".
        Dim PlayingFileName As String
        If RadioButton1.Checked Then
            PlayingFileName = curInputFile

            BASS_ChannelSetAttribute(srcStream, BASS_ATTRIB_VOL, 1)
            BASS_ChannelSetAttribute(mp4Stream, BASS_ATTRIB_VOL, 0)
        Else
            PlayingFileName = curOutputFile

            BASS_ChannelSetAttribute(srcStream, BASS_ATTRIB_VOL, 0)
            BASS_ChannelSetAttribute(mp4Stream, BASS_ATTRIB_VOL, 1)
        End If

        Try
            PlayingFileName = Path.GetExtension(PlayingFileName)
            lblExtension.Text = PlayingFileName
        Catch ex As Exception
            lblExtension.Text = "-"
        End Try
    End Sub

    ''' <summary>
    ''' Minutes come from the rounded seconds and the remainder is rounded separately, e.g. 125.4
    ''' gives 2 and 5, shown as "02:05"; 119.6 gives 2 and CInt(-0.4) = 0, shown as "02:00".
    ''' </summary>
    Shared Function UTIL_GetTimeDisplay(ByVal Secs As Double) As String
        Dim Mins As Integer
        Dim tmpSecs As Integer

        Mins = CInt(CLng(Secs) \ 60)
        tmpSecs = CInt((Secs / 60 - Mins) * 60)

        UTIL_GetTimeDisplay = Format(Mins, "00") & ":" & Format(tmpSecs, "00")
    End Function

    Private Sub flatBtnSTOP_Clicked(ByVal Sender As Object) Handles flatBtnSTOP.Clicked
        CloseStreams()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The driving stream's state decides for both: playing pauses both, paused resumes both from
    ''' where they were, and any other state (stopped or finished) restarts both from the beginning.
    ''' </summary>
    Private Sub flatBtnPLAY_Clicked(ByVal Sender As Object) Handles flatBtnPLAY.Clicked
        Select Case BASS_ChannelIsActive(wStream)
            Case BASS_ACTIVE_PLAYING
                BASS_ChannelPause(srcStream)
                BASS_ChannelPause(mp4Stream)
                flatBtnPLAY.Image = My.Resources.iconPlay_trans
            Case BASS_ACTIVE_PAUSED
                BASS_ChannelPlay(srcStream, 0)
                BASS_ChannelPlay(mp4Stream, 0)
                flatBtnPLAY.Image = My.Resources.iconPause_trans
            Case Else
                BASS_ChannelPlay(srcStream, 1)
                BASS_ChannelPlay(mp4Stream, 1)
                flatBtnPLAY.Image = My.Resources.iconPause_trans
        End Select
    End Sub

    ''' <summary>
    ''' Toggles like the button, so calling it while already playing pauses playback.
    ''' </summary>
    Public Sub StartPlayback()
        flatBtnPLAY_Clicked(Nothing)
    End Sub

    '///TIMERS
    Private Sub tmrPlayback_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPlayback.Tick
        ' Updates happen only while the driving stream plays; the lock around the Value assignment
        ' stops ValueChanged from seeking back to the same spot.
        Dim Act As Integer
        Act = BASS_ChannelIsActive(wStream)
        If Act = BASS_ACTIVE_PLAYING Then
            Dim CPosSecs As Double
            CPosSecs = GetCurPos()
            If HScrollBar1.Enabled = True Then
                Try
                    HscrollBar_Locked = True
                    HScrollBar1.Value = CInt(CPosSecs)
                    HscrollBar_Locked = False
                Catch ex As Exception
                End Try
            End If
            TimeDisplay.Text = UTIL_GetTimeDisplay(CPosSecs)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Converts the driving stream's byte position to seconds using that stream's own format.
    ''' </summary>
    Private Function GetCurPos() As Double
        Dim CPos As Long
        Dim CPosSecs As Double
        CPos = BASS_ChannelGetPosition(wStream, BASS_POS_BYTES)
        CPosSecs = BASS_ChannelBytes2Seconds(wStream, CPos)
        Return CPosSecs
    End Function

    Private Sub TrkBarVolume_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrkBarVolume.Scroll, TrkBarVolume.ValueChanged
        ' The trackbar value is scaled by 100 into BASS's 0 to 10000 global stream volume, e.g. 50
        ' becomes 5000.
        BASS_SetConfig(BASS_CONFIG_GVOL_STREAM, TrkBarVolume.Value * 100)
    End Sub

    Private Sub frmPlayer_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        wClosed = True
    End Sub

    Private Sub frmPlayer_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        CloseStreams()
    End Sub

    ''' <summary>
    ''' Left and Right seek 5 seconds through the buttons, Space toggles play, Escape closes; Up and
    ''' Down change volume by 5, and setting Value fires ValueChanged, which pushes the new volume
    ''' to BASS.
    ''' </summary>
    Private Sub frmPlayer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim VolKeysPressed As Integer
        VolKeysPressed = 0
        Select Case e.KeyCode
            Case Keys.Escape
                Call flatBtnSTOP_Clicked(Nothing)
                e.Handled = True
            Case Keys.Left
                Call flatBtnBACK_Clicked(Nothing)
                e.Handled = True
            Case Keys.Right
                Call flatBtnFORWARD_Clicked(Nothing)
                e.Handled = True
            Case Keys.Space
                Call flatBtnPLAY_Clicked(Nothing)
                e.Handled = True
            Case Keys.Up
                VolKeysPressed = 5
            Case Keys.Down
                VolKeysPressed = -5
        End Select

        If VolKeysPressed <> 0 Then
            With TrkBarVolume
                Try
                    .Value = UTIL_FixBound(.Value + VolKeysPressed, .Minimum, .Maximum)
                Catch ex As Exception
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Clamps into the inclusive range, e.g. 98 + 5 with a maximum of 100 gives 100.
    ''' </summary>
    Private Function UTIL_FixBound(ByVal Value As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer) As Integer
        UTIL_FixBound = Value
        If Value < MinValue Then UTIL_FixBound = MinValue
        If UTIL_FixBound > MaxValue Then UTIL_FixBound = MaxValue
    End Function

    ''' <summary>
    ''' Arrow keys are normally used for focus navigation before KeyDown fires, so they are routed
    ''' to the KeyDown handler here and reported as handled.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                Dim e As KeyEventArgs = New KeyEventArgs(keyData)
                frmPlayer_KeyDown(Nothing, e)
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    '///LOAD
    Private Sub frmPlayer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim VolLevel As Integer
        ' Reads the current global volume back and divides by 100, e.g. 10000 becomes 100, so the
        ' slider starts at the real level.
        VolLevel = BASS_GetConfig(BASS_CONFIG_GVOL_STREAM)
        VolLevel = CInt(VolLevel / 100)
        TrkBarVolume.Value = VolLevel
    End Sub

    '///SEEK
    Private Sub HScrollBar1_Scroll() Handles HScrollBar1.Scroll, HScrollBar1.ValueChanged
        If HscrollBar_Locked = True Then Exit Sub

        ' Each stream converts the same second with its own format, since the source and the M4A
        ' have different byte rates.
        If Not srcStream = 0 Then
            Dim tPos As Long
            tPos = BASS_ChannelSeconds2Bytes(srcStream, HScrollBar1.Value)
            Call BASS_ChannelSetPosition(srcStream, tPos, BASS_POS_BYTES)
        End If

        If Not mp4Stream = 0 Then
            Dim tPos As Long
            tPos = BASS_ChannelSeconds2Bytes(mp4Stream, HScrollBar1.Value)
            Call BASS_ChannelSetPosition(mp4Stream, tPos, BASS_POS_BYTES)
        End If

    End Sub
    ''' <summary>
    ''' Steps back 5 seconds and clamps at 0; the explicit call still seeks even when Value did not
    ''' change and so fired no ValueChanged.
    ''' </summary>
    Private Sub flatBtnBACK_Clicked(ByVal Sender As Object) Handles flatBtnBACK.Clicked
        If HScrollBar1.Enabled = False Then Exit Sub

        Dim NewPos As Integer
        NewPos = HScrollBar1.Value - 5
        If NewPos < 0 Then NewPos = 0

        HScrollBar1.Value = NewPos
        Call HScrollBar1_Scroll()
    End Sub

    ''' <summary>
    ''' Same as back but clamps at the scroll bar's Maximum.
    ''' </summary>
    Private Sub flatBtnFORWARD_Clicked(ByVal Sender As Object) Handles flatBtnFORWARD.Clicked
        If HScrollBar1.Enabled = False Then Exit Sub

        Dim NewPos As Integer
        NewPos = HScrollBar1.Value + 5
        If NewPos > HScrollBar1.Maximum Then NewPos = HScrollBar1.Maximum

        HScrollBar1.Value = NewPos
        Call HScrollBar1_Scroll()
    End Sub

    ''' <summary>
    ''' Next and previous only raise events; the owner is expected to pick and load the neighbouring
    ''' file.
    ''' </summary>
    Private Sub flatBtnNEXT_Clicked(ByVal Sender As Object) Handles flatBtnNEXT.Clicked
        RaiseEvent JumpToNextFile()
    End Sub

    Private Sub flatBtnREWIND_Clicked(ByVal Sender As Object) Handles flatBtnREWIND.Clicked
        RaiseEvent JumpToPreviousFile()
    End Sub

    Private Sub frmPlayer_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        ' Beeps for every key that reaches the preview event.
        Beep()
    End Sub
End Class
