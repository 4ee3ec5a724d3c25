' Tester.Main runs in a folder of its own, and the current folder belongs to the whole process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test data made on the fly, and the comparisons the tests share.</summary>
Friend Module Samples
    ''' <summary>
    ''' Each call makes a new folder under the temp path, named from a GUID without hyphens, so
    ''' tests don't share output.
    ''' </summary>
    Function NewFolder() As String
        Dim Folder = IO.Path.Combine(IO.Path.GetTempPath(), "fmod-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' The same Count, Seed and Max always give the same bytes. Each value lies in 0 to Max - 1, so
    ''' Max must not exceed 256 for CByte, and a Count of 0 gives an empty array.
    ''' </summary>
    Function Bytes(Count As Integer, Seed As Integer, Optional Max As Integer = 256) As Byte()
        Dim R As New Random(Seed), Result(Count - 1) As Byte
        For I = 0 To Count - 1
            Result(I) = CByte(R.Next(Max))
        Next
        Return Result
    End Function

    Function Bitmap(Width As Integer, Height As Integer, Seed As Integer) As SixteenColorBitmap
        Dim Values = Bytes(Width * Height, Seed, 16), Bmp As New SixteenColorBitmap(Width, Height)
        For I = 0 To Values.Length - 1
            Bmp(I Mod Width, I \ Width) = Values(I)
        Next
        Return Bmp
    End Function

    Function MaskedBitmap(Width As Integer, Height As Integer, Seed As Integer) As MaskedSixteenColorBitmap
        ' Values run from 0 to 31: the value Mod 16 gives the color, and values above 15 mark the
        ' pixel masked, so 21 becomes color 5, masked.
        Dim Values = Bytes(Width * Height, Seed, 32), Bmp As New MaskedSixteenColorBitmap(Width, Height)
        For I = 0 To Values.Length - 1
            Bmp(I Mod Width, I \ Width) = Values(I) Mod 16
            Bmp.Masked(I Mod Width, I \ Width) = Values(I) > 15
        Next
        Return Bmp
    End Function

    Function LowColor(Width As Integer, Height As Integer, Adapter As NextGenGraphicsColorAdapter, Seed As Integer, Optional Masked As Boolean = False) As LowColorBitmap
        ' Colors is 2 raised to the bits per pixel, and the values run up to twice that. A value
        ' at or above Colors is transparent only when Masked is set, so with 4 colors a 6 gives
        ' color 2, transparent.
        Dim Colors = 1 << NextGenGraphicsChunkSettings.GetBitsPerPixel(Adapter)
        Dim Values = Bytes(Width * Height, Seed, Colors * 2), Bmp As New LowColorBitmap(Width, Height, Adapter)
        For I = 0 To Values.Length - 1
            Bmp(I Mod Width, I \ Width) = Values(I) Mod Colors
            Bmp.Transparent(I Mod Width, I \ Width) = Masked And Values(I) >= Colors
        Next
        Return Bmp
    End Function

    Sub AssertSame(Expected As SixteenColorBitmap, Actual As SixteenColorBitmap)
        Assert.Equal(Expected.Width, Actual.Width)
        Assert.Equal(Expected.Height, Actual.Height)
        ' Masks are compared only when Expected is a masked bitmap.
        Dim ExpectedMask = TryCast(Expected, MaskedSixteenColorBitmap), ActualMask = TryCast(Actual, MaskedSixteenColorBitmap)
        For Y = 0 To Expected.Height - 1
            For X = 0 To Expected.Width - 1
                Assert.Equal(Expected(X, Y), Actual(X, Y))
                If ExpectedMask IsNot Nothing Then Assert.Equal(ExpectedMask.Masked(X, Y), ActualMask.Masked(X, Y))
            Next
        Next
    End Sub

    Sub AssertSame(Expected As LowColorBitmap, Actual As LowColorBitmap)
        Assert.Equal(Expected.Width, Actual.Width)
        Assert.Equal(Expected.Height, Actual.Height)
        ' Transparency is compared at every pixel, whether or not the bitmap was made masked.
        For Y = 0 To Expected.Height - 1
            For X = 0 To Expected.Width - 1
                Assert.Equal(Expected(X, Y), Actual(X, Y))
                Assert.Equal(Expected.Transparent(X, Y), Actual.Transparent(X, Y))
            Next
        Next
    End Sub

    ''' <summary>Three levels of 5 x 3 tiles with every plane filled.</summary>
    Function Levels() As Dictionary(Of Byte, GalaxyLevel)
        Dim Result As New Dictionary(Of Byte, GalaxyLevel)
        For Each ID As Byte In {0, 1, 7}
            Dim Level As New GalaxyLevel(5, 3) With {.Name = "Level " & ID, .Sig = "SIG" & ID}
            Dim Values = Bytes(45, ID, 4)
            For I = 0 To 44
                ' A run of equal words in each row gives RLEW something to do; the RLEW flag and
                ' the high bytes that Carmack escapes are there too.
                Level.Data(I Mod 5, (I \ 5) Mod 3, I \ 15) = If(I Mod 5 < 3, 7UI, {&HABCDUI, &HA712UI, &HA8FFUI, 5UI}(Values(I)))
            Next
            Result.Add(ID, Level)
        Next
        Return Result
    End Function

    Sub AssertSameLevels(Expected As Dictionary(Of Byte, GalaxyLevel), Actual As Dictionary(Of Byte, GalaxyLevel))
        ' Keys are sorted before comparing, so insertion order does not matter, and then each
        ' level's name and data are compared.
        Assert.Equal(Expected.Keys.OrderBy(Function(K) K), Actual.Keys.OrderBy(Function(K) K))
        For Each ID In Expected.Keys
            Assert.Equal(Expected(ID).Name, Actual(ID).Name)
            Assert.Equal(Expected(ID).Data, Actual(ID).Data)
        Next
    End Sub

    Function Tiles(BackCount As Integer, ForeCount As Integer) As GalaxyTiles
        Dim Result As New GalaxyTiles(BackCount, ForeCount)
        Dim Values = Bytes(BackCount + ForeCount, 3, 128)
        For I = 0 To BackCount - 1
            Result.BackTiles(I).AnimTime = Values(I)
            ' Values are 0 to 127, so subtracting 64 keeps the offset within -64 to 63.
            Result.BackTiles(I).AnimOffset = CSByte(Values(I) - 64)
        Next
        For I = 0 To ForeCount - 1
            With Result.ForeTiles(I)
                .Top = If(I Mod 2 = 0, GalaxyTileTop.Flat, GalaxyTileTop.K5Fuse)
                .Right = GalaxyTileSide.Block
                .Bottom = GalaxyTileBottom.SlopeTopBot
                .Left = CType(I Mod 2, GalaxyTileSide)
                .AnimOffset = CSByte(-I)
                .AnimTime = Values(BackCount + I)
                .Special = CType(I, GalaxyTileProps)
                ' Every third fore tile, starting at 0, is in the foreground.
                .IsForeground = I Mod 3 = 0
            End With
        Next
        Return Result
    End Function

    Sub AssertSameTiles(Expected As GalaxyTiles, Actual As GalaxyTiles)
        Assert.Equal(Expected.BackTiles.Select(Function(T) (T.AnimTime, T.AnimOffset)), Actual.BackTiles.Select(Function(T) (T.AnimTime, T.AnimOffset)))
        Assert.Equal(Expected.ForeTiles.Select(Function(T) (T.Top, T.Right, T.Bottom, T.Left, T.AnimOffset, T.AnimTime, T.Special, T.IsForeground)),
                     Actual.ForeTiles.Select(Function(T) (T.Top, T.Right, T.Bottom, T.Left, T.AnimOffset, T.AnimTime, T.Special, T.IsForeground)))
    End Sub
End Module
