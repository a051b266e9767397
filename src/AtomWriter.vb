''' <summary>
''' Builds a tree of named nodes that are written to a file stream as size-prefixed records.
''' Subclasses fill the protected Data buffer in ConvertData through write helpers that share and
''' advance Data_WritePos. WriteToStream emits a big-endian size, the name characters and the data
''' bytes, and util supplies the stream writers, byte swaps and a timestamp.
''' </summary>
Public Class AtomWriter

    Public Nodes As New List(Of Node)

    Public Class Node
        Public Name As String
        Protected Data() As Byte
        Protected Data_WritePos As Integer
        Public ChildNodes As New List(Of Node)
        ''' <summary>
        ''' Sums recursively: a node with 12 data bytes and one childless child holding 4 bytes
        ''' gives 12 + (4 + 8) + 8 = 32. The 8 matches the header WriteToStream emits when Name has
        ''' four characters.
        ''' </summary>
        Public Overridable ReadOnly Property Length As UInt32
            Get
                Dim DataLength As Integer
                If Data Is Nothing = False Then DataLength = Data.Length
                Dim NodeBytesLen As Integer = 0
                For Each n As Node In ChildNodes
                    NodeBytesLen += n.Length
                Next
                DataLength += NodeBytesLen + 8
                Return DataLength
            End Get
        End Property
        Public Overridable Sub ConvertData()

        End Sub
        ''' <summary>
        ''' Writes one byte per character and advances the position by the text length, so Data must
        ''' already be large enough.
        ''' </summary>
        Protected Sub WriteStringToByteArray(Text As String)
            Dim i, wBase As Integer
            wBase = Data_WritePos
            For i = 0 To Text.Length - 1
                Data(i + wBase) = Asc(Text(i))
            Next
            Data_WritePos += Text.Length
        End Sub
        ''' <summary>
        ''' Stores the value big-endian, so 0x01020304 becomes the bytes 01 02 03 04, then moves the
        ''' position by 4.
        ''' </summary>
        Protected Sub WriteInt32ToByteArray(wInt As Integer)
            Dim wBase As Integer = Data_WritePos
            Data(wBase + 3) = wInt And &HFF
            Data(wBase + 2) = (wInt >> 8) And &HFF
            Data(wBase + 1) = (wInt >> 16) And &HFF
            Data(wBase + 0) = (wInt >> 24) And &HFF
            Data_WritePos += 4
        End Sub
        Protected Sub Debug_PrintDataArray()
            Dim str$ = ""
            For i = 0 To Data.Length - 1
                Dim val As Integer = Data(i)
                If val < 32 Then val = 32
                str &= Chr(val)
            Next
        End Sub
        ''' <summary>
        ''' Returns False and leaves wData untouched when Data is Nothing.
        ''' </summary>
        Public Overridable Function GetData(ByRef wData() As Byte) As Boolean
            If Data Is Nothing = False Then
                wData = Data
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' ChildNodes are counted in Length but are not visited by this method.
        ''' </summary>
        Public Overridable Function WriteToStream(wStream As IO.FileStream) As Boolean
            util.WriteUInt32ToStream(wStream, Length)
            util.WriteANSIStringToStream(wStream, Name)
            If Data Is Nothing = False Then wStream.Write(Data, 0, Data.Count)
            Return True
        End Function
    End Class

    Public Class util
        Public Shared Function GetUInt32UTCTime() As UInt32
            ' Counts whole seconds from dt1904 to now in UTC, truncating by integer division.
            Dim dt1904 As New Date(1904, 1, 1)
            Dim tSpan As Int64 = Date.UtcNow.Ticks - dt1904.Ticks
            tSpan = tSpan \ TimeSpan.TicksPerSecond
            Return tSpan
        End Function
        Public Shared Sub WriteUInt32ToStream(wStream As IO.FileStream, value As UInt32)
            ' Writing indices 3 down to 0 gives big-endian output on a little-endian machine.
            Dim data() As Byte = System.BitConverter.GetBytes(value)
            wStream.WriteByte(data(3))
            wStream.WriteByte(data(2))
            wStream.WriteByte(data(1))
            wStream.WriteByte(data(0))
        End Sub
        Public Shared Sub WriteANSIStringToStream(wStream As IO.FileStream, AnsiStr As String)
            For i = 0 To AnsiStr.Length - 1
                wStream.WriteByte(Asc(AnsiStr(i)))
            Next
        End Sub
        ''' <summary>
        ''' Reverses byte order, so 0x11223344 becomes 0x44332211.
        ''' </summary>
        Public Shared Function toUInt32(wVal As UInt32) As UInt32
            Dim bits1 As UInt32 = wVal And CUInt(&HFF)
            Dim bits2 As UInt32 = wVal >> 8 And CUInt(&HFF)
            Dim bits3 As UInt32 = wVal >> 16 And CUInt(&HFF)
            Dim bits4 As UInt32 = wVal >> 24 And CUInt(&HFF)
            Dim ConvertVal As System.UInt64 = CULng(((bits1 << 24) + (bits2 << 16) + (bits3 << 8) + (bits4 << 0)))
            Return Convert.ToUInt32(ConvertVal)
        End Function
        ''' <summary>
        ''' Swaps the two bytes, so 0x1234 becomes 0x3412.
        ''' </summary>
        Public Shared Function toUInt16(wVal As UInt16) As UInt16
            Dim bits1 As UInt32 = wVal And CUInt(&HFF)
            Dim bits2 As UInt32 = wVal >> 8 And CUInt(&HFF)
            Dim ConvertVal As System.UInt64 = CULng(((bits1 << 8) + (bits2 << 0)))
            Return Convert.ToUInt16(ConvertVal)
        End Function
    End Class

End Class
