' Loads a chunked graphics archive from three parts: a data stream, a header of little-endian
' chunk offsets and a Huffman tree. It also writes the archive back. FromFiles reads the tree and
' the offsets and keeps each chunk's compressed bytes with its decompressed length. It then
' decodes chunks 0, 1 and 2 into the picture, masked-picture and sprite size tables. The indexed
' properties decode a chunk on first access through DecompressChunk, turn its bits into a
' LowColorBitmap, font, text or byte array, and cache the result; the setters only replace cached
' values. ToFiles re-encodes every cached item into an uncompressed chunk, rebuilds the three
' tables, and writes all chunks in id order with a fresh header and tree.
Imports System.Drawing
Imports System.IO
Imports FMod.BaseOps

Public Class NextGenGraphics
    ''' <summary>
    ''' Supplies the layout this code reads: header entry width, fixed decompressed lengths, table
    ''' start ids, tile sizes and masking, bit depth and plane order.
    ''' </summary>
    Public Settings As NextGenGraphicsChunkSettings

    ''' <summary>
    ''' Chunks still Huffman-coded, keyed by chunk id, each with the decompressed length the decoder
    ''' needs; an entry moves to RawChunks once DecompressChunk decodes it.
    ''' </summary>
    Public ReadOnly RawCompChunks As New Dictionary(Of Integer, Tuple(Of MemoryStream, UInteger))
    ''' <summary>
    ''' Plain chunk bytes, either decoded on demand or rebuilt by ToFiles; a chunk held here is
    ''' written without compression and wins over any entry in RawCompChunks.
    ''' </summary>
    Private ReadOnly RawChunks As New Dictionary(Of Integer, MemoryStream)
    ''' <summary>
    ''' Tree the loaded chunks were coded with; ToFiles compares it with the tree it writes.
    ''' </summary>
    Private DecompressDict As BinaryTreeNode(Of Byte)

    ''' <summary>
    ''' Picture id to (width in units of GetBitsPerPixel * 2 pixels, height in rows), filled from
    ''' chunk 0 with ids counting up from PictStart.
    ''' </summary>
    Private ReadOnly PictureTable As New Dictionary(Of Integer, Tuple(Of UShort, UShort))
    ''' <summary>
    ''' Same layout for masked pictures, read from chunk 1 with ids counting up from MaskPictStart.
    ''' </summary>
    Private ReadOnly MaskPictureTable As New Dictionary(Of Integer, Tuple(Of UShort, UShort))
    ''' <summary>
    ''' Sprite descriptors from chunk 2, numbered from SpriteStart; the Sprite getter fills in their
    ''' images.
    ''' </summary>
    Private ReadOnly SpriteTable As New Dictionary(Of Integer, NextGenSprite)

    ''' <summary>
    ''' These dictionaries cache decoded or assigned items by id; ToFiles re-encodes whatever is in
    ''' them, so an item never read or set keeps its chunk bytes as held.
    ''' </summary>
    Private ReadOnly Sprites As New Dictionary(Of Integer, NextGenSprite)
    Private ReadOnly Tiles As New Dictionary(Of Integer, LowColorBitmap)
    Private ReadOnly Pictures As New Dictionary(Of Integer, LowColorBitmap)
    Private ReadOnly SmallTiles As New Dictionary(Of Integer, LowColorBitmap)
    Private ReadOnly SmallMaskTiles As New Dictionary(Of Integer, LowColorBitmap)
    Private ReadOnly Fonts As New Dictionary(Of Integer, NextGenFont)
    Private ReadOnly Texts As New Dictionary(Of Integer, String)
    Private ReadOnly MiscData As New Dictionary(Of Integer, Byte())

    ''' <summary>
    ''' Opens the three files read-only and hands them to the stream overload; each chunk is first
    ''' copied into its own MemoryStream, so the result does not use the files after the Using block
    ''' closes them.
    ''' </summary>
    Public Shared Function FromFiles(Graph As String, Head As String, Dict As String, Settings As NextGenGraphicsChunkSettings) As NextGenGraphics
        Using Gf As New FileStream(Graph, FileMode.Open, FileAccess.Read), Hf As New FileStream(Head, FileMode.Open, FileAccess.Read), Df As New FileStream(Dict, FileMode.Open, FileAccess.Read)
            Return FromFiles(Gf, Hf, Df, Settings)
        End Using
    End Function

    Public Shared Function FromFiles(Graph As Stream, Head As Stream, Dict As Stream, Settings As NextGenGraphicsChunkSettings) As NextGenGraphics
        ' The tree is read first from its own stream; every compressed chunk is decoded with it
        ' later.
        Dim DecompDict = Compression.ReadHuffmanTree(Dict)

        Dim ChunkPointers As New List(Of UInteger)
        ' The all-ones value of an entry marks a missing chunk; with HeaderEntryLength 3 it is
        ' 256^3 - 1 = 16777215.
        Dim InvalidPointer = CType(256 ^ Settings.HeaderEntryLength - 1, UInteger)
        While Head.Position <> Head.Length
            Dim CurrentPointer As UInteger = 0
            Try
                ' Entries are little-endian: bytes 10h, 02h, 00h in a 3-byte entry give 16 + 2 *
                ' 256 = 528.
                For I = 1 To Settings.HeaderEntryLength
                    CurrentPointer += 256 ^ (I - 1) * Head.ReadByte
                Next
            Catch
                Exit While
            End Try
            ' Only the first entry may be 0, since the first chunk can start at offset 0; a later
            ' 0 ends the table.
            If ChunkPointers.Count > 0 And CurrentPointer = 0 Then Exit While
            ChunkPointers.Add(CurrentPointer)
        End While

        Dim Graphics As New NextGenGraphics With {
            .Settings = Settings,
            .DecompressDict = DecompDict
        }

        Dim InvalidCompLength = False

        ' The last pointer only bounds the chunk before it (ToFiles writes the data length there),
        ' so chunk indexes run only up to Count - 2.
        For ChunkIndex = 0 To ChunkPointers.Count - 2
            If ChunkPointers(ChunkIndex) = InvalidPointer Then Continue For
            Dim NextChunk = ChunkIndex + 1
            ' A chunk ends at the next pointer that is not the missing marker; once this search
            ' reaches the last entry, the whole chunk loop ends.
            While ChunkPointers(NextChunk) = InvalidPointer
                NextChunk += 1
                If NextChunk >= ChunkPointers.Count - 1 Then
                    Exit For
                End If
            End While
            ' A zero or negative span means an empty chunk, and such an id gets no entry. ToFiles
            ' produces these spans for ids with no data by repeating the same offset.
            If CLng(ChunkPointers(NextChunk)) - ChunkPointers(ChunkIndex) <= 0 Then Continue For
            Graph.Position = ChunkPointers(ChunkIndex)
            ' A settings length of 0 means the decompressed length is stored in the data as an
            ' unsigned integer ahead of the compressed bytes.
            Dim DcLen As UInteger = Settings.GetDecompLength(ChunkIndex)
            If DcLen = 0 Then DcLen = ReadUInteger(Graph)
            ' The compressed size runs from just after that prefix to the next chunk's start.
            Dim CompLen = ChunkPointers(NextChunk) - Graph.Position
            If CompLen < 0 OrElse ChunkPointers(NextChunk) > Graph.Length Then
                Throw New InvalidDataException("Chunk " & ChunkIndex & " lies outside the graphics data.")
            End If
            Dim CompDataBuffer(CompLen - 1) As Byte
            Graph.Read(CompDataBuffer, 0, CompLen)
            Dim CompStream As New MemoryStream
            CompStream.Write(CompDataBuffer, 0, CompLen)
            CompStream.Position = 0
            If InvalidCompLength Then
                Graphics.RawChunks.Add(ChunkIndex, CompStream)
            Else
                Graphics.RawCompChunks.Add(ChunkIndex, Tuple.Create(CompStream, DcLen))
            End If
        Next

        ' Chunks 0, 1 and 2 are decoded at once because their records number the pictures, masked
        ' pictures and sprites; each picture record is two UShorts.
        Dim CurrentStart = Settings.PictStart
        Dim PictHeadData = Graphics.DecompressChunk(0)
        While PictHeadData.Position <> PictHeadData.Length
            Graphics.PictureTable.Add(CurrentStart, Tuple.Create(ReadUShort(PictHeadData), ReadUShort(PictHeadData)))
            CurrentStart += 1
        End While

        CurrentStart = Settings.MaskPictStart
        Dim MaskPictHeadData = Graphics.DecompressChunk(1)
        While MaskPictHeadData.Position <> MaskPictHeadData.Length
            Graphics.MaskPictureTable.Add(CurrentStart, Tuple.Create(ReadUShort(MaskPictHeadData), ReadUShort(MaskPictHeadData)))
            CurrentStart += 1
        End While

        ' Each sprite record holds nine UShorts: chunk width, height, two offsets, the bound's
        ' left, top, right and bottom, and the shift count. Right and bottom become Width and
        ' Height; for example, left 4 and right 20 give width 16.
        CurrentStart = Settings.SpriteStart
        Dim SpritesHeadData = Graphics.DecompressChunk(2)
        While SpritesHeadData.Position <> SpritesHeadData.Length
            Dim CurrentSprite As New NextGenSprite
            CurrentSprite.HChunks = ReadUShort(SpritesHeadData)
            CurrentSprite.VSize = ReadUShort(SpritesHeadData)
            CurrentSprite.HOffset = ReadUShort(SpritesHeadData)
            CurrentSprite.VOffset = ReadUShort(SpritesHeadData)
            Dim SpriteBound As New Rectangle
            With SpriteBound
                .X = ReadUShort(SpritesHeadData)
                .Y = ReadUShort(SpritesHeadData)
                .Width = ReadUShort(SpritesHeadData) - .X
                .Height = ReadUShort(SpritesHeadData) - .Y
            End With
            CurrentSprite.Bound = SpriteBound
            CurrentSprite.Shifts = ReadUShort(SpritesHeadData)
            Graphics.SpriteTable.Add(CurrentStart, CurrentSprite)
            CurrentStart += 1
        End While

        Return Graphics
    End Function

    ''' <summary>
    ''' Creates or truncates the three files and writes through the stream overload.
    ''' </summary>
    Public Sub ToFiles(Graph As String, Head As String, Dict As String)
        Using Gf As New FileStream(Graph, FileMode.Create), Hf As New FileStream(Head, FileMode.Create), Df As New FileStream(Dict, FileMode.Create)
            ToFiles(Gf, Hf, Df)
        End Using
    End Sub

    Public Sub ToFiles(Graph As Stream, Head As Stream, Dict As Stream)
        ' The tree written is always the recommended one, whatever tree was loaded.
        Dim RecompDict = Compression.GenRecommendedHuffmanRecompressDict
        Compression.WriteHuffmanTree(Dict, RecompDict)
        ' Chunks still compressed are copied verbatim below. When the trees differ, each is
        ' decoded first, since its bytes would otherwise be read back with a tree they were not
        ' coded for.
        If Not CheckDictEqual(RecompDict, DecompressDict) Then
            For Each Key In RawCompChunks.Keys.ToList
                DecompressChunk(Key)
            Next
        End If

        ' Font chunk layout: a UShort height, 256 UShort glyph offsets from the chunk start, 256
        ' width bytes, then the glyph bits; the offsets are filled in last.
        For Each FontEntry In Fonts
            Dim CurrentFont = Fonts(FontEntry.Key)
            Dim FontData As New MemoryStream
            WriteUShort(FontData, CurrentFont.Height)
            Dim CharStartPointers(255) As UShort
            ' Reserves the 512 bytes of the offset table, which is written once the glyph
            ' positions are known.
            For I = 1 To 512
                FontData.WriteByte(0)
            Next
            For C = 0 To 255
                If CurrentFont.Characters.ContainsKey(C) Then
                    FontData.WriteByte(CurrentFont.Characters(C).Width)
                Else
                    FontData.WriteByte(0)
                End If
            Next
            ' Glyphs use 2 bits per pixel on CGA and 1 otherwise, matching the Font getter.
            Dim BitsPerPixel = If(Settings.Adapter = NextGenGraphicsColorAdapter.CGA, 2, 1)
            Dim ColorAdapter = If(Settings.Adapter = NextGenGraphicsColorAdapter.CGA, NextGenGraphicsColorAdapter.CGA, NextGenGraphicsColorAdapter.MCGA)
            ' The first glyph lands at offset 770 (2 + 512 + 256); an absent character keeps
            ' offset 0, which the Font getter reads as no glyph.
            For C = 0 To 255
                If CurrentFont.Characters.ContainsKey(C) Then
                    CharStartPointers(C) = FontData.Position
                    ColorsToBinary(BitmapToColors(CurrentFont.Characters(C), ColorAdapter, False, False), BitsPerPixel, False, False, FontData)
                End If
            Next
            ' Position 2 is just past the height word, where the offset table starts.
            FontData.Position = 2
            For C = 0 To 255
                WriteUShort(FontData, CharStartPointers(C))
            Next
            RawChunks(FontEntry.Key) = FontData
        Next

        Dim SpriteHeadData As New MemoryStream

        ' Records are written in table order, and rereading numbers them by position from
        ' SpriteStart, so this order must match the ids.
        For Each SprEntry In SpriteTable
            Dim CurrentSpriteData = SprEntry.Value
            WriteUShort(SpriteHeadData, CurrentSpriteData.HChunks)
            WriteUShort(SpriteHeadData, CurrentSpriteData.VSize)
            WriteUShort(SpriteHeadData, CurrentSpriteData.HOffset)
            WriteUShort(SpriteHeadData, CurrentSpriteData.VOffset)
            WriteUShort(SpriteHeadData, CurrentSpriteData.Bound.Left)
            WriteUShort(SpriteHeadData, CurrentSpriteData.Bound.Top)
            WriteUShort(SpriteHeadData, CurrentSpriteData.Bound.Right)
            WriteUShort(SpriteHeadData, CurrentSpriteData.Bound.Bottom)
            WriteUShort(SpriteHeadData, CurrentSpriteData.Shifts)

            ' A sprite with no image still gets its record, but its chunk keeps whatever bytes it
            ' already holds.
            If CurrentSpriteData.Image Is Nothing Then Continue For
            Dim SprData As New MemoryStream
            ' Sprite pixels are always written masked. With shuffled planes the mask is its own
            ' plane; otherwise mask and color are two packed passes.
            ColorsToBinary(BitmapToColors(CurrentSpriteData.Image, Settings.Adapter, Not Settings.GetRequiresPlaneShuffle, True), Settings.GetBitsPerPixel, True, Settings.GetRequiresPlaneShuffle, SprData)
            RawChunks(SprEntry.Key) = SprData
        Next

        RawChunks(2) = SpriteHeadData

        ' Writes one picture record and, if the picture was read or set, re-encodes its pixels
        ' into its chunk; a picture never loaded keeps its stored bytes.
        Dim WriteBitmapStream =
        Sub(Chunk As MemoryStream, ID As Integer, Mask As Boolean)
            Dim Table = If(Mask, MaskPictureTable, PictureTable)
            If Table.ContainsKey(ID) Then
                Dim Descriptor = Table(ID)
                WriteUShort(Chunk, Descriptor.Item1)
                WriteUShort(Chunk, Descriptor.Item2)
                ' Pictures holds both plain and masked pictures; the Mask flag of the table being
                ' walked decides the encoding.
                If Pictures.ContainsKey(ID) Then
                    Dim Bitmap = Pictures(ID)
                    Dim Bmp As New MemoryStream
                    ColorsToBinary(BitmapToColors(Bitmap, Settings.Adapter, Not Settings.GetRequiresPlaneShuffle, Mask), Settings.GetBitsPerPixel, Mask, Settings.GetRequiresPlaneShuffle, Bmp)

                    RawChunks(ID) = Bmp
                End If
            End If
        End Sub

        Dim PictHeadData As New MemoryStream

        For Each Entry In PictureTable
            WriteBitmapStream.Invoke(PictHeadData, Entry.Key, False)
        Next

        RawChunks(0) = PictHeadData


        Dim MaskPictHeadData As New MemoryStream

        For Each Entry In MaskPictureTable
            WriteBitmapStream.Invoke(MaskPictHeadData, Entry.Key, True)
        Next

        RawChunks(1) = MaskPictHeadData


        For Each Entry In Texts
            Dim Txt As New MemoryStream
            ' The string's length is passed as the byte count; the Text getter reads the whole
            ' chunk back as one string.
            WriteString(Txt, Entry.Value, CType(Entry.Value.Length, UInteger))
            RawChunks(Entry.Key) = Txt
        Next

        For Each Entry In MiscData
            Dim MiscFl As New MemoryStream
            MiscFl.Write(Entry.Value, 0, Entry.Value.Length)
            RawChunks(Entry.Key) = MiscFl
        Next

        For Each Entry In Tiles
            Dim TileData As New MemoryStream
            ' Whether a tile carries a mask comes from the settings per chunk, the same test the
            ' Tile getter uses.
            Dim IsTileMasked = Settings.GetTileMasked(Entry.Key)
            ColorsToBinary(BitmapToColors(Entry.Value, Settings.Adapter, Not Settings.GetRequiresPlaneShuffle, IsTileMasked), Settings.GetBitsPerPixel, IsTileMasked, Settings.GetRequiresPlaneShuffle, TileData)
            RawChunks(Entry.Key) = TileData
        Next

        ' Small tiles share one chunk, which is patched in place so that tiles not in the cache
        ' stay as they were.
        If SmallTiles.Count > 0 Then
            Dim SmTD = DecompressChunk(Settings.SmallTilesChunk)
            ' With no chunk to patch, an empty stream starts with the settings length as its
            ' capacity; writing past its end fills the gap with zeros.
            If SmTD Is Nothing Then SmTD = New MemoryStream(CInt(Settings.GetDecompLength(Settings.SmallTilesChunk)))
            ' Each 8x8 tile takes 8 * bpp bytes, for example 32 at 4 bits, so tile 3 starts at
            ' offset 96; the SmallTile getter slices with the same size.
            Dim TileSize = 8 * Settings.GetBitsPerPixel

            For Each Entry In SmallTiles
                SmTD.Position = Entry.Key * TileSize
                ColorsToBinary(BitmapToColors(Entry.Value, Settings.Adapter, False, False), Settings.GetBitsPerPixel, False, Settings.GetRequiresPlaneShuffle, SmTD)
            Next
            RawChunks(Settings.SmallTilesChunk) = SmTD
        End If

        If SmallMaskTiles.Count > 0 Then
            Dim SmMskTD = DecompressChunk(Settings.SmallMaskTilesChunk)
            If SmMskTD Is Nothing Then SmMskTD = New MemoryStream(CInt(Settings.GetDecompLength(Settings.SmallMaskTilesChunk)))
            ' With plane shuffling, a masked small tile is 8 rows of one byte for each of bpp + 1
            ' planes, which 10 * bpp equals at 4 bits (40 bytes). Without shuffling it is two
            ' passes of 8 * bpp bytes.
            Dim TileSize = If(Settings.GetRequiresPlaneShuffle, 10 * Settings.GetBitsPerPixel, 16 * Settings.GetBitsPerPixel)
            Dim RequirePlaneShuffle = Settings.GetRequiresPlaneShuffle
            For Each Entry In SmallMaskTiles
                SmMskTD.Position = Entry.Key * TileSize
                ColorsToBinary(BitmapToColors(Entry.Value, Settings.Adapter, Not RequirePlaneShuffle, True), Settings.GetBitsPerPixel, True, Settings.GetRequiresPlaneShuffle, SmMskTD)
            Next
            RawChunks(Settings.SmallMaskTilesChunk) = SmMskTD
        End If

        ' RawChunks always holds chunks 0, 1 and 2 by now, so Max has entries to work on.
        Dim MaxKey = RawChunks.Max(Function(kv) kv.Key)
        If RawCompChunks.Count > 0 Then MaxKey = Math.Max(MaxKey, RawCompChunks.Max(Function(kv) kv.Key))

        ' Writes an address as HeaderEntryLength little-endian bytes; bytes above that width are
        ' not written.
        Dim WriteSeekPointer =
            Sub(Address As UInteger)
                For I = 1 To Settings.HeaderEntryLength
                    Head.WriteByte(Address Mod 256)
                    Address >>= 8
                Next
            End Sub

        ' Every id up to MaxKey gets a pointer, even one with no data. A missing id gets the same
        ' offset as the next chunk, which FromFiles skips as empty.
        For ChunkId = 0 To MaxKey
            WriteSeekPointer(Graph.Position)

            Dim CurrentStream As MemoryStream = Nothing
            If RawChunks.ContainsKey(ChunkId) Then
                CurrentStream = RawChunks(ChunkId)
            Else
                If Not RawCompChunks.ContainsKey(ChunkId) Then Continue For
                CurrentStream = RawCompChunks(ChunkId).Item1
            End If

            ' Mirrors reading: the decompressed length, also of a chunk still held compressed, is
            ' written first only where the settings give no fixed length.
            If Settings.GetDecompLength(ChunkId) = 0 Then WriteUInteger(Graph, If(RawChunks.ContainsKey(ChunkId), CurrentStream.Length, RawCompChunks(ChunkId).Item2))
            ' Rewound before copying so the whole chunk is written, then rewound again for later
            ' reads of the cached stream.
            CurrentStream.Position = 0
            Compression.CopyStream(CurrentStream, Graph)
            CurrentStream.Position = 0
        Next

        ' A closing pointer equal to the data length bounds the last chunk.
        WriteSeekPointer(Graph.Length)
    End Sub

    ''' <summary>
    ''' Decodes a sprite on first access. Its width is HChunks * GetBitsPerPixel * 2 pixels (3 units
    ''' at 4 bits is 24), and its data always carries a mask. The image is stored on the descriptor
    ''' and cached; an id with no descriptor caches Nothing.
    ''' </summary>
    Default Public Property Sprite(Chunk As Integer) As NextGenSprite
        Get
            If Sprites.ContainsKey(Chunk) Then
                Return Sprites(Chunk)
            Else
                If SpriteTable.ContainsKey(Chunk) Then
                    Dim CurrentDescriptor = SpriteTable(Chunk)
                    Dim RequirePlaneShuffle = Settings.GetRequiresPlaneShuffle
                    Dim PixelsPerUnit = Settings.GetBitsPerPixel * 2
                    CurrentDescriptor.Image = GetLowColorBitmap(GetPixelData(DecompressChunk(Chunk), Settings.GetBitsPerPixel, True, CurrentDescriptor.HChunks * PixelsPerUnit, CurrentDescriptor.VSize, RequirePlaneShuffle), Settings.Adapter, RequirePlaneShuffle, True)
                    Sprites.Add(Chunk, CurrentDescriptor)
                Else
                    Sprites.Add(Chunk, Nothing)
                End If
                Return Sprites(Chunk)
            End If
        End Get
        Set(value As NextGenSprite)
            ' Updating SpriteTable as well makes ToFiles write a header record and pixel chunk for
            ' the new sprite.
            If Sprites.ContainsKey(Chunk) Then
                Sprites(Chunk) = value
            Else
                Sprites.Add(Chunk, value)
            End If
            If SpriteTable.ContainsKey(Chunk) Then
                SpriteTable(Chunk) = value
            Else
                SpriteTable.Add(Chunk, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A missing chunk gives a blank square bitmap of the configured size instead of Nothing.
    ''' Either way the result is cached, so later edits to it go out through ToFiles.
    ''' </summary>
    Public Property Tile(Chunk As Integer) As LowColorBitmap
        Get
            If Tiles.ContainsKey(Chunk) Then Return Tiles(Chunk)
            Dim DecompressedData = DecompressChunk(Chunk)
            Dim T As LowColorBitmap
            Dim TileSize = Settings.GetTileDimension(Chunk)
            If DecompressedData Is Nothing Then
                T = New LowColorBitmap(TileSize, TileSize, Settings.Adapter)
            Else
                Dim IsTileMasked = Settings.GetTileMasked(Chunk)
                T = GetLowColorBitmap(GetPixelData(DecompressedData, Settings.GetBitsPerPixel, IsTileMasked, TileSize, TileSize, Settings.GetRequiresPlaneShuffle), Settings.Adapter, Settings.GetRequiresPlaneShuffle, IsTileMasked)
            End If
            Tiles.Add(Chunk, T)
            Return T
        End Get
        Set(value As LowColorBitmap)
            If Tiles.ContainsKey(Chunk) Then
                Tiles(Chunk) = value
            Else
                Tiles.Add(Chunk, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ids within PictStart..PictEnd use the plain table and all others the masked one, which must
    ''' hold the id or the lookup throws. Width is the stored units times bpp * 2 pixels.
    ''' </summary>
    Public Property Picture(Chunk As Integer) As LowColorBitmap
        Get
            If Pictures.ContainsKey(Chunk) Then Return Pictures(Chunk)
            Dim PictData = DecompressChunk(Chunk)
            Dim MaskPict As Boolean
            Dim PictSize As Tuple(Of UShort, UShort)

            If Chunk >= Settings.PictStart And Chunk <= Settings.PictEnd Then
                MaskPict = False
                PictSize = PictureTable(Chunk)
            Else
                MaskPict = True
                PictSize = MaskPictureTable(Chunk)
            End If

            Dim PixelsPerUnit = Settings.GetBitsPerPixel * 2

            Dim FinalBmp = GetLowColorBitmap(GetPixelData(PictData, Settings.GetBitsPerPixel, MaskPict, PictSize.Item1 * PixelsPerUnit, PictSize.Item2, Settings.GetRequiresPlaneShuffle), Settings.Adapter, Settings.GetRequiresPlaneShuffle, MaskPict)

            Pictures.Add(Chunk, FinalBmp)

            Return FinalBmp
        End Get
        Set(value As LowColorBitmap)
            If Pictures.ContainsKey(Chunk) Then
                Pictures(Chunk) = value
            Else
                Pictures.Add(Chunk, value)
            End If

            ' Width is stored in units of bpp * 2 pixels, so 320 at 4 bits gives 40; the target
            ' table is chosen by comparison with MaskPictStart.
            Dim PictHeadData As Tuple(Of UShort, UShort) = Tuple.Create(CType(value.Width / (Settings.GetBitsPerPixel * 2), UShort), CType(value.Height, UShort))
            Dim DictTarget = If(Chunk < Settings.MaskPictStart, PictureTable, MaskPictureTable)

            If DictTarget.ContainsKey(Chunk) Then
                DictTarget(Chunk) = PictHeadData
            Else
                DictTarget.Add(Chunk, PictHeadData)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Copies the tile's 8 * bpp bytes (written here as 16 * bpp / 2) out of the shared chunk at ID
    ''' times that size. It then rewinds the shared stream for other readers and decodes the bytes
    ''' as an unmasked 8x8 bitmap.
    ''' </summary>
    Public Property SmallTile(ID As Integer) As LowColorBitmap
        Get
            If SmallTiles.ContainsKey(ID) Then Return SmallTiles(ID)


            Dim SmallTilesData = DecompressChunk(Settings.SmallTilesChunk)
            Dim RawPxData As New MemoryStream
            Dim DataLen = CInt(16 * (Settings.GetBitsPerPixel / 2))

            SmallTilesData.Position = ID * DataLen

            Dim PxBuf(DataLen - 1) As Byte
            SmallTilesData.Read(PxBuf, 0, DataLen)
            SmallTilesData.Position = 0
            RawPxData.Write(PxBuf, 0, DataLen)

            RawPxData.Position = 0
            Dim Bmp = GetLowColorBitmap(GetPixelData(RawPxData, Settings.GetBitsPerPixel, False, 8, 8, Settings.GetRequiresPlaneShuffle), Settings.Adapter, Settings.GetRequiresPlaneShuffle, False)
            SmallTiles.Add(ID, Bmp)

            Return Bmp
        End Get
        Set(value As LowColorBitmap)
            If SmallTiles.ContainsKey(ID) Then
                SmallTiles(ID) = value
            Else
                SmallTiles.Add(ID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Slices masked tiles the same way: 10 * bpp bytes per tile when planes are shuffled and 16 *
    ''' bpp otherwise, matching the sizes ToFiles writes at.
    ''' </summary>
    Public Property SmallMaskTile(ID As Integer) As LowColorBitmap
        Get
            If SmallMaskTiles.ContainsKey(ID) Then Return SmallMaskTiles(ID)
            Dim SmallMaskTilesData = DecompressChunk(Settings.SmallMaskTilesChunk)

            Dim RawPxData As New MemoryStream
            Dim DataLen = CInt(If(Settings.GetRequiresPlaneShuffle, 20 * (Settings.GetBitsPerPixel / 2), 16 * Settings.GetBitsPerPixel))

            SmallMaskTilesData.Position = CInt(ID * DataLen)

            Dim PxBuf(DataLen - 1) As Byte

            SmallMaskTilesData.Read(PxBuf, 0, DataLen)
            SmallMaskTilesData.Position = 0
            RawPxData.Write(PxBuf, 0, DataLen)

            RawPxData.Position = 0


            Dim Bmp = GetLowColorBitmap(GetPixelData(RawPxData, Settings.GetBitsPerPixel, True, 8, 8, Settings.GetRequiresPlaneShuffle), Settings.Adapter, Settings.GetRequiresPlaneShuffle, True)

            SmallMaskTiles.Add(ID, Bmp)
            RawPxData.Dispose()

            Return Bmp
        End Get
        Set(value As LowColorBitmap)
            If SmallMaskTiles.ContainsKey(ID) Then
                SmallMaskTiles(ID) = value
            Else
                SmallMaskTiles.Add(ID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the height, 256 glyph offsets and 256 widths; an offset of 0 means the character has
    ''' no glyph.
    ''' </summary>
    Public Property Font(Chunk As Integer) As NextGenFont
        Get
            If Fonts.ContainsKey(Chunk) Then Return Fonts(Chunk)
            Dim DecompressedFntData = DecompressChunk(Chunk)
            Dim FHeight = ReadUShort(DecompressedFntData)
            Dim CharPointers(255) As UShort, CharWidths(255) As UShort
            For I = 0 To 255
                CharPointers(I) = ReadUShort(DecompressedFntData)
            Next
            For I = 0 To 255
                CharWidths(I) = ReadByte(DecompressedFntData)
            Next

            Dim ResultFont As New NextGenFont(FHeight)
            Dim CGA = Settings.Adapter = NextGenGraphicsColorAdapter.CGA
            Dim Bits = If(CGA, 2, 1)
            Dim ColorType As NextGenGraphicsColorAdapter = If(CGA, NextGenGraphicsColorAdapter.CGA, NextGenGraphicsColorAdapter.MCGA)

            For I = 0 To 255
                If CharPointers(I) = 0 Then Continue For
                ' Stored rows are padded to whole bytes, so a 5-pixel width reads 8 pixels' worth:
                ' a 5 x 8 glyph takes 8 bytes, or 16 on CGA at 2 bits per pixel.
                Dim CharWidth As UShort = MultipleRoundUp(CharWidths(I), 8)

                Dim RawFData As New MemoryStream
                DecompressedFntData.Position = CharPointers(I)
                Dim GlyphByteLength As Double = CharWidth / 8 * FHeight
                If CGA Then GlyphByteLength *= 2

                Dim RawData(GlyphByteLength - 1) As Byte
                DecompressedFntData.Read(RawData, 0, RawData.Length)
                RawFData.Write(RawData, 0, RawData.Length)
                RawFData.Position = 0

                ' Decoding uses the true width; the bit buffer resets on each row, so the padding
                ' bits are skipped.
                Dim Ch = GetLowColorBitmap(GetPixelData(RawFData, Bits, False, CharWidths(I), FHeight, False), ColorType, False, False)

                ResultFont.Characters.Add(I, Ch)
                RawFData.Dispose()
            Next
            Fonts.Add(Chunk, ResultFont)
            Return ResultFont
        End Get
        Set(value As NextGenFont)
            If Fonts.ContainsKey(Chunk) Then
                Fonts(Chunk) = value
            Else
                Fonts.Add(Chunk, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the whole chunk as one string and rewinds the cached stream.
    ''' </summary>
    Public Property Text(Chunk As Integer) As String
        Get
            If Texts.ContainsKey(Chunk) Then Return Texts(Chunk)
            Dim TextData = DecompressChunk(Chunk)
            Dim Txt = ReadString(TextData, CType(TextData.Length, UInteger))
            TextData.Position = 0
            Texts.Add(Chunk, Txt)
            Return Txt
        End Get
        Set(value As String)
            If Texts.ContainsKey(Chunk) Then
                Texts(Chunk) = value
            Else
                Texts.Add(Chunk, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The returned array is the cached one, so changes made to it are written by ToFiles even
    ''' without calling the setter.
    ''' </summary>
    Public Property RawData(Chunk As Integer) As Byte()
        Get
            If MiscData.ContainsKey(Chunk) Then Return MiscData(Chunk)
            Dim Decompressed = DecompressChunk(Chunk)
            Dim ChunkBuffer(Decompressed.Length - 1) As Byte
            Decompressed.Read(ChunkBuffer, 0, ChunkBuffer.Length)
            Decompressed.Position = 0
            MiscData.Add(Chunk, ChunkBuffer)
            Return ChunkBuffer
        End Get
        Set(value As Byte())
            If MiscData.ContainsKey(Chunk) Then
                MiscData(Chunk) = value
            Else
                MiscData.Add(Chunk, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the plain stream for a chunk, decoding it with the loaded tree and stored length on
    ''' first use. The decoded stream replaces the compressed entry, so from then on ToFiles writes
    ''' that chunk uncompressed. Unknown ids give Nothing. Callers share the returned stream, so
    ''' each rewinds it after use.
    ''' </summary>
    Private Function DecompressChunk(ChunkId As Integer) As MemoryStream
        If RawChunks.ContainsKey(ChunkId) Then
            Return RawChunks(ChunkId)
        ElseIf Not RawCompChunks.ContainsKey(ChunkId) OrElse RawCompChunks(ChunkId) Is Nothing Then
            Return Nothing
        Else
            Dim DecompressedStr As New MemoryStream
            Compression.DecompressHuffman(RawCompChunks(ChunkId).Item1, DecompressDict, RawCompChunks(ChunkId).Item2, DecompressedStr, True)
            DecompressedStr.Position = 0
            RawChunks.Add(ChunkId, DecompressedStr)
            RawCompChunks(ChunkId).Item1.Dispose()
            RawCompChunks.Remove(ChunkId)
            Return DecompressedStr
        End If
    End Function

    ''' <summary>
    ''' Decodes pixel indices into a [Width, Height] array. With shuffled planes, each plane is
    ''' stored whole, row by row, at Width \ 8 bytes per row with the leftmost pixel in the high
    ''' bit; plane n adds 2 ^ n, and a mask adds one more plane. Otherwise pixels are packed
    ''' ColorPlanes bits each, high bits first, and every row starts on a byte. A masked image then
    ''' has two such passes, the second shifted up by ColorPlanes bits.
    ''' </summary>
    Private Shared Function GetPixelData(Data As MemoryStream, ColorPlanes As Integer, Masked As Boolean, Width As Integer, Height As Integer, ShufflePlanes As Boolean) As Integer(,)
        Dim DuplicatedPlanes = ColorPlanes
        Dim RawColors(Width - 1, Height - 1) As Integer

        If ShufflePlanes Then
            If Masked Then DuplicatedPlanes += 1
            For CP = 0 To DuplicatedPlanes - 1
                For Y = 0 To Height - 1
                    For B = 0 To (Width \ 8) - 1
                        Dim WorkByte = Data.ReadByte
                        For I = 7 To 0 Step -1
                            If WorkByte >= 2 ^ I Then
                                WorkByte -= 2 ^ I
                                RawColors(B * 8 + (7 - I), Y) += 2 ^ CP
                            End If
                        Next
                    Next
                Next
            Next
        Else
            For CP = 0 To If(Masked, 1, 0)
                For Y = 0 To Height - 1
                    Dim Available As Integer = 0, BitBuffer As Integer = 0
                    For X = 0 To Width - 1
                        While Available < DuplicatedPlanes
                            BitBuffer <<= 8
                            BitBuffer += Data.ReadByte
                            Available += 8
                        End While
                        RawColors(X, Y) += (BitBuffer >> (Available - DuplicatedPlanes)) << (DuplicatedPlanes * CP)
                        Available -= DuplicatedPlanes
                        BitBuffer = BitBuffer Mod (2 ^ Available)
                    Next
                Next
            Next
        End If
        ' Leaves the stream rewound for the next reader of the same cached chunk.
        Data.Position = 0
        Return RawColors
    End Function

    ''' <summary>
    ''' Splits each value into color and transparency. With a mask, the low D bits hold the mask (1
    ''' bit when shuffled, bpp bits otherwise), and any set bit makes the pixel transparent: at 4
    ''' bits unshuffled, 95 gives color 5, transparent.
    ''' </summary>
    Private Shared Function GetLowColorBitmap(RawColors As Integer(,), Adapter As NextGenGraphicsColorAdapter, PlaneShuffle As Boolean, Mask As Boolean) As LowColorBitmap
        Dim Bmp As New LowColorBitmap(RawColors.GetLength(0), RawColors.GetLength(1), Adapter)
        Dim D As Integer = If(Mask = True, If(PlaneShuffle, 1, NextGenGraphicsChunkSettings.GetBitsPerPixel(Adapter)), 0)

        For Y = 0 To Bmp.Height - 1
            For X = 0 To Bmp.Width - 1
                Bmp(X, Y) = CByte(RawColors(X, Y) >> D)
                If Mask Then Bmp.Transparent(X, Y) = RawColors(X, Y) Mod (2 ^ D) > 0
            Next
        Next

        Return Bmp
    End Function

    ''' <summary>
    ''' Reverses GetLowColorBitmap: with a mask, the color moves up by the mask width and a
    ''' transparent pixel fills the mask bits with ones. At 4 bits unshuffled, color 5 transparent
    ''' becomes 5 &lt;&lt; 4 + 15 = 95.
    ''' </summary>
    Private Shared Function BitmapToColors(Bitmap As LowColorBitmap, Adapter As NextGenGraphicsColorAdapter, DuplicateMask As Boolean, Mask As Boolean) As Byte(,)
        Dim Colors(Bitmap.Width - 1, Bitmap.Height - 1) As Byte
        Dim BitsOffset = If(DuplicateMask, NextGenGraphicsChunkSettings.GetBitsPerPixel(Adapter), 1)

        For X = 0 To Bitmap.Width - 1
            For Y = 0 To Bitmap.Height - 1
                Colors(X, Y) = Bitmap(X, Y)
                If Mask Then
                    Colors(X, Y) <<= (BitsOffset) And &H7
                    If Bitmap.Transparent(X, Y) Then Colors(X, Y) += (2 ^ BitsOffset) - 1
                End If
            Next
        Next

        Return Colors
    End Function

    ''' <summary>
    ''' Reverses GetPixelData. Shuffled output writes each plane whole at 8 pixels per byte. Packed
    ''' output writes (width * bpp + 7) \ 8 bytes per row, with the low mask bits in pass 0 and the
    ''' color bits in pass 1.
    ''' </summary>
    Private Shared Sub ColorsToBinary(Colors As Byte(,), ColorBpp As Integer, Masked As Boolean, PlaneShuffle As Boolean, Output As MemoryStream)
        If PlaneShuffle Then
            For PlaneId = 0 To If(Masked, ColorBpp + 1, ColorBpp) - 1
                Dim Base As Double = 2 ^ PlaneId
                For Y = 0 To Colors.GetLength(1) - 1
                    For BWrite = 0 To (Colors.GetLength(0) / 8) - 1
                        Dim Bfr As Byte = 0
                        For PlaneBit = 0 To 7
                            Bfr <<= 1
                            If Colors(BWrite * 8 + PlaneBit, Y) And Base Then Bfr += 1
                        Next
                        Output.WriteByte(Bfr)
                    Next
                Next
            Next
        Else
            For PlaneId = 0 To If(Masked, 1, 0)
                For Y = 0 To Colors.GetLength(1) - 1
                    For BWrite = 0 To (Colors.GetLength(0) * ColorBpp + 7) \ 8 - 1
                        Dim Bfr As Byte = 0
                        For PixelX = BWrite * (8 \ ColorBpp) To (BWrite + 1) * (8 \ ColorBpp) - 1
                            ' The shift runs before the bounds check, so pixels past the row end
                            ' become zero low bits: at width 5 and 2 bits, the second byte ends
                            ' with pixel 4 in its top two bits.
                            Bfr <<= ColorBpp And &H7
                            If PixelX >= Colors.GetLength(0) Then Continue For
                            If PlaneId = 1 Then
                                Bfr += CByte(Colors(PixelX, Y) >> (ColorBpp And &H7))
                            Else
                                Bfr += Colors(PixelX, Y) Mod (2 ^ ColorBpp)
                            End If
                        Next
                        Output.WriteByte(Bfr)
                    Next
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Two trees decode alike when they match in shape and in the value of every leaf; that is what
    ''' this recursion checks.
    ''' </summary>
    Private Shared Function CheckDictEqual(A As BinaryTreeNode(Of Byte), B As BinaryTreeNode(Of Byte)) As Boolean
        If A.HasValue <> B.HasValue Then
            Return False
        ElseIf A.HasValue Then
            Return A.Value = B.Value
        Else
            Return CheckDictEqual(A(BinaryTreeNode(Of Byte).ChildSide.Left), B(BinaryTreeNode(Of Byte).ChildSide.Left)) AndAlso
                   CheckDictEqual(A(BinaryTreeNode(Of Byte).ChildSide.Right), B(BinaryTreeNode(Of Byte).ChildSide.Right))
        End If
    End Function

    ''' <summary>
    ''' Writes a chunk as space-separated 8-digit binary bytes. Reading it decodes the chunk like
    ''' any getter, so afterwards ToFiles writes it uncompressed.
    ''' </summary>
    Public Sub WriteOutChunk(Chunk As Integer, Filename As String)
        Using TW As New StreamWriter(Filename, False)
            Dim Chk = DecompressChunk(Chunk)
            Chk.Position = 0
            While Chk.Position <> Chk.Length
                TW.Write(Convert.ToString(Chk.ReadByte, 2).PadLeft(8, "0"c) + " ")
            End While
            Chk.Position = 0
        End Using
    End Sub

End Class
