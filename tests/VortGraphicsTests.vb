''' <summary>
''' Saves a VortGraphics holding two font bitmaps, a tile, two named unmasked images and two named
''' masked sprites to head, latch and sprite files. It does this at compression levels 0 and 3,
''' loads them back, and checks counts, names, bounds and pixels.
''' </summary>
Public Class VortGraphicsTests
    <Theory>
    <InlineData(0)>
    <InlineData(3)>
    Public Sub ToFilesThenFromFilesGivesBackEveryItem(CompressionLevel As Byte)
        Dim Saved As New VortGraphics
        Saved.Font.AddRange({Bitmap(8, 8, 1), Bitmap(8, 8, 2)})
        Saved.Tiles.Add(Bitmap(16, 16, 3))
        Saved.Unmasked.AddRange({New VortImage With {.Image = Bitmap(24, 3, 4), .Name = "TITLE"}, New VortImage With {.Image = Bitmap(8, 2, 5), .Name = "LOGO"}})
        Saved.Sprites.AddRange({New VortSprite With {.Image = MaskedBitmap(24, 10, 6), .Bound = Rectangle.FromLTRB(1, 2, 20, 9), .Name = "KEENSTAND"},
                                New VortSprite With {.Image = MaskedBitmap(8, 3, 7), .Bound = Rectangle.FromLTRB(0, 0, 7, 2), .Name = "SHOT"}})
        Dim Folder = NewFolder(), Head = IO.Path.Combine(Folder, "EGAHEAD.CK1"), Latch = IO.Path.Combine(Folder, "EGALATCH.CK1"), Sprit = IO.Path.Combine(Folder, "EGASPRIT.CK1")
        Saved.ToFiles(Head, Latch, Sprit, CompressionLevel)

        Dim Loaded = VortGraphics.FromFiles(Head, Latch, Sprit)
        Assert.Equal(2, Loaded.Font.Count)
        ' Only the second font bitmap and the second unmasked image are compared pixel by pixel;
        ' the first of each is covered by count or name alone.
        AssertSame(Saved.Font(1), Loaded.Font(1))
        AssertSame(Saved.Tiles(0), Loaded.Tiles.Single)
        Assert.Equal(Saved.Unmasked.Select(Function(U) U.Name), Loaded.Unmasked.Select(Function(U) U.Name))
        AssertSame(Saved.Unmasked(1).Image, Loaded.Unmasked(1).Image)
        ' Sprite names and bounds are compared in order as tuples, then each sprite image is
        ' compared including its mask.
        Assert.Equal(Saved.Sprites.Select(Function(S) (S.Name, S.Bound)), Loaded.Sprites.Select(Function(S) (S.Name, S.Bound)))
        For I = 0 To 1
            AssertSame(Saved.Sprites(I).Image, Loaded.Sprites(I).Image)
        Next
    End Sub
End Class
