' STAND-IN for Media Foundation .NET (the managed wrapper of Windows Media Foundation, served by no
' package registry) and for Media Foundation's AAC encoder MFT, neither of which exists off Windows.
' It holds only the types and members that MP4Encoder calls. Its AAC encoder collects the PCM it is
' given and, on drain, hands it to Debian's ffmpeg (native "aac" encoder, at the requested bitrate),
' then returns the encoded frames one per output sample as raw AAC (ADTS headers removed).
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports MediaFoundation.Transform

Namespace MediaFoundation

    Public Enum HResult As Integer
        S_OK = 0
        MF_E_INVALIDMEDIATYPE = &HC00D36B4
        MF_E_TRANSFORM_NEED_MORE_INPUT = &HC00D6D72
    End Enum

    Public Enum MFStartup
        Full = 0
    End Enum

    <Flags()> Public Enum MFT_EnumFlag
        SyncMFT = &H1
        SortAndFilter = &H40
    End Enum

    Public Class MFMediaType
        Public Shared ReadOnly Audio As New Guid("73647561-0000-0010-8000-00AA00389B71")
        Public Shared ReadOnly PCM As New Guid("00000001-0000-0010-8000-00AA00389B71")
        Public Shared ReadOnly AAC As New Guid("00001610-0000-0010-8000-00AA00389B71")
    End Class

    Public Class MFAttributesClsid
        Public Shared ReadOnly MF_MT_MAJOR_TYPE As New Guid("48eba18e-f8c9-4687-bf11-0a74c9f96a8f")
        Public Shared ReadOnly MF_MT_SUBTYPE As New Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5")
        Public Shared ReadOnly MF_MT_AUDIO_NUM_CHANNELS As New Guid("37e48bf5-645e-4c5b-89de-ada9e29b696a")
        Public Shared ReadOnly MF_MT_AUDIO_SAMPLES_PER_SECOND As New Guid("5faeeae7-0290-4c31-9e8a-c534f68d9dba")
        Public Shared ReadOnly MF_MT_AUDIO_AVG_BYTES_PER_SECOND As New Guid("1aab75c8-cfef-451c-ab95-ac034b8e1731")
        Public Shared ReadOnly MF_MT_AUDIO_BITS_PER_SAMPLE As New Guid("f2deb57f-40fa-4764-aa33-ed4f2d1ff669")
        Public Shared ReadOnly MF_MT_AAC_PAYLOAD_TYPE As New Guid("bfbabe79-7434-4d1c-94f0-72a3b9e17188")
    End Class

    Public Class MFTransformCategory
        Public Shared ReadOnly MFT_CATEGORY_AUDIO_ENCODER As New Guid("91c64bd0-f91e-4d8c-9276-db248279d975")
    End Class

    Public Class MFTRegisterTypeInfo
        Public guidMajorType As Guid
        Public guidSubtype As Guid
    End Class

    Public Interface IMFActivate
        Function ActivateObject(ByVal riid As Guid, ByRef ppv As Object) As HResult
    End Interface

    Public Interface IMFMediaType
        Function SetGUID(ByVal guidKey As Guid, ByVal guidValue As Guid) As HResult
        Function SetUINT32(ByVal guidKey As Guid, ByVal unValue As Integer) As HResult
    End Interface

    Public Interface IMFMediaBuffer
        Function Lock(ByRef ppbBuffer As IntPtr, ByRef pcbMaxLength As Integer, ByRef pcbCurrentLength As Integer) As HResult
        Function Unlock() As HResult
        Function SetCurrentLength(ByVal cbCurrentLength As Integer) As HResult
    End Interface

    Public Interface IMFSample
        Function AddBuffer(ByVal pBuffer As IMFMediaBuffer) As HResult
        Function ConvertToContiguousBuffer(ByRef ppBuffer As IMFMediaBuffer) As HResult
        Function SetSampleTime(ByVal hnsSampleTime As Long) As HResult
        Function SetSampleDuration(ByVal hnsSampleDuration As Long) As HResult
    End Interface

    Public Class MFExtern
        ''' <summary>
        ''' MFStartup and MFShutdown do nothing here and always succeed, whereas the real calls
        ''' start and stop the Media Foundation platform.
        ''' </summary>
        Public Shared Function MFStartup(ByVal Version As Integer, ByVal dwFlags As MFStartup) As HResult
            Return HResult.S_OK
        End Function

        Public Shared Function MFShutdown() As HResult
            Return HResult.S_OK
        End Function

        ''' <summary>
        ''' Knows one transform: the AAC encoder, for the audio encoder category with PCM in and AAC
        ''' out (Nothing matches any type).
        ''' </summary>
        Public Shared Function MFTEnumEx(ByVal guidCategory As Guid, ByVal Flags As MFT_EnumFlag, ByVal pInputType As MFTRegisterTypeInfo,
                                         ByVal pOutputType As MFTRegisterTypeInfo, ByRef pppMFTActivate As IMFActivate(), ByRef pnumMFTActivate As Integer) As HResult
            Dim Matches As Boolean = guidCategory = MFTransformCategory.MFT_CATEGORY_AUDIO_ENCODER AndAlso
                (pInputType Is Nothing OrElse pInputType.guidSubtype = MFMediaType.PCM) AndAlso
                (pOutputType Is Nothing OrElse pOutputType.guidSubtype = MFMediaType.AAC)
            ' Flags are ignored here, whereas the real MFTEnumEx uses them to choose which
            ' registered transforms to list and in what order.
            pppMFTActivate = If(Matches, New IMFActivate() {New AACEncoderActivate}, New IMFActivate() {})
            pnumMFTActivate = pppMFTActivate.Length
            Return HResult.S_OK
        End Function

        Public Shared Function MFCreateMediaType(ByRef ppMFType As IMFMediaType) As HResult
            ppMFType = New MediaTypeObj
            Return HResult.S_OK
        End Function

        Public Shared Function MFCreateSample(ByRef ppIMFSample As IMFSample) As HResult
            ppIMFSample = New SampleObj
            Return HResult.S_OK
        End Function

        Public Shared Function MFCreateMemoryBuffer(ByVal cbMaxLength As Integer, ByRef ppBuffer As IMFMediaBuffer) As HResult
            ppBuffer = New MemoryBufferObj(cbMaxLength)
            Return HResult.S_OK
        End Function
    End Class

    Friend Class MediaTypeObj
        Implements IMFMediaType
        Friend Values As New Dictionary(Of Guid, Object)

        Public Function SetGUID(ByVal guidKey As Guid, ByVal guidValue As Guid) As HResult Implements IMFMediaType.SetGUID
            Values(guidKey) = guidValue
            Return HResult.S_OK
        End Function

        Public Function SetUINT32(ByVal guidKey As Guid, ByVal unValue As Integer) As HResult Implements IMFMediaType.SetUINT32
            Values(guidKey) = unValue
            Return HResult.S_OK
        End Function

        Friend Function GetValue(ByVal guidKey As Guid) As Object
            Dim Value As Object = Nothing
            Values.TryGetValue(guidKey, Value)
            Return Value
        End Function
    End Class

    Friend Class MemoryBufferObj
        Implements IMFMediaBuffer
        Private Memory As IntPtr
        Private MaxLength As Integer
        Private CurrentLength As Integer

        Sub New(ByVal cbMaxLength As Integer)
            MaxLength = cbMaxLength
            Memory = Marshal.AllocHGlobal(Math.Max(cbMaxLength, 1))
        End Sub

        ''' <summary>
        ''' Lock hands out the memory without locking it, and Unlock does nothing.
        ''' </summary>
        Public Function Lock(ByRef ppbBuffer As IntPtr, ByRef pcbMaxLength As Integer, ByRef pcbCurrentLength As Integer) As HResult Implements IMFMediaBuffer.Lock
            ppbBuffer = Memory
            pcbMaxLength = MaxLength
            pcbCurrentLength = CurrentLength
            Return HResult.S_OK
        End Function

        Public Function Unlock() As HResult Implements IMFMediaBuffer.Unlock
            Return HResult.S_OK
        End Function

        Public Function SetCurrentLength(ByVal cbCurrentLength As Integer) As HResult Implements IMFMediaBuffer.SetCurrentLength
            ' A length above the maximum returns MF_E_INVALIDMEDIATYPE here, whereas the real
            ' buffer returns E_INVALIDARG.
            If cbCurrentLength > MaxLength Then Return HResult.MF_E_INVALIDMEDIATYPE
            CurrentLength = cbCurrentLength
            Return HResult.S_OK
        End Function

        Friend Function ToArray() As Byte()
            Dim Data(CurrentLength - 1) As Byte
            Marshal.Copy(Memory, Data, 0, CurrentLength)
            Return Data
        End Function

        Friend Sub SetData(ByVal Data() As Byte)
            Marshal.Copy(Data, 0, Memory, Data.Length)
            CurrentLength = Data.Length
        End Sub

        Protected Overrides Sub Finalize()
            Marshal.FreeHGlobal(Memory)
        End Sub
    End Class

    Friend Class SampleObj
        Implements IMFSample
        Friend Buffers As New List(Of MemoryBufferObj)

        Public Function AddBuffer(ByVal pBuffer As IMFMediaBuffer) As HResult Implements IMFSample.AddBuffer
            Buffers.Add(CType(pBuffer, MemoryBufferObj))
            Return HResult.S_OK
        End Function

        ''' <summary>
        ''' One buffer is handed back as it is; several are joined into a new one.
        ''' </summary>
        Public Function ConvertToContiguousBuffer(ByRef ppBuffer As IMFMediaBuffer) As HResult Implements IMFSample.ConvertToContiguousBuffer
            If Buffers.Count = 1 Then
                ppBuffer = Buffers(0)
                Return HResult.S_OK
            End If
            Dim Joined As New MemoryStream
            For Each Buffer As MemoryBufferObj In Buffers
                Dim Data() As Byte = Buffer.ToArray()
                Joined.Write(Data, 0, Data.Length)
            Next
            Dim Contiguous As New MemoryBufferObj(CInt(Joined.Length))
            Contiguous.SetData(Joined.ToArray())
            Buffers.Clear()
            Buffers.Add(Contiguous)
            ppBuffer = Contiguous
            Return HResult.S_OK
        End Function

        ''' <summary>
        ''' The time and the duration are discarded here, whereas a real IMFSample stores them and
        ''' gives them back through GetSampleTime and GetSampleDuration.
        ''' </summary>
        Public Function SetSampleTime(ByVal hnsSampleTime As Long) As HResult Implements IMFSample.SetSampleTime
            Return HResult.S_OK
        End Function

        Public Function SetSampleDuration(ByVal hnsSampleDuration As Long) As HResult Implements IMFSample.SetSampleDuration
            Return HResult.S_OK
        End Function
    End Class

    Friend Class AACEncoderActivate
        Implements IMFActivate

        Public Function ActivateObject(ByVal riid As Guid, ByRef ppv As Object) As HResult Implements IMFActivate.ActivateObject
            ' riid is ignored here, and the encoder object is always returned, whereas the real
            ' ActivateObject returns the requested interface or fails with E_NOINTERFACE.
            ppv = New AACEncoderTransform
            Return HResult.S_OK
        End Function
    End Class

    ''' <summary>
    ''' The AAC encoder: 16-bit PCM in, raw AAC frames out, one frame per output sample.
    ''' </summary>
    Friend Class AACEncoderTransform
        Implements IMFTransform

        Private Const MaxFrameBytesPerChannel As Integer = 768
        Private OutputType As MediaTypeObj
        Private InputType As MediaTypeObj
        Private PCM As New MemoryStream
        Private Frames As New Queue(Of Byte())

        Private ReadOnly Property Channels As Integer
            Get
                Return CInt(OutputType.GetValue(MFAttributesClsid.MF_MT_AUDIO_NUM_CHANNELS))
            End Get
        End Property

        Public Function SetOutputType(ByVal dwOutputStreamID As Integer, ByVal pType As IMFMediaType, ByVal dwFlags As MFTSetTypeFlags) As HResult Implements IMFTransform.SetOutputType
            Dim wType As MediaTypeObj = CType(pType, MediaTypeObj)
            ' MF_MT_AAC_PAYLOAD_TYPE is never read here, so output is always raw AAC. The real
            ' encoder gives ADTS frames when the payload type is 1.
            Dim AvgBytes As Object = wType.GetValue(MFAttributesClsid.MF_MT_AUDIO_AVG_BYTES_PER_SECOND)
            Dim Rate As Object = wType.GetValue(MFAttributesClsid.MF_MT_AUDIO_SAMPLES_PER_SECOND)
            Dim Chans As Object = wType.GetValue(MFAttributesClsid.MF_MT_AUDIO_NUM_CHANNELS)
            If Not MFMediaType.AAC.Equals(wType.GetValue(MFAttributesClsid.MF_MT_SUBTYPE)) OrElse
               Array.IndexOf(New Object() {12000, 16000, 20000, 24000}, AvgBytes) < 0 OrElse
               Array.IndexOf(New Object() {44100, 48000}, Rate) < 0 OrElse
               Array.IndexOf(New Object() {1, 2}, Chans) < 0 Then Return HResult.MF_E_INVALIDMEDIATYPE
            OutputType = wType
            Return HResult.S_OK
        End Function

        Public Function SetInputType(ByVal dwInputStreamID As Integer, ByVal pType As IMFMediaType, ByVal dwFlags As MFTSetTypeFlags) As HResult Implements IMFTransform.SetInputType
            Dim wType As MediaTypeObj = CType(pType, MediaTypeObj)
            If OutputType Is Nothing OrElse Not MFMediaType.PCM.Equals(wType.GetValue(MFAttributesClsid.MF_MT_SUBTYPE)) OrElse
               Not Equals(wType.GetValue(MFAttributesClsid.MF_MT_AUDIO_BITS_PER_SAMPLE), 16) OrElse
               Not Equals(wType.GetValue(MFAttributesClsid.MF_MT_AUDIO_SAMPLES_PER_SECOND), OutputType.GetValue(MFAttributesClsid.MF_MT_AUDIO_SAMPLES_PER_SECOND)) OrElse
               Not Equals(wType.GetValue(MFAttributesClsid.MF_MT_AUDIO_NUM_CHANNELS), Channels) Then Return HResult.MF_E_INVALIDMEDIATYPE
            InputType = wType
            Return HResult.S_OK
        End Function

        Public Function GetOutputStreamInfo(ByVal dwOutputStreamID As Integer, ByRef pStreamInfo As MFTOutputStreamInfo) As HResult Implements IMFTransform.GetOutputStreamInfo
            pStreamInfo.dwFlags = 0
            pStreamInfo.cbSize = MaxFrameBytesPerChannel * Channels
            pStreamInfo.cbAlignment = 0
            Return HResult.S_OK
        End Function

        ''' <summary>
        ''' Input is always accepted and only stored, so no frames exist until CommandDrain, and
        ''' ReadEncodedBlocks finds nothing after each EncodeBlock. The real encoder produces frames
        ''' as input arrives.
        ''' </summary>
        Public Function ProcessInput(ByVal dwInputStreamID As Integer, ByVal pSample As IMFSample, ByVal dwFlags As Integer) As HResult Implements IMFTransform.ProcessInput
            Dim Buffer As IMFMediaBuffer = Nothing
            pSample.ConvertToContiguousBuffer(Buffer)
            Dim Data() As Byte = CType(Buffer, MemoryBufferObj).ToArray()
            PCM.Write(Data, 0, Data.Length)
            Return HResult.S_OK
        End Function

        Public Function ProcessMessage(ByVal eMessage As MFTMessageType, ByVal ulParam As IntPtr) As HResult Implements IMFTransform.ProcessMessage
            ' All other messages, including NotifyBeginStreaming and NotifyEndOfStream, are
            ' ignored here.
            If eMessage = MFTMessageType.CommandDrain Then
                EncodeWithFFmpeg()
                PCM.SetLength(0)
            End If
            Return HResult.S_OK
        End Function

        Public Function ProcessOutput(ByVal dwFlags As MFTProcessOutputFlags, ByVal cOutputBufferCount As Integer, ByVal pOutputSamples() As MFTOutputDataBuffer,
                                      ByRef pdwStatus As ProcessOutputStatus) As HResult Implements IMFTransform.ProcessOutput
            If Frames.Count = 0 Then Return HResult.MF_E_TRANSFORM_NEED_MORE_INPUT
            Dim Buffer As IMFMediaBuffer = Nothing
            pOutputSamples(0).pSample.ConvertToContiguousBuffer(Buffer)
            CType(Buffer, MemoryBufferObj).SetData(Frames.Dequeue())
            pdwStatus = ProcessOutputStatus.None
            Return HResult.S_OK
        End Function

        Private Sub EncodeWithFFmpeg()
            If PCM.Length = 0 Then Exit Sub
            Dim Bitrate As Integer = CInt(OutputType.GetValue(MFAttributesClsid.MF_MT_AUDIO_AVG_BYTES_PER_SECOND)) * 8
            Dim Rate As Integer = CInt(InputType.GetValue(MFAttributesClsid.MF_MT_AUDIO_SAMPLES_PER_SECOND))
            Dim Info As New ProcessStartInfo("ffmpeg", String.Format("-v error -f s16le -ar {0} -ac {1} -i pipe:0 -c:a aac -b:a {2} -f adts pipe:1", Rate, Channels, Bitrate))
            Info.UseShellExecute = False
            Info.RedirectStandardInput = True
            Info.RedirectStandardOutput = True
            Using FFmpeg As Process = Process.Start(Info)
                Dim Input() As Byte = PCM.ToArray()
                Dim Writer As New Threading.Thread(Sub()
                                                       FFmpeg.StandardInput.BaseStream.Write(Input, 0, Input.Length)
                                                       FFmpeg.StandardInput.Close()
                                                   End Sub)
                Writer.Start()
                Dim ADTS As New MemoryStream
                FFmpeg.StandardOutput.BaseStream.CopyTo(ADTS)
                Writer.Join()
                FFmpeg.WaitForExit()
                If FFmpeg.ExitCode <> 0 Then Throw New Exception("AAC encoder: ffmpeg failed")
                SplitADTS(ADTS.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Each ADTS frame is a 7-byte header (9 with a CRC) and one raw AAC frame.
        ''' </summary>
        Private Sub SplitADTS(ByVal Data() As Byte)
            Dim Pos As Integer = 0
            Do While Pos + 7 <= Data.Length
                If Data(Pos) <> &HFF OrElse (Data(Pos + 1) And &HF0) <> &HF0 Then Throw New Exception("AAC encoder: bad ADTS frame")
                Dim HeaderLength As Integer = If((Data(Pos + 1) And 1) = 1, 7, 9)
                Dim FrameLength As Integer = ((Data(Pos + 3) And 3) << 11) Or (CInt(Data(Pos + 4)) << 3) Or (Data(Pos + 5) >> 5)
                Dim Frame(FrameLength - HeaderLength - 1) As Byte
                Array.Copy(Data, Pos + HeaderLength, Frame, 0, Frame.Length)
                Frames.Enqueue(Frame)
                Pos += FrameLength
            Loop
        End Sub
    End Class

End Namespace

Namespace MediaFoundation.Transform

    Public Enum MFTSetTypeFlags
        None = 0
    End Enum

    Public Enum MFTProcessOutputFlags
        None = 0
    End Enum

    Public Enum ProcessOutputStatus
        None = 0
    End Enum

    Public Enum MFTMessageType
        CommandDrain = &H1
        NotifyBeginStreaming = &H10000000
        NotifyEndOfStream = &H10000002
    End Enum

    <Flags()> Public Enum MFTOutputStreamInfoFlags
        ProvidesSamples = &H100
        CanProvideSamples = &H200
    End Enum

    Public Structure MFTOutputStreamInfo
        Public dwFlags As MFTOutputStreamInfoFlags
        Public cbSize As Integer
        Public cbAlignment As Integer
    End Structure

    Public Structure MFTOutputDataBuffer
        Public dwStreamID As Integer
        Public pSample As IMFSample
        Public dwStatus As Integer
        Public pEvents As Object
    End Structure

    <Guid("bf94c121-5b05-4e6f-8000-ba598961414d")>
    Public Interface IMFTransform
        Function GetOutputStreamInfo(ByVal dwOutputStreamID As Integer, ByRef pStreamInfo As MFTOutputStreamInfo) As HResult
        Function SetInputType(ByVal dwInputStreamID As Integer, ByVal pType As IMFMediaType, ByVal dwFlags As MFTSetTypeFlags) As HResult
        Function SetOutputType(ByVal dwOutputStreamID As Integer, ByVal pType As IMFMediaType, ByVal dwFlags As MFTSetTypeFlags) As HResult
        Function ProcessMessage(ByVal eMessage As MFTMessageType, ByVal ulParam As IntPtr) As HResult
        Function ProcessInput(ByVal dwInputStreamID As Integer, ByVal pSample As IMFSample, ByVal dwFlags As Integer) As HResult
        Function ProcessOutput(ByVal dwFlags As MFTProcessOutputFlags, ByVal cOutputBufferCount As Integer, ByVal pOutputSamples() As MFTOutputDataBuffer,
                               ByRef pdwStatus As ProcessOutputStatus) As HResult
    End Interface

End Namespace
