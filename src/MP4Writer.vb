' Wraps already-encoded AAC blocks in an MP4 file with a single audio track. The caller fills
' AACData, AACDataSizeBytes, one byte size per block in AACDataBlockSize_List, and
' DurationInSamples, then calls WriteToFile. WriteToFile builds the atom tree (ftyp, then moov
' holding the track, its sample tables and optional tags) and converts and writes each atom. It
' then writes a free atom and an mdat atom with the raw data. FillChunksOffsetArray computes chunk
' offsets relative to the first AAC byte, and these are patched into stco once the data's file
' position is known, so stco is written twice.
Imports System.IO

Public Class MP4Writer
    'create mp4 container for AAC data

    Public AACDataBlockSize_List As List(Of Int32) = New List(Of Int32)
    ''' <summary>
    ''' Raw AAC blocks laid end to end; only the first AACDataSizeBytes bytes go into mdat, and the
    ''' per-block sizes in AACDataBlockSize_List must add up to that count for the offsets and sizes
    ''' tables to match.
    ''' </summary>
    Public AACData() As Byte
    Public AACDataSizeBytes As Int32

    ''' <summary>
    ''' Format defaults, read only when WriteToFile builds the header atoms.
    ''' </summary>
    Public SampleRate As Int32 = 44100
    Public Channels As Int32 = 2
    Public AverageBitrate As Int32 = 192000
    Public SampleSizeBits As Int32 = 16
    ''' <summary>
    ''' Must be set to a nonzero total before WriteToFile, which throws on zero; it also sizes the
    ''' working chunk offset array.
    ''' </summary>
    Public DurationInSamples As Int32 = 0
    Public Tags As AtomsTypes.udta_mdir_Atom = New AtomsTypes.udta_mdir_Atom

    ''' <summary>
    ''' Every chunk except possibly the last holds this many AAC blocks.
    ''' </summary>
    Private Const RawBlocksPerChunk as Int32 = 21
    ''' <summary>
    ''' PCM samples per frame represented by one AAC block.
    ''' </summary>
    Private Const AACBlockPCMSamples as Int32 = 1024

    Private wAACDataBlockSizeARRAY() As UInt32
    Private ReadOnly Property AACDataBlockSizeARRAY() As UInt32()
        Get
            ' Built once and cached, so blocks added to the list after the first read are not
            ' reflected.
            If wAACDataBlockSizeARRAY IsNot Nothing Then Return wAACDataBlockSizeARRAY

            Dim wArr() As Int32 = AACDataBlockSize_List.ToArray
            ReDim wAACDataBlockSizeARRAY(Linq.Enumerable.Count(wArr) - 1)
            ' BlockCopy copies raw bytes, 4 per entry, so each Int32 size reappears with the same
            ' bits as a UInt32.
            Buffer.BlockCopy(wArr, 0, wAACDataBlockSizeARRAY, 0, Linq.Enumerable.Count(wArr) * 4)

            Return wAACDataBlockSizeARRAY
        End Get
    End Property

    Private ReadOnly Property MaximumBitRate() As UInt32
        Get
            ' Returns 0 when there is no list, and stays 0 for an empty one.
            If AACDataBlockSize_List Is Nothing Then Return 0

            Dim MaxBlockSize As Int32 = 0

            For Each CurSize As Int32 In AACDataBlockSize_List
                If CurSize > MaxBlockSize Then MaxBlockSize = CurSize
            Next

            ' Example: a largest block of 600 bytes at 44100 Hz gives 600 / 1024 = 0.5859375, and
            ' 44100 * 8 * 0.5859375 = 206718.75, stored as 206719. A block holds all channels.
            Dim AACBlockDurationSec As Double = MaxBlockSize / AACBlockPCMSamples
            ' The Double product is converted implicitly to UInt32, which rounds to the nearest
            ' whole number.
            Dim Result As UInt32 = SampleRate * 8 * AACBlockDurationSec

            Return Result
        End Get
    End Property

    Private ChunksOffset() As UInt32
    ''' <summary>
    ''' Fills ChunksOffset with chunk start offsets relative to the first AAC byte and returns the
    ''' entry count. A new entry begins every 21 blocks. Example: 50 blocks give entries at 0, the
    ''' summed size of blocks 0-20 and the summed size of blocks 0-41; the result is 3 with
    ''' LastChunkSize 8.
    ''' </summary>
    Private Function FillChunksOffsetArray(ByRef LastChunkSize As Int32) As Int32
        ' Sized from the duration with a margin of 10, then trimmed to the real entry count before
        ' returning.
        Dim SizeOfArray As Int32 = DurationInSamples \ AACBlockPCMSamples + 10
        ReDim ChunksOffset(SizeOfArray)

        'note: Apple QuickTime works OK, but iTunes needs padding in last chunk !

        Dim BlockCounter As Int32 = 0
        Dim CurBlockUsedForChunk As Int32 = 0
        Dim CurChunkID As Int32 = 0

        Dim BlocksSize As UInt32 = 0

        ' The first chunk always starts at offset 0, before any block is counted.
        ChunksOffset(CurChunkID) = 0
        CurChunkID += 1

        Do While BlockCounter < AACDataBlockSize_List.Count
            ' A new entry is opened only when another block follows a full chunk, so a block count
            ' that is an exact multiple of 21 adds no empty trailing chunk.
            If CurBlockUsedForChunk >= RawBlocksPerChunk Then
                ChunksOffset(CurChunkID) = BlocksSize
                CurChunkID += 1
                CurBlockUsedForChunk = 0
            End If

            BlocksSize += AACDataBlockSize_List.Item(BlockCounter)

            CurBlockUsedForChunk += 1
            BlockCounter += 1
        Loop

        ' CurChunkID is the next free index here, so both branches step back to the last used one;
        ' CurBlockUsedForChunk is zero only when the list holds no blocks, since every loop pass
        ' leaves it at least 1.
        If CurBlockUsedForChunk <> 0 Then
            CurChunkID -= 1
            LastChunkSize = CurBlockUsedForChunk
        Else
            CurChunkID -= 1
            LastChunkSize = RawBlocksPerChunk
        End If

        ReDim Preserve ChunksOffset(CurChunkID)

        Return (CurChunkID + 1)
    End Function


    Public Function WriteToFile(ByVal FilePath As String) As Boolean
        ' Invalid input throws rather than returning False.
        If AACDataBlockSize_List Is Nothing OrElse AACData Is Nothing Then Throw New Exception("MP4Writer.WriteToFile: AAC Data empty")
        If DurationInSamples = 0 Then Throw New Exception("MP4Writer.WriteToFile: Duration is empty")

        Dim CreationDateSec As UInt32 = AtomWriter.util.GetUInt32UTCTime

        ' FileMode.Create overwrites any existing file at this path.
        Dim fs As FileStream = New FileStream(FilePath, FileMode.Create)

        Dim AtomType_ftyp As AtomsTypes.ftyp_Atom = New AtomsTypes.ftyp_Atom

        Dim AtomType_moov As AtomWriter.Node = New AtomWriter.Node
        AtomType_moov.Name = "moov"

        Dim AtomType_moov_mvhd As AtomsTypes.mvhd_Atom = New AtomsTypes.mvhd_Atom(SampleRate, DurationInSamples, CreationDateSec)

        Dim AtomType_moov_trak As AtomWriter.Node = New AtomWriter.Node
        AtomType_moov_trak.Name = "trak"

        Dim AtomType_moov_trak_tkhd As AtomsTypes.tkhd_Atom = New AtomsTypes.tkhd_Atom(DurationInSamples, CreationDateSec)

        Dim AtomType_moov_trak_mdia As AtomWriter.Node = New AtomWriter.Node
        AtomType_moov_trak_mdia.Name = "mdia"

        Dim AtomType_moov_trak_mdia_mdhd As AtomsTypes.mdhd_Atom = New AtomsTypes.mdhd_Atom(SampleRate, DurationInSamples, CreationDateSec)

        Dim AtomType_moov_trak_mdia_hdlr As AtomsTypes.hdlr_Atom = New AtomsTypes.hdlr_Atom

        Dim AtomType_moov_trak_mdia_minf As AtomWriter.Node = New AtomWriter.Node
        AtomType_moov_trak_mdia_minf.Name = "minf"

        Dim AtomType_moov_trak_mdia_minf_smhd As AtomsTypes.smhd_Atom = New AtomsTypes.smhd_Atom

        Dim AtomType_moov_trak_mdia_minf_dinf As AtomWriter.Node = New AtomWriter.Node
        AtomType_moov_trak_mdia_minf_dinf.Name = "dinf"

        Dim AtomType_moov_trak_mdia_minf_dinf_dref As AtomsTypes.dref_Atom = New AtomsTypes.dref_Atom

        Dim AtomType_moov_trak_mdia_minf_stbl As AtomWriter.Node = New AtomWriter.Node
        AtomType_moov_trak_mdia_minf_stbl.Name = "stbl"

        Dim AtomType_moov_trak_mdia_minf_stbl_stsd As AtomsTypes.stsd_Atom = New AtomsTypes.stsd_Atom(SampleRate, Channels)

        Dim AtomType_moov_trak_mdia_minf_stbl_stsd_mp4a_esds As AtomsTypes.esds_Atom = New AtomsTypes.esds_Atom(AverageBitrate)
        AtomType_moov_trak_mdia_minf_stbl_stsd_mp4a_esds.DataStruct.MaximumBitrate = AtomWriter.util.toUInt32(MaximumBitRate)
        ' The channel count is shifted into bits 3 and up of a fixed value; for 2 channels this
        ' gives &H1210, and SampleRate does not change it.
        AtomType_moov_trak_mdia_minf_stbl_stsd_mp4a_esds.DataStruct.ESHeaderStartBytes = AtomWriter.util.toUInt16(&H1200 Or (Channels << 3))


        AtomType_moov_trak_mdia_minf_stbl_stsd.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl_stsd_mp4a_esds)

        Dim AtomType_moov_trak_mdia_minf_stbl_stts As AtomsTypes.stts_Atom = New AtomsTypes.stts_Atom(AACDataBlockSize_List.Count, 0)

        Dim AtomType_moov_trak_mdia_minf_stbl_stsc As AtomsTypes.stsc_Atom = New AtomsTypes.stsc_Atom

        Dim LastChunkSize As Int32 = 0
        ' Fills ChunksOffset with offsets still relative to the start of the AAC data; they are
        ' shifted after mdat is written.
        Dim ChunksCount As Int32 = FillChunksOffsetArray(LastChunkSize)

        ' Two runs describe the chunk layout: from chunk 1 each chunk holds 21 blocks, and from
        ' chunk ChunksCount on it holds LastChunkSize; for 50 blocks that gives two runs of 21 and
        ' 8 blocks.
        With AtomType_moov_trak_mdia_minf_stbl_stsc
            .DataStruct.FirstChunkStartIndex = 1
            .DataStruct.FirstChunkID = 1
            .DataStruct.FirstSamplesPerChunk = RawBlocksPerChunk
            .DataStruct.LastChunkID = 1
            .DataStruct.LastChunkStartIndex = ChunksCount
            .DataStruct.LastSamplesPerChunk = LastChunkSize
            .UpdateDataStruct()
        End With

        Dim AtomType_moov_trak_mdia_minf_stbl_stsz As AtomsTypes.stsz_Atom = New AtomsTypes.stsz_Atom(AACDataBlockSize_List.Count)
        ' One size entry per AAC block, in the same order as the data in AACData.
        AtomType_moov_trak_mdia_minf_stbl_stsz.BlockSizeArray = AACDataBlockSizeARRAY

        Dim AtomType_moov_trak_mdia_minf_stbl_stco As AtomsTypes.stco_Atom = New AtomsTypes.stco_Atom
        ' Written now with relative offsets so the atom takes its full size; the values are
        ' corrected at the end of this method.
        AtomType_moov_trak_mdia_minf_stbl_stco.ChunkOffsetArray = ChunksOffset

        'BUILD ATOM TREE

        AtomType_moov_trak_mdia_minf_stbl.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl_stsd)
        AtomType_moov_trak_mdia_minf_stbl.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl_stts)
        AtomType_moov_trak_mdia_minf_stbl.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl_stsc)
        AtomType_moov_trak_mdia_minf_stbl.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl_stsz)
        AtomType_moov_trak_mdia_minf_stbl.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl_stco)

        AtomType_moov_trak_mdia_minf_dinf.ChildNodes.Add(AtomType_moov_trak_mdia_minf_dinf_dref)

        AtomType_moov_trak_mdia_minf.ChildNodes.Add(AtomType_moov_trak_mdia_minf_smhd)
        AtomType_moov_trak_mdia_minf.ChildNodes.Add(AtomType_moov_trak_mdia_minf_dinf)
        AtomType_moov_trak_mdia_minf.ChildNodes.Add(AtomType_moov_trak_mdia_minf_stbl)

        AtomType_moov_trak_mdia.ChildNodes.Add(AtomType_moov_trak_mdia_mdhd)
        AtomType_moov_trak_mdia.ChildNodes.Add(AtomType_moov_trak_mdia_hdlr)
        AtomType_moov_trak_mdia.ChildNodes.Add(AtomType_moov_trak_mdia_minf)

        AtomType_moov_trak.ChildNodes.Add(AtomType_moov_trak_tkhd)
        AtomType_moov_trak.ChildNodes.Add(AtomType_moov_trak_mdia)

        AtomType_moov.ChildNodes.Add(AtomType_moov_mvhd)
        AtomType_moov.ChildNodes.Add(AtomType_moov_trak)

        'CONVERT ATOMS TREE DATA
        AtomType_ftyp.ConvertData()
        ' Every atom is converted before any is written; Tags are handled separately because they
        ' are attached only when they hold data.
        AtomType_moov.ConvertData()
        AtomType_moov_mvhd.ConvertData()
        AtomType_moov_trak.ConvertData()
        AtomType_moov_trak_tkhd.ConvertData()
        AtomType_moov_trak_mdia.ConvertData()
        AtomType_moov_trak_mdia_mdhd.ConvertData()
        AtomType_moov_trak_mdia_hdlr.ConvertData()
        AtomType_moov_trak_mdia_minf.ConvertData()
        AtomType_moov_trak_mdia_minf_smhd.ConvertData()
        AtomType_moov_trak_mdia_minf_dinf.ConvertData()
        AtomType_moov_trak_mdia_minf_dinf_dref.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl_stsd.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl_stsd_mp4a_esds.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl_stts.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl_stsc.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl_stsz.ConvertData()
        AtomType_moov_trak_mdia_minf_stbl_stco.ConvertData()

        Tags.ConvertData()
        ' Tags join moov only when ValidData reports usable content, and are then written after
        ' stco.
        If Tags.ValidData Then
            AtomType_moov.ChildNodes.Add(Tags)
        End If

        'WRITE ATOMS TO STREAM IN CORRECT ORDER
        AtomType_ftyp.WriteToStream(fs)

        ' Calls follow the tree depth first, a parent before its children in the order they were
        ' added, so adding or moving an atom means changing both the ChildNodes.Add calls and this
        ' sequence.
        AtomType_moov.WriteToStream(fs)
        AtomType_moov_mvhd.WriteToStream(fs)
        AtomType_moov_trak.WriteToStream(fs)
        AtomType_moov_trak_tkhd.WriteToStream(fs)
        AtomType_moov_trak_mdia.WriteToStream(fs)
        AtomType_moov_trak_mdia_mdhd.WriteToStream(fs)
        AtomType_moov_trak_mdia_hdlr.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_smhd.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_dinf.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_dinf_dref.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl_stsd.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl_stsd_mp4a_esds.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl_stts.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl_stsc.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl_stsz.WriteToStream(fs)
        AtomType_moov_trak_mdia_minf_stbl_stco.WriteToStream(fs)

        If Tags.ValidData Then Tags.WriteToStream(fs)

        'reserve space
        Dim AtomType_free As AtomsTypes.free_Atom = New AtomsTypes.free_Atom(5000)
        ' Reserves space between the header atoms and mdat.
        AtomType_free.WriteToStream(fs)

        '32bit 
        AtomWriter.util.WriteUInt32ToStream(fs, AACDataSizeBytes + 8)
        'chunk name
        AtomWriter.util.WriteANSIStringToStream(fs, "mdat")

        ' File position of the first AAC byte, right after the mdat header.
        Dim StartWriteAtFile As Int32 = fs.Position

        fs.Write(AACData, 0, AACDataSizeBytes)

        'fix offset
        Dim i As Int32

        ' Turns relative offsets into absolute ones; with data starting at byte 6200, entries 0
        ' and 12000 become 6200 and 18200.
        For i = 0 To ChunksOffset.Length - 1
            ChunksOffset(i) += StartWriteAtFile
        Next

        ' The entry count is unchanged, so the reconverted stco is written back over the span
        ' recorded when it was first written, and the atoms after it do not move.
        AtomType_moov_trak_mdia_minf_stbl_stco.ConvertData()
        fs.Position = AtomType_moov_trak_mdia_minf_stbl_stco.WrittenAtByte
        AtomType_moov_trak_mdia_minf_stbl_stco.WriteToStream(fs)

        fs.Close()
        ' Failures surface as exceptions, so this is the only return value.
        Return True
    End Function
End Class
