Imports FMod.BaseOps

''' <summary>
''' Reads and writes a level set kept in three streams: a header file of per-level offsets and
''' compressed header sizes (optionally followed by tile info), a data file holding the level
''' headers and planes, and a Huffman dictionary used to decode both.
''' </summary>
Public Class DreamsLevels
    Implements INextGenLevelSet
    ''' <summary>
    ''' Decoded per-level header: three plane offsets into the data file, three plane byte lengths
    ''' (each counting the 2-byte length prefix in front of the plane), the map size in tiles, and
    ''' the slot number 0 to 99 the level occupies.
    ''' </summary>
    Private Class LevelEntry
        Public Location(2) As UInteger
        Public Length(2) As UShort
        Public Width As UShort
        Public Height As UShort
        Public Name As String
        Public HeaderCompressedSize As Byte
        Public ID As Byte
    End Class
    Public Property Levels As New Dictionary(Of Byte, GalaxyLevel) Implements INextGenLevelSet.Levels
    ''' <summary>
    ''' ToFiles chooses between Huffman coding and a plain copy by reference comparison. Leaving
    ''' this as the shared recommended instance makes ToFiles copy planes and headers uncoded unless
    ''' ExplicitCompression is set.
    ''' </summary>
    Public RecompressDict As BinaryTreeNode(Of Byte) = RecommendedRecompressDict
    Public Shared ReadOnly Property RecommendedRecompressDict As BinaryTreeNode(Of Byte)
        Get
            ' The tree is generated once and kept in a shared store, so every caller gets the same
            ' object, which the identity checks in ToFiles depend on.
            If Compression.RecommendedHuffmanRecompressDictStorer Is Nothing Then Compression.RecommendedHuffmanRecompressDictStorer = Compression.GenRecommendedHuffmanRecompressDict()
            ' make sure it's not Nothing
            Return Compression.RecommendedHuffmanRecompressDictStorer
        End Get
    End Property
    Public Shared Function FromFiles(GameMaps As String, MapHead As String, MapDict As String, Optional TileInfoSettings As GalaxyGraphicsChunkSettings = Nothing) As DreamsLevels
        ' All three files are opened read-only. The stream overload closes them itself, and Using
        ' still disposes them if it throws.
        Using GameMapsFile As New IO.FileStream(GameMaps, IO.FileMode.Open, IO.FileAccess.Read), MapHeadFile As New IO.FileStream(MapHead, IO.FileMode.Open, IO.FileAccess.Read), MapDictFile As New IO.FileStream(MapDict, IO.FileMode.Open, IO.FileAccess.Read)
            Return FromFiles(GameMapsFile, MapHeadFile, MapDictFile, TileInfoSettings)
        End Using
    End Function
    Public Shared Function FromFiles(GameMaps As IO.Stream, MapHead As IO.Stream, MapDict As IO.Stream, Optional TileInfoSettings As GalaxyGraphicsChunkSettings = Nothing) As DreamsLevels
        Dim RetLevels As New DreamsLevels
        ' The dictionary stream is read once and closed, and this one tree decodes both the
        ' headers and the planes below.
        Dim HuffTree = Compression.ReadHuffmanTree(MapDict)
        MapDict.Close()
        ' The first word of the header file is the tag that marks runs in RLEW-coded planes.
        ' ToFiles always writes &HABCD here.
        Dim RlewTag = ReadUShort(MapHead)
        Dim HeaderOffsets(99) As UInteger
        Dim RawLvs As New List(Of LevelEntry)
        ' 100 four-byte offsets follow, one per level slot. A zero offset means the slot is empty.
        For i = 1 To 100
            HeaderOffsets(i - 1) = ReadUInteger(MapHead)
        Next
        Dim CompressedHeaderSizes(99) As Byte
        For i = 1 To 100
            ' A header file may end before all 100 size bytes. On a read failure every remaining
            ' slot falls back to &H2A, which equals the length of the uncompressed header ToFiles
            ' builds: 3×4 offsets + 3×2 lengths + 2 + 2 size + 16 name + 4 tag = 42.
            Try
                CompressedHeaderSizes(i - 1) = ReadByte(MapHead)
            Catch
                For j = i - 1 To 99
                    CompressedHeaderSizes(j) = &H2A
                Next
                Exit For
            End Try
        Next
        ' Tile info is parsed from whatever follows the size table, but only when settings were
        ' given and bytes remain.
        If TileInfoSettings IsNot Nothing And MapHead.Position < MapHead.Length Then RetLevels.Tileinfo = GalaxyTiles.FromFile(MapHead, TileInfoSettings)
        MapHead.Close()
        GameMaps.Position = 0
        ' A signed data file starts with this 8-character marker, then the signer name and a
        ' 128-byte signature. SHA-512 is taken over everything after the signature. The absolute
        ' seeks below make the stream position left here irrelevant.
        If ReadString(GameMaps, 8) = "Briberia" Then
            RetLevels.VmSigner = ReadVarlenString(GameMaps)
            Dim SignedHash(127) As Byte
            GameMaps.Read(SignedHash, 0, 128)
            RetLevels.VmSignedHash = SignedHash
            Dim GameMapData(GameMaps.Length - GameMaps.Position - 1) As Byte
            GameMaps.Read(GameMapData, 0, GameMapData.Length)
            RetLevels.VmHash = VeriMaps.Sha512(GameMapData)
        End If
        ' A slot yields a level only when both its offset and its compressed header size are
        ' non-zero.
        For i = 0 To 99
            If HeaderOffsets(i) > 0 And CompressedHeaderSizes(i) > 0 Then
                GameMaps.Position = HeaderOffsets(i)
                Dim HeaderDataStream As New IO.MemoryStream
                Dim HeaderData(CompressedHeaderSizes(i) - 1) As Byte
                GameMaps.Read(HeaderData, 0, CompressedHeaderSizes(i))
                HeaderDataStream.Write(HeaderData, 0, CompressedHeaderSizes(i))
                HeaderDataStream.Position = 0
                Dim RawHeader As New IO.MemoryStream
                ' The header is Huffman-decoded to &H2A bytes and then parsed in the same field
                ' order ToFiles writes it.
                Compression.DecompressHuffman(HeaderDataStream, HuffTree, &H2A, RawHeader, True)
                RawHeader.Position = 0
                HeaderDataStream.Close()
                Dim HeaderObj As New LevelEntry
                For i2 = 0 To 2
                    HeaderObj.Location(i2) = ReadUInteger(RawHeader)
                Next
                For i2 = 0 To 2
                    HeaderObj.Length(i2) = ReadUShort(RawHeader)
                Next
                HeaderObj.Width = ReadUShort(RawHeader)
                HeaderObj.Height = ReadUShort(RawHeader)
                ' Only 15 of the 16 name bytes are read. ToFiles stores the name plus a null
                ' terminator padded to 16.
                HeaderObj.Name = ReadString(RawHeader, 15)
                HeaderObj.HeaderCompressedSize = CompressedHeaderSizes(i)
                HeaderObj.ID = CByte(i)
                RawLvs.Add(HeaderObj)
            End If
        Next
        For Each Entry In RawLvs
            Dim LvObj As New GalaxyLevel(Entry.Width, Entry.Height)
            LvObj.Name = Entry.Name
            ' Each plane is a 2-byte decoded length followed by Length-2 Huffman-coded bytes.
            ' After decoding, a 2-byte expanded length is skipped and the rest is RLEW-expanded
            ' with the tag from the header file.
            For i = 0 To 2
                If Entry.Length(i) > 0 Then
                    GameMaps.Position = Entry.Location(i)
                    Dim DecompLen = ReadUShort(GameMaps)
                    Dim CompressedDataStream As New IO.MemoryStream
                    Dim CompressedData(Entry.Length(i) - 1 - 2) As Byte
                    GameMaps.Read(CompressedData, 0, Entry.Length(i) - 2)
                    CompressedDataStream.Write(CompressedData, 0, Entry.Length(i) - 2)
                    CompressedDataStream.Position = 0
                    Dim DecompFakeRleData As New IO.MemoryStream
                    Compression.DecompressHuffman(CompressedDataStream, HuffTree, DecompLen, DecompFakeRleData, False)
                    DecompFakeRleData.Position = 0
                    ReadUShort(DecompFakeRleData) 'The length of the plane once RLEW-decompressed
                    Dim RawLevelData As New IO.MemoryStream
                    Compression.DecompressRLEW(DecompFakeRleData, RlewTag, RawLevelData)
                    RawLevelData.Position = 0
                    CompressedDataStream.Close()
                    DecompFakeRleData.Close()
                    ' Planes are row-major 16-bit tiles with x varying fastest, so a 64×64 plane
                    ' is 4096 words, or 8192 bytes.
                    For y = 1 To Entry.Height
                        For x = 1 To Entry.Width
                            LvObj.Data(x - 1, y - 1, i) = ReadUShort(RawLevelData)
                        Next
                    Next
                    RawLevelData.Close()
                Else
                    ' Every level needs all three planes. One plane with zero length aborts the
                    ' whole load.
                    Throw New InvalidOperationException("Plane missing")
                End If
            Next
            ' Levels are keyed by slot index, so ToFiles writes each level back into the same
            ' slot.
            RetLevels.Levels.Add(Entry.ID, LvObj)
        Next
        GameMaps.Close()
        Return RetLevels
    End Function
    ''' <summary>
    ''' Writes the set in the layout FromFiles reads. Both file streams are opened with Create,
    ''' which truncates existing files.
    ''' </summary>
    Public Sub ToFiles(GameMaps As String, MapHead As String, MapDict As String, Optional ExplicitCompression As Boolean = False, Optional SaveTileinfo As Boolean = True)
        Dim MapHeadStream As New IO.FileStream(MapHead, IO.FileMode.Create)
        Dim GameMapsStream As New IO.FileStream(GameMaps, IO.FileMode.Create)
        Dim SignHashOffset, SignHashOffsetEnd As Int32
        Dim SignIt = SigningCert IsNot Nothing
        If SignIt Then
            ' Only the first 8 characters are stored, giving the marker FromFiles checks. A
            ' 128-byte placeholder is reserved for the signature, which is filled in once all data
            ' is written.
            WriteString(GameMapsStream, "BriberiaRSA", 8)
            WriteVarlenString(GameMapsStream, SigningCert.Name)
            SignHashOffset = CInt(GameMapsStream.Position)
            Dim Placeholder(127) As Byte
            GameMapsStream.Write(Placeholder, 0, 128)
            SignHashOffsetEnd = CInt(GameMapsStream.Position)
        Else
            ' Unsigned files get a 9-byte marker instead, whose first 8 characters FromFiles does
            ' not treat as signed.
            WriteString(GameMapsStream, " NORVARA ", 9)
        End If
        ' The RLEW tag, matching the one passed to CompressRLEW below.
        WriteUShort(MapHeadStream, &HABCD)
        Dim LinearDict As Dictionary(Of Byte, BinaryTreeNode(Of Byte).ChildSide()) = Nothing
        ' The linear code table is built only when the Huffman branch below will use it; otherwise
        ' LinearDict stays Nothing.
        If Not RecommendedRecompressDict Is RecompressDict Or ExplicitCompression Then
            LinearDict = Compression.HuffmanLinearDictionary(RecompressDict)
        End If
        Dim HeaderSizes(99) As Byte
        Dim CurLvObj As GalaxyLevel = Nothing
        For LvID = 0 To 99
            ' A missing slot writes a zero offset and keeps header size 0, and FromFiles skips
            ' such slots.
            If Levels.ContainsKey(CByte(LvID)) Then
                CurLvObj = Levels(CByte(LvID))
                Dim NewEntry As New LevelEntry
                With NewEntry
                    .Width = CUShort(CurLvObj.Width)
                    .Height = CUShort(CurLvObj.Height)
                    .Name = CurLvObj.Name
                End With
                ' Per plane: serialize the tiles, prefix their raw byte length, RLEW-compress,
                ' then write a 2-byte length of that buffer followed by the buffer, either coded
                ' or copied.
                For i = 0 To 2
                    Dim PreRLEW As New IO.MemoryStream
                    For y = 1 To NewEntry.Height
                        For x = 1 To NewEntry.Width
                            WriteUShort(PreRLEW, CUShort(CurLvObj.Data(x - 1, y - 1, i)))
                        Next
                    Next
                    PreRLEW.Position = 0
                    Dim FRLEWdat As New IO.MemoryStream
                    WriteUShort(FRLEWdat, CUShort(PreRLEW.Length))
                    Compression.CompressRLEW(PreRLEW, &HABCD, FRLEWdat)
                    FRLEWdat.Position = 0
                    ' Location points at the 2-byte prefix, so Length below counts the prefix too,
                    ' matching the Length-2 bytes FromFiles reads after it.
                    NewEntry.Location(i) = CUInt(GameMapsStream.Position)
                    WriteUShort(GameMapsStream, CUShort(FRLEWdat.Length))
                    PreRLEW.Close()
                    If Not RecompressDict Is RecommendedRecompressDict Or ExplicitCompression Then
                        Compression.CompressHuffman(FRLEWdat, LinearDict, GameMapsStream)
                    Else
                        Compression.CopyStream(FRLEWdat, GameMapsStream)
                    End If
                    NewEntry.Length(i) = CUShort(GameMapsStream.Position - NewEntry.Location(i))
                    FRLEWdat.Close()
                Next
                ' The header offset is the current position, because the header is written right
                ' after this level's planes.
                WriteUInteger(MapHeadStream, CUInt(GameMapsStream.Position))
                Dim RawHeader As New IO.MemoryStream
                For i = 0 To 2
                    WriteUInteger(RawHeader, NewEntry.Location(i))
                Next
                For i = 0 To 2
                    WriteUShort(RawHeader, NewEntry.Length(i))
                Next
                WriteUShort(RawHeader, NewEntry.Width)
                WriteUShort(RawHeader, NewEntry.Height)
                ' The name plus terminator fills 16 bytes, and a 4-byte tag follows, completing
                ' the 42-byte raw header.
                WriteString(RawHeader, NewEntry.Name & vbNullChar, 16)
                WriteString(RawHeader, "FMod", 4)
                RawHeader.Position = 0
                Dim HeaderSizePos = CUInt(GameMapsStream.Position)
                If Not RecompressDict Is RecommendedRecompressDict Or ExplicitCompression Then
                    Compression.CompressHuffman(RawHeader, LinearDict, GameMapsStream)
                Else
                    Compression.CopyStream(RawHeader, GameMapsStream)
                End If
                RawHeader.Close()
                ' The size is stored as a byte, so a header must encode to at most 255 bytes or
                ' CByte throws.
                HeaderSizes(LvID) = CByte(GameMapsStream.Position - HeaderSizePos)
            Else
                WriteUInteger(MapHeadStream, 0)
            End If
        Next
        ' The signature covers every byte after the placeholder, the same range FromFiles hashes.
        ' The 128-byte result then overwrites the placeholder.
        If SignIt Then
            Dim HashedData(CInt(GameMapsStream.Length - SignHashOffsetEnd - 1)) As Byte
            GameMapsStream.Position = SignHashOffsetEnd
            GameMapsStream.Read(HashedData, 0, HashedData.Length)
            Dim HashSig = VeriMaps.SignHash(VeriMaps.Sha512(HashedData), SigningCert.RSA)
            GameMapsStream.Position = SignHashOffset
            GameMapsStream.Write(HashSig, 0, 128)
        End If
        ' The offset table ends at 2 + 100×4 = 402 bytes, which is where the header-size bytes
        ' start.
        Do Until MapHeadStream.Position = 402
            WriteUInteger(MapHeadStream, 0)
        Loop
        ' 100 header-size bytes follow, then the optional tile info, in the layout FromFiles
        ' expects.
        For LvID = 0 To 99
            MapHeadStream.WriteByte(HeaderSizes(LvID))
        Next
        If SaveTileinfo And HasTileinfo Then Tileinfo.ToFile(MapHeadStream)
        GameMapsStream.Close()
        MapHeadStream.Close()
        Dim MapDictStream As New IO.FileStream(MapDict, IO.FileMode.Create)
        ' The dictionary file gets RecompressDict even when the data was copied uncoded.
        Compression.WriteHuffmanTree(MapDictStream, RecompressDict)
        MapDictStream.Close()
    End Sub
    Public ReadOnly Property HasTileinfo As Boolean Implements INextGenLevelSet.HasTileinfo
        Get
            Return Tileinfo IsNot Nothing
        End Get
    End Property
    Public Property Tileinfo As GalaxyTiles Implements INextGenLevelSet.Tileinfo
    Public ReadOnly Property TileSize As Integer Implements INextGenLevelSet.TileSize
        Get
            Return 16
        End Get
    End Property
    ''' <summary>
    ''' These three fields are filled only by FromFiles when the signed marker is found. They stay
    ''' Nothing otherwise, which IsVeriMapsSigned reports as not signed.
    ''' </summary>
    Private VmSigner As String
    Private VmSignedHash() As Byte
    Private VmHash() As Byte
    Public ReadOnly Property Hash As Byte() Implements INextGenLevelSet.Hash
        Get
            Return VmHash
        End Get
    End Property
    Public ReadOnly Property IsVeriMapsSigned As VeriMapsSignState Implements INextGenLevelSet.IsVeriMapsSigned
        Get
            Return IIf(VmSignedHash Is Nothing, VeriMapsSignState.NotSigned, VeriMapsSignState.Signed)
        End Get
    End Property
    Public ReadOnly Property SignedHash As Byte() Implements INextGenLevelSet.SignedHash
        Get
            Return VmSignedHash
        End Get
    End Property
    Public ReadOnly Property Signer As String Implements INextGenLevelSet.Signer
        Get
            Return VmSigner
        End Get
    End Property
    ''' <summary>
    ''' When set, ToFiles signs the data file with this certificate's RSA key and records its Name
    ''' as the signer.
    ''' </summary>
    Public Property SigningCert As VeriMapsCertificate Implements INextGenLevelSet.SigningCert
End Class
