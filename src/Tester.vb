''' <summary>
''' Manual drivers that load graphics and level files from a fixed folder, then either write them
''' back to a test subfolder or dump their images as numbered bitmap files. The round-trip routines
''' chain a FromFiles call straight into ToFiles with output names that match the inputs, so each
''' resaved file can be set beside its source. The export routines walk the loaded image lists and
''' save every entry under its zero-based index. Main runs only the mask-tile and sprite export; the
''' other routines run only when called.
''' </summary>
Module Tester
    '"Good Reruns"
    Dim HomePath As String = "C:\Users\devuser\Documents\CK\FMod\"
    Dim SchoolPath As String = "Z:\FMod\"
    ''' <summary>
    ''' Root chooses which of the two base folders the Root-based routines read from; TestRoot, and
    ''' so their output, follows it.
    ''' </summary>
    Dim Root As String = HomePath

    '"Tests"
    Dim TestRoot As String = Root + "test\"
    Public Sub Main()
        ' TestGalaxyGraphicsLoad reads absolute paths, not Root, so the Root setting does not
        ' affect what Main loads.
        Dim GG As GalaxyGraphics = TestGalaxyGraphicsLoad()
        ' The loops run 1 to Count and index with I - 1, so file names are zero-based: the first
        ' mask tile becomes mask0.bmp, and an empty list writes nothing.
        For I As Integer = 1 To GG.MaskTiles.Count
            GG.MaskTiles(I - 1).ToFile(TestRoot + "fBitmap\mask" + CStr(I - 1) + ".bmp")
        Next
        For I As Integer = 1 To GG.Sprites.Count
            GG.Sprites(I - 1).Image.ToFile(TestRoot + "fBitmap\sprt" + CStr(I - 1) + ".bmp")
        Next
    End Sub
    Public Sub TestDreamsLevelsResave(ByVal Levels As DreamsLevels)
        ' Writes the three level files into TestRoot under the same names that
        ' TestDreamsLevelsLoad reads from Root.
        Levels.ToFiles(
       TestRoot + ("KDREAMS.MAP"),
       TestRoot + ("MAPHEAD.KDR"),
       TestRoot + ("MAPDICT.KDR"), False, True)
    End Sub
    Public Function TestDreamsLevelsLoad() As DreamsLevels
        Return DreamsLevels.FromFiles(Root + "KDREAMS.MAP",
        Root + "MAPHEAD.KDR",
           Root + "MAPDICT.KDR", Nothing)
    End Function
    Public Function TestDreamsGraphicsLoad() As GalaxyGraphics
        Return GalaxyGraphics.FromFiles(Root + "EGAHEAD.KDR",
        Root + "EGADICT.KDR",
        Root + "KDREAMS.EGA", GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.KeenDreams))
    End Function
    Public Sub TestDreamsGraphicsResave()
        ' TestDreamsGraphicsLoad is invoked without parentheses, so the set is read fresh from
        ' Root and immediately written to TestRoot under the same three names.
        TestDreamsGraphicsLoad.ToFiles(TestRoot + ("EGAHEAD.KDR"), TestRoot + ("EGADICT.KDR"), TestRoot + ("KDREAMS.EGA"), False)
    End Sub
    Public Sub TestGalaxyGraphicsResave()
        ' Path.Combine with a single argument returns that path as it is, so these are plain
        ' absolute paths; the loaded set is written straight to the test subfolder.
        GalaxyGraphics.FromFiles(
        IO.Path.Combine("C:\Users\devuser\Documents\CK\FMod\EGAHEAD.CK4"),
        IO.Path.Combine("C:\Users\devuser\Documents\CK\FMod\EGADICT.CK4"),
        IO.Path.Combine("C:\Users\devuser\Documents\CK\FMod\EGAGRAPH.CK4"),
        GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.SecretOfOracle)).ToFiles(
        "C:\Users\devuser\Documents\CK\FMod\test\EGAHEAD.CK4",
        "C:\Users\devuser\Documents\CK\FMod\test\EGADICT.CK4",
        "C:\Users\devuser\Documents\CK\FMod\test\EGAGRAPH.CK4", False)
    End Sub
    Public Sub TestGalaxyGraphicsExport(ByVal GG As GalaxyGraphics)
        Dim BasePath As String = "C:\Users\devuser\Documents\CK\FMod\test\fBitmap\"
        For I As Integer = 1 To GG.Tiles.Count
            GG.Tiles(I - 1).ToFile(BasePath + "tile_" + CStr(I - 1) + ".bmp")
        Next
        For I As Integer = 1 To GG.Fonts.Count
            Dim N As List(Of SixteenColorBitmap) = GG.Fonts(I - 1).ToBitmaps
            ' ToBitmaps is indexed 0 to 255, so each font's list must hold at least 256 entries;
            ' entries that are Nothing are skipped rather than written.
            For J As Integer = 1 To 256
                Dim S As SixteenColorBitmap = N(J - 1)
                If Not IsNothing(S) Then
                    S.ToFile(BasePath + "font_" + CStr(I - 1) + "_" + CStr(J - 1) + ".bmp")
                End If
            Next
        Next
        For I As Integer = 1 To GG.Pictures.Count
            GG.Pictures(I - 1).ToFile(BasePath + "pict_" + CStr(I - 1) + ".bmp")
        Next
    End Sub
    Public Function TestGalaxyGraphicsLoad() As GalaxyGraphics
        Return GalaxyGraphics.FromFiles(
        IO.Path.Combine("C:\Users\devuser\Documents\CK\FMod\EGAHEAD.CK4"),
        IO.Path.Combine("C:\Users\devuser\Documents\CK\FMod\EGADICT.CK4"),
        IO.Path.Combine("C:\Users\devuser\Documents\CK\FMod\EGAGRAPH.CK4"),
        GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.SecretOfOracle))
    End Function
    Public Sub TestGalaxyLevelResave()
        Dim GLs As GalaxyLevels = GalaxyLevels.FromFiles(
        "C:\Users\devuser\Documents\CK\FMod\GAMEMAPS.CK4",
        "C:\Users\devuser\Documents\CK\FMod\maphead.ck4", Nothing, True)

        GLs.ToFiles(
       "C:\Users\devuser\Documents\CK\FMod\test\GAMEMAPS.CK4",
       "C:\Users\devuser\Documents\CK\FMod\test\maphead.ck4", True, True)
    End Sub
    Public Sub TestGalaxyLevelLoad()
        ' The returned levels are discarded, so this routine only exercises loading.
        GalaxyLevels.FromFiles("C:\Users\devuser\Documents\CK\FMod\GAMEMAPS.CK4", _
        "C:\Users\devuser\Documents\CK\FMod\maphead.ck4", Nothing, True)
    End Sub
    Public Sub TestEGAGraphicsResave()
        ' The trailing 0 is the CompressionLevel passed to ToFiles, so both the latch file and the
        ' sprite file are written uncompressed even if the sources were compressed.
        VortGraphics.FromFiles("C:\Users\devuser\Documents\CK\FMod\EGAHEAD.CK2", _
                               "C:\Users\devuser\Documents\CK\FMod\EGALATCH.CK2", _
                               "C:\Users\devuser\Documents\CK\FMod\EGASPRIT.CK2").ToFiles( _
                                "C:\Users\devuser\Documents\CK\FMod\test\EGAHEAD.CK2", _
                                "C:\Users\devuser\Documents\CK\FMod\test\EGALATCH.CK2", _
                                "C:\Users\devuser\Documents\CK\FMod\test\EGASPRIT.CK2", 0)
    End Sub
    Public Sub TestEGAGraphicsLoad()
        ' Reads the .CK1 set and dumps its fonts, tiles, unmasked images and sprites as zero-based
        ' numbered bitmaps.
        Dim V As VortGraphics = VortGraphics.FromFiles("C:\Users\devuser\Documents\CK\FMod\EGAHEAD.CK1", _
                                                            "C:\Users\devuser\Documents\CK\FMod\EGALATCH.CK1", _
                                                            "C:\Users\devuser\Documents\CK\FMod\EGASPRIT.CK1")
        For I As Integer = 1 To V.Font.Count
            V.Font(I - 1).ToFile("C:\Users\devuser\Documents\CK\FMod\test\font_" + CStr(I - 1) + ".bmp")
        Next
        For I As Integer = 1 To V.Tiles.Count
            V.Tiles(I - 1).ToFile("C:\Users\devuser\Documents\CK\FMod\test\tile_" + CStr(I - 1) + ".bmp")
        Next
        For I As Integer = 1 To V.Unmasked.Count
            V.Unmasked(I - 1).Image.ToFile("C:\Users\devuser\Documents\CK\FMod\test\imgs_" + CStr(I - 1) + ".bmp")
        Next
        For I As Integer = 1 To V.Sprites.Count
            V.Sprites(I - 1).Image.ToFile("C:\Users\devuser\Documents\CK\FMod\test\sprt_" + CStr(I - 1) + ".bmp")
        Next
    End Sub
End Module
