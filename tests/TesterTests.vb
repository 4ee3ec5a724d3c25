''' <summary>
''' Runs Tester.Main with the current folder switched to a fresh temp folder holding a sample
''' Episode 4 archive under fixed Home-prefixed names. It expects back exactly two masked tile and
''' two sprite bitmaps, whose names carry that prefix. The current folder is restored in Finally
''' because the whole process shares it.
''' </summary>
Public Class TesterTests
    <Fact>
    Public Sub MainExportsEveryMaskedTileAndSpriteOfTheEpisode4Archive()
        Dim Folder = NewFolder(), Home = "C:\Users\devuser\Documents\CK\FMod\"
        Dim Archive = GalaxyGraphicsTests.Sample(GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.SecretOfOracle))
        Archive.ToFiles(IO.Path.Combine(Folder, Home & "EGAHEAD.CK4"), IO.Path.Combine(Folder, Home & "EGADICT.CK4"), IO.Path.Combine(Folder, Home & "EGAGRAPH.CK4"))
        Dim Previous = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = Folder
            Tester.Main()
        Finally
            Environment.CurrentDirectory = Previous
        End Try
        Dim Exported = IO.Directory.GetFiles(Folder).Select(AddressOf IO.Path.GetFileName).Where(Function(Name) Name.EndsWith(".bmp")).OrderBy(Function(Name) Name)
        Assert.Equal({"mask0", "mask1", "sprt0", "sprt1"}.Select(Function(Name) Home & "test\fBitmap\" & Name & ".bmp"), Exported)
    End Sub
End Class
