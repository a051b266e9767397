''' <summary>
''' Generates a sine tone as interleaved stereo floats and converts them to 16-bit samples. Init
''' must be called first: it stores the sample rate and sizes both buffers to frames times 2 values.
''' FillBuffer writes frames starting at absolute sample SampleNumber, taking the phase modulo one
''' period so consecutive calls join smoothly; at 44100 Hz and 1000 Hz a period is 44.1 samples.
''' GenerateInt16Buffer scales each value by 32767.
''' </summary>
Public Class SinWaveGenerator

    Public Buffer() As Single
    Public BufferInt16() As Int16
    Private TotalChannels As Int32 = 2

    Private wSampleRate As Int32

    Public WaveFreq As Double = 1000

    Public Sub FillBuffer(ByVal SampleNumber As Int64, ByVal RequestedSamples As Int32)
        Dim SamplesPerWave As Double = wSampleRate / WaveFreq
        Dim FuncStep As Double = 360 / SamplesPerWave

        Dim i As Int32
        Dim wPos As Int32
        Dim wPhase As Double

        For i = 0 To RequestedSamples - 1
            wPos = i * TotalChannels
            wPhase = ((i + SampleNumber) Mod SamplesPerWave)
            Buffer(wPos) = Math.Sin(wPhase * FuncStep * Math.PI / 180)
            If TotalChannels = 2 Then
                Buffer(wPos + 1) = Buffer(wPos) 'copy to other ch
            End If
        Next
    End Sub

    Public Sub GenerateInt16Buffer()
        Dim i As Int32
        For i = 0 To Linq.Enumerable.Count(Buffer) - 1
            BufferInt16(i) = Buffer(i) * Short.MaxValue
        Next
    End Sub

    Public Function Init(ByVal StartSampleN As Int64, ByVal BufferSize_Samples As Int32, ByVal EngineSampleRate As Int32) As Boolean
        'init object
        wSampleRate = EngineSampleRate

        ReDim Buffer(0 To BufferSize_Samples * TotalChannels - 1)
        ReDim BufferInt16(0 To BufferSize_Samples * TotalChannels - 1)

        Return True
    End Function
End Class
