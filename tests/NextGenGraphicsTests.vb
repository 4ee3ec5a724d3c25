''' <summary>
''' Tests a NextGen graphics archive by filling an empty in-memory archive with one item of each
''' kind and reloading it through Resaved. Settings fixes which chunk numbers hold pictures, masked
''' pictures, sprites, small tiles, tiles and masked tiles, so each item lands in a chunk of the
''' matching kind. The round trip is checked twice: once on the loaded items, and once after a
''' second save straight from loading. Further tests check the binary dump of a chunk and that a
''' header pointing beyond the graphics data is rejected.
''' </summary>
Public Class NextGenGraphicsTests
    Private Shared Function Settings(Adapter As NextGenGraphicsColorAdapter) As NextGenGraphicsChunkSettings
        Dim Result As New NextGenGraphicsChunkSettings With {.Adapter = Adapter, .PictStart = 3, .PictEnd = 4, .MaskPictStart = 5, .SpriteStart = 6,
            .SmallTilesChunk = 8, .SmallMaskTilesChunk = 9, .TileStart = 10, .TileEnd = 10, .MaskTileStart = 11, .MaskTileEnd = 11}
        ' Both lengths scale with the adapter's bits per pixel. At 2 bits per pixel, small tiles
        ' get 2*8*2 = 32. Masked small tiles get 2*16*2 = 64, or 2*10*2 = 40 when plane shuffling
        ' is required.
        Result.SmallTilesLength = CUInt(2 * 8 * Result.GetBitsPerPixel)
        Result.SmallMaskTilesLength = CUInt(2 * If(Result.GetRequiresPlaneShuffle, 10, 16) * Result.GetBitsPerPixel)
        Return Result
    End Function

    ''' <summary>A header, a dictionary and the three table chunks, each empty.</summary>
    Private Shared Function EmptyArchive(Adapter As NextGenGraphicsColorAdapter) As NextGenGraphics
        Dim Head As New IO.MemoryStream({0, 0, 0, 4, 0, 0, 8, 0, 0, 12, 0, 0}), Dict As New IO.MemoryStream
        Compression.WriteHuffmanTree(Dict, GalaxyGraphics.RecommendedRecompressDict)
        ' Rewound after writing, otherwise FromFiles would start reading at the end of the tree.
        Dict.Position = 0
        Return NextGenGraphics.FromFiles(New IO.MemoryStream(New Byte(11) {}), Head, Dict, Settings(Adapter))
    End Function

    ''' <summary>
    ''' Round-trips an archive through in-memory files with the same settings, and each stream is
    ''' rewound after ToFiles so loading starts at its beginning.
    ''' </summary>
    Private Shared Function Resaved(Graphics As NextGenGraphics) As NextGenGraphics
        Dim Graph As New IO.MemoryStream, Head As New IO.MemoryStream, Dict As New IO.MemoryStream
        Graphics.ToFiles(Graph, Head, Dict)
        For Each Stream In {Graph, Head, Dict}
            Stream.Position = 0
        Next
        Return NextGenGraphics.FromFiles(Graph, Head, Dict, Graphics.Settings)
    End Function

    <Theory>
    <InlineData(NextGenGraphicsColorAdapter.EGA)>
    <InlineData(NextGenGraphicsColorAdapter.CGA)>
    Public Sub SetItemsComeBackAfterToFiles(Adapter As NextGenGraphicsColorAdapter)
        Dim Saved = EmptyArchive(Adapter)
        ' Picture and sprite widths are multiples of this unit. At 2 bits per pixel Unit is 4, so
        ' Picture 3 is 8 x 4 and Picture 5 is 4 x 3.
        Dim Unit = 2 * Saved.Settings.GetBitsPerPixel
        Saved.Picture(3) = LowColor(2 * Unit, 4, Adapter, 1)
        ' Chunk 5 is MaskPictStart, so this picture carries transparency.
        Saved.Picture(5) = LowColor(Unit, 3, Adapter, 2, True)
        Saved(6) = New NextGenSprite With {.HChunks = 2, .VSize = 3, .HOffset = 4, .VOffset = 5, .Bound = Rectangle.FromLTRB(1, 0, 7, 2),
                                          .Shifts = NextGenSpriteShifts.Smooth, .Image = LowColor(2 * Unit, 3, Adapter, 3, True)}
        ' CGA archives keep CGA font pixels, while other adapters draw their fonts with the Mono
        ' adapter.
        Dim FontAdapter = If(Adapter = NextGenGraphicsColorAdapter.CGA, Adapter, NextGenGraphicsColorAdapter.Mono)
        Dim Font As New NextGenFont(5)
        Font.Characters.Add(65, LowColor(5, 5, FontAdapter, 4))
        Font.Characters.Add(66, LowColor(11, 5, FontAdapter, 5))
        Saved.Font(7) = Font
        Saved.SmallTile(0) = LowColor(8, 8, Adapter, 6)
        Saved.SmallTile(1) = LowColor(8, 8, Adapter, 7)
        Saved.SmallMaskTile(1) = LowColor(8, 8, Adapter, 8, True)
        Saved.Tile(10) = LowColor(16, 16, Adapter, 9)
        ' In Settings, chunk 10 is the only plain tile and chunk 11 the only masked tile.
        Saved.Tile(11) = LowColor(16, 16, Adapter, 10, True)
        ' Chunks 12 and 13 lie outside every range in Settings, and they hold text and raw bytes.
        Saved.Text(12) = "Hello"
        Saved.RawData(13) = {CByte(1), 0, 255}

        Dim Loaded = Resaved(Saved)
        ' Saved again straight after loading, the chunks still held compressed are written as read.
        Dim Untouched = Resaved(Resaved(Saved))
        Assert.Equal("Hello", Untouched.Text(12))
        AssertSame(Saved.Tile(10), Untouched.Tile(10))
        AssertSame(Saved.Picture(3), Loaded.Picture(3))
        AssertSame(Saved.Picture(5), Loaded.Picture(5))
        Assert.Equal((2US, 3US, 4US, 5US, Rectangle.FromLTRB(1, 0, 7, 2), NextGenSpriteShifts.Smooth),
                     (Loaded(6).HChunks, Loaded(6).VSize, Loaded(6).HOffset, Loaded(6).VOffset, Loaded(6).Bound, Loaded(6).Shifts))
        AssertSame(Saved(6).Image, Loaded(6).Image)
        Assert.Equal(5US, Loaded.Font(7).Height)
        Assert.Equal({65, 66}, Loaded.Font(7).Characters.Keys)
        AssertSame(Font.Characters(65), Loaded.Font(7).Characters(65))
        AssertSame(Font.Characters(66), Loaded.Font(7).Characters(66))
        AssertSame(Saved.SmallTile(0), Loaded.SmallTile(0))
        AssertSame(Saved.SmallTile(1), Loaded.SmallTile(1))
        AssertSame(Saved.SmallMaskTile(1), Loaded.SmallMaskTile(1))
        AssertSame(Saved.Tile(10), Loaded.Tile(10))
        AssertSame(Saved.Tile(11), Loaded.Tile(11))
        Assert.Equal("Hello", Loaded.Text(12))
        Assert.Equal({CByte(1), 0, 255}, Loaded.RawData(13))
    End Sub

    <Fact>
    Public Sub WriteOutChunkDumpsTheWholeChunkAfterItWasRead()
        Dim Saved = EmptyArchive(NextGenGraphicsColorAdapter.EGA)
        Saved.Text(12) = "Hi"
        Dim Loaded = Resaved(Saved)
        Assert.Equal("Hi", Loaded.Text(12))
        Dim Dump = IO.Path.Combine(NewFolder(), "chunk12.txt")
        Loaded.WriteOutChunk(12, Dump)
        ' Each byte is written as eight binary digits followed by a space: 'H' is 72 = 01001000
        ' and 'i' is 105 = 01101001.
        Assert.Equal("01001000 01101001 ", IO.File.ReadAllText(Dump))
        ' And the chunk reads whole after the dump.
        Assert.Equal({CByte(72), 105}, Loaded.RawData(12))
    End Sub

    <Fact>
    Public Sub AChunkPastTheEndOfTheGraphicsThrows()
        Dim Dict As New IO.MemoryStream
        Compression.WriteHuffmanTree(Dict, GalaxyGraphics.RecommendedRecompressDict)
        Dict.Position = 0
        ' The header places a chunk beyond the eight zero bytes of graphics data, so loading must
        ' fail with InvalidDataException.
        Assert.Throws(Of IO.InvalidDataException)(Function() NextGenGraphics.FromFiles(New IO.MemoryStream(New Byte(7) {}), New IO.MemoryStream({0, 0, 0, 40, 0, 0}), Dict, Settings(NextGenGraphicsColorAdapter.EGA)))
    End Sub
End Class
