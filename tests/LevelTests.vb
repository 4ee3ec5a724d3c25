''' <summary>
''' Saves level sets in the Galaxy, Dreams, Ted and Vorticon formats and loads them back, comparing
''' the loaded levels and tile info with the sample data. Further tests cover a map head without
''' header sizes, signing with a key and detecting changed data, and truncated tile info. Each test
''' writes to its own folder and compares with AssertSameLevels and AssertSameTiles.
''' </summary>
Public Class LevelTests
    Private ReadOnly Folder As String = NewFolder()

    Private Function PathOf(Name As String) As String
        Return IO.Path.Combine(Folder, Name)
    End Function

    ''' <summary>
    ''' Episode settings that give GalaxyTiles its tile counts and tell the loader where the tile
    ''' info lies.
    ''' </summary>
    Private Shared ReadOnly Episode4 As GalaxyGraphicsChunkSettings = GalaxyGraphics.EpisodeSettings(GalaxyGraphics.Episode.SecretOfOracle)

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub GalaxyLevelsRoundTripWithTileinfoInMapHead(DoCarmack As Boolean)
        Dim Saved As New GalaxyLevels With {.Levels = Samples.Levels(), .Tileinfo = New GalaxyTiles(Episode4)}
        ' Changes one field so the tile info being compared is not all defaults.
        Saved.Tileinfo.ForeTiles(5).Top = GalaxyTileTop.Kill
        ' The True argument places the tile info in the map head. DoCarmack is given to both save
        ' and load so the two sides agree.
        Saved.ToFiles(PathOf("GAMEMAPS"), PathOf("MAPHEAD"), True, DoCarmack)
        Dim Loaded As GalaxyLevels
        ' Another program that holds the file open for reading only does not stop loading.
        Using Reader As New IO.FileStream(PathOf("GAMEMAPS"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' Loads while another handle holds the maps file open with FileShare.Read.
            Loaded = GalaxyLevels.FromFiles(PathOf("GAMEMAPS"), PathOf("MAPHEAD"), Episode4, DoCarmack)
        End Using
        AssertSameLevels(Saved.Levels, Loaded.Levels)
        Assert.Equal("SIG7", Loaded.Levels(7).Sig)
        AssertSameTiles(Saved.Tileinfo, Loaded.Tileinfo)
        ' No SigningCert was set, so the set loads as not signed.
        Assert.Equal(VeriMapsSignState.NotSigned, Loaded.IsVeriMapsSigned)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub DreamsLevelsRoundTrip(ExplicitCompression As Boolean)
        ' Three back tiles and four fore tiles, with one animation time changed from its default.
        Dim Saved As New DreamsLevels With {.Levels = Samples.Levels(), .Tileinfo = New GalaxyTiles(3, 4)}
        Saved.Tileinfo.BackTiles(2).AnimTime = 9
        Saved.ToFiles(PathOf("KDREAMS.MAP"), PathOf("MAPHEAD.KDR"), PathOf("MAPDICT.KDR"), ExplicitCompression)
        Dim Loaded = DreamsLevels.FromFiles(PathOf("KDREAMS.MAP"), PathOf("MAPHEAD.KDR"), PathOf("MAPDICT.KDR"),
                                            New GalaxyGraphicsChunkSettings With {.TileEnd = 2, .MaskTileEnd = 3})
        AssertSameLevels(Saved.Levels, Loaded.Levels)
        AssertSameTiles(Saved.Tileinfo, Loaded.Tileinfo)
    End Sub

    <Fact>
    Public Sub DreamsLevelsReadAMapHeadWithoutHeaderSizes()
        Dim Saved As New DreamsLevels With {.Levels = Samples.Levels()}
        Saved.ToFiles(PathOf("KDREAMS.MAP"), PathOf("MAPHEAD.KDR"), PathOf("MAPDICT.KDR"))
        Dim Head = IO.File.ReadAllBytes(PathOf("MAPHEAD.KDR"))
        ' Keeps only the first 402 bytes of the head, cutting off the header sizes. Loading
        ' without settings must still give back the levels.
        IO.File.WriteAllBytes(PathOf("MAPHEAD.KDR"), Head.Take(402).ToArray)
        AssertSameLevels(Saved.Levels, DreamsLevels.FromFiles(PathOf("KDREAMS.MAP"), PathOf("MAPHEAD.KDR"), PathOf("MAPDICT.KDR")).Levels)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SignedLevelSetsLoadAsSignedAndCheckTheirData(Dreams As Boolean)
        ' A fresh 1024-bit key. The file holds the signer's name, a newline, then the key as XML
        ' including its private part.
        Using Key As New RSACryptoServiceProvider(1024)
            IO.File.WriteAllText(PathOf("key.txt"), "Tester" & vbLf & Key.ToXmlString(True))
        End Using
        Dim Cert = VeriMapsCertificate.FromFile(PathOf("key.txt"))
        Dim Maps = PathOf("MAPS"), Head = PathOf("HEAD"), Dict = PathOf("DICT")
        ' Chooses the loader for the format under test and returns both as INextGenLevelSet, so
        ' the checks below are shared.
        Dim Load As Func(Of INextGenLevelSet) =
            Function() If(Dreams, CType(DreamsLevels.FromFiles(Maps, Head, Dict), INextGenLevelSet), GalaxyLevels.FromFiles(Maps, Head))
        If Dreams Then
            ' Call allows a method on a New expression to run as a statement.
            Call New DreamsLevels With {.Levels = Samples.Levels(), .SigningCert = Cert}.ToFiles(Maps, Head, Dict)
        Else
            Call New GalaxyLevels With {.Levels = Samples.Levels(), .SigningCert = Cert}.ToFiles(Maps, Head)
        End If

        Dim Loaded = Load()
        Assert.Equal(VeriMapsSignState.Signed, Loaded.IsVeriMapsSigned)
        Assert.Equal("Tester", Loaded.Signer)
        ' The stored signature must verify against the hash of the loaded data.
        Assert.True(VeriMaps.CheckSignature(Loaded.SignedHash, Loaded.Hash, Cert.RSA))
        AssertSameLevels(Samples.Levels(), Loaded.Levels)

        ' The last byte belongs to the last level's header.
        Dim Data = IO.File.ReadAllBytes(Maps)
        ' Flips the lowest bit of the last byte, after which the signature must no longer match
        ' the hash.
        Data(Data.Length - 1) = CByte(Data(Data.Length - 1) Xor 1)
        IO.File.WriteAllBytes(Maps, Data)
        Dim Changed = Load()
        Assert.False(VeriMaps.CheckSignature(Changed.SignedHash, Changed.Hash, Cert.RSA))
    End Sub

    <Fact>
    Public Sub TedLevelsRoundTripWithTileinfo()
        ' Ted tile info goes through the standard translator in both directions, and the tile size
        ' must load as 16.
        Dim Saved As New TedLevels With {.Levels = Samples.Levels(), .Tileinfo = Samples.Tiles(6, 5), .TileinfoTranslator = MapTHeadTileinfoTranslator.Standard()}
        Saved.ToFiles(PathOf("MAPTEMP"), PathOf("MAPTHEAD"))
        Dim Loaded As TedLevels = TedLevels.FromFiles(PathOf("MAPTEMP"), PathOf("MAPTHEAD"), MapTHeadTileinfoTranslator.Standard())
        AssertSameLevels(Saved.Levels, Loaded.Levels)
        AssertSameTiles(Saved.Tileinfo, Loaded.Tileinfo)
        Assert.Equal(16, Loaded.TileSize)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub VortLevelRoundTrip(UseRLEW As Boolean)
        Dim Saved As New VortLevel(10, 7)
        For X As UShort = 0 To 9
            For Y As UShort = 0 To 6
                ' Columns 0 to 4 hold 3 throughout, a long run of equal words, while the rest vary
                ' as X*Y. Sprite values X + 100*Y are unique per cell, for example 609 at (9,6).
                Saved(X, Y) = If(X < 5, 3US, CUShort(X * Y))
                Saved.Sprites(X, Y) = CUShort(X + 100 * Y)
            Next
        Next
        Saved.ToFile(PathOf("LEVEL01.CK1"), UseRLEW)
        ' FromFile takes no RLEW flag, so it must read both forms ToFile can write.
        Dim Loaded = VortLevel.FromFile(PathOf("LEVEL01.CK1"))
        Assert.Equal(10, Loaded.Width)
        Assert.Equal(7, Loaded.Height)
        For X As UShort = 0 To 9
            For Y As UShort = 0 To 6
                Assert.Equal(Saved(X, Y), Loaded(X, Y))
                Assert.Equal(Saved.Sprites(X, Y), Loaded.Sprites(X, Y))
            Next
        Next
    End Sub

    <Fact>
    Public Sub GalaxyTilesRoundTripAndTruncatedTileinfoThrows()
        Dim Saved = Samples.Tiles(4, 3)
        Saved.ToFile(PathOf("TILEINFO"))
        AssertSameTiles(Saved, GalaxyTiles.FromFile(PathOf("TILEINFO"), 4, 3))
        ' Truncates the file to its first 20 bytes. Loading must then throw OverflowException or a
        ' subclass of it.
        IO.File.WriteAllBytes(PathOf("TILEINFO"), IO.File.ReadAllBytes(PathOf("TILEINFO")).Take(20).ToArray)
        Assert.ThrowsAny(Of OverflowException)(Sub() GalaxyTiles.FromFile(PathOf("TILEINFO"), 4, 3))
    End Sub
End Class
