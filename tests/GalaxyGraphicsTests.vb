''' <summary>
''' Builds GalaxyGraphics archives with items of every kind, writes them with ToFiles, reads them
''' with FromFiles and compares them item by item. Further tests cover absent chunks, repeated
''' saving, BMP export and font conversion. Sample fills an archive from seeded helpers according to
''' the episode's settings. AssertSameGraphics walks each item list of the two archives in pairs.
''' </summary>
Public Class GalaxyGraphicsTests
    Private ReadOnly Folder As String = NewFolder()

    Private Function PathOf(Name As String) As String
        Return IO.Path.Combine(Folder, Name)
    End Function

    ''' <summary>
    ''' Character 65 is given width 0 and character 66 has its data set to Nothing afterwards.
    ''' GalaxyFontToBitmapsGivesACharacterEach expects no bitmap for either.
    ''' </summary>
    Friend Shared Function Font(Seed As Integer) As GalaxyFont
        Dim Widths = Bytes(256, Seed, 12)
        Widths(65) = 0
        Dim Result As New GalaxyFont(Widths, 5)
        For CharID = 0 To 255
            ' One value per pixel: the width times 5 rows, matching the height of 5 passed to
            ' GalaxyFont.
            Dim Bits = Bytes(Widths(CharID) * 5, Seed + CharID, 2)
            For I = 0 To Bits.Length - 1
                ' Fills the character row by row. With width 3, I = 4 goes to X 1, Y 1.
                Result.CharacterData(CharID)(I Mod Widths(CharID), I \ Widths(CharID)) = Bits(I)
            Next
        Next
        Result.CharacterData(66) = Nothing
        Return Result
    End Function

    ''' <summary>
    ''' 80 columns by 2 rows, 160 cells. The text repeats, the background cycles 0–7, and 15 - I Mod
    ''' 16 runs the foreground from 15 down to 0.
    ''' </summary>
    Private Shared Function Screen(Text As String) As GalaxyB800
        Dim Result As New GalaxyB800(80, 2)
        For I = 0 To 159
            Result.Data(I Mod 80, I \ 80) = New GalaxyB800.GalaxyB800Char With {.Character = Text(I Mod Text.Length), .BackColor = CByte(I Mod 8), .ForeColor = CByte(15 - I Mod 16)}
        Next
        Return Result
    End Function

    ''' <summary>A few items of every kind that the episode's settings have room for.</summary>
    Friend Shared Function Sample(Settings As GalaxyGraphicsChunkSettings) As GalaxyGraphics
        Dim G As New GalaxyGraphics(Settings)
        G.Fonts.Add(Font(1))
        ' Two pictures of different sizes, 16 by 3 and 8 by 5. The absent-chunk test relies on the
        ' first being 16 by 3.
        G.Pictures.AddRange({Bitmap(16, 3, 2), Bitmap(8, 5, 3)})
        G.MaskPictures.Add(MaskedBitmap(24, 2, 4))
        For Seed = 5 To 6
            ' VOffset and the bottom of Bound follow the seed, so the two sprites differ in their
            ' fields as well as their images.
            G.Sprites.Add(New GalaxySprite With {.HChunks = 2, .VSize = 3, .HOffset = 1, .VOffset = CUShort(Seed), .Bound = Rectangle.FromLTRB(1, 2, 14, Seed), .Flags = 9, .Image = MaskedBitmap(16, 3, Seed)})
        Next
        For Seed = 7 To 8
            ' Two of each tile kind: 8-pixel small tiles and 16-pixel tiles, both plain and
            ' masked.
            G.SmallTiles.Add(Bitmap(8, 8, Seed))
            G.MaskSmallTiles.Add(MaskedBitmap(8, 8, Seed))
            G.Tiles.Add(Bitmap(16, 16, Seed))
            G.MaskTiles.Add(MaskedBitmap(16, 16, Seed))
        Next
        ' Screens, terminators, texts, demos and unknown chunks are added only when the settings
        ' give an ExitText chunk.
        If Settings.ExitText > 0 Then
            G.ExitB800 = Screen("Thanks for playing! ")
            ' Chr(219) puts a character code above 127 on the screen.
            G.NoMemB800 = Screen("Out of memory" & Chr(219))
            ' Rows that end in a set pixel, in a clear one, and a row with no set pixel.
            Dim Terminator As New GalaxyTerminator(6, 3)
            ' Pixel Mod 6 and Pixel \ 6 give the position. 0, 1 and 5 fall in row 0, so it ends on
            ' a set pixel at X 5. 7, 8 and 9 fall at X 1–3 of row 1, so that row ends clear. Row 2
            ' gets none.
            For Each Pixel In {0, 1, 5, 7, 8, 9}
                Terminator.Data(Pixel Mod 6, Pixel \ 6) = 1
            Next
            G.Terminators.Add(Terminator)
            G.TextFiles.AddRange({"Help page" & vbLf & "two", "~"})
            G.Demos.Add(New IO.MemoryStream({CByte(1), 2, 3}))
            ' Unknown chunks of one and two bytes, one of them containing a zero.
            G.Unknown.AddRange({New IO.MemoryStream({CByte(255)}), New IO.MemoryStream({CByte(254), 0})})
        End If
        Return G
    End Function

    ''' <summary>
    ''' Forwards to ToFiles. Explicit is False unless given.
    ''' </summary>
    Friend Shared Sub SaveArchive(Graphics As GalaxyGraphics, Head As String, Dict As String, Graph As String, Optional Explicit As Boolean = False)
        Graphics.ToFiles(Head, Dict, Graph, Explicit)
    End Sub

    ''' <summary>
    ''' Compares the row count, then the character and both colours of every cell in all 80 columns.
    ''' </summary>
    Private Shared Sub AssertSameScreens(Expected As GalaxyB800, Actual As GalaxyB800)
        Assert.Equal(Expected.VSize, Actual.VSize)
        For Y = 0 To Expected.VSize - 1
            For X = 0 To 79
                Assert.Equal((Expected.Data(X, Y).Character, Expected.Data(X, Y).BackColor, Expected.Data(X, Y).ForeColor),
                             (Actual.Data(X, Y).Character, Actual.Data(X, Y).BackColor, Actual.Data(X, Y).ForeColor))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fonts are compared by sizes and pixel data. Then each image list is compared in pairs, then
    ''' the sprite fields, screens, terminators, texts, demos and unknown chunks.
    ''' </summary>
    Private Shared Sub AssertSameGraphics(Expected As GalaxyGraphics, Actual As GalaxyGraphics)
        Assert.Equal(Expected.Fonts.Count, Actual.Fonts.Count)
        For F = 0 To Expected.Fonts.Count - 1
            Assert.Equal(Expected.Fonts(F).VSize, Actual.Fonts(F).VSize)
            Assert.Equal(Expected.Fonts(F).HSize, Actual.Fonts(F).HSize)
            Assert.Equal(Expected.Fonts(F).CharacterData, Actual.Fonts(F).CharacterData)
        Next
        ' Masked lists and sprite images are cast to SixteenColorBitmap so all seven pairs share
        ' one tuple type and one loop.
        For Each Pair In {(Expected.Pictures, Actual.Pictures), (Expected.SmallTiles, Actual.SmallTiles), (Expected.Tiles, Actual.Tiles),
                          (Expected.MaskPictures.Cast(Of SixteenColorBitmap).ToList, Actual.MaskPictures.Cast(Of SixteenColorBitmap).ToList),
                          (Expected.MaskSmallTiles.Cast(Of SixteenColorBitmap).ToList, Actual.MaskSmallTiles.Cast(Of SixteenColorBitmap).ToList),
                          (Expected.MaskTiles.Cast(Of SixteenColorBitmap).ToList, Actual.MaskTiles.Cast(Of SixteenColorBitmap).ToList),
                          (Expected.Sprites.Select(Function(S) CType(S.Image, SixteenColorBitmap)).ToList, Actual.Sprites.Select(Function(S) CType(S.Image, SixteenColorBitmap)).ToList)}
            Assert.Equal(Pair.Item1.Count, Pair.Item2.Count)
            For I = 0 To Pair.Item1.Count - 1
                AssertSame(Pair.Item1(I), Pair.Item2(I))
            Next
        Next
        Assert.Equal(Expected.Sprites.Select(Function(S) (S.HChunks, S.VSize, S.HOffset, S.VOffset, S.Bound, S.Flags)),
                     Actual.Sprites.Select(Function(S) (S.HChunks, S.VSize, S.HOffset, S.VOffset, S.Bound, S.Flags)))
        ' The screens are compared only when the sample set them, since Sample leaves them Nothing
        ' without an ExitText chunk.
        If Expected.ExitB800 IsNot Nothing Then AssertSameScreens(Expected.ExitB800, Actual.ExitB800)
        If Expected.NoMemB800 IsNot Nothing Then AssertSameScreens(Expected.NoMemB800, Actual.NoMemB800)
        Assert.Equal(Expected.Terminators.Select(Function(T) T.Data), Actual.Terminators.Select(Function(T) T.Data))
        Assert.Equal(Expected.TextFiles, Actual.TextFiles)
        Assert.Equal(Expected.Demos.Select(Function(D) D.ToArray), Actual.Demos.Select(Function(D) D.ToArray))
        Assert.Equal(Expected.Unknown.Select(Function(D) D.ToArray), Actual.Unknown.Select(Function(D) D.ToArray))
    End Sub

    <Theory>
    <InlineData(GalaxyGraphics.Episode.SecretOfOracle, False)>
    <InlineData(GalaxyGraphics.Episode.SecretOfOracle, True)>
    <InlineData(GalaxyGraphics.Episode.KeenDreams, False)>
    Public Sub ToFilesThenFromFilesGivesBackEveryItem(Episode As GalaxyGraphics.Episode, ExplicitCompress As Boolean)
        ' The same episode settings lay out the chunks for both saving and loading.
        Dim Saved = Sample(GalaxyGraphics.EpisodeSettings(Episode))
        Saved.ToFiles(PathOf("EGAHEAD"), PathOf("EGADICT"), PathOf("EGAGRAPH"), ExplicitCompress)
        AssertSameGraphics(Saved, GalaxyGraphics.FromFiles(PathOf("EGAHEAD"), PathOf("EGADICT"), PathOf("EGAGRAPH"), GalaxyGraphics.EpisodeSettings(Episode)))
    End Sub

    <Fact>
    Public Sub AbsentChunksBeforeTheLastOfTheirRangeLoadAsBlankItems()
        Dim Settings = GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.KeenDreams)
        Dim Saved = Sample(Settings)
        Saved.ToFiles(PathOf("EGAHEAD"), PathOf("EGADICT"), PathOf("EGAGRAPH"))
        ' Mark the first picture, the first masked tile and the last tile absent: 4-byte entries.
        Dim Head = IO.File.ReadAllBytes(PathOf("EGAHEAD"))
        ' Each entry is 4 bytes, so chunk N's entry is at bytes N*4 to N*4+3. For chunk 10 that is
        ' bytes 40–43. Setting all four bytes to 255 marks the chunk absent. TileStart + 1 is the
        ' second and last sample tile.
        For Each Chunk In {Settings.PicsStart, Settings.MaskTileStart, Settings.TileStart + 1}
            For I = 0 To 3
                Head(Chunk * 4 + I) = 255
            Next
        Next
        IO.File.WriteAllBytes(PathOf("EGAHEAD"), Head)

        Dim Loaded = GalaxyGraphics.FromFiles(PathOf("EGAHEAD"), PathOf("EGADICT"), PathOf("EGAGRAPH"), Settings)
        ' The absent first picture still loads, blank: the 16-by-3 size with every pixel 0.
        AssertSame(New SixteenColorBitmap(16, 3), Loaded.Pictures(0))
        AssertSame(Saved.Pictures(1), Loaded.Pictures(1))
        ' A blank masked tile has all 256 mask bits set, 16 by 16.
        Dim Blank As New MaskedSixteenColorBitmap(16, 16)
        For I = 0 To 255
            Blank.Masked(I Mod 16, I \ 16) = True
        Next
        AssertSame(Blank, Loaded.MaskTiles(0))
        AssertSame(Saved.MaskTiles(1), Loaded.MaskTiles(1))
        ' The absent tile was the last of its range, so it is dropped rather than loaded blank,
        ' leaving one tile.
        Assert.Equal(1, Loaded.Tiles.Count)
    End Sub

    <Fact>
    Public Sub ToFilesTwiceOnOneObject()
        Dim Saved = Sample(GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.SecretOfOracle))
        Saved.ToFiles(PathOf("EGAHEAD"), PathOf("EGADICT"), PathOf("EGAGRAPH"))
        Dim First = IO.File.ReadAllBytes(PathOf("EGAGRAPH"))
        Saved.ToFiles(PathOf("EGAHEAD"), PathOf("EGADICT"), PathOf("EGAGRAPH"))
        Assert.Equal(First, IO.File.ReadAllBytes(PathOf("EGAGRAPH")))
    End Sub

    <Fact>
    Public Sub SixteenColorBitmapToFileWritesABmpInTheEgaColours()
        Dim Image As New SixteenColorBitmap(3, 2)
        ' Colour 6 is palette entry AA5500, checked at (1,0). Colour 15 is white, and unset pixels
        ' stay 0, black.
        Image(1, 0) = 6
        Image(2, 1) = 15
        Image.ToFile(PathOf("image.bmp"))
        Using Saved As New Bitmap(PathOf("image.bmp"))
            Assert.Equal(New Size(3, 2), Saved.Size)
            Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb, Saved.GetPixel(0, 0).ToArgb)
            Assert.Equal(Color.FromArgb(&HAA, &H55, 0).ToArgb, Saved.GetPixel(1, 0).ToArgb)
            Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb, Saved.GetPixel(2, 1).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub GalaxyFontToBitmapsGivesACharacterEach()
        Dim Source = Font(3)
        ' One entry per character code 0–255. Character 65 (width 0) and character 66 (no data)
        ' map to Nothing.
        Dim Bitmaps = Source.ToBitmaps
        Assert.Equal(256, Bitmaps.Count)
        Assert.Null(Bitmaps(65))
        Assert.Null(Bitmaps(66))
        ' Takes the first character wider than 3, so the comparison covers several columns.
        Dim Character = Array.FindIndex(Source.HSize, Function(W) W > 3)
        Assert.Equal(Source.HSize(Character), Bitmaps(Character).Width)
        Assert.Equal(5, Bitmaps(Character).Height)
        For Y = 0 To 4
            For X = 0 To Source.HSize(Character) - 1
                ' A bit of 1 must become colour 15 and any other value colour 0.
                Assert.Equal(If(Source.CharacterData(Character)(X, Y) = 1, 15, 0), CInt(Bitmaps(Character)(X, Y)))
            Next
        Next
    End Sub
End Class
