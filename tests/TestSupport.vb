Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' What the tests share: the main window opened as the program opens it, its message boxes
''' answered and recorded, audio files made with ffmpeg, and the boxes of an MP4 file.
''' </summary>
Module TestSupport
    ''' <summary>
    ''' Text and icon of every message box shown, in order; each box is closed as soon as seen.
    ''' </summary>
    Public Messages As New List(Of String)
    Private WithEvents Answerer As New Timer With {.Interval = 20}

    Function OpenMain() As frmMain
        Dim App As New My.MyApplication
        Dim AppType As Type = GetType(My.MyApplication)
        AppType.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(App, Nothing)
        Dim Main As frmMain = CType(AppType.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(App), frmMain)
        Messages.Clear()
        Answerer.Start()
        Main.Show()
        Pump()
        Return Main
    End Function

    Sub CloseMain(ByVal Main As frmMain)
        For Each Other As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Main).ToList()
            Other.Close()
        Next
        Main.Close()
        Main.Dispose()
        Pump()
    End Sub

    Sub Pump(Optional ByVal Milliseconds As Integer = 100)
        Dim Until As Date = Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While Now < Until
    End Sub

    ''' <summary>
    ''' Called once with the next modal dialog other than a message box, to answer it.
    ''' </summary>
    Public OnDialog As Action(Of Form)

    ''' <summary>
    ''' Called on every tick while set, e.g. to press a button during a conversion.
    ''' </summary>
    Public OnTick As Action

    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        If OnTick IsNot Nothing Then OnTick()
        For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Box.GetType().Name <> "MessageBoxForm" Then
                If Box.Modal AndAlso Box.Visible AndAlso OnDialog IsNot Nothing Then
                    Dim Answer As Action(Of Form) = OnDialog
                    OnDialog = Nothing
                    Answer(Box)
                End If
                Continue For
            End If
            Dim Field = Function(n As String) Box.GetType().GetField(n, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)
            Messages.Add(CStr(Field("msgbox_text")) & " [" & Field("alert_type").ToString() & "]")
            Box.Close()
        Next
    End Sub

    Function FileNode(ByVal Main As frmMain, ByVal Name As String) As TreeNode
        Return Main.TreeView1.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Text = Name)
    End Function

    ''' <summary>
    ''' The file names in the main window's list, in its order, e.g. "a.mp3,b.flac".
    ''' </summary>
    Function ListedFiles(ByVal Main As frmMain) As String
        Return String.Join(",", Main.FileList.Select(Function(f) Path.GetFileName(f.InputFile)))
    End Function

    Function FolderNode(ByVal Main As frmMain, ByVal Name As String) As TreeNode
        Return Main.TreeView1.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = Name)
    End Function

    ''' <summary>
    ''' A right-click on a node, which picks it for the context menus.
    ''' </summary>
    Sub RightClick(ByVal Main As frmMain, ByVal Node As TreeNode)
        Node.EnsureVisible()
        Pump(20)
        Raise(Main.TreeView1, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, Node.Bounds.X + 2, Node.Bounds.Y + 2, 0))
    End Sub

    ''' <summary>
    ''' Drops files and folders on the window as the desktop would.
    ''' </summary>
    Sub DropOn(ByVal Main As frmMain, ByVal ParamArray Paths() As String)
        Dim Data As New DataObject(DataFormats.FileDrop, Paths)
        Dim Args As New DragEventArgs(Data, 0, 0, 0, DragDropEffects.All, DragDropEffects.Move)
        GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {Args})
        Pump()
    End Sub

    Function PrivateField(ByVal Obj As Object, ByVal Name As String, Optional ByVal OwnerType As Type = Nothing) As Object
        Return If(OwnerType, Obj.GetType()).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Obj)
    End Function

    ''' <summary>
    ''' Raises a control's own event handler as Windows Forms would, e.g. "OnKeyDown".
    ''' </summary>
    Sub Raise(ByVal Target As Control, ByVal Method As String, ByVal Args As EventArgs)
        Target.GetType().GetMethod(Method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, {Args})
        Pump(20)
    End Sub

    Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "m4atest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Makes a 1 kHz tone with ffmpeg, with hiss above 6 kHz when Hiss is set (a plain tone needs
    ''' fewer bits than an encoder is given); Tags are "key=value" pairs.
    ''' </summary>
    Function MakeAudio(ByVal FilePath As String, ByVal Seconds As Double, Optional ByVal Rate As Integer = 44100, Optional ByVal Channels As Integer = 2,
                       Optional ByVal Tags() As String = Nothing, Optional ByVal Hiss As Boolean = False) As String
        Dim Args As String = String.Format(Globalization.CultureInfo.InvariantCulture, "-v error -y -f lavfi -i sine=frequency=1000:sample_rate={0}:duration={1}", Rate, Seconds)
        If Hiss Then Args &= String.Format(Globalization.CultureInfo.InvariantCulture, " -f lavfi -i anoisesrc=r={0}:d={1}:a=0.1 -filter_complex ""[1:a]highpass=f=6000[n];[0:a][n]amix=inputs=2""", Rate, Seconds)
        Args &= " -ac " & Channels
        For Each Tag As String In If(Tags, {})
            Args &= " -metadata """ & Tag & """"
        Next
        If FilePath.EndsWith(".aiff") Then Args &= " -write_id3v2 1"
        Run("ffmpeg", Args & " """ & FilePath & """")
        Return FilePath
    End Function

    Function Run(ByVal Program As String, ByVal Args As String) As String
        Dim Info As New ProcessStartInfo(Program, Args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using P As Process = Process.Start(Info)
            Dim Output As String = P.StandardOutput.ReadToEnd() & P.StandardError.ReadToEnd()
            P.WaitForExit()
            If P.ExitCode <> 0 Then Throw New Exception(Program & " " & Args & ": " & Output)
            Return Output
        End Using
    End Function

    ''' <summary>
    ''' ffprobe's "key=value" answer for the first audio stream and the format.
    ''' </summary>
    Function Probe(ByVal FilePath As String) As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Line As String In Run("ffprobe", "-v error -select_streams a:0 -show_entries stream=codec_name,sample_rate,channels,bit_rate,duration:format=duration:format_tags -of default=nw=1 """ & FilePath & """").Split(ControlChars.Lf)
            Dim Eq As Integer = Line.IndexOf("="c)
            If Eq > 0 Then Result(Line.Substring(0, Eq).Replace("TAG:", "")) = Line.Substring(Eq + 1).Trim()
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The boxes of an MP4 file as "path=size@offset", containers opened, e.g. "moov/trak".
    ''' </summary>
    Function Boxes(ByVal Data() As Byte, Optional ByVal Start As Integer = 0, Optional ByVal Length As Integer = -1, Optional ByVal Parent As String = "") As List(Of String)
        Dim Result As New List(Of String)
        If Length < 0 Then Length = Data.Length
        Dim Pos As Integer = Start
        Do While Pos + 8 <= Start + Length
            Dim Size As Integer = BigEndian(Data, Pos)
            Dim Name As String = Parent & Text.Encoding.GetEncoding(28591).GetString(Data, Pos + 4, 4)
            Result.Add(Name & "=" & Size & "@" & Pos)
            If Size < 8 Then Exit Do
            Select Case Name.Substring(Name.Length - 4)
                Case "moov", "trak", "mdia", "minf", "dinf", "stbl", "udta", "ilst"
                    Result.AddRange(Boxes(Data, Pos + 8, Size - 8, Name & "/"))
                Case "meta"
                    Result.AddRange(Boxes(Data, Pos + 12, Size - 12, Name & "/"))
            End Select
            Pos += Size
        Loop
        If Pos <> Start + Length Then Result.Add(Parent & "(boxes end at " & Pos & ", not " & (Start + Length) & ")")
        Return Result
    End Function

    Function BigEndian(ByVal Data() As Byte, ByVal Pos As Integer) As Integer
        Return (CInt(Data(Pos)) << 24) Or (CInt(Data(Pos + 1)) << 16) Or (CInt(Data(Pos + 2)) << 8) Or Data(Pos + 3)
    End Function
End Module
