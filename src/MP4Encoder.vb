Imports System.Runtime.InteropServices
Imports MediaFoundation
Imports MediaFoundation.Transform

''' <summary>
''' Encodes 16-bit PCM at 44100 Hz, one or two channels, into raw AAC blocks with Media
''' Foundation's AAC encoder MFT. The blocks are appended to outputData, one size per block in
''' RawDataBlockSize_List, ready for MP4Writer.
''' </summary>
Public Class MP4Encoder

    ''' <summary>
    ''' The average bytes per second the AAC encoder accepts: 96, 128, 160 and 192 kbps.
    ''' </summary>
    Public Enum AAC_AvgBytesPerSecondEnum
        ''' <summary>
        ''' Each value is the bit rate divided by 8; for example, 128 kbps × 1000 / 8 = 16000.
        ''' CreateAudioType passes the value unchanged as MF_MT_AUDIO_AVG_BYTES_PER_SECOND.
        ''' </summary>
        kbps96 = 12000
        kbps128 = 16000
        kbps160 = 20000
        kbps192 = 24000
    End Enum

    ''' <summary>
    ''' TotalSamples and CurSample count samples per channel, and CurSample is cumulative. Both are
    ''' narrowed with CInt, which throws OverflowException beyond Integer range.
    ''' </summary>
    Public Event Start(ByVal TotalSamples As Integer)
    Public Event Progress(ByVal CurSample As Integer)
    Public Event Finished(ByVal Cancelled As Boolean)

    ''' <summary>
    ''' This must match the channel count of WaveInputStream, because EncodeBlock uses it to size
    ''' and copy the interleaved values that ReadData returns. It also goes into both media types.
    ''' </summary>
    Public AudioChannels As Integer = 2
    Public AvgBytesPerSecond As AAC_AvgBytesPerSecondEnum = AAC_AvgBytesPerSecondEnum.kbps128
    ''' <summary>
    ''' An AudioFileReader or a WaveFileReader: Start, ReadData, TotalSamples, Stop and Free are
    ''' called on it.
    ''' </summary>
    Public WaveInputStream As Object
    ''' <summary>
    ''' Setting it while StartEncode runs stops the encode after the current block.
    ''' </summary>
    Public CancelEncoding As Boolean

    ''' <summary>
    ''' Only the first LastByteWrittenPos bytes are encoded data, and the rest is spare capacity.
    ''' The entries of RawDataBlockSize_List add up to LastByteWrittenPos, in block order.
    ''' </summary>
    Public outputData() As Byte
    Public RawDataBlockSize_List As New List(Of Int32)
    Public LastByteWrittenPos As Long
    ''' <summary>
    ''' Samples per channel handed to the encoder so far.
    ''' </summary>
    Public CurSamplePos As Long

    Private Const SampleRate As Integer = 44100
    ''' <summary>
    ''' This is samples per channel per read: stereo 16-bit gives 8192 × 2 × 2 = 32768 bytes per
    ''' input sample.
    ''' </summary>
    Private Const ReadBlockSamples As Integer = 8192
    Private Const MF_VERSION As Integer = &H20070
    ''' <summary>
    ''' Media Foundation times are in 100-ns units, so one second is 10,000,000 units.
    ''' </summary>
    Private Const HundredNsPerSecond As Long = 10000000

    Private Transform As IMFTransform

    ''' <summary>
    ''' The steps run in this order: reset the state, start Media Foundation, set the output type
    ''' and then the input type, announce streaming, feed blocks, and, unless cancelled, signal end
    ''' of stream, drain, and collect the last blocks. Finally always calls MFShutdown, but Finished
    ''' is raised only when no exception escapes.
    ''' </summary>
    Public Sub StartEncode()
        CancelEncoding = False
        RawDataBlockSize_List.Clear()
        LastByteWrittenPos = 0
        CurSamplePos = 0
        ReDim outputData(65535)

        CheckHR(MFExtern.MFStartup(MF_VERSION, MFStartup.Full), "MFStartup")
        Try
            Transform = CreateAACEncoder()
            CheckHR(Transform.SetOutputType(0, CreateAudioType(MFMediaType.AAC), MFTSetTypeFlags.None), "SetOutputType")
            CheckHR(Transform.SetInputType(0, CreateAudioType(MFMediaType.PCM), MFTSetTypeFlags.None), "SetInputType")
            CheckHR(Transform.ProcessMessage(MFTMessageType.NotifyBeginStreaming, IntPtr.Zero), "ProcessMessage")

            ' WaveInputStream is typed Object, so these calls are resolved late, at run time. A
            ' member that is missing fails only when it is reached.
            Dim TotalSamples As Long = WaveInputStream.TotalSamples
            RaiseEvent Start(CInt(TotalSamples))
            WaveInputStream.Start()
            Do While CurSamplePos < TotalSamples AndAlso Not CancelEncoding
                ' This keeps the last read short; for example, TotalSamples 20000 gives reads of
                ' 8192, 8192 and 3616.
                Dim Samples As Integer = CInt(Math.Min(ReadBlockSamples, TotalSamples - CurSamplePos))
                Dim PCMData() As Int16 = WaveInputStream.ReadData(Samples)
                EncodeBlock(PCMData, Samples)
                CurSamplePos += Samples
                RaiseEvent Progress(CInt(CurSamplePos))
            Loop
            WaveInputStream.Stop()
            WaveInputStream.Free()

            ' On cancel there is no drain, so any blocks still held by the encoder are dropped,
            ' and the output ends with the blocks read so far.
            If Not CancelEncoding Then
                CheckHR(Transform.ProcessMessage(MFTMessageType.NotifyEndOfStream, IntPtr.Zero), "ProcessMessage")
                CheckHR(Transform.ProcessMessage(MFTMessageType.CommandDrain, IntPtr.Zero), "ProcessMessage")
                ReadEncodedBlocks()
            End If
        Finally
            Transform = Nothing
            MFExtern.MFShutdown()
        End Try
        RaiseEvent Finished(CancelEncoding)
    End Sub

    ''' <summary>
    ''' Finds the AAC encoder by the types it converts and activates it, which works where a
    ''' plain COM activation of its CLSID does not give an IMFTransform.
    ''' </summary>
    Private Function CreateAACEncoder() As IMFTransform
        Dim Activates() As IMFActivate = Nothing
        Dim Count As Integer
        Dim InputType As New MFTRegisterTypeInfo With {.guidMajorType = MFMediaType.Audio, .guidSubtype = MFMediaType.PCM}
        Dim OutputType As New MFTRegisterTypeInfo With {.guidMajorType = MFMediaType.Audio, .guidSubtype = MFMediaType.AAC}
        CheckHR(MFExtern.MFTEnumEx(MFTransformCategory.MFT_CATEGORY_AUDIO_ENCODER, MFT_EnumFlag.SyncMFT Or MFT_EnumFlag.SortAndFilter,
                                   InputType, OutputType, Activates, Count), "MFTEnumEx")
        ' SortAndFilter orders the matches, so Activates(0) is the preferred encoder. No match
        ' stops the encode here, before any input is read.
        If Count = 0 Then Throw New Exception("AAC encoder not found")

        Dim EncoderObj As Object = Nothing
        CheckHR(Activates(0).ActivateObject(GetType(IMFTransform).GUID, EncoderObj), "ActivateObject")
        Return CType(EncoderObj, IMFTransform)
    End Function

    Private Function CreateAudioType(ByVal SubType As Guid) As IMFMediaType
        Dim MediaType As IMFMediaType = Nothing
        CheckHR(MFExtern.MFCreateMediaType(MediaType), "MFCreateMediaType")
        MediaType.SetGUID(MFAttributesClsid.MF_MT_MAJOR_TYPE, MFMediaType.Audio)
        MediaType.SetGUID(MFAttributesClsid.MF_MT_SUBTYPE, SubType)
        MediaType.SetUINT32(MFAttributesClsid.MF_MT_AUDIO_BITS_PER_SAMPLE, 16)
        MediaType.SetUINT32(MFAttributesClsid.MF_MT_AUDIO_SAMPLES_PER_SECOND, SampleRate)
        MediaType.SetUINT32(MFAttributesClsid.MF_MT_AUDIO_NUM_CHANNELS, AudioChannels)
        ' Only the AAC type gets a bit rate and a payload type of 0, which asks for raw blocks
        ' with no ADTS headers. The PCM type carries only the format fields above.
        If SubType = MFMediaType.AAC Then
            MediaType.SetUINT32(MFAttributesClsid.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, AvgBytesPerSecond)
            MediaType.SetUINT32(MFAttributesClsid.MF_MT_AAC_PAYLOAD_TYPE, 0) 'raw AAC blocks
        End If
        Return MediaType
    End Function

    Private Sub EncodeBlock(ByVal PCMData() As Int16, ByVal Samples As Integer)
        ' For example, 3616 samples in stereo give 3616 × 2 × 2 = 14464 bytes.
        Dim ByteLength As Integer = Samples * AudioChannels * 2
        Dim Sample As IMFSample = CreateSample(ByteLength)
        Dim Buffer As IMFMediaBuffer = Nothing
        Sample.ConvertToContiguousBuffer(Buffer)
        Dim DataPtr As IntPtr, MaxLength As Integer, CurLength As Integer
        Buffer.Lock(DataPtr, MaxLength, CurLength)
        ' The count is in Int16 values, not bytes. PCMData must hold at least Samples ×
        ' AudioChannels values, or Marshal.Copy throws.
        Marshal.Copy(PCMData, 0, DataPtr, Samples * AudioChannels)
        Buffer.Unlock()
        Buffer.SetCurrentLength(ByteLength)
        ' Multiplying before dividing, in Long, keeps the precision: CurSamplePos 8192 gives
        ' 81,920,000,000 \ 44100 = 1857596.
        Sample.SetSampleTime(CurSamplePos * HundredNsPerSecond \ SampleRate)
        Sample.SetSampleDuration(Samples * HundredNsPerSecond \ SampleRate)
        CheckHR(Transform.ProcessInput(0, Sample, 0), "ProcessInput")
        ' Output is collected after every input, so finished blocks do not build up inside the
        ' encoder.
        ReadEncodedBlocks()
    End Sub

    ''' <summary>
    ''' Takes every AAC block the encoder has ready; each output sample holds one block.
    ''' </summary>
    Private Sub ReadEncodedBlocks()
        Dim StreamInfo As MFTOutputStreamInfo
        CheckHR(Transform.GetOutputStreamInfo(0, StreamInfo), "GetOutputStreamInfo")
        Do
            Dim OutputBuffers(0) As MFTOutputDataBuffer
            ' When the encoder does not supply its own samples, each call gets a new buffer of
            ' cbSize bytes. Otherwise pSample stays Nothing, and the encoder fills it.
            If (StreamInfo.dwFlags And (MFTOutputStreamInfoFlags.ProvidesSamples Or MFTOutputStreamInfoFlags.CanProvideSamples)) = 0 Then
                OutputBuffers(0).pSample = CreateSample(StreamInfo.cbSize)
            End If
            Dim Status As ProcessOutputStatus
            Dim hr As HResult = Transform.ProcessOutput(MFTProcessOutputFlags.None, 1, OutputBuffers, Status)
            ' NEED_MORE_INPUT is the normal way out of the loop. Any other failure throws.
            If hr = HResult.MF_E_TRANSFORM_NEED_MORE_INPUT Then Exit Do
            CheckHR(hr, "ProcessOutput")
            AppendBlock(OutputBuffers(0).pSample)
        Loop
    End Sub

    Private Sub AppendBlock(ByVal Sample As IMFSample)
        Dim Buffer As IMFMediaBuffer = Nothing
        Sample.ConvertToContiguousBuffer(Buffer)
        Dim DataPtr As IntPtr, MaxLength As Integer, CurLength As Integer
        Buffer.Lock(DataPtr, MaxLength, CurLength)
        ' Capacity doubles, or grows to fit exactly if one block is larger; for example, length
        ' 65536, position 65000 and a block of 700 give max(131072, 65700) = 131072 bytes.
        If LastByteWrittenPos + CurLength > outputData.Length Then
            ReDim Preserve outputData(CInt(Math.Max(outputData.Length * 2L, LastByteWrittenPos + CurLength)) - 1)
        End If
        Marshal.Copy(DataPtr, outputData, CInt(LastByteWrittenPos), CurLength)
        Buffer.Unlock()
        RawDataBlockSize_List.Add(CurLength)
        LastByteWrittenPos += CurLength
    End Sub

    Private Function CreateSample(ByVal ByteLength As Integer) As IMFSample
        Dim Sample As IMFSample = Nothing
        Dim Buffer As IMFMediaBuffer = Nothing
        CheckHR(MFExtern.MFCreateSample(Sample), "MFCreateSample")
        CheckHR(MFExtern.MFCreateMemoryBuffer(ByteLength, Buffer), "MFCreateMemoryBuffer")
        Sample.AddBuffer(Buffer)
        Return Sample
    End Function

    Private Shared Sub CheckHR(ByVal hr As HResult, ByVal Method As String)
        ' Hex of a negative HRESULT gives all eight hex digits.
        If hr <> HResult.S_OK Then Throw New Exception("MP4Encoder: " & Method & " failed (0x" & Hex(hr) & ")")
    End Sub
End Class
