Imports System.Runtime.InteropServices

''' <summary>
''' A WAV file reader class, allows you to read and player PCM WAV Files supports only one data block (META data not supported)
''' </summary>
Public Class WaveFileReader
    Implements IDisposable

#Region " Structs and enumerations Definitions and Constants "

    ''' <summary>
    ''' The WAVE form of the WAVEFORMATEX structure represents the format for waveform-audio data
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, pack:=1)> _
    Private Structure WAVEFILEFORMAT
        ''' <summary>
        ''' Contains the letters "RIFF" in ASCII form
        ''' </summary>
        Dim lRiff As UInt32
        ''' <summary>
        ''' This is the size of the rest of the chunk following this number.  This is the size of the entire file in bytes minus 8 bytes
        ''' </summary>
        Dim lFileSize As UInt32
        ''' <summary>
        ''' Contains the letters "WAVE"
        ''' </summary>
        Dim lWaveTag As UInt32
        ''' <summary>
        ''' Contains the letters "fmt_"
        ''' </summary>
        Dim lFormatTag As UInt32
        ''' <summary>
        ''' 16 for PCM.  This is the size of the rest of the Subchunk which follows this number.
        ''' </summary>
        Dim lFmtChunkSize As UInt32
        ''' <summary>
        ''' PCM = 1 (i.e. Linear quantization) Values other than 1 indicate some form of compression.
        ''' </summary>
        Dim wCompFormatTag As UInt16
        ''' <summary>
        ''' Mono = 1, Stereo = 2, etc.
        ''' </summary>
        Dim nChannels As UInt16
        ''' <summary>
        ''' 8000, 44100, etc.
        ''' </summary>
        Dim nSamplesPerSec As UInt32
        ''' <summary>
        ''' == NumChannels * SampleRate * BitsPerSample/8
        ''' </summary>
        Dim nAvgBytesPerSec As Int32
        ''' <summary>
        ''' == NumChannels * BitsPerSample/8 The number of bytes for one sample including all channels.
        ''' </summary>
        Dim nBlockAlign As UInt16
        ''' <summary>
        ''' 8 bits = 8, 16 bits = 16, etc.
        ''' </summary>
        Dim wBitsPerSample As UInt16
        ''' <summary>
        ''' Contains the letters "data".
        ''' </summary>
        Dim lDataTag As UInt32
        ''' <summary>
        ''' == NumSamples * NumChannels * BitsPerSample/8 This is the number of bytes in the data. Quite simply, this is the sample length times the number of channels times the number of bytes per sample.
        ''' </summary>
        Dim lDataLengthBYTES As UInt32
    End Structure
    ''' <summary>
    ''' This is a structure that represent a wav file format
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WAVEFORMATEX
        ''' <summary>
        ''' Waveform-audio format type. Format tags are registered with Microsoft Corporation for many compression algorithms
        ''' </summary>
        Dim wCompFormatTag As Short
        ''' <summary>
        ''' Number of channels in the waveform-audio data. Monaural data uses one channel and stereo data uses two channels
        ''' </summary>
        Dim nChannels As Short
        ''' <summary>
        ''' Sample rate, in samples per second (hertz). If wFormatTag is WAVE_FORMAT_PCM, then common values for nSamplesPerSec are 8.0 kHz, 11.025 kHz, 22.05 kHz, and 44.1 kHz. For non-PCM formats, this member must be computed according to the manufacturer's specification of the format tag
        ''' </summary>
        Dim nSamplesPerSec As Integer
        ''' <summary>
        ''' Required average data transfer rate, in bytes per second. For example, for PCM data, the average data transfer rate is equal to the product of the sample rate, the number of channels, and the number of bytes per sample. For non-PCM formats, this member must be computed according to the manufacturer's specification of the format tag
        ''' </summary>
        Dim nAvgBytesPerSec As Integer
        ''' <summary>
        ''' Block alignment, in bytes. The block alignment is the minimum atomic unit of data for the wFormatTag format type. For PCM data, nBlockAlign should be equal to the product of nChannels and wBitsPerSample divided by 8 (bits per byte), or it can also be expressed as the nAvgBytesPerSec divided by the nSamplesPerSec rounded to the nearest integer number of bytes per sample time. If nBlockAlign is the rounded value, then nAvgBytesPerSec should equal nSamplesPerSec times nBlockAlign. For non-PCM formats, this member must be computed according to the manufacturer's specification of the format tag
        ''' </summary>
        Dim nBlockAlign As Short
        ''' <summary>
        ''' Bits per sample for the wFormatTag format type. If wFormatTag is WAVE_FORMAT_PCM, then wBitsPerSample should be equal to 8 or 16. For non-PCM formats, this member must be set according to the manufacturer's specification of the format tag
        ''' </summary>
        Dim wBitsPerSample As Short
        ''' <summary>
        ''' Size, in bytes, of extra format information appended to the end of the WAVEFORMATEX structure. This information can be used by non-PCM formats to store extra attributes for the wFormatTag. If no extra information is required by the wFormatTag, this member must be set to 0
        ''' </summary>
        Dim cbSize As Short
    End Structure

    ''' <summary>
    ''' This is RIFF
    ''' </summary>
    Private Const Check_lRiffValue As UInt32 = &H46464952UI

    ''' <summary>
    ''' This is WAVE
    ''' </summary>
    Private Const Check_lWaveValue As UInt32 = &H45564157UI

    ''' <summary>
    ''' This is FMT_
    ''' </summary>
    Private Const Check_lFormatTag As UInt32 = &H20746D66UI

    ''' <summary>
    ''' This is DATA
    ''' </summary>
    Private Const Check_lDataTag As UInt32 = &H61746164UI

#End Region

#Region " Properties, Fields, Delegates and Events "
    'fields
    ''' <summary>
    ''' This is the file format
    ''' </summary>
    Private fileHeader As WAVEFILEFORMAT

    ''' <summary>
    ''' The file stream
    ''' </summary>
    Private wStream As IO.FileStream

    ''' <summary>
    ''' The end of the wavedata
    ''' </summary>
    Private DataEndPosition As UInt32

    ''' <summary>
    ''' To detect redundant calls
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Number of data samples (samples*channels) of the opened wav file
    ''' </summary>
    ''' <returns>Number of Samples</returns>
    Public ReadOnly Property TotalSamples As UInt32
        Get
            ' Each frame is one stereo pair of 16-bit values, so 4 bytes per frame. For example,
            ' 176400 data bytes give 44100, one second at 44.1 kHz.
            Return CUInt(Me.fileHeader.lDataLengthBYTES \ 4L)
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Reads audio data from the current WAV file, in 16 bits per sample
    ''' </summary>
    ''' <param name="TotalSamples">The number of samples to read</param>
    ''' <returns>a 16 bit audio value array data of total samples length</returns>
    ''' <remarks>The total samples is the total number of samples independent of the number of channels</remarks>
    Public Function ReadData(ByVal TotalSamples As Integer) As Int16()

        ' Four bytes per requested sample: 2 channels times 2 bytes. For example, 1024 samples
        ' need 4096 bytes.
        Dim iTotaBytes As Integer = TotalSamples * 4
        ' A VB array bound is the upper index, so this buffer holds exactly iTotaBytes bytes.
        Dim bData(iTotaBytes - 1) As Byte

        ' The subtraction is done in Long so the remaining byte count can go to zero or below
        ' without UInt32 wrap-around.
        If (CLng(Me.DataEndPosition) - Me.wStream.Position) >= iTotaBytes Then
            Me.wStream.Read(bData, 0, iTotaBytes)
        Else
            ' Only the bytes left before DataEndPosition are read. The rest of bData keeps its
            ' initial zeros, so the final block is padded with zero samples.
            Dim BytesToEnd As Integer = CInt(CLng(Me.DataEndPosition) - Me.wStream.Position)
            If BytesToEnd > 0 Then
                Me.wStream.Read(bData, 0, BytesToEnd)
            End If
        End If

        ' Each sample gives two Int16 values, interleaved in file order, so the result has
        ' TotalSamples * 2 elements.
        Dim Audiodata(TotalSamples * 2 - 1) As Int16

        ' BlockCopy copies raw bytes, so iTotaBytes bytes fill exactly TotalSamples * 2 Int16
        ' values with no conversion.
        Buffer.BlockCopy(bData, 0, Audiodata, 0, iTotaBytes)
        Return Audiodata

    End Function

    ''' <summary>
    ''' Starts reading data from the wav file
    ''' </summary>
    Public Sub Start()
    End Sub

    ''' <summary>
    ''' Stops reading data from the wav file
    ''' </summary>
    Public Sub [Stop]()
    End Sub

    ''' <summary>
    ''' Cleans all the resources associated with this wav file reader
    ''' </summary>
    Public Sub Free()
    End Sub

    ''' <summary>
    ''' This property specifies if te current read posision is at the file end
    ''' </summary>
    ''' <returns>True if the read data reaches the end of file</returns>
    Public ReadOnly Property EndReached As Boolean
        Get
            ' DataEndPosition is an absolute offset in the file. Once it is reached, ReadData
            ' reads nothing and returns all-zero arrays.
            If Me.wStream.Position >= Me.DataEndPosition Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Loads a WAV file
    ''' </summary>
    ''' <param name="filepath">Path of the file to load</param>
    ''' <returns>true if everything loaded fine</returns>
    Private Function LoadFile(ByVal filepath As String) As Boolean

        Try
            ' The stream is read-only and stays open until Dispose, or until the header is refused.
            wStream = New IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
        Catch ex As Exception
            Throw ex
        End Try

        ' With pack 1 the structure has no padding, so its size is the sum of its fields: 44
        ' bytes.
        Dim iWaveHeaderSize As Integer = Marshal.SizeOf(Me.fileHeader)

        Dim tByteArray(iWaveHeaderSize) As Byte

        ' The header is read as one fixed 44-byte block. This layout only fits files whose "data"
        ' chunk comes right after a 16-byte fmt chunk.
        wStream.Read(tByteArray, 0, iWaveHeaderSize)

        Dim tsHandle As GCHandle
        Dim pUnmanagedData As IntPtr

        ' The array is pinned so the garbage collector cannot move it while PtrToStructure reads
        ' from its address.
        tsHandle = GCHandle.Alloc(tByteArray, GCHandleType.Pinned)
        pUnmanagedData = tsHandle.AddrOfPinnedObject()

        Me.fileHeader = CType(Marshal.PtrToStructure(pUnmanagedData, GetType(WAVEFILEFORMAT)), WAVEFILEFORMAT)

        ' PtrToStructure has already copied the fields into fileHeader, so the pin can be released
        ' at once.
        tsHandle.Free()

        'Check if Wav file

        If (Me.fileHeader.lRiff <> Check_lRiffValue) OrElse _
           (Me.fileHeader.lWaveTag <> Check_lWaveValue) OrElse _
           (Me.fileHeader.lFormatTag <> Check_lFormatTag) OrElse _
           (Me.fileHeader.lDataTag <> Check_lDataTag) Then
            ' Any file whose tags are not at these exact offsets is rejected, including files with
            ' extra chunks before "data".
            wStream.Close()
            Throw New Exception("Invalid Wave file format")
        End If

        ' TotalSamples and ReadData assume 4 bytes per frame, which these three checks guarantee.
        If (Me.fileHeader.nChannels <> 2) OrElse _
           (Me.fileHeader.wBitsPerSample <> 16) OrElse _
           (Me.fileHeader.nSamplesPerSec <> 44100) Then
            wStream.Close()
            Throw New Exception("Invalid audio format, should be: Stereo 44100 KHz 16 bits")
        End If

        ' After the header read, the position is 44, so the end offset is 44 plus the data length.
        ' For example, 176400 data bytes give 176444.
        Me.DataEndPosition = CUInt(wStream.Position + CLng(Me.fileHeader.lDataLengthBYTES))

        Return True

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' This constructor creates the reader for the selected file if possible
    ''' </summary>
    ''' <param name="filepath">File path of the file to read</param>
    Public Sub New(ByVal filepath As String)
        If Not LoadFile(filepath) Then
            If Me.wStream IsNot Nothing Then
                Me.wStream.Close()
                Me.wStream.Dispose()
            End If
        End If
    End Sub

#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' This Sub is called to Dispose of the object
    ''' </summary>
    ''' <param name="disposing">True if called from Dispose</param>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call closes the stream, and later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Me.wStream.Close()
                Me.wStream.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Inmediatly disposes the object
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
