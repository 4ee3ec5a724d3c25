Imports System.IO

''' <summary>
''' Loads and saves a set of up to 100 levels from a map-head stream (RLEW tag, offset table,
''' optional tile info) and a maps stream (header, compressed planes, level headers), and keeps the
''' signature data read from or written into the maps header.
''' </summary>
Public Class GalaxyLevels
    Implements INextGenLevelSet

    ''' <summary>
    ''' Keyed by slot number 0 to 99; a slot without a level has no key.
    ''' </summary>
    Private _Levels As Dictionary(Of Byte, GalaxyLevel)
    Private VmSigner As String
    ''' <summary>
    ''' Only set when a signed header was read; IsVeriMapsSigned depends solely on whether this is
    ''' Nothing.
    ''' </summary>
    Private VmSignedHash() As Byte
    ''' <summary>
    ''' Only filled on load of a signed file: the SHA-512 of every byte after the signature.
    ''' </summary>
    Private VmHash() As Byte 'This never hits disk, it's solely here to give FileMonkey something to sign
    Private _Tileinfo As GalaxyTiles
    Private _SigningCert As VeriMapsCertificate

    ''' <summary>
    ''' Starts with an empty dictionary so that Levels is never Nothing on a new instance.
    ''' </summary>
    Public Sub New()
        Levels = New Dictionary(Of Byte, GalaxyLevel)
    End Sub

#Region "Levels"
    ''' <summary>
    ''' Opens both files read-only and delegates; the Using block disposes them even though the
    ''' stream overload already closes them.
    ''' </summary>
    Public Shared Function FromFiles(ByVal GameMaps As String, ByVal MapHead As String, Optional ByVal TileInfoSettings As GalaxyGraphicsChunkSettings = Nothing, Optional ByVal DoCarmack As Boolean = True) As GalaxyLevels
        Using GameMapsFile As New FileStream(GameMaps, FileMode.Open, FileAccess.Read), MapHeadFile As New FileStream(MapHead, FileMode.Open, FileAccess.Read)
            Return FromFiles(GameMapsFile, MapHeadFile, TileInfoSettings, DoCarmack)
        End Using
    End Function


    ''' <summary>
    ''' Reads the map-head first (tag, 100 offsets, optional tile info), then classifies the maps
    ''' header, collects every level header, and finally decompresses each level's three planes.
    ''' Both streams are closed before returning.
    ''' </summary>
    Public Shared Function FromFiles(ByVal GameMaps As Stream, ByVal MapHead As Stream, Optional ByVal TileInfoSettings As GalaxyGraphicsChunkSettings = Nothing, Optional ByVal DoCarmack As Boolean = True) As GalaxyLevels
        'Open file
        Dim Result As New GalaxyLevels
        ' This tag is used for the RLEW step of every plane; ToFiles always writes &HABCD here.
        Dim RlewTag As UShort = BaseOps.ReadUShort(MapHead)
        ' One offset per slot 0 to 99, in slot order.
        Dim LevelOffsets(99) As UInteger
        Dim LevelHeaders As New Dictionary(Of Byte, LevelEntry)

        'Read headers
        For Offset As Integer = 1 To 100
            LevelOffsets(Offset - 1) = BaseOps.ReadUInteger(MapHead)
        Next

        'Read tileinfo (if supplied)
        If (TileInfoSettings IsNot Nothing) And (MapHead.Position < MapHead.Length) Then
            Result.Tileinfo = GalaxyTiles.FromFile(MapHead, TileInfoSettings)
        End If

        ' The map-head stream is closed here, so a caller cannot reuse it.
        MapHead.Close()

        'Determine what sort of header we have in the GAMEMAPS.
        'Galaxy, Angelfire, and Bio Menace have just the " FLEEXY " header.
        GameMaps.Position = 0
        ' Any header other than the four accepted forms makes GalaxyHeader False, which changes
        ' how slot 0 is handled and whether errors in it are tolerated.
        Dim Header As String = BaseOps.ReadString(GameMaps, 8)
        Dim GalaxyHeader As Boolean = (Header = " FLEEXY ") Or (Header Like "TOMv????") Or (Header = "Briberia") Or (Header = "TED5v1.0")

        ' A signed file holds the signer name and a 128-byte signature after the 8-character
        ' header, and the hash covers everything after that signature, matching the region ToFiles
        ' signs.
        If Header = "Briberia" Then
            Result.VmSigner = BaseOps.ReadVarlenString(GameMaps)
            Dim Signature(127) As Byte
            GameMaps.Read(Signature, 0, 128)
            Result.VmSignedHash = Signature

            'Determine hash
            Dim GameMapsHash(GameMaps.Length - GameMaps.Position - 1) As Byte
            GameMaps.Read(GameMapsHash, 0, GameMapsHash.Length)
            Result.VmHash = VeriMaps.Sha512(GameMapsHash)

        End If

        'Start actual level reading process by reading level locations
        For LevelID As Integer = 0 To (100 - 1)

            'Galaxy complains about offsets that do not begin with 0x00 when it loads the level header, and Bio menace
            'complains about offsets of 0x00, so just cope with both
            If (LevelOffsets(LevelID) <> 0 Or LevelID = 0 And (Not GalaxyHeader)) And LevelOffsets(LevelID) <> UInteger.MaxValue Then

                ' Reached only for a nonzero offset other than UInteger.MaxValue, or for slot 0 at
                ' offset 0 in a file without a Galaxy header. For example, slot 0 at offset 0 is
                ' read in a headerless file but skipped in a " FLEEXY " file.
                GameMaps.Position = LevelOffsets(LevelID)
                ' Header layout: three UInteger plane locations, three UShort plane lengths,
                ' width, height, a 16-character name and a 4-character signature, the same order
                ' ToFiles writes.
                Dim NewLevel As New LevelEntry

                'First entry has a 'bodge' to get around B800 in D1 MIWM
                For LayerID As Integer = 0 To 2
                    NewLevel.Location(LayerID) = BaseOps.ReadUInteger(GameMaps)
                Next

                For LayerID As Integer = 0 To 2
                    NewLevel.Length(LayerID) = BaseOps.ReadUShort(GameMaps)
                Next

                NewLevel.Width = BaseOps.ReadUShort(GameMaps)
                NewLevel.Height = BaseOps.ReadUShort(GameMaps)
                NewLevel.Name = BaseOps.ReadString(GameMaps, 16)
                NewLevel.Sig = BaseOps.ReadString(GameMaps, 4)

                LevelHeaders.Add(LevelID, NewLevel)
            End If
        Next

        'Start actual level extraction
        For LevelNum As Integer = 0 To 99 'Start reading envelopes
            ' Errors for one level are rethrown unless the level is slot 0 of a file without a
            ' Galaxy header; in that case slot 0 is dropped and loading continues with slot 1.
            Try
                If LevelHeaders.ContainsKey(LevelNum) Then

                    ' A slot-0 header read from offset 0 is dropped as implausible when either
                    ' dimension exceeds 256 or any plane length exceeds 32767.
                    If _
                        (LevelOffsets(LevelNum) = 0) And (Not GalaxyHeader) AndAlso _
                        ((LevelHeaders(LevelNum).Height > 256) Or (LevelHeaders(LevelNum).Width > 256) _
                        Or LevelHeaders(LevelNum).Length.Any(Function(llen) llen > Short.MaxValue)) Then
                        Continue For

                    ElseIf LevelOffsets(LevelNum) = 0 And (Not GalaxyHeader) Then
                        'Test for wraparound bug that stops some Catakombs 4 maps from loading in Galaxy
                        If LevelHeaders.Count > 1 Then
                            ' Compares slot 0 with the lowest-numbered other level only; if any of
                            ' that level's plane locations is below slot 0's, slot 0 is skipped.
                            ' For example, slot 0 plane 0 at 5000 and slot 3 plane 0 at 2000 skips
                            ' slot 0.
                            Dim Zeroed As Boolean = False
                            For PlaneTestNum As Integer = 1 To 99
                                If LevelHeaders.ContainsKey(PlaneTestNum) Then
                                    If Enumerable.Range(0, 3).Any(Function(pln) LevelHeaders(PlaneTestNum).Location(pln) < LevelHeaders(LevelNum).Location(pln)) Then
                                        Zeroed = True
                                    End If
                                    Exit For
                                End If
                            Next
                            If Zeroed Then Continue For
                        End If
                    End If

                    'Read chunks
                    Dim CurrentLevel As New GalaxyLevel(LevelHeaders(LevelNum).Width, LevelHeaders(LevelNum).Height) With {
                        .Name = LevelHeaders(LevelNum).Name,
                        .Sig = LevelHeaders(LevelNum).Sig
                    }
                    ' Planes 0, 1 and 2 fill the background, foreground and infoplane layers
                    ' respectively.
                    For PlaneNumber As Integer = 0 To 2

                        'Seek to level header
                        GameMaps.Position = LevelHeaders(LevelNum).Location(PlaneNumber)

                        'Read CompressedData
                        Dim Compressed As New MemoryStream
                        ' The stored length includes a leading UShort, so a length of 100 reads
                        ' and discards 2 bytes and keeps the following 98 as compressed data.
                        Dim CompressedData(LevelHeaders(LevelNum).Length(PlaneNumber) - 1 - 2) As Byte
                        BaseOps.ReadUShort(GameMaps)
                        GameMaps.Read(CompressedData, 0, LevelHeaders(LevelNum).Length(PlaneNumber) - 2) 'Minus 2 to account for -3 earlier
                        Compressed.Write(CompressedData, 0, LevelHeaders(LevelNum).Length(PlaneNumber) - 2)
                        Compressed.Position = 0

                        'Read decompressed data
                        Dim Decompressed As New MemoryStream
                        Dim LevelData As New MemoryStream
                        ' Mirrors the Carmack path of ToFiles: Carmack-decode, drop the UShort
                        ' holding the RLEW stream's decoded length, then RLEW-decode with the tag
                        ' from the map-head.
                        If DoCarmack Then
                            'There are actually three files that can be hacked with a non-Europa rle:
                            '- "First Lip Stick Planet.mnx"
                            '- "Level 46.mnx" (Only first band)
                            '- "Level 49.mnx" (only first band)
                            'These just repeat, but it still screws you up if you try and load them in Galaxy.
                            Compression.DecompressCarmack(Compressed, Decompressed)

                            'Decompressed data starts with the length of the compressed data, read it off
                            Decompressed.Position = 0
                            BaseOps.ReadUShort(Decompressed)

                            Compression.DecompressRLEW(Decompressed, RlewTag, LevelData)
                        Else
                            ' Without Carmack, the bytes after the discarded UShort are plain RLEW
                            ' data.
                            Compression.DecompressRLEW(Compressed, RlewTag, LevelData)
                        End If

                        'Populate
                        LevelData.Position = 0
                        Compressed.Close()
                        Decompressed.Close()
                        ' Tiles are read row by row with X varying fastest, one UShort per tile,
                        ' the same order ToFiles writes them in.
                        For Y As Integer = 1 To CurrentLevel.Height
                            For X As Integer = 1 To CurrentLevel.Width
                                CurrentLevel.Data(X - 1, Y - 1, PlaneNumber) = BaseOps.ReadUShort(LevelData)
                            Next
                        Next

                        LevelData.Close()
                    Next

                    Result.Levels.Add(LevelNum, CurrentLevel)
                End If
            Catch ex As Exception
                'Europa only has 1 level, so any level but the first being corrupted can be accounted for
                If LevelNum > 0 Or GalaxyHeader Then Throw
            End Try
        Next

        ' GameMaps is closed even on success, matching MapHead above.
        GameMaps.Close()
        Return Result
    End Function

    ''' <summary>
    ''' Creates or overwrites both files. For each level it writes the three compressed planes, then
    ''' that level's header after them, and records the header's position in the map-head. It then
    ''' fills in the signature if a certificate is set, and finally appends tile info to the
    ''' map-head.
    ''' </summary>
    Public Sub ToFiles(ByVal GameMaps As String, ByVal MapHead As String, Optional ByVal SaveTileinfo As Boolean = True, Optional ByVal DoCarmack As Boolean = True)
        'Open file
        Dim MapsHead As New FileStream(MapHead, FileMode.Create)
        Dim MapsData As New FileStream(GameMaps, FileMode.Create)
        ' Signing is chosen only by whether SigningCert is set.
        Dim SignIt As Boolean = (Me.SigningCert IsNot Nothing)
        Dim SigLocation As Integer
        Dim EndOfHeaderLocation As Integer

        'Write fleexy header
        If SignIt Then
            ' The 128 zero bytes reserve room for the signature, which is written last over this
            ' placeholder; EndOfHeaderLocation marks where the signed region begins.
            BaseOps.WriteString(MapsData, "BriberiaRSA", 8)
            BaseOps.WriteVarlenString(MapsData, Me.SigningCert.Name)
            SigLocation = MapsData.Position
            Dim EmptySig(127) As Byte
            MapsData.Write(EmptySig, 0, 128)
            EndOfHeaderLocation = MapsData.Position

        Else
            BaseOps.WriteString(MapsData, " FLEEXY ", 9)
        End If

        'Write headers
        BaseOps.WriteUShort(MapsHead, &HABCD)
        ' The map-head holds the tag, then one UInteger per slot; an empty slot gets 0, which the
        ' loader skips for every slot except slot 0 in a headerless file.
        For LevelID As Integer = 0 To 99
            If Me.Levels.ContainsKey(LevelID) Then

                'Read level header
                Dim Hed As New LevelEntry
                Dim ThisLevel As GalaxyLevel = Me.Levels(LevelID)
                Hed.Width = ThisLevel.Width
                Hed.Height = ThisLevel.Height
                Hed.Name = ThisLevel.Name
                Hed.Sig = ThisLevel.Sig

                'Read level data
                For LayerID As Integer = 0 To 2
                    'Extract plane
                    Dim PlaneDat As New MemoryStream
                    ' Serializes a plane row by row as UShorts; a 64 by 64 level gives 8192 bytes.
                    For Y As Integer = 1 To Hed.Height
                        For X As Integer = 1 To Hed.Width
                            BaseOps.WriteUShort(PlaneDat, CUShort(ThisLevel.Data(X - 1, Y - 1, LayerID)))
                        Next
                    Next
                    PlaneDat.Position = 0

                    'Compress
                    Dim PlaneLocation As UInteger = MapsData.Position
                    ' Carmack path: TempOut gets the decoded plane size followed by the RLEW
                    ' output; the maps file gets TempOut's size followed by the Carmack output.
                    ' The loader undoes these layers in reverse order.
                    If DoCarmack Then
                        'Write to temp
                        Dim TempOut As New MemoryStream

                        'Write decompressed length
                        BaseOps.WriteUShort(TempOut, PlaneDat.Length)

                        'RLEW Compress
                        Compression.CompressRLEW(PlaneDat, &HABCDUS, TempOut)

                        'Carmack Compress
                        TempOut.Position = 0
                        BaseOps.WriteUShort(MapsData, TempOut.Length)
                        Compression.CompressCarmack(TempOut, MapsData)
                        TempOut.Close()
                    Else
                        'Just write RLEW compressed data out directly
                        BaseOps.WriteUShort(MapsData, PlaneDat.Length) 'Ident
                        ' Uses the fixed tag &HABCD, the same value written at the start of the
                        ' map-head.
                        Compression.CompressRLEW(PlaneDat, &HABCDUS, MapsData)
                    End If

                    'Write to header
                    Hed.Location(LayerID) = PlaneLocation
                    Hed.Length(LayerID) = MapsData.Position - PlaneLocation 'We can be reasonably sure this is right because of how we're making this in the first place

                    PlaneDat.Close()

                Next

                'Write header
                BaseOps.WriteUInteger(MapsHead, MapsData.Position)
                ' The level header goes after its planes, so the map-head offset written just
                ' before points past the plane data.
                For LayerChunkID As Integer = 0 To 2
                    BaseOps.WriteUInteger(MapsData, Hed.Location(LayerChunkID))
                Next
                For LayerChunkID As Integer = 0 To 2
                    BaseOps.WriteUShort(MapsData, Hed.Length(LayerChunkID))
                Next
                BaseOps.WriteUShort(MapsData, Hed.Width)
                BaseOps.WriteUShort(MapsData, Hed.Height)
                ' The name gets a trailing Chr(0) within its 16-character field.
                BaseOps.WriteString(MapsData, Hed.Name & Chr(0), 16)
                BaseOps.WriteString(MapsData, Hed.Sig, 4)
            Else
                BaseOps.WriteUInteger(MapsHead, 0) 'No data
            End If
        Next

        'Sign, if a certificate is set
        If SignIt Then
            ' Reads back every byte from the end of the signature placeholder to the end of the
            ' file, hashes it with SHA-512, signs the hash with the certificate's RSA key, and
            ' writes the result over the placeholder.
            Dim HashArr(MapsData.Length - EndOfHeaderLocation - 1) As Byte
            MapsData.Position = EndOfHeaderLocation
            MapsData.Read(HashArr, 0, HashArr.Length)

            Dim Signature As Byte() = VeriMaps.SignHash(VeriMaps.Sha512(HashArr), Me.SigningCert.RSA)
            MapsData.Position = SigLocation
            MapsData.Write(Signature, 0, 128)
        End If

        MapsData.Close()

        'Dump tileinfo, if present
        If Me.HasTileinfo And SaveTileinfo Then Me.Tileinfo.ToFile(MapsHead)
        ' Tile info is appended after the offset table, where the loader looks for it.
        MapsHead.Close()
    End Sub
#End Region

    Public ReadOnly Property HasTileinfo As Boolean Implements INextGenLevelSet.HasTileinfo
        Get
            Return (Me.Tileinfo IsNot Nothing)
        End Get
    End Property

    Public Property Tileinfo As GalaxyTiles Implements INextGenLevelSet.Tileinfo
        Get
            Return _Tileinfo
        End Get
        Set(value As GalaxyTiles)
            _Tileinfo = value
        End Set
    End Property

    Public Property Levels As Dictionary(Of Byte, GalaxyLevel) Implements INextGenLevelSet.Levels
        Get
            Return _Levels
        End Get
        Set(value As Dictionary(Of Byte, GalaxyLevel))
            _Levels = value
        End Set
    End Property
    ''' <summary>
    ''' A constant 16 for every instance.
    ''' </summary>
    Public ReadOnly Property TileSize As Integer Implements INextGenLevelSet.TileSize
        Get
            Return 16
        End Get
    End Property
    Public ReadOnly Property Hash() As Byte() Implements INextGenLevelSet.Hash
        Get
            Return VmHash
        End Get
    End Property

    ''' <summary>
    ''' Reports only whether signature bytes were read; no verification happens here.
    ''' </summary>
    Public ReadOnly Property IsVeriMapsSigned As VeriMapsSignState Implements INextGenLevelSet.IsVeriMapsSigned
        Get
            Return IIf(VmSignedHash Is Nothing, VeriMapsSignState.NotSigned, VeriMapsSignState.Signed)
        End Get
    End Property

    Public ReadOnly Property SignedHash() As Byte() Implements INextGenLevelSet.SignedHash
        Get
            Return VmSignedHash
        End Get
    End Property

    Public ReadOnly Property Signer() As String Implements INextGenLevelSet.Signer
        Get
            Return VmSigner
        End Get
    End Property

    Public Property SigningCert As VeriMapsCertificate Implements INextGenLevelSet.SigningCert
        Get
            Return _SigningCert
        End Get
        Set(value As VeriMapsCertificate)
            _SigningCert = value
        End Set
    End Property

    ''' <summary>
    ''' Temporary header record used while reading and writing; it is not kept in the loaded set.
    ''' </summary>
    Friend Class LevelEntry
        Public Location(2) As UInteger
        Public Length(2) As UShort
        Public Width As UShort
        Public Height As UShort
        Public Name As String
        Public Sig As String
    End Class
End Class
