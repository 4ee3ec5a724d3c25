' Converts a three-file planar graphics set to and from lists of 16-colour bitmaps. The set is a
' header of tables, a latch file holding fonts, tiles and unmasked images, and a sprite file
' holding masked sprites. FromFiles reads the header's plane sizes, table pointers, count/offset
' pairs and compression word, then loads each data file (LZW-decoded when flagged) and cuts the
' images out with GalaxyGraphics.ReadBitmap and ReadPlanes. ToFiles reverses this: it splits each
' 8-pixel row chunk into one byte per plane, collects the bytes per plane, and writes the planes
' one after another.
Imports System.Drawing
Imports System.IO

Public Class VortGraphics
    Public Unmasked As New List(Of VortImage)
    Public Font As New List(Of SixteenColorBitmap)
    Public Tiles As New List(Of SixteenColorBitmap)
    Public Sprites As New List(Of VortSprite)
#Region "Support Class"
    ''' <summary>
    ''' One 16-byte header record: width in 8-pixel chunks, height in rows, byte offset within the
    ''' unmasked section of a latch plane, and an 8-byte name.
    ''' </summary>
    Private Class UnmaskedEntry
        Public HChunks As UShort
        Public VSize As UShort
        Public LatchLocation As UInteger
        Public Name As String
    End Class
    ''' <summary>
    ''' One 32-byte sprite record, stored four times per sprite; SpritLocationBlocks counts 16-byte
    ''' units within a sprite plane, and each bound edge is stored multiplied by 256.
    ''' </summary>
    Private Class MaskedEntry
        Public HChunks As UShort
        Public VSize As UShort
        Public LocationOffset As UShort
        Public SpritLocationBlocks As UInteger
        Public Bound As Rectangle
        Public Name As String
    End Class
#End Region
    ''' <summary>
    ''' Reads the three files that ToFiles writes: the header of tables, the latch file (font,
    ''' tiles, unmasked images) and the sprite file, each LZW-compressed as the header's
    ''' compression word says.
    ''' </summary>
    Public Shared Function FromFiles(ByVal EgaHead As String, ByVal EgaLatch As String, ByVal EgaSprit As String) As VortGraphics
        Dim Result As New VortGraphics
        Dim EgahFile As New FileStream(EgaHead, FileMode.Open, FileAccess.Read)
        Dim LatchPlaneSize As UInteger = ReadUInteger(EgahFile)
        Dim SpritePlaneSize As UInteger = ReadUInteger(EgahFile)
        Dim UnmaskedTable As UInteger = ReadUInteger(EgahFile)
        Dim SpriteTable As UInteger = ReadUInteger(EgahFile)
        ' Count/offset pairs: font, the empty slot, tiles, unmasked images and sprites.
        Dim Counts(4) As UShort, Offsets(4) As UInteger
        ' Slot 1 is read only so that the later pairs line up; ToFiles writes zeros there.
        For I As Integer = 0 To 4
            Counts(I) = ReadUShort(EgahFile)
            Offsets(I) = ReadUInteger(EgahFile)
        Next
        ' Compression flags: 1 means the sprite file is compressed, 2 the latch file, 3 both; 0 or
        ' any other value means both are read raw.
        Dim CompressionLevel As UShort = ReadUShort(EgahFile)
        Dim Unmaskeds As New List(Of UnmaskedEntry)
        EgahFile.Position = UnmaskedTable
        For I As Integer = 1 To Counts(3)
            Unmaskeds.Add(New UnmaskedEntry With {.HChunks = ReadUShort(EgahFile), .VSize = ReadUShort(EgahFile), .LatchLocation = ReadUInteger(EgahFile), .Name = ReadString(EgahFile, 8)})
        Next
        ' Only the first of each sprite's four entries is read.
        Dim Maskeds As New List(Of MaskedEntry)
        For I As Integer = 0 To Counts(4) - 1
            EgahFile.Position = SpriteTable + 128 * I
            Dim VE As New MaskedEntry With {.HChunks = ReadUShort(EgahFile), .VSize = ReadUShort(EgahFile), .LocationOffset = ReadUShort(EgahFile), .SpritLocationBlocks = ReadUShort(EgahFile)}
            ' VB evaluates arguments left to right, so the four words are taken as left, top,
            ' right, bottom, the order ToFiles writes them; dividing by 256 undoes the scaling, so
            ' a stored 2048 gives 8.
            VE.Bound = Rectangle.FromLTRB(ReadUShort(EgahFile) \ 256, ReadUShort(EgahFile) \ 256, ReadUShort(EgahFile) \ 256, ReadUShort(EgahFile) \ 256)
            VE.Name = ReadString(EgahFile, 16)
            Maskeds.Add(VE)
        Next
        EgahFile.Close()

        ' A compressed file starts with its decompressed length and the LZW code bits.
        Dim ReadData = Function(Path As String, Compressed As Boolean) As MemoryStream
                           Dim Output As New MemoryStream
                           Using Input As New FileStream(Path, FileMode.Open, FileAccess.Read)
                               If Compressed Then
                                   ReadUInteger(Input)
                                   ' The decompressed length was skipped above; the next word is
                                   ' the LZW code width, which ToFiles always writes as 12.
                                   Compression.DecompressLZW(Input, CByte(ReadUShort(Input)), Output)
                               Else
                                   Compression.CopyStream(Input, Output)
                               End If
                           End Using
                           Return Output
                       End Function
        Dim Latch = ReadData(EgaLatch, CompressionLevel = 2 Or CompressionLevel = 3)
        Dim Sprit = ReadData(EgaSprit, CompressionLevel = 1 Or CompressionLevel = 3)

        Dim ReadImage = Function(Start As Long, Width As Integer, Height As Integer) GalaxyGraphics.ReadBitmap(Latch, Start, LatchPlaneSize, Width, Height)
        For I As Integer = 0 To Counts(0) - 1
            Result.Font.Add(ReadImage(Offsets(0) + I * 8, 8, 8))
        Next
        For I As Integer = 0 To Counts(2) - 1
            Result.Tiles.Add(ReadImage(Offsets(2) + I * 32, 16, 16))
        Next
        For Each VE As UnmaskedEntry In Unmaskeds
            ' LatchLocation is relative to the unmasked section at Offsets(3), and the width is
            ' HChunks × 8, so 3 chunks give 24 pixels.
            Result.Unmasked.Add(New VortImage With {.Image = ReadImage(Offsets(3) + VE.LatchLocation, VE.HChunks * 8, VE.VSize), .Name = VE.Name})
        Next
        ' Plane 4 of the sprite data is the mask.
        For Each VE As MaskedEntry In Maskeds
            ' The sprite's start is its block number × 16 bytes, so block 5 is byte 80; five
            ' planes are read, the four colour planes plus the mask.
            Dim Values = GalaxyGraphics.ReadPlanes(Sprit, VE.SpritLocationBlocks * 16, SpritePlaneSize, VE.HChunks * 8, VE.VSize, 5)
            Dim Bmp As New MaskedSixteenColorBitmap(VE.HChunks * 8, VE.VSize)
            For Y As Integer = 0 To VE.VSize - 1
                For X As Integer = 0 To VE.HChunks * 8 - 1
                    ' The low four bits are the colour; a value above 15 means the mask bit was
                    ' set, which becomes Masked = True.
                    Bmp(X, Y) = Values(X, Y) And 15
                    Bmp.Masked(X, Y) = Values(X, Y) > 15
                Next
            Next
            Result.Sprites.Add(New VortSprite With {.Image = Bmp, .Bound = VE.Bound, .Name = VE.Name})
        Next
        Return Result
    End Function
    ''' <summary>
    ''' CompressionLevel uses the same codes FromFiles reads. Font characters must be 8×8 and tiles
    ''' 16×16, and image and sprite widths must be multiples of 8 so that HChunks × 8 gives back the
    ''' width.
    ''' </summary>
    Public Sub ToFiles(ByVal EgaHead As String, ByVal EgaLatch As String, ByVal EgaSprit As String, Optional ByVal CompressionLevel As Byte = 3)
        Dim EgahFile As New FileStream(EgaHead, FileMode.Create)
        Dim EGALatchData As New MemoryStream
        Dim EGASpr As New MemoryStream
        Dim UnmaskedPlanes() As List(Of Byte) = {New List(Of Byte), New List(Of Byte), New List(Of Byte), New List(Of Byte)}
        Dim MaskedPlanes() As List(Of Byte) = {New List(Of Byte), New List(Of Byte), New List(Of Byte), New List(Of Byte), New List(Of Byte)}
        ' Pixel 0 goes to bit 7. Each pixel's bits are peeled off from the top, so a value of 5 at
        ' pixel 0 sets bit 7 in planes 2 and 0. The 2 ^ Bit term makes the subtraction Double, so
        ' a negative difference cannot overflow a Byte.
        Dim AddUnmaskedPlaneBytes = Sub(Pixels As Byte())
                                        Dim Planes(3) As Byte
                                        For PixelIndex As Integer = 0 To 7
                                            Dim Pixel As Byte = Pixels(PixelIndex)
                                            For Bit As Integer = 3 To 0 Step -1
                                                If Pixel - 2 ^ Bit >= 0 Then
                                                    Planes(Bit) = CByte(Planes(Bit) + 2 ^ (7 - PixelIndex))
                                                    Pixel = CByte(Pixel - 2 ^ Bit)
                                                End If
                                            Next
                                        Next
                                        For PlaneIndex As Integer = 0 To 3
                                            UnmaskedPlanes(PlaneIndex).Add(Planes(PlaneIndex))
                                        Next
                                    End Sub
        ' This is the same split with a fifth bit, so a pixel value of 16 or more sets its bit in
        ' plane 4, the mask.
        Dim AddMaskedPlaneBytes = Sub(Pixels As Byte())
                                      Dim Planes(4) As Byte
                                      For PixelIndex As Integer = 0 To 7
                                          Dim Pixel As Byte = Pixels(PixelIndex)
                                          For Bit As Integer = 4 To 0 Step -1
                                              If Pixel - 2 ^ Bit >= 0 Then
                                                  Planes(Bit) = CByte(Planes(Bit) + 2 ^ (7 - PixelIndex))
                                                  Pixel = CByte(Pixel - 2 ^ Bit)
                                              End If
                                          Next
                                      Next
                                      For PlaneIndex As Integer = 0 To 4
                                          MaskedPlanes(PlaneIndex).Add(Planes(PlaneIndex))
                                      Next
                                  End Sub
        ' All planes of one kind grow in step, so plane 0's length is both the size of every plane
        ' and the next free offset.
        Dim PlaneByteCount = Function(Masked As Boolean) As UInteger
                                 If Masked Then
                                     Return CUInt(MaskedPlanes(0).Count)
                                 Else
                                     Return CUInt(UnmaskedPlanes(0).Count)
                                 End If
                             End Function
        For Each V As SixteenColorBitmap In Font
            For J As Integer = 0 To 7
                Dim ByteArray(7) As Byte
                For I As Integer = 0 To 7
                    ByteArray(I) = V(I, J)
                Next
                AddUnmaskedPlaneBytes(ByteArray)
            Next
        Next
        For Each V As SixteenColorBitmap In Tiles
            ' Each tile row is two 8-pixel chunks, left then right, which gives the 32 bytes per
            ' plane that FromFiles steps by.
            For J As Integer = 0 To 15
                For I As Integer = 0 To 1
                    Dim ByteArray(7) As Byte
                    For K As Integer = 0 To 7
                        ByteArray(K) = V(I * 8 + K, J)
                    Next
                    AddUnmaskedPlaneBytes(ByteArray)
                Next
            Next
        Next
        Dim Unmaskeds As New List(Of UnmaskedEntry)
        For Each V As VortImage In Unmasked
            Dim VE As New UnmaskedEntry
            VE.HChunks = CUShort(V.Image.Width / 8)
            VE.VSize = CUShort(V.Image.Height)
            VE.Name = V.Name
            ' The offset within the unmasked section is the bytes so far minus the font and tile
            ' bytes. With 3 characters (24 bytes) and 2 tiles (64 bytes), the first image is at 0,
            ' and after a 2-chunk by 10-row image the next one is at 20.
            VE.LatchLocation = CUInt(PlaneByteCount(False) - (Font.Count * 8) - (Tiles.Count * 32))
            For j As Integer = 1 To VE.VSize
                For i As Integer = 1 To VE.HChunks
                    Dim ByteArray(7) As Byte
                    For K As Integer = 0 To 7
                        ByteArray(K) = V.Image((i - 1) * 8 + K, j - 1)
                    Next
                    AddUnmaskedPlaneBytes(ByteArray)
                Next
            Next
            Unmaskeds.Add(VE)
        Next
        Dim Maskeds As New List(Of MaskedEntry)
        For Each V As VortSprite In Sprites
            'Vortrox sprite location is divided by 16.
            Dim VE As New MaskedEntry
            VE.HChunks = CUShort(V.Image.Width / 8)
            VE.VSize = CUShort(V.Image.Height)
            VE.Name = V.Name
            ' The padding below keeps the byte count a multiple of 16, so this division is exact.
            VE.SpritLocationBlocks = CUInt(PlaneByteCount(True) / 16)
            VE.Bound = V.Bound
            VE.LocationOffset = 0
            For j As Integer = 1 To VE.VSize
                For i As Integer = 1 To VE.HChunks
                    Dim ByteArray(7) As Byte
                    For K As Integer = 0 To 7
                        ' Masked pixels get 16 added so that AddMaskedPlaneBytes sets their
                        ' mask-plane bit.
                        ByteArray(K) = V.Image((i - 1) * 8 + K, j - 1) + IIf(V.Image.Masked((i - 1) * 8 + K, j - 1), 16, 0)
                    Next
                    AddMaskedPlaneBytes(ByteArray)
                Next
            Next
            ' Pads all five planes with zeros to a 16-byte boundary: a first sprite of 3 chunks by
            ' 10 rows (30 bytes) gets 2 bytes, so the next sprite starts at block 2.
            Do Until PlaneByteCount(True) Mod 16 = 0
                For Each Plane As List(Of Byte) In MaskedPlanes
                    Plane.Add(0)
                Next
            Loop
            Maskeds.Add(VE)
        Next
        ' The header is 48 bytes: two plane sizes (4 bytes each), two table pointers (4 each),
        ' five count/offset pairs (6 each) and the compression word (2). That is 16 + 30 + 2 = 48,
        ' where the unmasked table begins; the sprite table follows its 16-byte records.
        WriteUInteger(EgahFile, PlaneByteCount(False))
        WriteUInteger(EgahFile, PlaneByteCount(True))
        WriteUInteger(EgahFile, 48) 'Pointer 1
        WriteUInteger(EgahFile, 48 + (16 * Unmasked.Count)) 'Pointer 2
        WriteUShort(EgahFile, CUShort(Font.Count))
        WriteUInteger(EgahFile, 0)
        WriteUShort(EgahFile, 0)
        WriteUInteger(EgahFile, 0)
        WriteUShort(EgahFile, CUShort(Tiles.Count))
        WriteUInteger(EgahFile, CUInt(Font.Count * 8))
        WriteUShort(EgahFile, CUShort(Unmasked.Count))
        WriteUInteger(EgahFile, CUInt(Font.Count * 8 + Tiles.Count * 32))
        WriteUShort(EgahFile, CUShort(Sprites.Count))
        WriteUInteger(EgahFile, 0)
        WriteUShort(EgahFile, CompressionLevel)
        For Each V As UnmaskedEntry In Unmaskeds
            WriteUShort(EgahFile, V.HChunks)
            WriteUShort(EgahFile, V.VSize)
            WriteUInteger(EgahFile, V.LatchLocation)
            WriteString(EgahFile, V.Name, 8)
        Next
        For Each V As MaskedEntry In Maskeds
            Dim Movement As Byte = 0
            ' The first copy keeps HChunks and the other three store HChunks + 1; all four point
            ' at the same sprite data.
            For I As Integer = 1 To 4
                WriteUShort(EgahFile, CUShort(V.HChunks + Movement))
                WriteUShort(EgahFile, V.VSize)
                WriteUShort(EgahFile, V.LocationOffset)
                WriteUShort(EgahFile, CUShort(V.SpritLocationBlocks))
                WriteUShort(EgahFile, CUShort(V.Bound.Left * 256))
                WriteUShort(EgahFile, CUShort(V.Bound.Top * 256))
                WriteUShort(EgahFile, CUShort(V.Bound.Right * 256))
                WriteUShort(EgahFile, CUShort(V.Bound.Bottom * 256))
                WriteString(EgahFile, V.Name, 16)
                If Movement = 0 Then
                    Movement = 1
                End If
            Next
        Next
        For I As Integer = 0 To 3
            For Each By As Byte In UnmaskedPlanes(I)
                EGALatchData.WriteByte(By)
            Next
        Next
        For I As Integer = 0 To 4
            For Each By As Byte In MaskedPlanes(I)
                EGASpr.WriteByte(By)
            Next
        Next
        EGALatchData.Position = 0
        EGASpr.Position = 0

        Dim EGALatchFile As New FileStream(EgaLatch, FileMode.Create)

        If CompressionLevel = 2 Or CompressionLevel = 3 Then
            ' The file begins with the uncompressed length and code width 12, the same prefix
            ' FromFiles skips and reads.
            WriteUInteger(EGALatchFile, CUInt(EGALatchData.Length))
            WriteUShort(EGALatchFile, 12)
            Compression.CompressLZW(EGALatchData, 12, EGALatchFile)
        Else
            Do Until EGALatchData.Position = EGALatchData.Length
                EGALatchFile.WriteByte(CByte(EGALatchData.ReadByte))
            Loop
        End If

        Dim EGASprFile As New FileStream(EgaSprit, FileMode.Create)

        If CompressionLevel = 1 Or CompressionLevel = 3 Then
            WriteUInteger(EGASprFile, CUInt(EGASpr.Length))
            WriteUShort(EGASprFile, 12)
            Compression.CompressLZW(EGASpr, 12, EGASprFile)
        Else
            Do Until EGASpr.Position = EGASpr.Length
                EGASprFile.WriteByte(CByte(EGASpr.ReadByte))
            Loop
        End If

        EGALatchData.Close()
        EGASpr.Close()
        EgahFile.Close()
        EGALatchFile.Close()
        EGASprFile.Close()
    End Sub
End Class
Public Class VortSprite
    Public Image As MaskedSixteenColorBitmap
    Public Bound As Rectangle
    Public Name As String
End Class
Public Class VortImage
    Public Image As SixteenColorBitmap
    Public Name As String
End Class
