''' <summary>
''' Opens an audio file and serves it as interleaved 16-bit samples at a fixed 44100 Hz. When the
''' file's rate already matches, LoadFile reads the FileInput directly. Otherwise it reads through a
''' GeneralConnector built for that rate, whose buffer is treated as one channel after another and
''' interleaved before conversion. ReadData reads from the chosen source at a sample counter that
''' Start resets and each successful read advances.
''' </summary>
Public Class AudioFileReader

    Const wSampleRate As Integer = 44100
    Private fileObj As FileInput
    Private dataObj As DataFlow_ParentClass
    ''' <summary>
    ''' True only on the connector path, where ReadData must reorder channel data before converting
    ''' it.
    ''' </summary>
    Private InterleaveDataFLAG As Boolean = False
    Private wCurSample As Integer
    Private SourceChannels As Integer

    Sub New(filepath As String)
        LoadFile(filepath)
    End Sub

    ReadOnly Property AudioChannels As Integer
        Get
            Return SourceChannels
        End Get
    End Property

    ReadOnly Property CurSample As Integer
        Get
            Return wCurSample
        End Get
    End Property

    Private Function LoadFile(filepath As String) As Boolean

        fileObj = New FileInput
        fileObj.FilePath = filepath
        ' Failure frees the input and raises its error text, so a constructed reader always has a
        ' file loaded.
        If fileObj.Init(0, 8192, wSampleRate, False) = False Then
            fileObj.Free(False)
            Throw New Exception(fileObj.ErrorString)
        End If

        ' Rejected early because InterleaveData handles only one or two channels.
        If fileObj.TotalChannels > 2 Then
            fileObj.Free(False)
            Throw New Exception("Only mono and stereo audio files supported")
        End If

        With fileObj
            If .DataInfo.SampleRate = wSampleRate Then
                dataObj = fileObj
                InterleaveDataFLAG = False
            Else
                Dim connectObj As New GeneralConnector(wSampleRate)
                connectObj.InputObj = fileObj
                dataObj = connectObj
                If dataObj.Init(0, 8192, wSampleRate, False) = False Then
                    Throw New Exception(fileObj.ErrorString)
                End If
                InterleaveDataFLAG = True
            End If
        End With

        ' Taken from the file input and used to size every ReadData buffer.
        SourceChannels = fileObj.TotalChannels

        Return True

    End Function

    ReadOnly Property TotalSamples As UInt32
        Get
            Return fileObj.FileLength
        End Get
    End Property

    ''' <summary>
    ''' TotalSamples counts frames per channel, so 1024 stereo frames fill a 2048-element array. If
    ''' the request is not Valid, the zero-filled array comes back and the position stays put.
    ''' </summary>
    Function ReadData(TotalSamples As Integer) As Int16()

        Dim outputBuffer(TotalSamples * SourceChannels - 1) As Int16

        If dataObj.RequestData(wCurSample, TotalSamples) = DataFlow_ParentClass.RequestDataResult.Valid Then
            If InterleaveDataFLAG = True Then
                ' For mono, InterleaveData replaces this array by reference with the connector's
                ' buffer.
                Dim tempBuffer(TotalSamples * SourceChannels - 1) As Single
                InterleaveData(dataObj.Buffer, tempBuffer, SourceChannels, TotalSamples)
                Convert_Float_to_Int16LSB(TotalSamples * SourceChannels, tempBuffer, outputBuffer, 0)
            Else
                Convert_Float_to_Int16LSB(TotalSamples * SourceChannels, dataObj.Buffer, outputBuffer, 0)
            End If
            wCurSample += TotalSamples
        End If

        Return outputBuffer
    End Function

    ReadOnly Property EndReached As Boolean
        Get
            Return fileObj.EndReached
        End Get
    End Property

    Sub Start()
        wCurSample = 0
        dataObj.Start()
    End Sub

    Sub [Stop]()
        dataObj.Stop()
    End Sub

    Sub Free()
        dataObj.Free(False)
    End Sub

    ''' <summary>
    ''' The input holds all of channel 0 and then all of channel 1. With bufferSize 2, [L0, L1, R0,
    ''' R1] becomes [L0, R0, L1, R1].
    ''' </summary>
    Private Sub InterleaveData(ByRef InBuffer() As Single, ByRef OutBuffer() As Single, ByVal TotalChannels As Integer, ByVal bufferSize As Integer)
        If TotalChannels = 1 Then '1 canal
            OutBuffer = InBuffer
        ElseIf TotalChannels = 2 Then '2 canal
            For i As Integer = 0 To bufferSize - 1
                Dim i1 As Integer = i * 2
                OutBuffer(i1) = InBuffer(i)
                OutBuffer(i1 + 1) = InBuffer(bufferSize + i)
            Next
        Else
            Throw New Exception("AudioDataConversion::Interleave Data" & vbNewLine & "Not supported: " & TotalChannels)
        End If
    End Sub

    ''' <summary>
    ''' Clamps each value to [-1, 1] and scales it by 32767, so 0.25 becomes 8192 and 1.5 becomes
    ''' 32767. Output always starts at index 0, whatever InputStartIndex is.
    ''' </summary>
    Private Sub Convert_Float_to_Int16LSB(ByVal BufferSize As Integer, ByRef InputBuffer() As Single, ByRef OutputBuffer() As Int16, ByVal InputStartIndex As Integer)
        Dim tempF As Double
        Dim i, i2 As Integer

        i2 = InputStartIndex + BufferSize - 1
        i = 0
        For index = InputStartIndex To i2
            tempF = InputBuffer(index)

            If tempF > 1 Then
                tempF = 1
            ElseIf tempF < -1 Then
                tempF = -1
            End If
            If Double.IsInfinity(tempF) Then tempF = 0

            OutputBuffer(i) = tempF * Int16.MaxValue
            i += 1
        Next
    End Sub

End Class
