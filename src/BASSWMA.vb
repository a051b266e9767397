' Declares constants and native entry points for basswma.dll, the Windows Media add-on to the BASS
' audio library, so the program can play WMA streams and encode audio to WMA files, network
' streams or publishing points. Each DllImport function has an empty body; the runtime binds it to
' the named export and marshals String arguments as ANSI text. Handles, callbacks, buffers and
' user values all cross the boundary as Integer, so callers pass raw addresses and handle values
' in that form. An encoder handle returned by one of the EncodeOpen functions is the one later
' passed to the write, tag, query and close functions.
Imports System.Runtime.InteropServices

Friend Module BASSWMA

    Public Const BASS_ERROR_WMA_LICENSE As Short = 1000 ' invalid license
    Public Const BASS_ERROR_WMA As Short = 1001 ' Windows Media Format error
    ''' <summary>
    ''' Shares the value 1001 with BASS_ERROR_WMA, so comparing an error code against either
    ''' constant gives the same result.
    ''' </summary>
    Public Const BASS_ERROR_WMA_WM9 As Short = 1001 ' no Windows Media 9 support
    Public Const BASS_ERROR_WMA_DENIED As Short = 1002 ' access denied (user/pass is invalid)
    Public Const BASS_ERROR_WMA_INDIVIDUAL As Short = 1004 ' individualization is needed

    ' config options
    Public Const BASS_CONFIG_WMA_PRECHECK As Integer = &H10100
    Public Const BASS_CONFIG_WMA_PREBUF As Integer = &H10101
    Public Const BASS_CONFIG_WMA_BASSFILE As Integer = &H10103
    Public Const BASS_CONFIG_WMA_NETSEEK As Integer = &H10104

    ' additional sync types
    Public Const BASS_SYNC_WMA_CHANGE As Integer = &H10100
    ''' <summary>
    ''' These sync ids use the same numbers as the first two config options, so keep the two groups
    ''' apart when passing ids.
    ''' </summary>
    Public Const BASS_SYNC_WMA_META As Integer = &H10101

    ' ASF_FILEPOS types
    Public Const BASS_FILEPOS_WMA_BUFFER As Short = 1000

    ' additional WMA encoding flags
    Public Const BASS_WMA_ENCODE_STANDARD As Integer = &H2000
    ''' <summary>
    ''' Each encoding flag is a separate bit (&amp;H2000, &amp;H4000, &amp;H8000, &amp;H10000,
    ''' &amp;H20000), so several can be combined with Or into one flags argument.
    ''' </summary>
    Public Const BASS_WMA_ENCODE_PRO As Integer = &H4000
    Public Const BASS_WMA_ENCODE_24BIT As Integer = &H8000
    Public Const BASS_WMA_ENCODE_SCRIPT As Integer = &H20000
    Public Const BASS_WMA_ENCODE_RATES_VBR As Integer = &H10000

    ' encoder notification types
    Public Const BASS_WMA_ENCODE_HEAD As Short = 0
    ''' <summary>
    ''' Small sequential codes, meant to be compared for equality rather than combined as bits.
    ''' </summary>
    Public Const BASS_WMA_ENCODE_DATA As Short = 1
    Public Const BASS_WMA_ENCODE_DONE As Short = 2

    ' tag special types
    Public Const BASS_WMA_TAG_ANSI As Short = 0
    ''' <summary>
    ''' Text encodings chosen through the ttype argument of BASS_WMA_EncodeSetTag.
    ''' </summary>
    Public Const BASS_WMA_TAG_UNICODE As Short = 1
    Public Const BASS_WMA_TAG_UTF8 As Short = 2

    ' additional BASS_CHANNELINFO types
    Public Const BASS_CTYPE_STREAM_WMA As Integer = &H10300
    Public Const BASS_CTYPE_STREAM_WMA_MP3 As Integer = &H10301

    ' WMA tag types
    Public Const BASS_TAG_WMA As Short = 8 ' WMA header tags : series of null-terminated UTF-8 strings
    Public Const BASS_TAG_WMA_META As Short = 11 ' WMA synchronized header tag : "title" or artist/title"

    ''' <summary>
    ''' Binds the managed name BASS_WMA_StreamCreateFile64 to the export BASS_WMA_StreamCreateFile;
    ''' offset and length are Long, so they cross as 64-bit values. SetLastError lets the caller
    ''' read the Win32 error with Marshal.GetLastWin32Error after the call.
    ''' </summary>
    <DllImport("basswma.dll", EntryPoint:="BASS_WMA_StreamCreateFile", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_StreamCreateFile64(ByVal mem As Integer, ByVal file As String, ByVal offset As Long, ByVal length As Long, ByVal flags As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_StreamCreateFileUser(ByVal system_Renamed As Integer, ByVal flags As Integer, ByVal procs As Integer, ByVal user As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeGetRates(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeOpen(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer, ByVal bitrate As Integer, ByVal proc As Integer, ByVal user As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeOpenFile(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer, ByVal bitrate As Integer, ByVal file As String) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeOpenNetwork(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer, ByVal bitrate As Integer, ByVal port As Integer, ByVal clients As Integer) As Integer
    End Function

    ''' <summary>
    ''' ByRef bitrates passes the address of the given Integer rather than its value, so the native
    ''' side receives a pointer to the bitrate data; the publish variant below works the same way.
    ''' </summary>
    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeOpenNetworkMulti(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer, ByRef bitrates As Integer, ByVal port As Integer, ByVal clients As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeOpenPublish(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer, ByVal bitrate As Integer, ByVal url As String, ByVal user As String, ByVal pass As String) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeOpenPublishMulti(ByVal freq As Integer, ByVal chans As Integer, ByVal flags As Integer, ByRef bitrates As Integer, ByVal url As String, ByVal user As String, ByVal pass As String) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeGetPort(ByVal handle As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeSetNotify(ByVal handle As Integer, ByVal proc As Integer, ByVal user As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeGetClients(ByVal handle As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeSetTag(ByVal handle As Integer, ByVal tag As String, ByVal text As String, ByVal ttype As Integer) As Integer
    End Function

    ''' <summary>
    ''' buffer is the address of the sample data passed as an Integer, and length is its size; that
    ''' memory must stay valid for the duration of the call.
    ''' </summary>
    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeWrite(ByVal handle As Integer, ByVal buffer As Integer, ByVal length As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_EncodeClose(ByVal handle As Integer) As Integer
    End Function

    <DllImport("basswma.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function BASS_WMA_GetWMObject(ByVal handle As Integer) As Integer
    End Function

    ''' <summary>
    ''' Has an empty body, so calling it does nothing; its parameter list gives the client-connect
    ''' shape of handle, connect flag, ip and user value, all Integer.
    ''' </summary>
    Public Sub CLIENTCONNECTPROC(ByVal handle As Integer, ByVal connect As Integer, ByVal ip As Integer, ByVal user As Integer)
    End Sub

    ''' <summary>
    ''' Also empty; its parameters give the encode-notification shape of handle, notification type,
    ''' buffer address, length and user value.
    ''' </summary>
    Public Sub WMENCODEPROC(ByVal handle As Integer, ByVal dtype As Integer, ByVal buffer As Integer, ByVal length As Integer, ByVal user As Integer)
    End Sub

End Module
