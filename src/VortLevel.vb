' Loads and saves a two-plane level grid of 16-bit values: plane 0 holds tiles and plane 1 holds
' sprites. The file is a 4-byte size followed by a block that can be RLEW-compressed. That block
' has a 32-byte header and then each plane, padded to a multiple of 16 bytes.
Imports System.IO

Public Class VortLevel
    ''' <summary>
    ''' Data's third index is the plane: 0 is what Tiles reads and 1 is what Sprites reads.
    ''' </summary>
    Private W, H As UShort
    'Data(X,Y,Z)
    Private Data(,,) As UShort
    Const RLEWFlag As UShort = 65278
    Public Sub New(ByVal Width As UShort, ByVal Height As UShort)
        W = Width : H = Height
        ReDim Data(Width - 1, Height - 1, 1)
    End Sub
    Public Shared Function FromFile(ByVal FullPath As String) As VortLevel
        Dim Fs As New FileStream(FullPath, FileMode.Open, FileAccess.Read)
        ' Skips the 4-byte uncompressed size that ToFile writes before the block.
        Fs.Seek(4, SeekOrigin.Begin)
        Dim M1 As New MemoryStream
        Compression.DecompressRLEW(Fs, RLEWFlag, M1)
        M1.Position = 0
        Dim W, H As UShort

        W = ReadUShort(M1)
        H = ReadUShort(M1)
        Dim VL As New VortLevel(W, H)
        Dim Size As UShort = CUShort(W * H) 'size is the word piece per level or the total number of tiles
        ' Each plane is rounded up to 16 bytes: a 13×7 map has 91 tiles, which is 182 bytes,
        ' padded to 192.
        Dim PSize As UShort = MultipleRoundUp(CUShort(2 * Size), 16) 'actual Plane size is divisible by 16
        For Plane As UShort = 0 To 1
            ' Planes start after the 32-byte header, where width, height, plane count and plane
            ' size sit at offsets 0, 2, 4 and 14.
            M1.Position = CLng(32 + (Plane * PSize))
            For y As Integer = 1 To H
                For x As Integer = 1 To W
                    VL.Data(x - 1, y - 1, Plane) = ReadUShort(M1)
                Next
            Next
        Next
        M1.Close()
        Fs.Close()
        Return VL
    End Function
    Public Sub ToFile(ByVal FullPath As String, Optional ByVal UseRLEW As Boolean = True)
        Dim F As New FileStream(FullPath, FileMode.Create)
        Dim PSize As UShort = CUShort(MultipleRoundUp(2 * Me.W * Me.H, 16))
        Dim M As New MemoryStream
        Dim FSize As Integer = 32 + (2 * PSize)
        ' SetLength zero-fills the header gaps and plane padding.
        M.SetLength(FSize + 4)
        ' This size prefix stays outside the block: copying and compression start at position 4,
        ' and F gets its own size prefix.
        M.Write(UIntegerToByte(CUInt(FSize)), 0, 4)
        M.Position = 4
        WriteUShort(M, Me.W)
        WriteUShort(M, Me.H)
        WriteUShort(M, 2) 'Number of planes.
        M.Position = 18
        WriteUShort(M, PSize)
        For Plane As UShort = 0 To 1
            M.Position = CLng(36 + (Plane * PSize))
            For y As Integer = 0 To H - 1
                For x As Integer = 0 To W - 1
                    WriteUShort(M, Data(x, y, Plane))
                Next
            Next
        Next
        F.Write(UIntegerToByte(CUInt(FSize)), 0, 4)
        M.Position = 4
        If UseRLEW Then
            Dim M2 As New MemoryStream
            Compression.CompressRLEW(M, RLEWFlag, M2)
            M2.Position = 0
            Do Until M2.Position = M2.Length
                F.WriteByte(CByte(M2.ReadByte))
            Loop
        Else
            Do Until M.Position = M.Length
                F.WriteByte(CByte(M.ReadByte))
            Loop
        End If
        F.Close()
        M.Close()
    End Sub
    Default Public Property Tiles(ByVal X As UShort, ByVal Y As UShort) As UShort
        Get
            Return Data(X, Y, 0)
        End Get
        Set(ByVal value As UShort)
            Data(X, Y, 0) = value
        End Set
    End Property
    Public Property Sprites(ByVal X As UShort, ByVal Y As UShort) As UShort
        Get
            Return Data(X, Y, 1)
        End Get
        Set(ByVal value As UShort)
            Data(X, Y, 1) = value
        End Set
    End Property
    Public ReadOnly Property Width() As UShort
        Get
            Return W
        End Get
    End Property
    Public ReadOnly Property Height() As UShort
        Get
            Return H
        End Get
    End Property
End Class
