' Holds a planar graphics archive that is split over a header of offsets, a Huffman dictionary and
' a data file, and converts it to and from typed lists of fonts, pictures, sprites, tiles, text
' screens, terminator images, help texts and raw chunks. A GalaxyGraphicsChunkSettings value maps
' every kind of item to its chunk indices and is stored in ChunkSettings at construction;
' EpisodeSettings can build one. FromFiles reads the header offsets and Huffman-decodes each
' chunk. It parses the size tables at PictTable, MaskPictTable and SpriteTable first, because
' pictures and sprites need their dimensions, then fills the lists through ReadRange and the plane
' readers. ToFiles runs the other way: it encodes the lists into chunk streams at the same
' indices, then writes the header, the data file (Huffman-compressed under RecompressDict when
' chosen) and finally the dictionary file.
Partial Public Class GalaxyGraphics
	''' <summary>
	''' Chunk index layout used by ToFiles. FromFiles passes its Settings here through the
	''' constructor, so a loaded object writes back to the same indices it was read from.
	''' </summary>
	Public ChunkSettings As GalaxyGraphicsChunkSettings
	Public Enum Episode As Byte
		SecretOfOracle = 4
		ArmaggeddonMachine = 5
		AliensAteBabysitter = 6
		KeenDreams = 7
	End Enum

	''' <summary>
	''' Builds a new settings object on each call, so callers may change it freely. Chunks 0, 1 and
	''' 2 hold the picture, masked-picture and sprite size tables for every episode; the other
	''' indices differ per episode. Each range is inclusive: for example, ArmaggeddonMachine sprites
	''' run from chunk 102 to 447, which is 346 chunks. EOF is the chunk count: ToFiles sizes its
	''' chunk array from it, and FromFiles reads no more chunks than that.
	''' </summary>
	Public Shared ReadOnly Property EpisodeSettings(ByVal Episode As Episode) As GalaxyGraphicsChunkSettings
		Get
			Dim X As New GalaxyGraphicsChunkSettings
			X.PictTable = 0
			X.MaskPictTable = 1
			X.SpriteTable = 2
			Select Case Episode
				Case GalaxyGraphics.Episode.ArmaggeddonMachine
					X.FontStart = 3
					X.FontEnd = 5
					X.PicsStart = 6
					X.PicsEnd = 98
					X.MaskPicsStart = 99
					X.MaskPicsEnd = 101
					X.SpriteStart = 102
					X.SpriteEnd = 447
					X.SmallTiles = 448
					X.MaskSmallTiles = 449
					X.TileStart = 450
					X.TileEnd = 1961
					X.MaskTileStart = 1962
					X.MaskTileEnd = 4913
					X.HelpStart = 4914
					X.HelpEnd = 4920
					X.ExitText = 4921
					X.TerminatorStart = 4922
					X.TerminatorEnd = 4923
					X.NoMemoryText = 4924
					X.UnknownStart = 4925
					X.UnknownEnd = 4925
					X.DemoStart = 4926
					X.DemoEnd = 4930
					X.EOF = 4931
					X._SmallUnmaskedChunkLength = 3328
					X._SmallMaskedChunkLength = 800
				Case GalaxyGraphics.Episode.SecretOfOracle
					X.FontStart = 3
					X.FontEnd = 5
					X.PicsStart = 6
					X.PicsEnd = 120
					X.MaskPicsStart = 121
					X.MaskPicsEnd = 123
					X.SpriteStart = 124
					X.SpriteEnd = 520
					X.SmallTiles = 521
					X.MaskSmallTiles = 522
					X.TileStart = 523
					X.TileEnd = 1818
					X.MaskTileStart = 1819
					X.MaskTileEnd = 4734
					X.ExitText = 4735
					X.TerminatorStart = 4736
					X.TerminatorEnd = 4737
					X.NoMemoryText = 4738
					X.HelpStart = 4739
					X.HelpEnd = 4745
					X.DemoStart = 4746
					X.DemoEnd = 4750
					X.UnknownStart = 4751
					X.UnknownEnd = 4752
					X.EOF = 4753
					X._SmallUnmaskedChunkLength = 3328
					X._SmallMaskedChunkLength = 800
				Case GalaxyGraphics.Episode.AliensAteBabysitter
					X.FontStart = 3
					X.FontEnd = 5
					X.PicsStart = 6
					X.PicsEnd = 42
					X.MaskPicsStart = 43
					X.MaskPicsEnd = 45
					X.SpriteStart = 46
					X.SpriteEnd = 435
					X.SmallTiles = 436
					X.MaskSmallTiles = 437
					X.TileStart = 438
					X.TileEnd = 2813
					X.MaskTileStart = 2814
					X.MaskTileEnd = 5549
					X.HelpStart = 5550
					X.HelpEnd = 5550
					X.ExitText = 5551
					X.TerminatorStart = 5552
					X.TerminatorEnd = 5553
					X.NoMemoryText = 5554
					X.DemoStart = 5555
					X.DemoEnd = 5559
					X.EOF = 5560
					X._SmallUnmaskedChunkLength = 3328
					X._SmallMaskedChunkLength = 480
				' Assigns no help, text, terminator, demo or unknown indices. It is the only case
				' that sets _HeaderEntryLength, here to 4 bytes per header entry, so its absent
				' marker is 256^4 - 1 = 4294967295. FromFiles and ToFiles skip ranges whose start
				' is 0 and text screens whose index is not above 0.
				Case GalaxyGraphics.Episode.KeenDreams
                    X.FontStart = 3
                    X.FontEnd = 3
                    X.PicsStart = 4
                    X.PicsEnd = 68
                    X.MaskPicsStart = 69
                    X.MaskPicsEnd = 70
                    X.SpriteStart = 71
                    X.SpriteEnd = 367
                    X.SmallTiles = 368
                    X.MaskSmallTiles = 369
                    X.TileStart = 370
                    X.TileEnd = 1809
                    X.MaskTileStart = 1810
                    X.MaskTileEnd = 3015
                    X.EOF = 3016
                    X._HeaderEntryLength = 4
                    X._SmallUnmaskedChunkLength = 1280
                    X._SmallMaskedChunkLength = 1200
			End Select
			Return X
		End Get
	End Property

    ''' <summary>
    ''' Starts with every list empty and RecompressDict set to the shared recommended tree;
    ''' FromFiles fills the lists afterwards.
    ''' </summary>
    Public Sub New(ByVal Settings As GalaxyGraphicsChunkSettings)
        ChunkSettings = Settings
    End Sub

    ''' <summary>
    ''' Der Huffmanbaum, auf dem das Recompressing basiert
    ''' </summary>
    Public RecompressDict As BinaryTreeNode(Of Byte) = RecommendedRecompressDict

    ''' <summary>
    ''' Gibt einen Huffmanbaum zurück, der bei einer dekomprimierten Galaxy-Grafikdatei für eine möglichst hohe Kompression sorgt.
    ''' </summary>
    Public Shared ReadOnly Property RecommendedRecompressDict As BinaryTreeNode(Of Byte)
        Get
            ' Built once and cached in Compression, so every later call returns the same object;
            ' ToFiles relies on this to tell by reference whether RecompressDict was replaced.
            If Compression.RecommendedHuffmanRecompressDictStorer Is Nothing Then Compression.RecommendedHuffmanRecompressDictStorer = Compression.GenRecommendedHuffmanRecompressDict()
            Return Compression.RecommendedHuffmanRecompressDictStorer
        End Get
    End Property

#Region "In Datei laden"
    Public Shared Function FromFiles(ByVal EgaHead As String, ByVal EgaDict As String, ByVal EgaGraph As String, ByVal Settings As GalaxyGraphicsChunkSettings) As GalaxyGraphics
        ' Opens all three files read-only. The stream overload closes them, and Using also
        ' disposes them if reading throws first.
        Using EgaHeadFile As New IO.FileStream(EgaHead, IO.FileMode.Open, IO.FileAccess.Read), EgaDictFile As New IO.FileStream(EgaDict, IO.FileMode.Open, IO.FileAccess.Read), EgaGraphFile As New IO.FileStream(EgaGraph, IO.FileMode.Open, IO.FileAccess.Read)
            Return FromFiles(EgaHeadFile, EgaDictFile, EgaGraphFile, Settings)
        End Using
    End Function

    ''' <summary>
    ''' Reads an archive laid out as ToFiles writes it, and closes the three streams. List
    ''' position n holds chunk (range start + n): an absent chunk before the last present chunk of
    ''' its range becomes a blank item of its size, and absent chunks after it add nothing.
    ''' </summary>
    Public Shared Function FromFiles(ByVal EgaHead As IO.Stream, ByVal EgaDict As IO.Stream, ByVal EgaGraph As IO.Stream, ByVal Settings As GalaxyGraphicsChunkSettings) As GalaxyGraphics
        Dim Result As New GalaxyGraphics(Settings)
        ' The dictionary is read first because every chunk below is decoded with it.
        Dim Dict As BinaryTreeNode(Of Byte) = Compression.ReadHuffmanTree(EgaDict)

        ' Little-endian entries of _HeaderEntryLength bytes. All bits set marks an absent chunk,
        ' and the last entry is the end of the data.
        Dim Absent As UInteger = CUInt(256 ^ Settings._HeaderEntryLength - 1)
        Dim Offsets As New List(Of UInteger)
        ' Reads entries until the header stream ends, building each one low byte first: bytes 112,
        ' 17, 1 give 112 + 17 * 256 + 1 * 65536 = 70000.
        Do Until EgaHead.Position >= EgaHead.Length
            Dim Address As UInteger = 0
            For I = 0 To Settings._HeaderEntryLength - 1
                Address = Address Or (CUInt(ReadByte(EgaHead)) << (8 * I))
            Next
            Offsets.Add(Address)
        Loop

        ' A present chunk runs to the next present entry. It starts with its decompressed length
        ' unless the settings fix that length.
        Dim Chunks(Math.Min(Offsets.Count - 1, Settings.EOF) - 1) As IO.MemoryStream
        For Chunk = 0 To Chunks.Length - 1
            If Offsets(Chunk) = Absent Then Continue For
            ' Absent entries hold no data, so the packed bytes end at the next present entry. The
            ' search stops at the final entry, which marks the end of the data.
            Dim NextPresent As Integer = Chunk + 1
            Do While Offsets(NextPresent) = Absent And NextPresent < Offsets.Count - 1
                NextPresent += 1
            Loop
            EgaGraph.Position = Offsets(Chunk)
            Dim Length As UInteger = Settings.DecompSize(Chunk)
            ' A DecompSize of 0 means the chunk carries its own length as a leading UInteger;
            ' ToFiles writes that field only in this case.
            If Length = 0 Then Length = ReadUInteger(EgaGraph)
            ' The packed size is measured from the current position, which is after any length
            ' field. For example, a chunk at 1000 with the next present chunk at 1250 and no
            ' length field has 250 packed bytes.
            Dim Packed(CInt(Offsets(NextPresent) - EgaGraph.Position) - 1) As Byte
            EgaGraph.Read(Packed, 0, Packed.Length)
            Chunks(Chunk) = New IO.MemoryStream
            ' Decodes exactly Length bytes into a new stream for this slot.
            Compression.DecompressHuffman(New IO.MemoryStream(Packed), Dict, Length, Chunks(Chunk), True)
            ' Rewinds so each parser below reads the chunk from its first byte.
            Chunks(Chunk).Position = 0
        Next
        ' The streams are closed here, so callers cannot use them after this call.
        EgaHead.Close()
        EgaDict.Close()
        EgaGraph.Close()

        ' Width in bytes and height of each picture and masked picture.
        Dim ReadSizes = Function(Table As IO.MemoryStream) As List(Of Drawing.Size)
                            Dim Sizes As New List(Of Drawing.Size)
                            Do While Table IsNot Nothing AndAlso Table.Position < Table.Length
                                Sizes.Add(New Drawing.Size(ReadUShort(Table), ReadUShort(Table)))
                            Loop
                            Return Sizes
                        End Function
        Dim PictSizes = ReadSizes(Chunks(Settings.PictTable))
        Dim MaskPictSizes = ReadSizes(Chunks(Settings.MaskPictTable))
        Dim SpriteTable As New List(Of GalaxySprite)
        Dim SpriteData = Chunks(Settings.SpriteTable)
        ' Each sprite entry is nine UShorts (18 bytes), read in the order ToFiles writes them; the
        ' With initializers and the FromLTRB arguments are evaluated left to right.
        Do While SpriteData IsNot Nothing AndAlso SpriteData.Position < SpriteData.Length
            Dim Sprite As New GalaxySprite With {.HChunks = ReadUShort(SpriteData), .VSize = ReadUShort(SpriteData), .HOffset = ReadUShort(SpriteData), .VOffset = ReadUShort(SpriteData)}
            Sprite.Bound = Drawing.Rectangle.FromLTRB(ReadUShort(SpriteData), ReadUShort(SpriteData), ReadUShort(SpriteData), ReadUShort(SpriteData))
            Sprite.Flags = ReadUShort(SpriteData)
            SpriteTable.Add(Sprite)
        Loop

        ' A missing font becomes 256 zero widths with height 0.
        ReadRange(Chunks, Settings.FontStart, Settings.FontEnd, Result.Fonts, AddressOf ReadFont, Function(N) New GalaxyFont(New Byte(255) {}, 0))
        ' Table widths are in bytes, so the pixel width is 8 times that and each plane is
        ' width-in-bytes times height. For example, an entry of 40 by 200 gives a 320 x 200
        ' picture with 8000-byte planes. N is the list position, so it indexes the size table
        ' directly.
        ReadRange(Chunks, Settings.PicsStart, Settings.PicsEnd, Result.Pictures,
                  Function(Data, N) ReadBitmap(Data, 0, PictSizes(N).Width * PictSizes(N).Height, PictSizes(N).Width * 8, PictSizes(N).Height),
                  Function(N) New SixteenColorBitmap(PictSizes(N).Width * 8, PictSizes(N).Height))
        ReadRange(Chunks, Settings.MaskPicsStart, Settings.MaskPicsEnd, Result.MaskPictures,
                  Function(Data, N) ReadMaskedBitmap(Data, 0, MaskPictSizes(N).Width * MaskPictSizes(N).Height, MaskPictSizes(N).Width * 8, MaskPictSizes(N).Height, True),
                  Function(N) BlankMaskedBitmap(MaskPictSizes(N).Width * 8, MaskPictSizes(N).Height, True))
        ' A sprite's mask bit is clear where it is Masked.
        ReadRange(Chunks, Settings.SpriteStart, Settings.SpriteEnd, Result.Sprites,
                  Function(Data, N)
                      ' The decoded image is stored on the table entry itself, so Sprites holds
                      ' the same objects as SpriteTable with their images filled in. HChunks
                      ' counts 8-pixel columns.
                      SpriteTable(N).Image = ReadMaskedBitmap(Data, 0, SpriteTable(N).HChunks * SpriteTable(N).VSize, SpriteTable(N).HChunks * 8, SpriteTable(N).VSize, False)
                      Return SpriteTable(N)
                  End Function,
                  Function(N)
                      SpriteTable(N).Image = BlankMaskedBitmap(SpriteTable(N).HChunks * 8, SpriteTable(N).VSize, False)
                      Return SpriteTable(N)
                  End Function)

        ' All 8x8 tiles share one chunk: tile t is rows 8t to 8t + 7 of each plane.
        Dim SmallData = Chunks(Settings.SmallTiles)
        ' A chunk holds 32 bytes per tile (8 rows of 1 byte in each of 4 planes). So 64 tiles make
        ' 2048 bytes with a plane size of 512, and tile 3 starts at row 24 of each plane. A
        ' missing chunk adds no tiles.
        For Tile = 0 To If(SmallData Is Nothing, 0, SmallData.Length \ 32) - 1
            Result.SmallTiles.Add(ReadBitmap(SmallData, Tile * 8, SmallData.Length \ 4, 8, 8))
        Next
        Dim MaskSmallData = Chunks(Settings.MaskSmallTiles)
        ' Masked small tiles use 5 planes: 40 bytes per tile and a plane size of Length \ 5.
        For Tile = 0 To If(MaskSmallData Is Nothing, 0, MaskSmallData.Length \ 40) - 1
            Result.MaskSmallTiles.Add(ReadMaskedBitmap(MaskSmallData, Tile * 8, MaskSmallData.Length \ 5, 8, 8, True))
        Next
        ' Each tile plane is 16 rows of 2 bytes, 32 bytes in all.
        ReadRange(Chunks, Settings.TileStart, Settings.TileEnd, Result.Tiles,
                  Function(Data, N) ReadBitmap(Data, 0, 32, 16, 16), Function(N) New SixteenColorBitmap(16, 16))
        ReadRange(Chunks, Settings.MaskTileStart, Settings.MaskTileEnd, Result.MaskTiles,
                  Function(Data, N) ReadMaskedBitmap(Data, 0, 32, 16, 16, True), Function(N) BlankMaskedBitmap(16, 16, True))

        ' Text screens are read only when the layout gives them an index above 0; ReadB800 returns
        ' Nothing for an absent chunk.
        If Settings.ExitText > 0 Then Result.ExitB800 = ReadB800(Chunks(Settings.ExitText))
        If Settings.NoMemoryText > 0 Then Result.NoMemB800 = ReadB800(Chunks(Settings.NoMemoryText))
        ReadRange(Chunks, Settings.TerminatorStart, Settings.TerminatorEnd, Result.Terminators, AddressOf ReadTerminator, Function(N) New GalaxyTerminator(0, 0))
        ReadRange(Chunks, Settings.HelpStart, Settings.HelpEnd, Result.TextFiles,
                  Function(Data, N) String.Concat(Data.ToArray.Select(Function(Character) Chr(Character))), Function(N) "")
        ' Demo and unknown chunks keep the decoded stream as it is, positioned at 0.
        ReadRange(Chunks, Settings.DemoStart, Settings.DemoEnd, Result.Demos, Function(Data, N) Data, Function(N) New IO.MemoryStream)
        ReadRange(Chunks, Settings.UnknownStart, Settings.UnknownEnd, Result.Unknown, Function(Data, N) Data, Function(N) New IO.MemoryStream)
        Return Result
    End Function

    ''' <summary>
    ''' Adds the items of chunks First to Last to Target, Decode reading present chunks and Blank
    ''' standing in for absent ones; both get the list position. A First of 0 means no range.
    ''' </summary>
    Private Shared Sub ReadRange(Of T)(ByVal Chunks As IO.MemoryStream(), ByVal First As Integer, ByVal Last As Integer, ByVal Target As List(Of T), ByVal Decode As Func(Of IO.MemoryStream, Integer, T), ByVal Blank As Func(Of Integer, T))
        If First = 0 Then Exit Sub
        ' Clips the range to the chunks actually read, since the header may list fewer chunks than
        ' EOF.
        Last = Math.Min(Last, Chunks.Length - 1)
        ' Trims trailing absent chunks. For example, with First 3 and Last 6, where chunks 4, 5
        ' and 6 are absent, only chunk 3 is added; if chunk 5 were present instead, the result
        ' would be chunk 3, a blank for chunk 4, then chunk 5.
        Do While Last >= First AndAlso Chunks(Last) Is Nothing
            Last -= 1
        Loop
        For Chunk = First To Last
            ' Both callbacks receive Chunk - First, the position the item takes in Target; this is
            ' how the size tables and SpriteTable are indexed.
            Target.Add(If(Chunks(Chunk) Is Nothing, Blank(Chunk - First), Decode(Chunks(Chunk), Chunk - First)))
        Next
    End Sub

    ''' <summary>
    ''' Sums Planes planes of Width x Height pixels, plane p counting 2^p. Plane p starts at
    ''' Start + p * PlaneSize, rows are Width / 8 bytes and the leftmost pixel is in bit 7.
    ''' </summary>
    Friend Shared Function ReadPlanes(ByVal Data As IO.Stream, ByVal Start As Integer, ByVal PlaneSize As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Planes As Integer) As Byte(,)
        ' Every value starts at 0 and each plane adds its bit, so pixel values range from 0 to
        ' 2^Planes - 1.
        Dim Values(Width - 1, Height - 1) As Byte
        For Plane = 0 To Planes - 1
            ' Each plane seeks to its own start. Each byte fills 8 columns, so X advances in steps
            ' of 8.
            Data.Position = Start + Plane * PlaneSize
            For Y = 0 To Height - 1
                For X = 0 To Width - 1 Step 8
                    Dim Bits As Byte = ReadByte(Data)
                    For Bit = 0 To 7
                        ' Example: a pixel whose bit is set in planes 0 and 2 sums to 1 + 4 = 5.
                        If (Bits >> (7 - Bit)) And 1 Then Values(X + Bit, Y) += CByte(1 << Plane)
                    Next
                Next
            Next
        Next
        Return Values
    End Function

    Friend Shared Function ReadBitmap(ByVal Data As IO.Stream, ByVal Start As Integer, ByVal PlaneSize As Integer, ByVal Width As Integer, ByVal Height As Integer) As SixteenColorBitmap
        ' Four planes give values from 0 to 15, which are copied one by one into the new bitmap.
        Dim Values = ReadPlanes(Data, Start, PlaneSize, Width, Height, 4)
        Dim Bmp As New SixteenColorBitmap(Width, Height)
        For Y = 0 To Height - 1
            For X = 0 To Width - 1
                Bmp(X, Y) = Values(X, Y)
            Next
        Next
        Return Bmp
    End Function

    ''' <summary>Plane 0 is the mask: Masked is MaskedWhenSet where its bit is set.</summary>
    Private Shared Function ReadMaskedBitmap(ByVal Data As IO.Stream, ByVal Start As Integer, ByVal PlaneSize As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal MaskedWhenSet As Boolean) As MaskedSixteenColorBitmap
        ' Five planes give a sum from 0 to 31. The mask is plane 0, so it is bit 0, and the colour
        ' is the upper 4 bits.
        Dim Values = ReadPlanes(Data, Start, PlaneSize, Width, Height, 5)
        Dim Bmp As New MaskedSixteenColorBitmap(Width, Height)
        For Y = 0 To Height - 1
            For X = 0 To Width - 1
                Bmp(X, Y) = Values(X, Y) >> 1
                ' Example: a sum of 11 (binary 01011) gives colour 5 and mask bit 1, so Masked is
                ' True for tiles and pictures and False for sprites.
                Bmp.Masked(X, Y) = ((Values(X, Y) And 1) = 1) = MaskedWhenSet
            Next
        Next
        Return Bmp
    End Function

    ''' <summary>Colour 0 with the mask bit set on every pixel.</summary>
    Private Shared Function BlankMaskedBitmap(ByVal Width As Integer, ByVal Height As Integer, ByVal MaskedWhenSet As Boolean) As MaskedSixteenColorBitmap
        Dim Bmp As New MaskedSixteenColorBitmap(Width, Height)
        For Y = 0 To Height - 1
            For X = 0 To Width - 1
                Bmp.Masked(X, Y) = MaskedWhenSet
            Next
        Next
        Return Bmp
    End Function

    ''' <summary>Height, 256 glyph offsets (0 for none), 256 widths, then the glyph rows.</summary>
    Private Shared Function ReadFont(ByVal Data As IO.MemoryStream, ByVal N As Integer) As GalaxyFont
        ' Offsets are byte positions inside this chunk. The 2 height bytes, 512 offset bytes and
        ' 256 width bytes put the first glyph at 770 or later.
        Dim Height As UShort = ReadUShort(Data)
        Dim Offsets(255) As UShort
        For CharID = 0 To 255
            Offsets(CharID) = ReadUShort(Data)
        Next
        Dim Widths(255) As Byte
        Data.Read(Widths, 0, 256)
        Dim Font As New GalaxyFont(Widths, Height)
        For CharID = 0 To 255
            If Offsets(CharID) = 0 Then
                ' Absent glyphs are kept as Nothing, which ToFiles writes back as offset 0.
                Font.CharacterData(CharID) = Nothing
                Continue For
            End If
            Data.Position = Offsets(CharID)
            For Y = 0 To Height - 1
                ' Each glyph row is ceiling(width / 8) bytes. A width of 10 uses 2 bytes per row,
                ' and the second byte contributes only bits 7 and 6.
                For X = 0 To Widths(CharID) - 1 Step 8
                    Dim Bits As Byte = ReadByte(Data)
                    For Bit = 0 To Math.Min(7, Widths(CharID) - X - 1)
                        Font.CharacterData(CharID)(X + Bit, Y) = (Bits >> (7 - Bit)) And 1
                    Next
                Next
            Next
        Next
        Return Font
    End Function

    ''' <summary>80 columns of a character code and an attribute byte, BackColor * 16 + ForeColor.</summary>
    Private Shared Function ReadB800(ByVal Data As IO.MemoryStream) As GalaxyB800
        If Data Is Nothing Then Return Nothing
        ' Each row is 160 bytes, or 80 pairs. A 4000-byte chunk gives 25 rows, and any bytes
        ' beyond whole rows are ignored.
        Dim Screen As New GalaxyB800(80, CUShort(Data.Length \ 160))
        For Y = 0 To Screen.VSize - 1
            For X = 0 To Screen.HSize - 1
                Dim Code As Byte = ReadByte(Data), Attribute As Byte = ReadByte(Data)
                ' Example: attribute 31 gives BackColor 1 and ForeColor 15.
                Screen.Data(X, Y) = New GalaxyB800.GalaxyB800Char With {.Character = Chr(Code), .BackColor = Attribute \ 16, .ForeColor = Attribute Mod 16}
            Next
        Next
        Return Screen
    End Function

    ''' <summary>
    ''' Height, width and row offsets, then each row as runs that alternate between zero and set
    ''' pixels, starting with zero, up to 65535. Set pixels read as 1.
    ''' </summary>
    Private Shared Function ReadTerminator(ByVal Data As IO.MemoryStream, ByVal N As Integer) As GalaxyTerminator
        Dim Height As UShort = ReadUShort(Data), Width As UShort = ReadUShort(Data)
        Dim Terminator As New GalaxyTerminator(Width, Height)
        ' Row offsets are byte positions inside the chunk, and each row is read from its own
        ' offset.
        Dim RowStarts(Height - 1) As UShort
        For Y = 0 To Height - 1
            RowStarts(Y) = ReadUShort(Data)
        Next
        For Y = 0 To Height - 1
            Data.Position = RowStarts(Y)
            Dim X As Integer = 0, IsSet As Boolean = False
            Dim Run As UShort = ReadUShort(Data)
            ' Example: runs 3, 2, 65535 leave pixels 0 to 2 unset and set pixels 3 and 4. Pixels
            ' after the last run are not touched.
            Do Until Run = 65535US
                For I = 1 To Run
                    If IsSet Then Terminator.Data(X, Y) = 1
                    X += 1
                Next
                IsSet = Not IsSet
                Run = ReadUShort(Data)
            Loop
        Next
        Return Terminator
    End Function

#End Region
#Region "Nach Datei speichern"
    ''' <summary>
    ''' This list and the ones below are written in order from their range start; items beyond the
    ''' range end are dropped by ToFiles.
    ''' </summary>
    Public Fonts As New List(Of GalaxyFont)

    Public Pictures As New List(Of SixteenColorBitmap)

    Public MaskPictures As New List(Of MaskedSixteenColorBitmap)

    ''' <summary>
    ''' Each item carries both its 18-byte table entry and its image, and ToFiles writes the table
    ''' and the image chunks from the same items.
    ''' </summary>
    Public Sprites As New List(Of GalaxySprite)

    ''' <summary>
    ''' All small tiles share one chunk, so that chunk grows with the count; each tile is read and
    ''' written as 8 x 8.
    ''' </summary>
    Public SmallTiles As New List(Of SixteenColorBitmap)

    Public MaskSmallTiles As New List(Of MaskedSixteenColorBitmap)

    Public Tiles As New List(Of SixteenColorBitmap)

    Public MaskTiles As New List(Of MaskedSixteenColorBitmap)

    ''' <summary>
    ''' Nothing when the layout gives no exit text index or the chunk is absent.
    ''' </summary>
    Public ExitB800 As GalaxyB800
    Public NoMemB800 As GalaxyB800
    Public TextFiles As New List(Of String)

    Public Terminators As New List(Of GalaxyTerminator)

    ''' <summary>
    ''' These streams are placed in the chunk array by reference, and ToFiles rewinds them to 0
    ''' before writing.
    ''' </summary>
    Public Demos As New List(Of IO.MemoryStream)

    Public Unknown As New List(Of IO.MemoryStream)

    ''' <summary>
    ''' Encodes every list into its chunk stream, then writes the three files. ExplicitCompress
    ''' forces Huffman compression even with the recommended dictionary.
    ''' </summary>
    Public Sub ToFiles(ByVal EgaHead As String, ByVal EgaDict As String, ByVal EgaGraph As String, Optional ByVal ExplicitCompress As Boolean = False)
        With Me.ChunkSettings
            ' One slot per chunk index from 0 to EOF - 1; slots left Nothing are written as absent
            ' header entries.
            Dim Chunks(.EOF - 1) As IO.MemoryStream

            Dim ColorInfoStream As New IO.MemoryStream
            For Each Pict In Pictures
                ' The table holds the width in bytes: 320 pixels give 40.
                WriteUShort(ColorInfoStream, Pict.Width / 8)
                WriteUShort(ColorInfoStream, Pict.Height)
            Next
            Chunks(.PictTable) = ColorInfoStream

            Dim MskColorInfoStream As New IO.MemoryStream
            For Each Pict In MaskPictures
                WriteUShort(MskColorInfoStream, Pict.Width / 8)
                WriteUShort(MskColorInfoStream, Pict.Height)
            Next
            Chunks(.MaskPictTable) = MskColorInfoStream

            Dim SpritesInfoStream As New IO.MemoryStream
            For Each Sprite In Sprites
                WriteUShort(SpritesInfoStream, Sprite.HChunks)
                WriteUShort(SpritesInfoStream, Sprite.VSize)
                WriteUShort(SpritesInfoStream, Sprite.HOffset)
                WriteUShort(SpritesInfoStream, Sprite.VOffset)
                WriteUShort(SpritesInfoStream, Sprite.Bound.Left)
                WriteUShort(SpritesInfoStream, Sprite.Bound.Top)
                WriteUShort(SpritesInfoStream, Sprite.Bound.Right)
                WriteUShort(SpritesInfoStream, Sprite.Bound.Bottom)
                WriteUShort(SpritesInfoStream, Sprite.Flags)
            Next
            Chunks(.SpriteTable) = SpritesInfoStream


            'Schriftarten komprimieren
            Dim ChunkCounter As UShort = .FontStart
            For Each Font As GalaxyFont In Fonts
                If ChunkCounter > .FontEnd Then Exit For
                Dim Stream As New IO.MemoryStream

                ' The layout mirrors ReadFont: height, 256 offsets, 256 widths, then the glyph
                ' rows.
                WriteUShort(Stream, Font.VSize)

                Dim OffsetData(255) As UShort

                With Stream
                    ' Leaves room for the 256 two-byte offsets, which are filled in once glyph
                    ' positions are known. Writing past the end of a MemoryStream fills the gap
                    ' with zeros.
                    .Position += 512
                End With

                'Werte schreiben
                For CharCounter = 1 To 256
                    'Breite schreiben
                    Stream.WriteByte(Font.HSize(CharCounter - 1))
                Next
                For CharCounter = 1 To 256
                    If Not Font.CharacterData(CharCounter - 1) Is Nothing Then
                        ' Glyph offsets are positions inside this chunk; characters without data
                        ' keep offset 0.
                        OffsetData(CharCounter - 1) = Stream.Position
                        'Zeichen bearbeiten
                        For Y = 1 To Font.VSize
                            For X = 1 To Math.Ceiling(Font.HSize(CharCounter - 1) / 8)
                                Dim Nummer As Byte = 0
                                For Sub_X = 7 To 0 Step -1
                                    ' Pixel (X - 1) * 8 + 7 - Sub_X goes to bit Sub_X, so the
                                    ' leftmost pixel is in bit 7. Pixels past the width leave the
                                    ' low bits at 0; width 10, for example, writes only bits 7 and
                                    ' 6 of the second byte.
                                    If (X - 1) * 8 + (7 - Sub_X) >= Font.HSize(CharCounter - 1) Then Exit For
                                    Nummer += Font.CharacterData(CharCounter - 1)((X - 1) * 8 + (7 - Sub_X), Y - 1) * 2 ^ Sub_X
                                Next
                                Stream.WriteByte(Nummer)
                            Next
                        Next
                    End If
                Next

                ' The offsets go right after the 2-byte height.
                Stream.Position = 2
                For CharCounter = 1 To 256
                    WriteUShort(Stream, OffsetData(CharCounter - 1))
                Next
                Chunks(ChunkCounter) = Stream
                ChunkCounter += 1
            Next
            ChunkCounter = .PicsStart
            For Each BMP As SixteenColorBitmap In Pictures
                If ChunkCounter > .PicsEnd Then Exit For
                Dim Stream As New IO.MemoryStream
                'Farbwerte aufbereiten
                Dim ColorData(3, BMP.Height * (BMP.Width / 8) - 1) As Byte
                For Y = 1 To BMP.Height
                    For X = 1 To BMP.Width / 8
                        Dim PlaneBytes(3) As Byte
                        'Eine Reihe (8 Pixel) bearbeiten
                        For Bit = 7 To 0 Step -1
                            'Für vier untereinanderliegende Punkte Nummer aufsummieren
                            Dim Nummer As Byte = BMP((X - 1) * 8 + (7 - Bit), Y - 1) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                            ' Splits the colour into plane bits by subtracting powers of two from
                            ' the largest down. For example, 13 sets planes 3, 2 and 0, and each
                            ' set plane gets bit Bit of its byte.
                            For Bit_2 = 3 To 0 Step -1
                                If Nummer - 2 ^ Bit_2 >= 0 Then
                                    Nummer -= 2 ^ Bit_2
                                    PlaneBytes(Bit_2) += 2 ^ Bit
                                End If
                            Next
                        Next
                        For Bit = 0 To 3
                            ColorData(Bit, (Y - 1) * (BMP.Width / 8) + X - 1) = PlaneBytes(Bit)
                        Next
                    Next
                Next
                ' Writes whole planes one after another, the layout ReadPlanes reads with a plane
                ' size of Height * Width / 8.
                For Plane = 0 To 3
                    For ByteIndex = 1 To BMP.Height * (BMP.Width / 8)
                        Stream.WriteByte(ColorData(Plane, ByteIndex - 1))
                    Next
                Next
                Chunks(ChunkCounter) = Stream
                ChunkCounter += 1
            Next
            ChunkCounter = .MaskPicsStart
            For Each MBMP As MaskedSixteenColorBitmap In MaskPictures
                If ChunkCounter > .MaskPicsEnd Then Exit For
                Dim Stream As New IO.MemoryStream
                'Farbwerte aufbereiten
                Dim ColorData(4, MBMP.Height * (MBMP.Width / 8) - 1) As Byte
                For Y = 1 To MBMP.Height
                    For X = 1 To MBMP.Width / 8
                        Dim PlaneBytes(4) As Byte
                        'Eine Reihe (8 Pixel) bearbeiten
                        For Bit = 7 To 0 Step -1
                            'Für vier untereinanderliegende Punkte Nummer aufsummieren
                            Dim Nummer As Byte = 2 * MBMP((X - 1) * 8 + (7 - Bit), Y - 1) + IIf(MBMP.Masked((X - 1) * 8 + (7 - Bit), Y - 1), 1, 0) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                            ' The sum is 2 * colour, plus 1 where Masked, so plane 0 carries the
                            ' mask. For example, colour 5 masked gives 11, which sets planes 3, 1
                            ' and 0.
                            For Bit_2 = 4 To 0 Step -1
                                If Nummer - 2 ^ Bit_2 >= 0 Then
                                    Nummer -= 2 ^ Bit_2
                                    PlaneBytes(Bit_2) += 2 ^ Bit
                                End If
                            Next
                        Next
                        For Bit = 0 To 4
                            ColorData(Bit, (Y - 1) * (MBMP.Width / 8) + X - 1) = PlaneBytes(Bit)
                        Next
                    Next
                Next
                For Plane = 0 To 4
                    For ByteIndex = 1 To MBMP.Height * (MBMP.Width / 8)
                        Stream.WriteByte(ColorData(Plane, ByteIndex - 1))
                    Next
                Next
                Chunks(ChunkCounter) = Stream
                ChunkCounter += 1
            Next
            ChunkCounter = .SpriteStart
            For Each Sprite In Sprites
                If ChunkCounter > .SpriteEnd Then Exit For
                Dim Stream As New IO.MemoryStream
                'Farbwerte aufbereiten
                Dim ColorData(4, Sprite.VSize * Sprite.HChunks - 1) As Byte
                For Y = 1 To Sprite.VSize
                    For X = 1 To Sprite.HChunks
                        Dim PlaneBytes(4) As Byte
                        'Eine Reihe (8 Pixel) bearbeiten
                        For Bit = 7 To 0 Step -1
                            'Für vier untereinanderliegende Punkte Nummer aufsummieren
                            Dim Nummer As Byte = 2 * Sprite.Image((X - 1) * 8 + (7 - Bit), Y - 1) + IIf(Sprite.Image.Masked((X - 1) * 8 + (7 - Bit), Y - 1), 0, 1) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                            ' For sprites the mask bit is 1 where the pixel is not Masked. This is
                            ' the reverse of pictures and tiles, and the sense ReadMaskedBitmap
                            ' uses for sprites.
                            For Bit_2 = 4 To 0 Step -1
                                If Nummer - 2 ^ Bit_2 >= 0 Then
                                    Nummer -= 2 ^ Bit_2
                                    PlaneBytes(Bit_2) += 2 ^ Bit
                                End If
                            Next
                        Next
                        For Bit = 0 To 4
                            ColorData(Bit, (Y - 1) * Sprite.HChunks + X - 1) = PlaneBytes(Bit)
                        Next
                    Next
                Next
                For Plane = 0 To 4
                    For ByteIndex = 1 To Sprite.VSize * Sprite.HChunks
                        Stream.WriteByte(ColorData(Plane, ByteIndex - 1))
                    Next
                Next
                Chunks(ChunkCounter) = Stream
                ChunkCounter += 1
            Next

            Dim ColorStream As New IO.MemoryStream

            ' One array holds all small tiles: entry (plane, 8t + line) holds that line of tile t.
            Dim ColorDataSmall(3, 8 * SmallTiles.Count) As Object

            For SmallTile = 1 To SmallTiles.Count
                For Line = 1 To 8
                    Dim PlaneBytes(3) As Byte
                    'Eine Reihe (8 Pixel) bearbeiten
                    For Pix = 7 To 0 Step -1
                        'Für vier untereinanderliegende Punkte Nummer aufsummieren
                        Dim Nummer As Byte = SmallTiles(SmallTile - 1)(7 - Pix, Line - 1) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                        For Bit_2 = 3 To 0 Step -1
                            If Nummer - 2 ^ Bit_2 >= 0 Then
                                Nummer -= 2 ^ Bit_2
                                PlaneBytes(Bit_2) += 2 ^ Pix
                            End If
                        Next
                    Next
                    For Bit = 0 To 3
                        ColorDataSmall(Bit, ((SmallTile - 1) * 8) + Line - 1) = PlaneBytes(Bit)
                    Next
                Next
            Next

            ' Plane p of tile t lands at p * 8 * Count + 8t, so FromFiles finds it with start 8t
            ' and a plane size of Length \ 4.
            For Plane = 0 To 3
                For Y = 1 To 8 * SmallTiles.Count
                    ColorStream.WriteByte(ColorDataSmall(Plane, Y - 1))
                Next
            Next
            Chunks(.SmallTiles) = ColorStream

            Dim MaskColorStream As New IO.MemoryStream

            ' Same layout as the unmasked small tiles but with 5 planes, so FromFiles uses a plane
            ' size of Length \ 5.
            Dim MaskColorDataSmall(4, 8 * MaskSmallTiles.Count) As Object

            For SmallTile = 1 To MaskSmallTiles.Count
                For Line = 1 To 8
                    Dim PlaneBytes(4) As Byte
                    'Eine Reihe (8 Pixel) bearbeiten
                    For Pix = 7 To 0 Step -1
                        'Für vier untereinanderliegende Punkte Nummer aufsummieren
                        Dim Nummer As Byte = 2 * MaskSmallTiles(SmallTile - 1)(7 - Pix, Line - 1) + IIf(MaskSmallTiles(SmallTile - 1).Masked(7 - Pix, Line - 1), 1, 0) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                        ' The mask bit is set where Masked, as for masked pictures and tiles.
                        For Bit_2 = 4 To 0 Step -1
                            If Nummer - 2 ^ Bit_2 >= 0 Then
                                Nummer -= 2 ^ Bit_2
                                PlaneBytes(Bit_2) += 2 ^ Pix
                            End If
                        Next
                    Next
                    For Bit = 0 To 4
                        MaskColorDataSmall(Bit, ((SmallTile - 1) * 8) + Line - 1) = PlaneBytes(Bit)
                    Next
                Next
            Next

            For Plane = 0 To 4
                For Y = 1 To 8 * MaskSmallTiles.Count
                    MaskColorStream.WriteByte(MaskColorDataSmall(Plane, Y - 1))
                Next
            Next
            Chunks(.MaskSmallTiles) = MaskColorStream


            ChunkCounter = .TileStart
            For Each Tile In Tiles
                If ChunkCounter > .TileEnd Then Exit For

                Dim NewStream As New IO.MemoryStream
                ' Each 16 x 16 tile is 32 bytes per plane. The outer loop runs over the second
                ' pixel index: 16 rows of 2 bytes.
                Dim ColorData(3, 32 - 1) As Byte
                For Column = 1 To 16
                    For Chunk = 1 To 2
                        Dim PlaneBytes(3) As Byte
                        'Eine Reihe (8 Pixel) bearbeiten
                        For Bit = 7 To 0 Step -1
                            'Für vier untereinanderliegende Punkte Nummer aufsummieren
                            Dim Nummer As Byte = Tile((Chunk - 1) * 8 + (7 - Bit), Column - 1) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                            For Bit_2 = 3 To 0 Step -1
                                If Nummer - 2 ^ Bit_2 >= 0 Then
                                    Nummer -= 2 ^ Bit_2
                                    PlaneBytes(Bit_2) += 2 ^ Bit
                                End If
                            Next
                        Next
                        For Bit = 0 To 3
                            ' Row r, half c lands at byte 2r + c, because Tile.Width / 8 is 2 for
                            ' a 16-pixel-wide tile.
                            ColorData(Bit, (Column - 1) * (Tile.Width / 8) + Chunk - 1) = PlaneBytes(Bit)
                        Next
                    Next
                Next
                For Plane = 0 To 3
                    For X = 1 To 32
                        NewStream.WriteByte(ColorData(Plane, X - 1))
                    Next
                Next
                Chunks(ChunkCounter) = NewStream
                ChunkCounter += 1
            Next
            ChunkCounter = .MaskTileStart
            For Each Tile In MaskTiles
                If ChunkCounter > .MaskTileEnd Then Exit For

                Dim NewStream As New IO.MemoryStream
                ' Masked tiles use 5 planes of 32 bytes, 160 bytes per tile, with the mask in
                ' plane 0.
                Dim ColorData(4, 32 - 1) As Byte
                For Column = 1 To 16
                    For Chunk = 1 To 2
                        Dim PlaneBytes(4) As Byte
                        'Eine Reihe (8 Pixel) bearbeiten
                        For Bit = 7 To 0 Step -1
                            'Für vier untereinanderliegende Punkte Nummer aufsummieren
                            Dim Nummer As Byte = 2 * Tile((Chunk - 1) * 8 + (7 - Bit), Column - 1) + IIf(Tile.Masked((Chunk - 1) * 8 + (7 - Bit), Column - 1), 1, 0) 'Addition. Wenn z.B. 1, dann nur erster Bit gesetzt, bei 2 nur zweiter Bit.....
                            For Bit_2 = 4 To 0 Step -1
                                If Nummer - 2 ^ Bit_2 >= 0 Then
                                    Nummer -= 2 ^ Bit_2
                                    PlaneBytes(Bit_2) += 2 ^ Bit
                                End If
                            Next
                        Next
                        For Bit = 0 To 4
                            ColorData(Bit, (Column - 1) * (Tile.Width / 8) + Chunk - 1) = PlaneBytes(Bit)
                        Next
                    Next
                Next
                For Plane = 0 To 4
                    For X = 1 To 32
                        NewStream.WriteByte(ColorData(Plane, X - 1))
                    Next
                Next
                Chunks(ChunkCounter) = NewStream
                ChunkCounter += 1
            Next

            ' Stores the screen as character and attribute pairs in the given slot of Chunks;
            ' BackColor 1 with ForeColor 15 gives attribute 31.
            Dim WriteB800 = Sub(B800 As GalaxyB800, ByVal ChunkID As UShort)
                                Dim Stream As New IO.MemoryStream
                                For Y = 1 To B800.VSize
                                    For X As UInt16 = 1 To B800.HSize
                                        With B800.Data(X - 1, Y - 1)
                                            Stream.WriteByte(Asc(.Character))
                                            Stream.WriteByte(CType(.BackColor * 16 + .ForeColor, Byte))
                                        End With
                                    Next
                                Next
                                Chunks(ChunkID) = Stream
                            End Sub
            If ChunkSettings.ExitText > 0 Then WriteB800(Me.ExitB800, ChunkSettings.ExitText)


            ChunkCounter = .TerminatorStart
            For Each Terminator In Terminators
                ' A range start of 0 means the layout has no terminators, matching ReadRange.
                If ChunkCounter = 0 Then Exit For
                If ChunkCounter > .TerminatorEnd Then Exit For
                Dim Stream As New IO.MemoryStream
                ' Height comes first, then width, as ReadTerminator reads them. The row offset
                ' table (2 bytes per row) is skipped here and filled in at the end.
                WriteUShort(Stream, Terminator.VSize)
                WriteUShort(Stream, Terminator.HSize)
                With Stream
                    .Position += 2 * Terminator.VSize
                End With

                Dim OffsetData(Terminator.VSize - 1) As UShort

                'Zeilen konvertieren
                For Line = 1 To Terminator.VSize
                    OffsetData(Line - 1) = Stream.Position
                    'Zeile konvertieren
                    Dim LastDif As UInt16 = 0

                    ' Runs alternate starting with unset pixels, so a row whose first pixel is set
                    ' writes a run of 0 first.
                    Dim DifStat As Boolean = True 'TRUE => Schwarz
                    Dim X As UInt16 = 0
                    Do
                        ' When the pixel kind changes, the finished run is written. Example: the
                        ' row 0, 0, 0, 1, 1 writes 3, then 2 after the loop, then 65535.
                        If Not ((Terminator.Data(X, Line - 1) = 0) = DifStat) Then
                            DifStat = Not DifStat
                            WriteUShort(Stream, LastDif)
                            LastDif = 0
                        End If
                        X += 1
                        LastDif += 1
                    Loop While X <> Terminator.HSize
                    WriteUShort(Stream, LastDif)
                    ' 65535 ends the row for ReadTerminator.
                    WriteUShort(Stream, 65535US)

                Next
                ' The row offsets follow the 4 bytes of height and width.
                Stream.Position = 4
                For Line = 1 To Terminator.VSize
                    WriteUShort(Stream, OffsetData(Line - 1))
                Next
                Chunks(ChunkCounter) = Stream
                ChunkCounter += 1
            Next

            If ChunkSettings.NoMemoryText > 0 Then WriteB800(Me.NoMemB800, ChunkSettings.NoMemoryText)

            ChunkCounter = .HelpStart
            For Each Text As String In TextFiles
                If ChunkCounter = 0 Then Exit For
                If ChunkCounter > .HelpEnd Then Exit For
                Dim Stream As New IO.MemoryStream
                ' Each character is written as one byte through Asc, the reverse of Chr in
                ' FromFiles.
                For Each Character As Char In Text
                    Stream.WriteByte(Asc(Character))
                Next
                Chunks(ChunkCounter) = Stream
                ChunkCounter += 1
            Next
            ChunkCounter = .DemoStart
            For Each Demo As IO.MemoryStream In Demos
                If ChunkCounter = 0 Then Exit For
                If ChunkCounter > .DemoEnd Then Exit For
                ' The caller's stream object itself goes into the chunk, and it is later read from
                ' position 0.
                Chunks(ChunkCounter) = Demo
                ChunkCounter += 1
            Next
            ChunkCounter = .UnknownStart
            For Each UnknownChunk As IO.MemoryStream In Unknown
                If ChunkCounter = 0 Then Exit For
                If ChunkCounter > .UnknownEnd Then Exit For
                Chunks(ChunkCounter) = UnknownChunk
                ChunkCounter += 1
            Next

            ' FileMode.Create replaces any existing files.
            Dim EgaHeadStream As New IO.FileStream(EgaHead, IO.FileMode.Create)
            Dim EgaGraphStream As New IO.FileStream(EgaGraph, IO.FileMode.Create)

            ' Writes the address low byte first in _HeaderEntryLength bytes; 70000 with 3 bytes
            ' gives 112, 17, 1.
            Dim WriteHeaderAddress = Sub(ByVal Address As UInt32)
                                         For X = 1 To Me.ChunkSettings._HeaderEntryLength
                                             EgaHeadStream.WriteByte(CType(Address Mod 256, Byte))
                                             Address = Address >> 8
                                         Next
                                     End Sub

            ' Each entry is the data file position where a chunk starts; consecutive entries bound
            ' its packed bytes, as FromFiles expects.
            For ChunkCounter = 1 To Chunks.Count
                Dim ChunkData As IO.MemoryStream = Chunks(ChunkCounter - 1)
                If ChunkData Is Nothing Then
                    ' All bits set marks the chunk absent, for example 16777215 with 3-byte
                    ' entries.
                    WriteHeaderAddress(256 ^ Me.ChunkSettings._HeaderEntryLength - 1)
                Else
                    WriteHeaderAddress(EgaGraphStream.Position)
                    ' The decompressed length is stored only when the layout has no fixed size for
                    ' this chunk, mirroring FromFiles.
                    If Me.ChunkSettings.DecompSize(ChunkCounter - 1) = 0 Then WriteUInteger(EgaGraphStream, ChunkData.Length)
                    ChunkData.Position = 0
                    ' Compresses with RecompressDict when it has been replaced or ExplicitCompress
                    ' is set; otherwise the decompressed bytes are copied as they are. The
                    ' reference test depends on RecommendedRecompressDict returning its cached
                    ' tree.
                    If ((RecompressDict Is RecommendedRecompressDict) = False) Or ExplicitCompress Then
                        Compression.CompressHuffman(ChunkData, Compression.HuffmanLinearDictionary(Me.RecompressDict), EgaGraphStream)
                    Else
                        Compression.CopyStream(ChunkData, EgaGraphStream)
                    End If
                End If
            Next
            ' The final entry is the end of the data, which bounds the last present chunk.
            WriteHeaderAddress(EgaGraphStream.Length)

            EgaHeadStream.Close()
            EgaGraphStream.Close() 'Graph schließen

            Dim DictStream As New IO.FileStream(EgaDict, IO.FileMode.Create)
            ' The dictionary file holds RecompressDict whether or not the chunks were compressed
            ' with it.
            Compression.WriteHuffmanTree(DictStream, Me.RecompressDict)
            DictStream.Close()
        End With
    End Sub
#End Region
End Class
