' Reads the metadata and duration of an audio file once, in the constructor. A decoding BASS
' stream is opened, and the tags library is queried with format strings against that stream
' handle. All work runs under a lock shared by every instance, and the stream is freed before the
' constructor returns, so the read-only fields are final afterwards. A file without a title falls
' back to its file name.
Imports System.Runtime.InteropServices
Imports System.IO

Public Class TagReaderClass
    'using tags.dll

    Public ReadOnly Title As String = "Unknown"
    ''' <summary>
    ''' Defaults apply only when a tag read cannot take place.
    ''' </summary>
    Public ReadOnly Artist As String = "Unknown"
    Public ReadOnly Album As String = ""
    Public ReadOnly Genre As String = ""
    Public ReadOnly Year As String = ""
    Public ReadOnly Comment As String = ""
    Public ReadOnly TrackNumber As String = ""
    Public ReadOnly Composer As String = ""
    Public ReadOnly Copyright As String = ""
    Public ReadOnly Length As Double = 0

    Private wStream As Int32
    Private wFilePath As String

    ''' <summary>
    ''' Returns the address of an ANSI string as an Int32, or 0 when nothing is returned.
    ''' </summary>
    Public Declare Ansi Function TAGS_Read Lib "tags.dll" (ByVal handle As Int32, <MarshalAs(UnmanagedType.LPStr)> ByVal fmt As String) As Int32

    Public Declare Ansi Function TAGS_GetLastErrorDesc Lib "tags.dll" () As Int32

    Public Declare Ansi Function TAGS_GetVersion Lib "tags.dll" () As Int32

    ''' <summary>
    ''' Shared by all instances, so only one file is read at a time across threads.
    ''' </summary>
    Public Shared ThreadLock As New Object

    Public Sub New(ByVal FilePath As String)
        wFilePath = FilePath

        ' A missing file throws before any native call is made.
        If Not File.Exists(FilePath) Then Throw New Exception("File does not exist")

        SyncLock ThreadLock
            wStream = Bass.BASS_StreamCreateFileEX(0, FilePath, 0, 0, Bass.BASS_STREAM_DECODE)

            ' A zero handle means BASS could not open the file; the exception leaves the SyncLock,
            ' which releases the lock.
            If wStream = 0 Then
                Throw New Exception("Invalid format")
            End If

            Title = GetTag("%IFV2(%TITL,%TITL,)")
            ' The format yields "No artist" when no artist tag is present; a blank result is
            ' mapped to the same text.
            Artist = GetTag("%IFV2(%ARTI,%ARTI,No artist)")
            If Trim(Artist) = "" Then Artist = "No artist"

            ' Without a title the file name is used, e.g. "song" for song.mp3, and the artist is
            ' cleared.
            If Title = "" Then
                Title = Path.GetFileNameWithoutExtension(wFilePath)
                Artist = ""
            End If

            Album = GetTag("%ALBM")
            Genre = GetTag("%GNRE")
            Year = GetTag("%YEAR")
            Comment = GetTag("%CMNT")
            TrackNumber = GetTag("%TRCK")
            Composer = GetTag("%COMP")
            Copyright = GetTag("%COPY")

            Dim ByteLength As Int64 = Bass.BASS_ChannelGetLength(wStream, Bass.BASS_POS_BYTES)
            ' Converts the stream's decoded byte length into seconds.
            Length = Bass.BASS_ChannelBytes2Seconds(wStream, ByteLength)

            ' After this the handle is invalid, so GetTag may only run before this line.
            Bass.BASS_StreamFree(wStream)
        End SyncLock
    End Sub

    Private Function GetTag(ByVal Tag As String) As String
        Dim wTagPtr As Int32 = TAGS_Read(wStream, Tag)

        ' A zero pointer means no text, reported as an empty string.
        If Not wTagPtr = 0 Then
            Return Marshal.PtrToStringAnsi(wTagPtr)
        Else
            Return ""
        End If

    End Function

End Class
