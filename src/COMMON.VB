#Region "imports"
Imports System.Runtime.InteropServices
#End Region

#Region " Data Flow"
Public MustInherit Class DataFlow_ParentClass

#Region "Class Data"
#Region "General"
    Public Buffer() As Single
    Protected Started As Boolean
    Public LastRequestedSample As Long = 0
    Public ValidData As Long ' <- {Valid} Processors Only!!! Variable used to indicate qty of valid data in current buffer
    Public TotalChannels As Integer
    Public DataInfo As DataInfo_Struct
    Public ErrorString As String
#End Region

#Region "Identification"
    Private Shared IDCounter As Long = 0
    Public ObjectID As Long
    Public ObjectType As AudioDataFlow_ObjEnum = AudioDataFlow_ObjEnum.StandardAudio
#End Region
    Public InitializeInputs As Boolean = False
    Protected wIsConnector As Boolean
    Protected SyncLockOBJ As New Object

#Region "DataClass Properties"
    Protected wLoopCallMode As Boolean
    Protected LoopCallCounter As Integer
    Protected LoopCallRequestedSamples As Integer
    Public Overridable Property LoopCallMode As Boolean
        Get
            Return wLoopCallMode
        End Get
        Set(value As Boolean)
            wLoopCallMode = value
            LoopCallCounter = 0
        End Set
    End Property

    Public ReadOnly Property isInputChannel As Boolean
        Get
            Return DataInfo.Mode < DataInfo_Struct.Channel_Mode_ENUM.SoftwareChannel
        End Get
    End Property
#End Region

#End Region

#Region "Methods"
    Public Shared Function ObjectIDCounter() As Long
        IDCounter += 1
        Return IDCounter
    End Function

    Public Overridable Function Start() As Boolean
        LastRequestedSample = -1
        Started = True
        Return True
    End Function

    Public Overridable Function [Stop]() As Boolean
        Started = False
        Return True
    End Function

    Public Overridable Function Free(TemporaryRelease As Boolean) As Boolean
        Return True
    End Function

    ReadOnly Property IsConnector As Boolean
        Get
            Return wIsConnector
        End Get
    End Property

    Public Enum RequestDataResult
        DataNotAvailable = -100
        EndReached = -3
        ChannelDisabled = -2
        StartNotCalled = -1
        [False] = 0
        Valid = 1
    End Enum

    Function RequestData(ByVal SampleNumber As Long, ByVal RequestedSamples As Integer) As RequestDataResult
        SyncLock SyncLockOBJ
            Return RequestData_Internal(SampleNumber, RequestedSamples)
        End SyncLock
    End Function

    Protected MustOverride Function RequestData_Internal(ByVal SampleNumber As Long, ByVal RequestedSamples As Integer) As RequestDataResult

    Public MustOverride Function Init(StartSampleN As Long, BufferSize_Samples As Integer, EngineSampleRate As Integer, ByVal InitNextChildObj As Boolean) As Boolean

#End Region

End Class
#End Region

#Region "DataInfo"

Public Structure DataInfo_Struct
    Public Mode As Channel_Mode_ENUM
    Public DataMode As DataMode_Enum
    Public SampleRate As Integer
    Public BitsPerSamples As Integer
    Public SampleDataMode As SampleDataMode_Enum

    Public Enum Channel_Mode_ENUM

        HardDisk_File = 0
        HardwareInput = 1
        SoftwareChannel = 10
    End Enum

    Public Function SameFormat(ByVal other As DataInfo_Struct) As Boolean
        Return DataMode = other.DataMode And
               SampleRate = other.SampleRate And
               BitsPerSamples = other.BitsPerSamples And
               SampleDataMode = other.SampleDataMode
    End Function

    Public Enum DataMode_Enum
        Interleave
        [Separate]
    End Enum
End Structure

#End Region

#Region "File input"
Public Class FileInput
    Inherits DataFlow_ParentClass

    Public FilePath As String

    Private wHandle As Integer
    Private Const FloatSize As Integer = 4
    Private SampleSize As Integer = 4
    Private SampleRateFactor As Double
    Private info As Bass.BassModule.BASS_CHANNELINFO
    Private wInitialized As Boolean
    Private wfilelength As Long = -1

#Region "General Class Data"
    Public ReadOnly Property Initialized() As Boolean
        Get
            Return wInitialized
        End Get
    End Property
#End Region


#Region "Class Data"
    Private RequestDataCalled As Boolean
    Private Buffer1() As Single
    Private Buffer2() As Single
    Private wBufferI As Integer
    Private LastRequestedTotalSamples As Integer
    Private wEndReached As Boolean

    ReadOnly Property EndReached As Boolean
        Get
            Return wEndReached
        End Get
    End Property

    Public ReadOnly Property FileLength As Long
        Get
            Return wfilelength
        End Get
    End Property
#End Region


#Region "Methods"
    Protected Overrides Function RequestData_Internal(ByVal SampleNumber As Long, ByVal RequestedSamples As Integer) As RequestDataResult

        Dim wBuffer() As Single
        Dim byteLenPosition As Long
        Dim BufferPosition As Long
        Dim byteLen As Integer

#Region "Get Security bytes size"
        byteLen = util_GetAlignedLength32(RequestedSamples * SampleSize * TotalChannels)
#End Region

#Region "Check SampleN"
        If Started = False Then Return RequestDataResult.StartNotCalled
        If SampleNumber = LastRequestedSample And RequestDataCalled = True Then Return RequestDataResult.Valid

#End Region

#Region "Get Buffer"
        Dim tempB() As Single
        If wBufferI = 0 Then
            wBuffer = Buffer1
            tempB = Buffer2
        Else
            wBuffer = Buffer2
            tempB = Buffer1
        End If

        If byteLen > wBuffer.Count * FloatSize Then
            'Initialization Only
            wBuffer = New Single((byteLen / FloatSize) - 1) {}
            If wBufferI = 0 Then Buffer1 = wBuffer Else Buffer2 = wBuffer
            '-------------------
        End If
#End Region

        Dim ReadBytes As Integer
        byteLenPosition = util_GetAlignedLength32(SampleNumber * SampleSize * TotalChannels)
        BufferPosition = Bass.BassModule.BASS_ChannelGetPosition(wHandle, Bass.BassModule.BASS_POS_BYTES)

        ReadBytes = 0
        If RequestDataCalled = True And (SampleRateFactor <> 1) Then
            Dim DiffSamples As Integer = SampleNumber - (LastRequestedSample + LastRequestedTotalSamples)
            If DiffSamples < 0 Then
                DiffSamples = Math.Abs(DiffSamples)
                If DiffSamples <= LastRequestedTotalSamples Then
                    Dim samplesTEMP As Integer = (LastRequestedTotalSamples - DiffSamples) * TotalChannels
                    Dim length As Integer = (DiffSamples * TotalChannels) - 1
                    For i = 0 To length
                        wBuffer(i) = tempB(samplesTEMP + i)
                    Next

                    'Calculate Position
                    Dim GC_PinInMemory As GCHandle = GCHandle.Alloc(wBuffer, GCHandleType.Pinned)
                    Dim BufferPtr As IntPtr = GC_PinInMemory.AddrOfPinnedObject()
                    Dim GetDataPTR As IntPtr = New IntPtr(BufferPtr.ToInt64 + ((DiffSamples * SampleSize * TotalChannels)))
                    byteLen = byteLen - ((DiffSamples * SampleSize * TotalChannels))

                    'Get Data
                    ReadBytes = Bass.BassModule.BASS_ChannelGetData(wHandle, GetDataPTR, byteLen)
                    GC_PinInMemory.Free()
                    GoTo afterDataRead
                End If
            End If
        End If

        If BufferPosition <> byteLenPosition Then
            If Bass.BassModule.BASS_ChannelSetPosition(wHandle, byteLenPosition, Bass.BassModule.BASS_POS_BYTES) = Constants.FALSE Then
                ReadBytes = Constants.FALSE
                GoTo ClearBottom
            End If
        End If

        'Get Data
        ReadBytes = Bass.BassModule.BASS_ChannelGetData(wHandle, wBuffer, byteLen)
afterDataRead:
        If ReadBytes = Constants.BASS_ERROR_UNKNOWN Then
            Array.Clear(wBuffer, 0, wBuffer.Count)
            GoTo SaveData
        End If

        If ReadBytes >= byteLen Then GoTo SaveData

ClearBottom:
        'clear bottom
        Dim total As Integer = wBuffer.GetUpperBound(0) + 1
        Dim clearStart As Integer = ReadBytes \ SampleSize
        Array.Clear(wBuffer, clearStart, total - clearStart)
        wEndReached = True

SaveData:
        'Save Data into public buffer
        Buffer = wBuffer
        wBufferI = (Not wBufferI) And 1
        LastRequestedSample = SampleNumber
        LastRequestedTotalSamples = RequestedSamples
        RequestDataCalled = True
        Return RequestDataResult.Valid

    End Function

    Public Overrides Function Init(ByVal StartSampleN As Long, ByVal BufferSize_Samples As Integer, ByVal EngineSampleRate As Integer, ByVal InitNextChildObj As Boolean) As Boolean

        ErrorString = ""

#Region "Initialize file"
        If wHandle = Constants.FALSE Then wHandle = Bass.BassModule.BASS_StreamCreateFileEX(Constants.STREAMFILE_NOBUFFER, FilePath, 0, Constants.FALSE, Constants.BASS_STREAM_DECODE Or Constants.BASS_SAMPLE_FLOAT Or Constants.BASS_STREAM_PRESCAN)
        If wHandle Then
            'stream created ok... get channel info
            Bass.BassModule.BASS_ChannelGetInfo(wHandle, info)

            Me.DataInfo.BitsPerSamples = 32
            Me.DataInfo.SampleDataMode = SampleDataMode_Enum.Float
            Me.DataInfo.SampleRate = info.freq
            Me.DataInfo.DataMode = DataInfo_Struct.DataMode_Enum.Interleave

            TotalChannels = info.chans
            If info.chans > 2 Then
                Me.Stop()
                ErrorString = "Only mono and stereo sources are supported"
                Return False
            ElseIf info.chans = 1 Then
                Me.DataInfo.DataMode = DataInfo_Struct.DataMode_Enum.Separate
            End If
            SampleRateFactor = info.freq / EngineSampleRate

            Buffer1 = New Single((CInt(BufferSize_Samples * SampleRateFactor) * info.chans) - 1) {}
            Buffer2 = New Single((CInt(BufferSize_Samples * SampleRateFactor) * info.chans) - 1) {}

        Else
            ErrorString = "Error loading file: " & FilePath
            Return False
        End If
#End Region

#Region "Volume Control"
        ' Set Volume
        Bass.BassModule.BASS_ChannelSetAttribute(wHandle, Constants.BASS_ATTRIB_VOL, 1)
#End Region

#Region "Prepare Output"
        wfilelength = Bass.BassModule.BASS_ChannelGetLength(wHandle, Bass.BassModule.BASS_POS_BYTES) / (info.chans * FloatSize) / SampleRateFactor

        Seek(StartSampleN)
        wInitialized = True
        Return True
#End Region

    End Function

    Public Sub Seek(ByVal SampleN As Long)

        If wHandle = Constants.FALSE Then Exit Sub
        Dim byteLen As Long = util_GetAlignedLength32(SampleN * SampleSize * TotalChannels)

        Bass.BassModule.BASS_ChannelSetPosition(wHandle, byteLen, Constants.BASS_POS_BYTES)
        LastRequestedSample = -1
        wBufferI = 0
        RequestDataCalled = False
    End Sub

    Public Overrides Function Start() As Boolean
        If Started = False Then
            If wHandle Then
                Started = True
                LastRequestedSample = -1
                wEndReached = False
                wBufferI = 0
                RequestDataCalled = False
                Return True
            Else
                ErrorString = "File handle is null"
            End If
        Else
            ErrorString = "Start already called"
        End If
    End Function

    Public Overrides Function [Stop]() As Boolean
        Started = False
        Return Started
    End Function

    Public Overrides Function Free(TemporaryRelease As Boolean) As Boolean
        wInitialized = False
        If TemporaryRelease = True Then Return True
        Bass.BassModule.BASS_StreamFree(wHandle)
        wfilelength = -1
        wHandle = 0
        Return True
    End Function
#End Region


#Region "Constructor"
    Sub New()
        DataInfo.Mode = DataInfo_Struct.Channel_Mode_ENUM.HardDisk_File
        ObjectID = ObjectIDCounter()
    End Sub
#End Region

    Function util_GetAlignedLength32(ByVal ByteLength As Long) As Long
        Return ByteLength And Not 3 'align to 4 bytes (32 bits)
    End Function


End Class
#End Region

#Region "General Connector"
Public Class GeneralConnector
    Inherits DataFlow_ParentClass

    Public InputObj As DataFlow_ParentClass
    '==[Class private data: Simple copy Connector]=========
    Private SampleRateFactor As Double
    '=======================================================

    '==[Class private data: SampleRate Conversion]=========
    Private BufferRequestSize_BYTES As Integer
    Private BufferSize As Integer
    Private TempBuffer() As Single
    Private ResampleBuffer() As Single
    '=======================================================

    Public Sub New(ByVal SampleRate As Integer)
        wIsConnector = True
        ObjectID = ObjectIDCounter()
        DataInfo.BitsPerSamples = 32
        DataInfo.DataMode = DataInfo_Struct.DataMode_Enum.Separate
        DataInfo.Mode = DataInfo_Struct.Channel_Mode_ENUM.SoftwareChannel
        DataInfo.SampleDataMode = SampleDataMode_Enum.Float
        DataInfo.SampleRate = SampleRate
        Me.TotalChannels = 2
    End Sub


    Protected Overrides Function RequestData_Internal(ByVal SampleNumber As Long, ByVal RequestedSamples As Integer) As RequestDataResult
        Dim RequestResult As RequestDataResult
        Dim inputInterleave As Boolean

        'CHECK to Interleave data
        'False because default mode is Separate channels
        Dim ConvertLoadedFlag As Boolean = False

        '--------------------------------------------------
        'Fix for tubemod
        'QUICK SOLUTION TO RETURN VALID DATA WHEN REQUEST
        'IS MADE MORE THAN ONCE, JUST CHECK IF DATA IS NOT
        'REQUESTED AGAIN!
        '--------------------------------------------------
        If SampleNumber = LastRequestedSample Then
            Return RequestDataResult.Valid
        End If

        '=============
        'Simple Connection
        '=============
        With InputObj
            'Get Data
            inputInterleave = .DataInfo.DataMode = DataInfo_Struct.DataMode_Enum.Interleave
            If .DataInfo.SampleRate = Me.DataInfo.SampleRate AndAlso
               .DataInfo.SampleDataMode = Me.DataInfo.SampleDataMode AndAlso
               .DataInfo.BitsPerSamples = Me.DataInfo.BitsPerSamples Then

                RequestResult = InputObj.RequestData(SampleNumber, RequestedSamples)
                If RequestResult = RequestDataResult.Valid Then
                    If inputInterleave = True Then
                        DeInterleave_Buffer(InputObj.Buffer, TempBuffer, InputObj.TotalChannels, RequestedSamples)
                    Else
                        TempBuffer = InputObj.Buffer
                    End If
                End If
                '=============
                'SAMPLE rate conversion
                '=============
            Else
                'Check for Bit rate conversion
                If .DataInfo.SampleDataMode <> Me.DataInfo.SampleDataMode OrElse
                   .DataInfo.BitsPerSamples <> Me.DataInfo.BitsPerSamples Then
                    Throw New Exception("GeneralConnector::RequestData" & vbNewLine &
                                        "Input Channel should handle bit conversion")
                End If

                Dim ReqSamples As Integer = RequestedSamples * SampleRateFactor + 2
                Dim RealSampleNumber As Integer = Int(SampleNumber * SampleRateFactor)

                RequestResult = InputObj.RequestData(RealSampleNumber, ReqSamples)

                If RequestResult = RequestDataResult.Valid Then
                    If inputInterleave = True Then
                        DeInterleave_Buffer(InputObj.Buffer, ResampleBuffer, InputObj.TotalChannels, ReqSamples)
                    Else
                        ResampleBuffer = InputObj.Buffer
                    End If

                Else
                    Return RequestResult
                End If

                ReSample(ResampleBuffer, Buffer, SampleNumber, RequestedSamples, ReqSamples)
                ConvertLoadedFlag = True

            End If
        End With

        '=============
        'CHANNEL conversion
        '=============
        If InputObj.TotalChannels <> Me.TotalChannels Then
            If ConvertLoadedFlag = True Then
                Array.Copy(Buffer, TempBuffer, RequestedSamples * InputObj.TotalChannels)
            End If

            If InputObj.TotalChannels = 2 And Me.TotalChannels = 1 Then
                'Stereo to Mono Conversion
                ConvertStereoToMono(TempBuffer, Buffer)
            ElseIf InputObj.TotalChannels = 1 And Me.TotalChannels = 2 Then
                'Mono to Stereo conversion
                ConvertMonoToStereo(TempBuffer, Buffer, RequestedSamples)
            Else
                Throw New Exception("GeneralConnector::RequestData" & vbNewLine & "Channel Conversion not supported")
            End If
        Else
            If ConvertLoadedFlag = False Then
                Buffer = TempBuffer
            End If
        End If
        LastRequestedSample = SampleNumber
        Return RequestResult
    End Function

    Private Sub ReSample(ByRef InputBuffer() As Single,
                         ByRef OutputBuffer() As Single,
                         ByVal SampleNumber As Long,
                         ByVal RequestedSamples As Integer,
                         ByVal RequestedSrcSamples As Integer)

        'Resample just the actual data, if SampleRateFactor is integer get the closest
        '(in SampleRateFactor steps, clear remainder and  RESAMPLE
        Dim closestSample As Integer
        Dim sampleI As Integer

        closestSample = Int(SampleNumber * SampleRateFactor)

        Dim sampleTruTemp As Double
        Dim CtoDest, CtoSrc As Integer
        For i = 0 To RequestedSamples - 1
            sampleTruTemp = (i + SampleNumber) * SampleRateFactor - closestSample
            For c = 0 To InputObj.TotalChannels - 1
                CtoDest = c * RequestedSamples
                CtoSrc = c * RequestedSrcSamples
                Dim PosPercent As Double = sampleTruTemp - Int(sampleTruTemp)
                'Sample Interpolation START
                sampleI = Int(sampleTruTemp)
                Dim y0 As Double = InputBuffer(sampleI + CtoSrc)
                Dim y1 As Double = InputBuffer(sampleI + 1 + CtoSrc)
                Dim yN As Double = (y1 - y0) * PosPercent + y0
                OutputBuffer(i + CtoDest) = yN

            Next
        Next
    End Sub

    Private Sub ConvertStereoToMono(ByRef InputBuffer() As Single,
                                    ByRef OutputBuffer() As Single)
        For i = 0 To BufferSize - 1
            OutputBuffer(i) = InputBuffer(i) + InputBuffer(BufferSize + i)
        Next
    End Sub

    Private Sub ConvertMonoToStereo(ByRef InputBuffer() As Single,
                                    ByRef OutputBuffer() As Single,
                                    ByVal RequestedSamples As Integer)
        'Copy left to right
        For i = 0 To RequestedSamples - 1
            OutputBuffer(i) = InputBuffer(i)
            OutputBuffer(i + RequestedSamples) = InputBuffer(i)
        Next
    End Sub

    Public Overrides Function Init(StartSampleN As Long, BufferSize_Samples As Integer, EngineSampleRate As Integer, ByVal InitNextChildObj As Boolean) As Boolean

        If InputObj IsNot Nothing Then

            Dim InitResult As Boolean

            If InitializeInputs = True Or InitNextChildObj = True Then
                InitResult = InputObj.Init(StartSampleN, BufferSize_Samples, EngineSampleRate, InitNextChildObj)
            Else
                InitResult = True
            End If

            SampleRateFactor = InputObj.DataInfo.SampleRate / EngineSampleRate
            Buffer = New Single(BufferSize_Samples * TotalChannels - 1) {}
            TempBuffer = New Single(BufferSize_Samples * TotalChannels - 1) {}

            If SampleRateFactor <> 1 Then
                ResampleBuffer = New Single((BufferSize_Samples * TotalChannels * SampleRateFactor) + 8) {}
            Else
                ResampleBuffer = New Single(1) {}
            End If
            BufferSize = BufferSize_Samples
            ErrorString = InputObj.ErrorString
            Return InitResult
        End If

        Throw New Exception("GeneralConnector::Init - Set InputOBJ")

    End Function

    Public Overrides Function Start() As Boolean
        If InputObj IsNot Nothing Then InputObj.Start()
        LastRequestedSample = -1
        Return True
    End Function

    Public Overrides Function [Stop]() As Boolean
        If InputObj IsNot Nothing Then Return InputObj.Stop()
    End Function

    Public Overrides Function Free(TemporaryRelease As Boolean) As Boolean
        If InputObj IsNot Nothing Then Return InputObj.Free(TemporaryRelease)
    End Function

    Private Sub DeInterleave_Buffer(ByRef InBuffer() As Single, ByRef OutBuffer() As Single, ByVal TotalChannels As Integer, ByVal bufferSize As Integer)
        Dim i As Integer = 0
        Dim ib As Integer = 0

        If TotalChannels = 2 Then
            While i < bufferSize
                OutBuffer(i) = InBuffer(ib)
                OutBuffer(i + bufferSize) = InBuffer(ib + 1)
                i += 1
                ib += TotalChannels
            End While
        Else
            While i < bufferSize
                For c = 0 To TotalChannels - 1
                    OutBuffer(i + bufferSize * c) = InBuffer(ib + c)
                Next
                i += 1
                ib += TotalChannels
            End While
        End If
    End Sub

    Private Function util_GetAlignedLength32(ByVal ByteLength As Integer) As Integer
        Return ByteLength And Not 3 'align to 4 bytes (32 bits)
    End Function

End Class
#End Region

#Region "Audio Data flow"
Public Enum AudioDataFlow_ObjEnum
    StandardAudio
End Enum

Public Enum SampleDataMode_Enum
    Float
End Enum
#End Region
