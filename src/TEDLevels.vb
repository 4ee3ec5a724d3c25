Imports System.Security.Cryptography, System.IO

''' <summary>
''' Reads and writes a level set kept in two streams. The header stream holds plane flags, tile
''' size, tileinfo plane directories, the RLEW key and 100 level offsets. The data stream holds each
''' level's RLEW-compressed planes, each followed by that level's header.
''' </summary>
Public Class TedLevels
    Implements INextGenLevelSet
    Public Property Levels As New Dictionary(Of Byte, GalaxyLevel) Implements INextGenLevelSet.Levels

    Public Property Tileinfo As GalaxyTiles Implements INextGenLevelSet.Tileinfo

    ''' <summary>
    ''' One flag per plane, taken from bits 0–2 of the header's first word; FromFiles decodes only
    ''' the planes whose flag is set and leaves the other planes of Data untouched.
    ''' </summary>
    Public SavePlanes() As Boolean = {True, True, True}

    ''' <summary>
    ''' Kept from FromFiles so ToFiles can write the plane names back; ToFiles reads it whenever
    ''' Tileinfo is set.
    ''' </summary>
    Public TileinfoTranslator As MapTHeadTileinfoTranslator

    ''' <summary>
    ''' Tile edge in pixels; the header stores it as 1, 2 or 3 for 8, 16 or 32.
    ''' </summary>
    Private TileWidth As Integer = 16

    Sub New()

    End Sub

    Sub New(Width As Integer)
        Me.New()
        TileWidth = Width
    End Sub

    ''' <summary>
    ''' Opens both files read-only and hands them to the stream overload; they are disposed on
    ''' return, after everything has been read into memory.
    ''' </summary>
    Public Shared Function FromFiles(Maptemp As String, Mapthead As String, Optional TileinfoLookup As MapTHeadTileinfoTranslator = Nothing)
        Using Maptempstrm As New FileStream(Maptemp, FileMode.Open, FileAccess.Read), Mapheadstrm As New FileStream(Mapthead, FileMode.Open, FileAccess.Read)
            Return FromFiles(Maptempstrm, Mapheadstrm, TileinfoLookup)
        End Using
    End Function

    ''' <summary>
    ''' Parses the fixed header first (flags, tile size, tileinfo directories, key, level offsets).
    ''' It rebuilds tileinfo only when a translator is given and both directories are non-empty,
    ''' then seeks to each level in Maptemp and RLEW-decompresses its planes. Both streams must be
    ''' seekable.
    ''' </summary>
    Public Shared Function FromFiles(Maptemp As Stream, Mapthead As Stream, Optional TileinfoLookup As MapTHeadTileinfoTranslator = Nothing)
        Dim TMLevels As New TedLevels

        Dim SavePlaneByte as UShort  'Which planes used
        SavePlaneByte = ReadUShort(Mapthead)
        ' Example: a flags word of 5 (binary 101) gives {True, False, True}.
        TMLevels.SavePlanes = {SavePlaneByte Mod 2 = 1, (SavePlaneByte >> 1) Mod 2 = 1, (SavePlaneByte >> 2) Mod 2 = 1}

        'Tile Width
        TMLevels.TileWidth = {8, 16, 32}(ReadUShort(Mapthead) - 1)

        ' Offsets 4 and 6 hold the background plane count and tile count; the tile count is read
        ' only when the directory is parsed.
        Dim BackCount as Integer = ReadUShort(Mapthead)

        Dim BackTileCount As Integer

        ' Each entry is (offset in the header stream, compressed length, plane name), read from
        ' three parallel tables with room for 10 planes: 4-byte offsets at 8, 2-byte lengths at
        ' &H30, 8-byte names at &H44.
        Dim BackAddress(9) As Tuple(Of Uinteger, Ushort, String)

        If BackCount > 0 And TileinfoLookup IsNot Nothing Then
            BackTileCount = ReadUShort(Mapthead)

            For i = 0 To BackCount - 1
                ' Seeks separately for each table because the tables are parallel arrays rather
                ' than records; plane i's values sit at index i in each one.
                Mapthead.Position = &H8 + i * &H4
                Dim BPLoc As UInteger = ReadUInteger(Mapthead)

                Mapthead.Position = &H30 + i * &H2
                Dim BPLen As UShort = ReadUShort(Mapthead)

                Mapthead.Position = &H44 + i * &H8
                Dim BPName As String = ReadString(Mapthead, &H8)

                BackAddress(i) = Tuple.Create(BPLoc, BPLen, BPName)
            Next
        End If

        Dim FrontCount As Integer

        ' The foreground directory uses the same layout shifted by &H90: count at &H94, tile count
        ' at &H96, offsets at &H98, lengths at &HC0, names at &HD4.
        Mapthead.Position = &H94

        FrontCount = ReadUShort(Mapthead)

        Dim FrontTileCount As Integer

        Dim FrontAddress(9) As Tuple(Of UInteger, UShort, String)

        If FrontCount > 0 And TileinfoLookup IsNot Nothing Then
            FrontTileCount = ReadUShort(Mapthead)

            For i = 0 To FrontCount - 1
                Mapthead.Position = &H98 + i * &H4
                Dim BPLoc As UInteger = ReadUInteger(Mapthead)

                Mapthead.Position = &HC0 + i * &H2
                Dim BPLen As UShort = ReadUShort(Mapthead)

                Mapthead.Position = &HD4 + i * &H8
                Dim BPName As String = ReadString(Mapthead, &H8)

                FrontAddress(i) = Tuple.Create(BPLoc, BPLen, BPName)
            Next
        End If

        'RLEW Key
        Mapthead.Position = &H124

        Dim RLEWKey As UShort

        RLEWKey = ReadUShort(Mapthead)
        ' The byte key for the RLEB-compressed tileinfo is the low byte of the word key; ToFiles
        ' keeps the pair consistent by writing &HABCD and compressing tileinfo with &HCD.
        Dim RLEBKey As Byte = RLEWKey Mod &H100

        'Level/Level addresses
        Dim LevelOffsets(99) As UInteger

        ' The 100 level offsets follow the key directly, starting at &H126; slot i becomes level
        ' number i.
        For i = 0 To 99
            LevelOffsets(i) = ReadUInteger(Mapthead)
        Next

        'Read into one tileinfo stream
        If TileinfoLookup IsNot Nothing AndAlso FrontCount > 0 AndAlso BackCount > 0 Then
            ' Indexed by enum slot, holding the directory index of the plane whose name maps to
            ' that slot. A slot stays Nothing when no header name maps to it, and names the
            ' translator does not know are ignored. The arrays assume slot values 0–1 and 0–6.
            Dim BTLookup(1) As Byte?
            Dim FTLookup(6) As Byte?

            For i = 1 To BackCount
                If TileinfoLookup.Background.ContainsKey(BackAddress(i - 1).Item3) Then
                    BTLookup(CInt(TileinfoLookup.Background(BackAddress(i - 1).Item3))) = i - 1
                End If
            Next

            For i = 1 To FrontCount
                If TileinfoLookup.Foreground.ContainsKey(FrontAddress(i - 1).Item3) Then
                    FTLookup(CInt(TileinfoLookup.Foreground(FrontAddress(i - 1).Item3))) = i - 1
                End If
            Next

            ' Found planes are decompressed back to back into this stream, background slots first
            ' and then foreground, each in slot order; GalaxyTiles.FromFile then splits it using
            ' the two tile counts.
            Dim Tileinfostream As New MemoryStream

            For i = 0 To 1
                If BTLookup(i) IsNot Nothing Then
                    Dim co As Tuple(Of UInteger, UShort, String) = BackAddress(BTLookup(i).Value)

                    ' Plane offsets are absolute positions in the header stream, because ToFiles
                    ' appends the compressed tileinfo after the fixed header.
                    Mapthead.Position = co.Item1
                    Dim Buffer(co.Item2 - 1) As Byte

                    Mapthead.Read(Buffer, 0, co.Item2)

                    Dim Newstream As New MemoryStream

                    Newstream.Write(Buffer, 0, co.Item2)

                    Newstream.Position = 0

                    DecompressRLEB(Newstream, RLEBKey, Tileinfostream)

                    Newstream.Close()
                End If
            Next

            For i = 0 To 6
                If FTLookup(i) IsNot Nothing Then
                    Dim co As Tuple(Of UInteger, UShort, String) = FrontAddress(FTLookup(i).Value)

                    Mapthead.Position = co.Item1
                    Dim Buffer(co.Item2 - 1) As Byte

                    Mapthead.Read(Buffer, 0, co.Item2)

                    Dim Newstream As New MemoryStream

                    Newstream.Write(Buffer, 0, co.Item2)

                    Newstream.Position = 0

                    DecompressRLEB(Newstream, RLEBKey, Tileinfostream)

                    Newstream.Close()
                End If
            Next

            Tileinfostream.Position = 0

            TMLevels.Tileinfo = GalaxyTiles.FromFile(Tileinfostream, BackTileCount, FrontTileCount)

            Tileinfostream.Close()
        End If

        Dim Levels As New Dictionary(Of Integer, GalaxyLevels.LevelEntry)

        For i = 0 To 99
            ' Absent levels are marked with UInteger.MaxValue (all bits set), as ToFiles writes
            ' them; any other value is a position in Maptemp.
            If LevelOffsets(i) < UInteger.MaxValue Then
                Maptemp.Position = LevelOffsets(i)

                ' Level header layout at that offset: three 4-byte plane locations, three 2-byte
                ' compressed lengths, width, height, then a 16-byte name.
                Dim Level As New GalaxyLevels.LevelEntry

                For j = 0 To 2
                    Level.Location(j) = ReadUInteger(Maptemp)
                Next
                For j = 0 To 2
                    Level.Length(j) = ReadUShort(Maptemp)
                Next

                Level.Width = ReadUShort(Maptemp)
                Level.Height = ReadUShort(Maptemp)

                Level.Name = ReadString(Maptemp, 16)

                Levels.Add(i, Level)
            End If
        Next

        For Each Level As KeyValuePair(Of Integer, GalaxyLevels.LevelEntry) In Levels
            Dim NewLevel As New GalaxyLevel(Level.Value.Width, Level.Value.Height)

            For Layer = 0 To 2
                If TMLevels.SavePlanes(Layer) Then
                    ' Location points at a 2-byte decompressed-size prefix; the compressed bytes
                    ' follow it, and Length counts only those bytes.
                    Maptemp.Position = Level.Value.Location(Layer)

                    ' Read to step past the prefix; the grid below is filled from Width and
                    ' Height, for example 64×32 = 2048 words.
                    Dim ExLen As UShort = ReadUShort(Maptemp)

                    Dim Buffer As New MemoryStream

                    Dim Planeinfo() As Byte = New Byte(Level.Value.Length(Layer) - 1) {}

                    Maptemp.Read(Planeinfo, 0, Planeinfo.Length)

                    Buffer.Write(Planeinfo, 0, Planeinfo.Length)

                    Buffer.Position = 0

                    Dim Planestream As New MemoryStream

                    DecompressRLEW(Buffer, RLEWKey, Planestream)

                    Buffer.Close()

                    Planestream.Position = 0

                    ' Row-major order with X varying fastest within each Y, the same order ToFiles
                    ' writes.
                    For Y = 0 To NewLevel.Height - 1
                        For X = 0 To NewLevel.Width - 1
                            NewLevel.Data(X, Y, Layer) = ReadUShort(Planestream)
                        Next
                    Next

                    Planestream.Close()
                End If
            Next

            NewLevel.Name = Level.Value.Name

            TMLevels.Levels.Add(Level.Key, NewLevel)
        Next

        ' Stored so ToFiles can write the same plane names back.
        TMLevels.TileinfoTranslator = TileinfoLookup

        Return TMLevels
    End Function

    ''' <summary>
    ''' Creates or truncates both files and hands them to the stream overload.
    ''' </summary>
    Public Sub ToFiles(Maptemp As String, Mapthead As String, Optional SaveTileinfo As Boolean = True)
        Using Maptempstrm As New FileStream(Maptemp, FileMode.Create), Mapheadstrm As New FileStream(Mapthead, FileMode.Create)
            ToFiles(Maptempstrm, Mapheadstrm, SaveTileinfo)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the compressed tileinfo in a side buffer first so its offsets are known, and writes
    ''' the fixed header fields by seeking to their offsets. It then writes each level's planes and
    ''' header to Maptemp while recording the level's offset in Mapthead. Finally it appends the
    ''' tileinfo buffer at &amp;H448, the end of the fixed header. Mapthead must be seekable.
    ''' </summary>
    Public Sub ToFiles(Maptemp As Stream, Mapthead As Stream, Optional SaveTileinfo As Boolean = True)
        Dim MapTempBuffer As New MemoryStream

        Dim TileinfoOffsets(9) As UInteger
        Dim TileinfoLengths(9) As UShort

        'Do tileinfo first
        If HasTileinfo And SaveTileinfo Then
            ' Tileinfo.ToFile's output is split into 2 slices of BackTiles.Count bytes, then 7
            ' slices of ForeTiles.Count bytes, the reverse of the concatenation FromFiles
            ' decompresses. Each slice is compressed on its own so it gets its own offset and
            ' length.
            Dim tempstream As New MemoryStream

            Tileinfo.ToFile(tempstream)

            tempstream.Position = 0

            For i = 0 To 1
                Dim planebytes(Tileinfo.BackTiles.Count - 1) As Byte

                tempstream.Read(planebytes, 0, planebytes.Length)

                Dim newstrm As New MemoryStream

                newstrm.Write(planebytes, 0, planebytes.Length)
                newstrm.Position = 0

                Dim Pos As Integer = MapTempBuffer.Position

                CompressRLEB(newstrm, &HCD, MapTempBuffer)

                newstrm.Close()

                ' Offsets here are relative to the side buffer; &H448 is added when they are
                ' written to the directory.
                TileinfoOffsets(i) = Pos
                TileinfoLengths(i) = MapTempBuffer.Position - Pos
            Next

            For i = 0 To 6
                Dim planebytes(Tileinfo.ForeTiles.Count - 1) As Byte

                tempstream.Read(planebytes, 0, planebytes.Length)

                Dim newstrm As New MemoryStream

                newstrm.Write(planebytes, 0, planebytes.Length)
                newstrm.Position = 0

                Dim Pos As Integer = MapTempBuffer.Position

                CompressRLEB(newstrm, &HCD, MapTempBuffer)

                newstrm.Close()

                TileinfoOffsets(i + 2) = Pos
                TileinfoLengths(i + 2) = MapTempBuffer.Position - Pos
            Next

            tempstream.Close()
        End If

        'MapTemp header
        WriteString(Maptemp, "Norvara", 6)

        ' Example: SavePlanes {True, True, False} gives 3.
        Dim PlaneByte As UShort = 0

        If SavePlanes(0) Then PlaneByte += 1
        If SavePlanes(1) Then PlaneByte += 2
        If SavePlanes(2) Then PlaneByte += 4

        WriteUShort(Mapthead, PlaneByte)

        'Tile Width
        Dim TileSizeByte As UShort

        ' Any width other than 8 or 32 is written as 2, meaning 16.
        If TileWidth = 8 Then
            TileSizeByte = 1
        ElseIf TileWidth = &H20 Then
            TileSizeByte = 3
        Else
            TileSizeByte = 2
        End If

        WriteUShort(Mapthead, TileSizeByte)

        ' This is the background plane count: 2 when tileinfo is written, otherwise 0, so
        ' FromFiles skips the directories.
        WriteUShort(Mapthead, CUShort(IIf(SaveTileinfo And HasTileinfo, 2, 0)))

        'Tile planes
        If HasTileinfo Then
            WriteUShort(Mapthead, CUShort(Tileinfo.BackTiles.Count))

            For i = 0 To 1
                ' &H448 is the size of the fixed header. The directories end at &H124, and the key
                ' plus 100 level offsets run through &H2B5. The 100 episode words then run through
                ' &H445, and a final 2-byte word ends at &H448.
                WriteUInteger(Mapthead, TileinfoOffsets(i) + &H448)
            Next

            Mapthead.Position = &H30
            For i = 0 To 1
                WriteUShort(Mapthead, TileinfoLengths(i))
            Next

            Mapthead.Position = &H44
            For i = 0 To 1
                ' For each slot, writes the first translator name mapped to it; First throws
                ' InvalidOperationException when no name maps to the slot.
                WriteString(Mapthead, (From kv As KeyValuePair(Of String, GalaxyBackTilePlanes) In TileinfoTranslator.Background Where kv.Value = i).First.Key, 8)
            Next

            Mapthead.Position = &H94
            ' The foreground count is always 7, one per foreground slot.
            WriteUShort(Mapthead, 7)
            WriteUShort(Mapthead, CUShort(Tileinfo.ForeTiles.Count))

            For i = 0 To 6
                WriteUInteger(Mapthead, TileinfoOffsets(i + 2) + &H448)
            Next

            Mapthead.Position = &HC0
            For i = 0 To 6
                WriteUShort(Mapthead, TileinfoLengths(i + 2))
            Next

            Mapthead.Position = &HD4
            For i = 0 To 6
                WriteString(Mapthead, (From kv As KeyValuePair(Of String, GalaxyForeTilePlanes) In TileinfoTranslator.Foreground Where kv.Value = i).First.Key, 8)
            Next
        End If

        'RLEW key
        Mapthead.Position = &H124
        ' Seeking here is needed because the directories are skipped when there is no tileinfo.
        WriteUShort(Mapthead, &HABCD)

        'Do level headers/data next
        For i = 0 To 99
            If Levels.ContainsKey(i) Then
                Dim le As New GalaxyLevels.LevelEntry
                Dim L As GalaxyLevel = Levels(i)

                le.Width = L.Width
                le.Height = L.Height
                le.Name = L.Name

                ' All three planes are written whatever SavePlanes holds. Each is preceded by its
                ' 2-byte decompressed size, for example 4096 for a 64×32 level.
                For p = 0 To 2
                    Dim LevelPlane As New MemoryStream

                    For Y = 1 To le.Height
                        For X = 1 To le.Width
                            WriteUShort(LevelPlane, L.Data(X - 1, Y - 1, p))
                        Next
                    Next

                    LevelPlane.Position = 0

                    WriteUShort(Maptemp, LevelPlane.Length)

                    Dim l0 As UInteger = Maptemp.Position

                    CompressRLEW(LevelPlane, &HABCD, Maptemp)

                    LevelPlane.Close()

                    ' Location steps back 2 bytes to include the size prefix, because FromFiles
                    ' reads the prefix at Location before the compressed data.
                    le.Location(p) = l0 - 2
                    le.Length(p) = Maptemp.Position - l0
                Next

                ' The level header follows its plane data, so the offset recorded in Mapthead is
                ' the position after the level's last plane.
                WriteUInteger(Mapthead, Maptemp.Position)

                For x = 0 To 2
                    WriteUInteger(Maptemp, le.Location(x))
                Next

                For x = 0 To 2
                    WriteUShort(Maptemp, le.Length(x))
                Next

                WriteUShort(Maptemp, le.Width)
                WriteUShort(Maptemp, le.Height)

                WriteString(Maptemp, le.Name & vbNullChar, 16)
            Else
                WriteUInteger(Mapthead, UInteger.MaxValue)  '-1
            End If
        Next

        'FAKE EPISODE DATA. (Whether this is level names or just location, it will be overwritten by gamedata anyway;
        'it's so it doesn't crash iOps if you DO decide to use it standalone.)
        For i = 0 To 99
            WriteUInteger(Mapthead, &H26)
        Next

        WriteUShort(Mapthead, 5)

        MapTempBuffer.Position = 0

        ' The tileinfo buffer lands right after the final word, at &H448, which is why the
        ' directory offsets were shifted by that amount.
        If HasTileinfo And SaveTileinfo Then
            CopyStream(MapTempBuffer, Mapthead)
        End If

        MapTempBuffer.Close()
    End Sub

    Public ReadOnly Property HasTileinfo As Boolean Implements INextGenLevelSet.HasTileinfo
        Get
            Return Tileinfo IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property TileSize As Integer Implements INextGenLevelSet.TileSize
        Get
            Return TileWidth
        End Get
    End Property

    Public ReadOnly Property Hash As Byte() Implements INextGenLevelSet.Hash
        Get
            ' No hash is computed for this format, and IsVeriMapsSigned reports CantSign, so the
            ' signature members return Nothing.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsVeriMapsSigned As VeriMapsSignState Implements INextGenLevelSet.IsVeriMapsSigned
        Get
            Return VeriMapsSignState.CantSign
        End Get
    End Property

    Public ReadOnly Property SignedHash As Byte() Implements INextGenLevelSet.SignedHash
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Signer As String Implements INextGenLevelSet.Signer
        Get
            Return Nothing
        End Get
    End Property

    Public Property SigningCert As VeriMapsCertificate Implements INextGenLevelSet.SigningCert
End Class
