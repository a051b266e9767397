' Builds the payloads of the boxes (atoms) that make up an MP4 audio file holding one AAC track,
' each as a class derived from AtomWriter.Node. Each class takes its values in its constructor or
' through public fields, and ConvertData turns them into the inherited Data byte array. Most
' classes marshal a fixed-layout structure packed with Pack:=1, so the struct's field order is the
' byte order of the payload. Sample rate, duration and creation time are passed separately to
' mvhd, tkhd, mdhd, stsd and stts, so the caller must give each the same values. Only stco and
' udta_mdir override WriteToStream; stsc also needs UpdateDataStruct to run before ConvertData.
Imports System.Runtime.InteropServices

Public Class AtomsTypes

    Public Class ftyp_Atom
        Inherits AtomWriter.Node

        Public MajorType As String = "M4A "
        Public MajorBrandVersion As Integer = 0
        Public CompatibleBrands As String = "M4A mp42isom"

        Sub New()
            Name = "ftyp"
        End Sub

        Public Overrides Sub ConvertData()
            ' MajorType 4 bytes, MajorBrandVersion 4 bytes, CompatibleBrands 4 byte each
            Dim StringBytes = MajorType.Length
            ' Sizes the payload from the strings' character counts: with the defaults, 4 + 4 + 12
            ' = 20 bytes, so the upper bound is 19. Changing either string changes the size, and
            ' the three writes below must fill exactly that many bytes.
            ReDim Me.Data(StringBytes + 4 + Me.CompatibleBrands.Length - 1)
            ' The Node write helpers append in call order, so the order of these three calls is
            ' the byte order of the payload.
            WriteStringToByteArray(Me.MajorType)
            WriteInt32ToByteArray(Me.MajorBrandVersion)
            WriteStringToByteArray(CompatibleBrands)
        End Sub

    End Class

    Public Class mvhd_Atom
        Inherits AtomWriter.Node

        ''' <summary>
        ''' The sample rate and duration given here must match those passed to mdhd, and the one
        ''' time value serves as both the created and the modified date.
        ''' </summary>
        Sub New(ByVal wSampleRate As UInt32, ByVal wDurationInSamples As UInt32, ByVal UTCTime As UInt32)
            Name = "mvhd"
            DataStruct = New AtomDataStruct(wSampleRate, wDurationInSamples, UTCTime)
        End Sub

        ''' <summary>
        ''' Pack:=1 stops the marshaller from adding alignment padding. Without it, reserved1 (a
        ''' UInt64 at offset 26) would be pushed to an aligned offset, and the payload would grow
        ''' past its 100 packed bytes.
        ''' </summary>
        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
        Structure AtomDataStruct
            Dim VersionPlusFlags As Int32

            Dim CreatedUTC_Date As UInt32
            Dim ModifiedUTC_Date As UInt32
            Dim SampleRate As UInt32
            Dim DurationInSamples As UInt32

            Dim fpPlaybackSpeed As UInt32
            Dim fpUserVolume As UInt16
            Dim reserved1 As UInt64
            Dim reserved2 As UInt16
            Dim gmatrixValueA As UInt32
            Dim gmatrixValueB As UInt32
            Dim gmatrixValueU As UInt32
            Dim gmatrixValueC As UInt32
            Dim gmatrixValueD As UInt32
            Dim gmatrixValueV As UInt32
            Dim gmatrixValueX As UInt32
            Dim gmatrixValueY As UInt32
            Dim gmatrixValueW As UInt32

            Dim qtPreview As UInt64
            Dim qtStillPoster As UInt32
            Dim qtSelectionTime As UInt64
            Dim qtCurrentTime As UInt32

            Dim nextTrackID As UInt32

            Sub New(ByVal wSampleRate As UInt32, ByVal wDurationInSamples As UInt32, ByVal UTCTime As UInt32)
                SampleRate = AtomWriter.util.toUInt32(wSampleRate)
                ' 1 * 2^16 = 65536 is 1.0 with 16 fraction bits, the playback speed 1.0 noted
                ' below. The power operator yields a Double, which VB converts to UInt32
                ' implicitly.
                fpPlaybackSpeed = AtomWriter.util.toUInt32(1 * (2 ^ 16))
                ' 256 is 1.0 with 8 fraction bits, for the volume.
                fpUserVolume = AtomWriter.util.toUInt16(1 * (2 ^ 8))
                ' A, D and W at 1.0, with the other six matrix entries left at zero, form the
                ' unity matrix shown in the notes below.
                gmatrixValueA = AtomWriter.util.toUInt32(1 * (2 ^ 16))
                gmatrixValueD = AtomWriter.util.toUInt32(1 * (2 ^ 16))
                gmatrixValueW = AtomWriter.util.toUInt32(1 * (2 ^ 16))

                ' 2 is one past the fixed TrackID of 1 that tkhd writes.
                nextTrackID = AtomWriter.util.toUInt32(2)
                DurationInSamples = AtomWriter.util.toUInt32(wDurationInSamples)
                CreatedUTC_Date = AtomWriter.util.toUInt32(UTCTime)
                ' Copied after conversion, so both dates hold the same converted value.
                ModifiedUTC_Date = CreatedUTC_Date
            End Sub
        End Structure

        'video
        'bit.2 Track enabled
        'bit.3 Track in Movie
        'bit.4 Track in preview

        'playback speed 1.0
        'FFFE0000
        'audio 1.0 volume 255
        'FF00
        'unity gmatrix:    1,0,0
        '                  0,1,0
        '                  0,0,1.0

        'xform A  RotScaleX, 
        'xform B  RotSkewY, 
        'xform U  OffsetX, 
        'xform C  RotSkewX, 
        'xform D  RotScaleY, 
        'xform V  OffsetY, 
        'xform X  PerspectiveX, 
        ' xform Y  PerspectiveY, 
        ' xform W PerspectiveW 


        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' Marshal.SizeOf gives the packed size, 100 bytes for this struct, and the Data array
            ' is sized to match exactly.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            ' StructureToPtr lays the fields out in declaration order, and Marshal.Copy moves
            ' those bytes into Data. Data therefore holds the struct's in-memory bytes, and any
            ' byte order the atom needs must already be in the field values that util.toUInt32 and
            ' toUInt16 produced.
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            ' The unmanaged buffer is only scratch space; Data is managed and keeps the result.
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class


    Public Class tkhd_Atom
        Inherits AtomWriter.Node

        Sub New(ByVal wDurationInSamples As UInt32, ByVal UTCTime As UInt32)
            Name = "tkhd"
            ' Only the duration and time vary. The track ID, volume and matrix are fixed in the
            ' struct constructor.
            DataStruct = New AtomDataStruct(wDurationInSamples, UTCTime)
        End Sub

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
   Structure AtomDataStruct
            Dim VersionPlusFlags As UInt32

            Dim CreatedUTC_Date As UInt32
            Dim ModifiedUTC_Date As UInt32
            Dim TrackID As UInt32

            Dim reserved1 As UInt32
            Dim DurationInSamples As UInt32

            Dim reserved2 As UInt32
            Dim reserved3 As UInt32

            Dim VideoLayer As UInt16
            Dim qtAlternate As UInt16
            Dim fpTrackVolume As UInt16
            Dim reserved4 As UInt16

            Dim gmatrixValueA As UInt32
            Dim gmatrixValueB As UInt32
            Dim gmatrixValueU As UInt32
            Dim gmatrixValueC As UInt32
            Dim gmatrixValueD As UInt32
            Dim gmatrixValueV As UInt32
            Dim gmatrixValueX As UInt32
            Dim gmatrixValueY As UInt32
            Dim gmatrixValueW As UInt32

            Dim videoframeSize As UInt64

            Sub New(ByVal wDurationInSamples As UInt32, ByVal UTCTime As UInt32)

                ' 7 = 1 + 2 + 4 sets the three lowest flag bits, the enabled/in-movie/in-preview
                ' flags listed above mvhd.
                VersionPlusFlags = AtomWriter.util.toUInt32(7)
                ' 256 is volume 1.0 with 8 fraction bits, as in mvhd.
                fpTrackVolume = AtomWriter.util.toUInt16(1 * (2 ^ 8))

                ' Same unity matrix as mvhd: 65536 on the diagonal, zero elsewhere.
                gmatrixValueA = AtomWriter.util.toUInt32(1 * (2 ^ 16))
                gmatrixValueD = AtomWriter.util.toUInt32(1 * (2 ^ 16))
                gmatrixValueW = AtomWriter.util.toUInt32(1 * (2 ^ 16))

                ' Track 1; mvhd's nextTrackID of 2 follows from this value.
                TrackID = AtomWriter.util.toUInt32(1)
                DurationInSamples = AtomWriter.util.toUInt32(wDurationInSamples)

                CreatedUTC_Date = AtomWriter.util.toUInt32(UTCTime)
                ModifiedUTC_Date = CreatedUTC_Date
            End Sub
        End Structure

        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' 84 bytes for this struct, copied the same way as mvhd.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class mdhd_Atom
        Inherits AtomWriter.Node

        Sub New(ByVal wSampleRate As UInt32, ByVal wDurationInSamples As UInt32, ByVal UTCTime As UInt32)
            Name = "mdhd"
            ' Takes the same sample rate and duration as mvhd, so the media and movie timescales
            ' agree.
            DataStruct = New AtomDataStruct(wSampleRate, wDurationInSamples, UTCTime)
        End Sub


        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
   Structure AtomDataStruct 'size:4+16+4
            Dim VersionPlusFlags As Int32

            Dim CreatedUTC_Date As UInt32
            Dim ModifiedUTC_Date As UInt32
            Dim SampleRate As UInt32
            Dim DurationInSamples As UInt32

            Dim IsoLanguagePadding As UInt16
            Dim qtQUality As UInt16

            Sub New(ByVal wSampleRate As UInt32, ByVal wDurationInSamples As UInt32, ByVal UTCTime As UInt32)

                SampleRate = AtomWriter.util.toUInt32(wSampleRate)
                DurationInSamples = AtomWriter.util.toUInt32(wDurationInSamples)

                ' A fixed value, not derived from any argument; qtQUality is left at zero.
                IsoLanguagePadding = AtomWriter.util.toUInt16(&H55C4)

                CreatedUTC_Date = AtomWriter.util.toUInt32(UTCTime)
                ModifiedUTC_Date = CreatedUTC_Date

            End Sub

        End Structure

        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' 24 bytes, as the size note on the struct says.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class hdlr_Atom
        Inherits AtomWriter.Node

        Sub New()
            Name = "hdlr"
            ' VB structures cannot declare a parameterless Sub New, so a dummy argument is passed
            ' to reach the constructor; its value is never read.
            DataStruct = New AtomDataStruct(0)
        End Sub


        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
   Structure AtomDataStruct
            Dim VersionPlusFlags As Int32
            Dim qtType As UInt32
            Dim mediaType As UInt32
            Dim qtManufacturer As UInt32
            Dim qtReserved1 As UInt32
            Dim qtReserved2 As UInt32
            Dim endFlag As UInt16
            Sub New(ByVal NoPar As Int32)
                ' Only mediaType is set. The other 22 bytes keep the structure's default zeros,
                ' giving a 26-byte payload.
                mediaType = AtomWriter.util.toUInt32(&H736F756E) 'audio
            End Sub
        End Structure


        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class smhd_Atom
        Inherits AtomWriter.Node

        Sub New()
            ' DataStruct is never assigned, so it keeps its default value: audioBalance 0 and an
            ' 8-byte payload of zeros.
            MyBase.Name = "smhd"
        End Sub

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
        Structure AtomDataStruct 'size 8
            Dim VersionPlusFlags As Int32
            Dim audioBalance As UInt16
            Dim reserved As UInt16

        End Structure

        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class dref_Atom
        Inherits AtomWriter.Node

        Sub New()
            Name = "dref"
            ' Dummy argument for the same reason as hdlr: a structure constructor needs a
            ' parameter.
            DataStruct = New AtomDataStruct(0)
        End Sub

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
     Structure AtomDataStruct 'size 20
            Dim VersionPlusFlags As Int32
            Dim References As UInt32

            Dim nextHeaderSize As UInt32
            Dim nextHeader As UInt32
            Dim nextHeaderVersionPlusFlags As UInt32
            Sub New(ByVal NoPar As Int32)
                ' One reference entry follows, laid out inline as the three next* fields.
                Me.References = AtomWriter.util.toUInt32(1)

                ' 12 is the nested entry's own size: its size field, type and flags, 4 bytes each.
                ' The payload is therefore 8 + 12 = 20 bytes, matching the size note.
                Me.nextHeaderSize = AtomWriter.util.toUInt32(12)
                Me.nextHeader = AtomWriter.util.toUInt32(&H75726C20) 'url
                ' Flag value 1 on the nested entry, with no further data after it.
                Me.nextHeaderVersionPlusFlags = AtomWriter.util.toUInt32(1)
            End Sub

        End Structure

        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class stsd_Atom
        Inherits AtomWriter.Node

        Sub New(ByVal wSampleRate As UInt32, ByVal wTotalChannels As UInt16)
            Name = "stsd"
            ' TotalChannels comes from the caller; the sample size is fixed at 16 bits in the
            ' struct.
            DataStruct = New AtomDataStruct(wSampleRate, wTotalChannels)
        End Sub

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Structure AtomDataStruct
            Dim VersionPlusFlags As Int32
            Dim NumberOfEntries As UInt32

            Dim SampleDescriptionSize As UInt32
            Dim DataType As UInt32
            Dim Reserved1 As UInt32
            Dim Reserved2 As UInt16
            Dim DataReferenceIndex As UInt16
            Dim Reserved3 As UInt64
            Dim TotalChannels As UInt16
            Dim BitsPerSamples As UInt16
            Dim Unknown1 As UInt16
            Dim SampleRate As UInt32


            Dim Unknown2 As UInt16


            Sub New(ByVal wSampleRate As UInt32, ByVal wTotalChannels As UInt16)
                ' One sample description, laid out inline in the remaining fields.
                NumberOfEntries = AtomWriter.util.toUInt32(1)
                SampleRate = AtomWriter.util.toUInt32(wSampleRate)
                ' 64 + 16 + 4 + 2 + 1 = 87, written as a sum of powers of two. This is larger than
                ' this struct's own 36 bytes after the entry count, so the following content must
                ' make up the difference.
                SampleDescriptionSize = AtomWriter.util.toUInt32(1 * (2 ^ 6) + 1 * (2 ^ 4) + 1 * (2 ^ 2) + 1 * (2 ^ 1) + 1)
                DataType = AtomWriter.util.toUInt32(&H6D703461) 'mp4a stands for Mpeg4 Audio (AAC)

                ' Index 1 points at the single entry in dref.
                DataReferenceIndex = AtomWriter.util.toUInt16(1)
                TotalChannels = AtomWriter.util.toUInt16(wTotalChannels) 'Mono = 1, Stereo = 2
                BitsPerSamples = AtomWriter.util.toUInt16(&H10) ' the value 16 which is 10 in hex

            End Sub

        End Structure


        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' 44 bytes for this struct.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub

    End Class

    Public Class esds_Atom
        Inherits AtomWriter.Node

        Sub New(ByVal wAvgBitRate As UInt32)
            Name = "esds"
            ' Only the average bit rate varies; every descriptor length and tag is fixed in the
            ' struct constructor.
            DataStruct = New AtomDataStruct(wAvgBitRate)
        End Sub

        ''' <summary>
        ''' 43 bytes when packed. The four descriptors nest, so each length byte counts the bytes of
        ''' everything after it inside that descriptor.
        ''' </summary>
        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
  Structure AtomDataStruct

            Dim VersionPlusFlags As Int32

            Dim ESTypeFlag As Byte
            Dim ExtendedDescriptor1_B1 As Byte
            Dim ExtendedDescriptor1_B2 As Byte
            Dim ExtendedDescriptor1_B3 As Byte
            Dim DescriptorLength As Byte
            Dim ES_ID As UInt16
            Dim ES_Priority As Byte

            Dim DecoderDescTypeTag As Byte
            Dim ExtendedDescriptor2_B1 As Byte
            Dim ExtendedDescriptor2_B2 As Byte
            Dim ExtendedDescriptor2_B3 As Byte
            Dim DescriptorLength2 As Byte
            Dim ObjectTypeID As Byte
            Dim ObjectFlags As Byte
            Dim BufferSizeB1 As Byte
            Dim BufferSizeB2 As Byte
            Dim BufferSizeB3 As Byte
            Dim MaximumBitrate As UInt32
            Dim AvgBitrate As UInt32

            Dim DecoderDescTypeTag2 As Byte
            Dim ExtendedDescriptor3_B1 As Byte
            Dim ExtendedDescriptor3_B2 As Byte
            Dim ExtendedDescriptor3_B3 As Byte
            Dim DescriptorLength3 As Byte
            Dim ESHeaderStartBytes As UInt16

            Dim SLConfigDescTypeTag As Byte
            Dim ExtendedDescriptor4_B1 As Byte
            Dim ExtendedDescriptor4_B2 As Byte
            Dim ExtendedDescriptor4_B3 As Byte
            Dim DescriptorLength4 As Byte
            Dim SLValue As Byte

            Sub New(ByVal wAvgBitRate As UInt32)
                ESTypeFlag = 3
                ' Each descriptor header is five bytes: a tag, three bytes of 128 (only the top
                ' bit set) and then the real length in the fifth byte. The same pattern repeats
                ' for all four descriptors.
                ExtendedDescriptor1_B1 = 1 * (2 ^ 7)
                ExtendedDescriptor1_B2 = 1 * (2 ^ 7)
                ExtendedDescriptor1_B3 = 1 * (2 ^ 7)
                ' 17 * 2 = 34 = ES_ID 2 + ES_Priority 1 + decoder config 18 + decoder-specific 7 +
                ' SL config 6. Adding or removing a field in any nested descriptor means changing
                ' this byte too.
                DescriptorLength = 17 * (2 ^ 1)

                DecoderDescTypeTag = 4
                ExtendedDescriptor2_B1 = 1 * (2 ^ 7)
                ExtendedDescriptor2_B2 = 1 * (2 ^ 7)
                ExtendedDescriptor2_B3 = 1 * (2 ^ 7)
                ' 10 * 2 = 20 = this descriptor's body of 13 bytes (type 1, flags 1, buffer size
                ' 3, two bit rates 8) plus the nested 7-byte decoder-specific descriptor.
                DescriptorLength2 = 10 * (2 ^ 1)
                ObjectTypeID = &H40 '64, which equals to mp4a
                ' 5 * 4 + 1 = 21.
                ObjectFlags = 5 * (2 ^ 2) + 1 'or 5*4 = 20. The value 21 = 20 + 1
                BufferSizeB1 = 0
                ' The buffer size is stored one byte per field as 0, 24, 0, so no byte-order
                ' conversion applies to it.
                BufferSizeB2 = 24
                BufferSizeB3 = 0
                ' The maximum bit rate is a constant; only the average comes from the caller.
                MaximumBitrate = AtomWriter.util.toUInt32(&H6AEF8)
                AvgBitrate = AtomWriter.util.toUInt32(wAvgBitRate)

                'data2
                DecoderDescTypeTag2 = 5
                ExtendedDescriptor3_B1 = 1 * (2 ^ 7)
                ExtendedDescriptor3_B2 = 1 * (2 ^ 7)
                ExtendedDescriptor3_B3 = 1 * (2 ^ 7)
                ' 2 counts the two bytes of ESHeaderStartBytes that follow.
                DescriptorLength3 = 1 * (2 ^ 1)
                ESHeaderStartBytes = AtomWriter.util.toUInt16(&H1210) ' for     AAC, profile 2, no extension

                'data3
                SLConfigDescTypeTag = 6
                ExtendedDescriptor4_B1 = 1 * (2 ^ 7)
                ExtendedDescriptor4_B2 = 1 * (2 ^ 7)
                ExtendedDescriptor4_B3 = 1 * (2 ^ 7)
                ' 1 counts the single SLValue byte.
                DescriptorLength4 = 1 * (2 ^ 0)
                SLValue = 2
            End Sub
        End Structure

        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' 43 bytes for this struct.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class stts_Atom
        Inherits AtomWriter.Node

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
 Structure AtomDataStruct
            Dim VersionPlusFlags As Int32

            Dim NumberOfTimes As UInt32
            Dim framecount As UInt32
            Dim frameSize As UInt32

            Sub New(ByVal wDurationInSamples As UInt32)
                Me.NumberOfTimes = AtomWriter.util.toUInt32(1)
                ' Integer division drops any partial frame: 441000 samples gives 430 frames of
                ' 1024, and the remaining 680 samples are not counted.
                Me.framecount = AtomWriter.util.toUInt32(wDurationInSamples \ 1024)
                Me.frameSize = AtomWriter.util.toUInt32(1024)
            End Sub
        End Structure
        Public DataStruct As AtomDataStruct

        ''' <summary>
        ''' This constructor takes the block count directly, not a duration, and fills the fields
        ''' itself, bypassing the struct constructor. The result is a single entry of BlockCount
        ''' frames of 1024 samples each.
        ''' </summary>
        Sub New(ByVal BlockCount As UInt32, ByVal Par2 As Int32)
            DataStruct.NumberOfTimes = AtomWriter.util.toUInt32(1)
            DataStruct.framecount = AtomWriter.util.toUInt32(BlockCount)
            DataStruct.frameSize = AtomWriter.util.toUInt32(1024) 'AAC = 1024 samples per frame
            MyBase.Name = "stts"
        End Sub

        Public Overrides Sub ConvertData()
            ' 16 bytes: flags, entry count, frame count and frame size.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub
    End Class

    Public Class stsc_Atom
        Inherits AtomWriter.Node

        Sub New()
            Name = "stsc"
            ' Dummy argument, as in hdlr, to reach a structure constructor.
            DataStruct = New AtomDataStruct(0)
        End Sub

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
        Structure AtomDataStruct
            Dim VersionPlusFlags As Int32

            Dim NumberOfEntries As UInt32
            Dim FirstChunkStartIndex As UInt32
            Dim FirstSamplesPerChunk As UInt32
            Dim FirstChunkID As UInt32 'the ID of the first chunk
            Dim LastChunkStartIndex As UInt32
            Dim LastSamplesPerChunk As UInt32
            Dim LastChunkID As UInt32  'the ID of the last chunk

            Sub New(ByVal NoPar As UInt32)
                ' Two entries are always written, laid out inline as the First* and Last* field
                ' groups.
                NumberOfEntries = AtomWriter.util.toUInt32(2)
                ' These 1s are stored raw, not passed through toUInt32. UpdateDataStruct converts
                ' them along with the per-chunk counts the caller fills in later.
                FirstChunkStartIndex = 1
                FirstChunkID = 1
                LastChunkID = 1
            End Sub

        End Structure

        ''' <summary>
        ''' Must run after the caller sets the six entry fields and before ConvertData. Each call
        ''' passes the current values through toUInt32 again, so a second call would convert values
        ''' that are already converted. NumberOfEntries was converted in the constructor and is not
        ''' touched here.
        ''' </summary>
        Public Sub UpdateDataStruct()
            DataStruct.FirstChunkStartIndex = AtomWriter.util.toUInt32(DataStruct.FirstChunkStartIndex)
            DataStruct.FirstChunkID = AtomWriter.util.toUInt32(DataStruct.FirstChunkID)
            DataStruct.FirstSamplesPerChunk = AtomWriter.util.toUInt32(DataStruct.FirstSamplesPerChunk)
            DataStruct.LastChunkID = AtomWriter.util.toUInt32(DataStruct.LastChunkID)
            DataStruct.LastChunkStartIndex = AtomWriter.util.toUInt32(DataStruct.LastChunkStartIndex)
            DataStruct.LastSamplesPerChunk = AtomWriter.util.toUInt32(DataStruct.LastSamplesPerChunk)
        End Sub

        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' 32 bytes: flags, count and two entries of three UInt32 each.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct)
            ReDim Me.Data(BytesSize - 1)
            Dim ptr As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr, True)
            Marshal.Copy(ptr, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr)
        End Sub

    End Class

    Public Class stsz_Atom
        Inherits AtomWriter.Node

        Sub New(ByVal wTotalBlocks As UInt32)
            Name = "stsz"
            ' Only the count goes into the struct. The per-block sizes must be placed in
            ' BlockSizeArray before ConvertData runs.
            DataStruct = New AtomDataStruct(wTotalBlocks)
        End Sub

        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
        Structure AtomDataStruct
            Dim VersionPlusFlags As Int32


            Dim BlockByteSize As UInt32 'if zero then BlockArraySize is filled up
            Dim TotalBlocks As UInt32

            Sub New(ByVal wTotalBlocks As UInt32)
                ' BlockByteSize stays zero, so the table built from BlockSizeArray follows the
                ' header.
                TotalBlocks = AtomWriter.util.toUInt32(wTotalBlocks)
            End Sub
        End Structure

        Public BlockSizeArray As UInt32()
        Public DataStruct As AtomDataStruct
        Public Overrides Sub ConvertData()
            ' Without the table there is nothing to write after the header, so conversion fails
            ' with an exception instead of producing an empty box.
            If Me.BlockSizeArray Is Nothing Then
                Throw New System.Exception("ConvertData" & vbNewLine & "STSZ Box: BlockArraySize is empty")
            End If

            Dim arrLen As Int32

            ' Each size is converted first. BlockCopy then reinterprets the UInt32 bits as Int32
            ' because Marshal.Copy has an Int32() overload but none for UInt32(); no values
            ' change.
            Dim arr0 As UInt32() 'convert to little endian
            ReDim arr0(Me.BlockSizeArray.Length - 1)
            Dim arr(Me.BlockSizeArray.Length - 1) As Int32
            For i = 0 To Me.BlockSizeArray.Length - 1
                arr0(i) = AtomWriter.util.toUInt32(Me.BlockSizeArray(i))
            Next
            Buffer.BlockCopy(arr0, 0, arr, 0, Me.BlockSizeArray.Length * 4)

            arrLen = Me.BlockSizeArray.Length

            ' Header 12 bytes plus 4 per block; 3 blocks gives 12 + 12 = 24 bytes.
            Dim BytesSize = Marshal.SizeOf(Me.DataStruct) + arrLen * 4
            ReDim Me.Data(BytesSize - 1)

            Dim ptr1 As IntPtr = Marshal.AllocHGlobal(BytesSize)
            Marshal.StructureToPtr(Me.DataStruct, ptr1, True)
            ' The table starts right after the 12-byte packed header in the same unmanaged buffer.
            Dim ptr2 As New IntPtr(ptr1.ToInt64 + Marshal.SizeOf(Me.DataStruct))
            ' The count here is in elements (arrLen), not bytes.
            Marshal.Copy(arr, 0, ptr2, arrLen)
            ' Header and table go into Data in a single copy.
            Marshal.Copy(ptr1, Me.Data, 0, BytesSize)
            Marshal.FreeHGlobal(ptr1)
        End Sub

    End Class

    Public Class stco_Atom
        Inherits AtomWriter.Node

        Sub New()
            MyBase.Name = "stco"
        End Sub

        ''' <summary>
        ''' Absolute chunk offsets, one UInt32 each; the caller must fill this before ConvertData.
        ''' </summary>
        Public ChunkOffsetArray As UInt32()
        Public Overrides Sub ConvertData()
            If Me.ChunkOffsetArray Is Nothing Then
                Throw New System.Exception("ConvertData" & vbNewLine & "STCO Box: ChunkOffsetArray is empty")
            End If

            ' This reset makes the two header writes below land at bytes 0 to 7 even if this
            ' method is called again.
            Me.Data_WritePos = 0 'reset the write pointer of the generic node

            Dim arr0 As UInt32() 'convert to little endian
            ReDim arr0(Me.ChunkOffsetArray.Length - 1)
            Dim arr(Me.ChunkOffsetArray.Length - 1) As Int32
            For i = 0 To Me.ChunkOffsetArray.Length - 1
                arr0(i) = AtomWriter.util.toUInt32(Me.ChunkOffsetArray(i))
            Next

            ' 8 header bytes plus 4 per offset; 3 offsets gives 20 bytes.
            Dim BytesSize = Me.ChunkOffsetArray.Length * 4 + 8

            ReDim Me.Data(BytesSize - 1)

            ' The offsets are copied straight into Data starting at byte 8, before the header is
            ' written. The header writes fill only bytes 0 to 7, so the two do not overlap.
            Buffer.BlockCopy(arr0, 0, Me.Data, 8, Me.ChunkOffsetArray.Length * 4)

            ' Version and flags of zero, then the entry count.
            WriteInt32ToByteArray(0)
            WriteInt32ToByteArray(Me.ChunkOffsetArray.Length)


        End Sub

        ''' <summary>
        ''' Stays -1 until the atom is written; afterwards it holds the file position where the atom
        ''' begins.
        ''' </summary>
        Public WrittenAtByte As Long = -1
        Public Overrides Function WriteToStream(ByVal wStream As System.IO.FileStream) As Boolean
            WrittenAtByte = wStream.Position
            Return MyBase.WriteToStream(wStream)
        End Function

    End Class


    ''' <summary>
    ''' Produces a complete udta box with its meta, hdlr and ilst headers written into Data itself,
    ''' so its WriteToStream writes Data as is without calling the base method.
    ''' </summary>
    Public Class udta_mdir_Atom
        Inherits AtomWriter.Node


        Public tagTitle As String = ""
        Public tagArtist As String = ""
        Public tagAlbum As String = ""
        Public tagTrackN As Int32
        Public tagTotalTracks As Int32
        Public tagGenre As String = ""
        Public tagYear As String = ""
        Public tagComment As String = ""
        Public tagEncodedBy As String = ""
        ''' <summary>
        ''' Set only when ConvertData builds the box; WriteToStream refuses to write without it.
        ''' </summary>
        Private wValidData As Boolean = False

        Sub New()

        End Sub

        ReadOnly Property ValidData As Boolean
            Get
                Return wValidData
            End Get
        End Property


        Public Overrides ReadOnly Property Length As UInt32
            Get
                ' Data is Nothing until ConvertData succeeds, so the failed access is caught and
                ' reported as length 0.
                Try
                    Return Me.Data.Length
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property
        Public Overrides Sub ConvertData()
            ' Cleared first so that a call that finds no tags leaves the atom unwritable.
            wValidData = False
            If Write_ilst_Tags() Then
                ' The tag items were appended from position 0, so the write position equals their
                ' byte count.
                Dim TagData_Length As Integer = Me.Data_WritePos
                Dim TagData() As Byte
                ReDim TagData(TagData_Length)
                Array.Copy(Me.Data, TagData, TagData_Length)

                ' The extra 200 bytes cover the 61-byte header written below; the array is trimmed
                ' at the end.
                ReDim Me.Data(TagData_Length + 200)
                Me.Data_WritePos = 0

                ' 53 bytes of udta, meta and hdlr headers plus the 8-byte ilst header. For 100 tag
                ' bytes, udta_Size = 161.
                Dim udta_Size As Integer = TagData_Length + 53 + 8

                WriteInt32ToByteArray(udta_Size)
                WriteStringToByteArray("udta")

                ' meta spans everything after the udta header: 53 - 8 + 8 + tag bytes.
                WriteInt32ToByteArray(udta_Size - 8)
                WriteStringToByteArray("meta")
                WriteInt32ToByteArray(0)

                ' 33 = this hdlr box's size: size 4, name 4, two zeros 8, mdir 4, zero 4 and the 9
                ' skipped bytes.
                WriteInt32ToByteArray(&H21)
                WriteStringToByteArray("hdlr")
                WriteInt32ToByteArray(0)
                WriteInt32ToByteArray(0)

                WriteStringToByteArray("mdir")
                WriteInt32ToByteArray(0)
                ' The 9 skipped bytes stay zero because ReDim zero-fills the new array.
                Me.Data_WritePos += 9

                ' ilst covers its own 8-byte header plus the tag items.
                WriteInt32ToByteArray(8 + TagData_Length)

                WriteStringToByteArray("ilst")


                Array.Copy(TagData, 0, Me.Data, Me.Data_WritePos, TagData_Length)
                ' Trims the array to 61 + tag bytes so that Length and WriteToStream see only real
                ' content.
                ReDim Preserve Me.Data(Me.Data_WritePos + TagData_Length - 1)
                wValidData = True
            End If
        End Sub

        Public Overrides Function WriteToStream(ByVal wStream As System.IO.FileStream) As Boolean
            If wValidData Then
                wStream.Write(Me.Data, 0, Me.Data.Count)
                Return True
            Else
                Throw New System.Exception("udta: WriteToStream Error" & vbNewLine & "No data available")
            End If
        End Function

        Private Function Write_ilst_Tags() As Boolean
            ' A total of character counts. Each one becomes one byte per character in
            ' Tag_WriteString's size field.
            Dim Total_Tag_Length = tagTitle.Length + tagArtist.Length + tagAlbum.Length + tagGenre.Length + tagYear.Length + tagComment.Length + tagEncodedBy.Length

            ' With no text and no track number there is nothing to tag. ConvertData then leaves
            ' wValidData False, and WriteToStream throws.
            If Total_Tag_Length + tagTrackN = 0 Then
                Return False
            End If

            ' The fixed overhead is at most 7 text items of 24 bytes plus a 32-byte track item,
            ' 200 bytes in all, so 1000 extra leaves room.
            ReDim Me.Data(Total_Tag_Length + 1000)

            ' Chr(&HA9) plus three letters gives each four-character item name. The order of these
            ' calls is the order of the items in ilst.
            Tag_WriteString(Me.tagTitle, Chr(&HA9) & "nam")
            Tag_WriteString(Me.tagArtist, Chr(&HA9) & "ART")
            Tag_WriteString(Me.tagAlbum, Chr(&HA9) & "alb")
            ' The track item is written only for a non-zero track number; its total alone never
            ' triggers it.
            If Me.tagTrackN <> 0 Then Tag_WriteTrackNumber(Me.tagTrackN, Me.tagTotalTracks)

            Tag_WriteString(Me.tagGenre, Chr(&HA9) & "gen")
            Tag_WriteString(Me.tagYear, Chr(&HA9) & "day")
            Tag_WriteString(Me.tagComment, Chr(&HA9) & "cmt")
            Tag_WriteString(Me.tagEncodedBy, Chr(&HA9) & "too")
            Return True
        End Function

        Private Sub Tag_WriteString(ByVal Text As String, ByVal tagName As String)  '&artist type tag
            ' Empty fields write nothing, so their size never reaches the item count.
            If Text = "" Then
                Exit Sub
            End If

            ' 24 = item size 4 + name 4 + data size 4 + "data" 4 + type 4 + zero 4. For "Hello"
            ' the item is 29 bytes and its inner data box is 21.
            Dim Bto As Integer = 6 * 4 + Text.Length  '6 int32 + stringLength
            WriteInt32ToByteArray(Bto)

            WriteStringToByteArray(tagName)

            WriteInt32ToByteArray(Bto - 8)
            WriteStringToByteArray("data")
            ' A type value of 1 here; the track item writes 0 in the same slot.
            WriteInt32ToByteArray(1)
            WriteInt32ToByteArray(0)

            WriteStringToByteArray(Text)
        End Sub

        Private Sub Tag_WriteTrackNumber(ByVal TrackN As Int32, ByVal TotalTracks As Int32)
            ' 32 bytes: 24 bytes of header, then two Int32 carrying the track numbers.
            Dim Bto As Integer = 8 * 4
            WriteInt32ToByteArray(Bto)
            WriteStringToByteArray("trkn")
            WriteInt32ToByteArray(Bto - 8)
            WriteStringToByteArray("data")
            WriteInt32ToByteArray(0)
            WriteInt32ToByteArray(0)
            WriteInt32ToByteArray(TrackN)
            ' The total is moved up 16 bits within the last Int32; 12 tracks gives 12 << 16 =
            ' 786432.
            WriteInt32ToByteArray(TotalTracks << 16)
        End Sub

    End Class

    Public Class free_Atom
        Inherits AtomWriter.Node

        Sub New(ByVal FreeDataSize As Integer)
            Name = "free"
            ' Zero-filled padding of FreeDataSize bytes; a size of 0 gives an empty array.
            ReDim Data(FreeDataSize - 1)

        End Sub

    End Class

End Class
