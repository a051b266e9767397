Imports System.Runtime.InteropServices

Namespace Bass

    ''' <summary>
    ''' Declarations for bass.dll, the BASS audio library: the functions, constants and structure
    ''' this program calls. Handles are passed as Integer, byte positions and lengths as Long.
    ''' </summary>
    Friend Module BassModule

        ''' <summary>
        ''' Mode for BASS_ChannelGetLength, BASS_ChannelGetPosition and BASS_ChannelSetPosition, so
        ''' that their Long values count bytes of decoded data; BASS_ChannelBytes2Seconds and
        ''' BASS_ChannelSeconds2Bytes convert those byte counts to and from seconds for the same
        ''' handle.
        ''' </summary>
        Public Const BASS_POS_BYTES As Integer = 0
        Public Const BASS_ERROR_UNKNOWN As Integer = -1

        ' stream flags
        Public Const BASS_SAMPLE_FLOAT As Integer = &H100
        ''' <summary>
        ''' These flags are combined with Or into the flags argument of BASS_StreamCreateFileEX.
        ''' PRESCAN makes BASS scan the whole file when the stream is created, so lengths and seek
        ''' positions are exact. DECODE gives a channel that is not played but read with
        ''' BASS_ChannelGetData.
        ''' </summary>
        Public Const BASS_STREAM_PRESCAN As Integer = &H20000
        Public Const BASS_STREAM_DECODE As Integer = &H200000

        ' channel attributes and config options
        Public Const BASS_ATTRIB_VOL As Integer = 2
        ''' <summary>
        ''' Option for BASS_SetConfig and BASS_GetConfig that sets one volume for all streams,
        ''' unlike BASS_ATTRIB_VOL, which BASS_ChannelSetAttribute sets on a single channel.
        ''' </summary>
        Public Const BASS_CONFIG_GVOL_STREAM As Integer = 5

        ' BASS_ChannelIsActive return values
        Public Const BASS_ACTIVE_PLAYING As Integer = 1
        ''' <summary>
        ''' BASS_ChannelIsActive also returns other states, such as stopped, so a result that
        ''' matches neither value is not an error.
        ''' </summary>
        Public Const BASS_ACTIVE_PAUSED As Integer = 3

        ''' <summary>
        ''' Sequential layout keeps the fields in their declared order so BASS_ChannelGetInfo can
        ''' fill the structure by reference, which means the order and the Integer widths must match
        ''' the native structure. filename points to a native string and so stays an IntPtr. ctype
        ''' is bracketed because CType is a Visual Basic keyword.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Structure BASS_CHANNELINFO
            Dim freq As Integer
            Dim chans As Integer
            Dim flags As Integer
            Dim [ctype] As Integer
            Dim origres As Integer
            Dim plugin As Integer
            Dim sample As Integer
            Dim filename As IntPtr
        End Structure

        ''' <summary>
        ''' Win and clsid are passed as Integer; 0 for both takes the defaults.
        ''' </summary>
        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_Init(ByVal device As Integer, ByVal freq As Integer, ByVal flags As Integer, ByVal win As Integer, ByVal clsid As Integer) As Integer
        End Function

        ''' <summary>
        ''' Like the other imports, this returns the native BOOL as an Integer: nonzero on success
        ''' and 0 on failure.
        ''' </summary>
        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_Free() As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_SetConfig(ByVal opt As Integer, ByVal value As Integer) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_GetConfig(ByVal opt As Integer) As Integer
        End Function

        ''' <summary>
        ''' EntryPoint binds this name to the native BASS_StreamCreateFile with the file given as a
        ''' String; mem must be 0.
        ''' </summary>
        <DllImport("bass.dll", EntryPoint:="BASS_StreamCreateFile", CharSet:=CharSet.Ansi)> _
        Public Function BASS_StreamCreateFileEX(ByVal mem As Integer, ByVal file As String, ByVal offset As Long, ByVal length As Long, ByVal flags As Integer) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_StreamFree(ByVal handle As Integer) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelGetInfo(ByVal handle As Integer, ByRef info As BASS_CHANNELINFO) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelGetLength(ByVal handle As Integer, ByVal mode As Integer) As Long
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelGetPosition(ByVal handle As Integer, ByVal mode As Integer) As Long
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelSetPosition(ByVal handle As Integer, ByVal pos As Long, ByVal mode As Integer) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelBytes2Seconds(ByVal handle As Integer, ByVal pos As Long) As Double
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelSeconds2Bytes(ByVal handle As Integer, ByVal pos As Double) As Long
        End Function

        ''' <summary>
        ''' This is one of two overloads bound to the same native function: this one takes a raw
        ''' pointer to memory the caller has allocated, and the next takes a Single array. In both,
        ''' length is a count of bytes.
        ''' </summary>
        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelGetData(ByVal handle As Integer, ByVal buffer As IntPtr, ByVal length As Integer) As Integer
        End Function

        ''' <summary>
        ''' In and Out make the marshaller copy what BASS writes back into the managed array. The
        ''' array must hold at least length / 4 values, so 4096 bytes need 1024 Singles, which fits
        ''' a stream created with BASS_SAMPLE_FLOAT.
        ''' </summary>
        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelGetData(ByVal handle As Integer, <[In](), Out()> ByVal buffer() As Single, ByVal length As Integer) As Integer
        End Function

        ''' <summary>
        ''' The value is a native float; for BASS_ATTRIB_VOL, 0 is silent and 1 is full volume.
        ''' </summary>
        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelSetAttribute(ByVal handle As Integer, ByVal attrib As Integer, ByVal value As Single) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelIsActive(ByVal handle As Integer) As Integer
        End Function

        ''' <summary>
        ''' restart is a BOOL: nonzero plays from the start, and 0 resumes from the current
        ''' position.
        ''' </summary>
        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelPlay(ByVal handle As Integer, ByVal restart As Integer) As Integer
        End Function

        <DllImport("bass.dll", CharSet:=CharSet.Ansi)> _
        Public Function BASS_ChannelPause(ByVal handle As Integer) As Integer
        End Function

    End Module

End Namespace

''' <summary>
''' The BASS constants that COMMON.VB reads as Constants.X.
''' </summary>
Friend Class Constants
    ''' <summary>
    ''' Bass.X reads the module members through their namespace. Because these are constants, each
    ''' copy is fixed at compile time and always equals the value in BassModule. FALSE and
    ''' STREAMFILE_NOBUFFER have no counterpart in the module, and both are 0.
    ''' </summary>
    Public Const [FALSE] As Integer = 0
    Public Const STREAMFILE_NOBUFFER As Integer = 0
    Public Const BASS_POS_BYTES As Integer = Bass.BASS_POS_BYTES
    Public Const BASS_ERROR_UNKNOWN As Integer = Bass.BASS_ERROR_UNKNOWN
    Public Const BASS_SAMPLE_FLOAT As Integer = Bass.BASS_SAMPLE_FLOAT
    Public Const BASS_STREAM_PRESCAN As Integer = Bass.BASS_STREAM_PRESCAN
    Public Const BASS_STREAM_DECODE As Integer = Bass.BASS_STREAM_DECODE
    Public Const BASS_ATTRIB_VOL As Integer = Bass.BASS_ATTRIB_VOL
End Class
