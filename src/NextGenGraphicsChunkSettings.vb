''' <summary>
''' Where each kind of item lies in a NextGenGraphics archive, and how its pixels are stored.
''' </summary>
Public Class NextGenGraphicsChunkSettings
    Public Adapter As NextGenGraphicsColorAdapter
    Public HeaderEntryLength As Integer = 3     'Length of index entry in the file header, in bytes
    Public PictStart As Integer                 'First picture
    Public PictEnd As Integer                   'Last picture
    Public MaskPictStart As Integer             'First masked picture
    Public SpriteStart As Integer               'First sprite
    Public SmallTilesChunk As Integer           'The chunk that holds every 8x8 tile
    Public SmallMaskTilesChunk As Integer       'The chunk that holds every masked 8x8 tile
    Public TileStart As Integer                 'First unmasked tile
    Public TileEnd As Integer                   'Last unmasked tile
    Public MaskTileStart As Integer             'First masked tile
    Public MaskTileEnd As Integer               'Last masked tile
    Public TileDimension As Integer = 16        'Width and height of a tile in pixels
    Public SmallTilesLength As UInteger         'Decompressed length of the small tiles chunk
    Public SmallMaskTilesLength As UInteger     'Decompressed length of the small masked tiles chunk

    Public Shared Function GetBitsPerPixel(Adapter As NextGenGraphicsColorAdapter) As Integer
        Select Case Adapter
            Case NextGenGraphicsColorAdapter.EGA
                Return 4
            Case NextGenGraphicsColorAdapter.CGA
                Return 2
            Case NextGenGraphicsColorAdapter.Mono
                Return 1
            Case Else
                Return 8
        End Select
    End Function

    Public Function GetBitsPerPixel() As Integer
        Return GetBitsPerPixel(Adapter)
    End Function

    ''' <summary>EGA data is planar: each colour bit of a row lies in a plane of its own.</summary>
    Public Function GetRequiresPlaneShuffle() As Boolean
        Return Adapter = NextGenGraphicsColorAdapter.EGA
    End Function

    Public Function GetTileMasked(Chunk As Integer) As Boolean
        Return Chunk >= MaskTileStart And Chunk <= MaskTileEnd
    End Function

    Public Function GetTileDimension(Chunk As Integer) As Integer
        Return TileDimension
    End Function

    ''' <summary>
    ''' The fixed decompressed length of a chunk, or 0 for a chunk that carries its own length.
    ''' </summary>
    Public Function GetDecompLength(Chunk As Integer) As UInteger
        Dim Pixels = TileDimension * TileDimension, Bpp = GetBitsPerPixel()
        If Chunk = SmallTilesChunk Then
            Return SmallTilesLength
        ElseIf Chunk = SmallMaskTilesChunk Then
            Return SmallMaskTilesLength
        ElseIf GetTileMasked(Chunk) Then
            Return If(GetRequiresPlaneShuffle(), Pixels * (Bpp + 1) \ 8, Pixels * Bpp \ 4)
        ElseIf Chunk >= TileStart And Chunk <= TileEnd Then
            Return Pixels * Bpp \ 8
        Else
            Return 0
        End If
    End Function
End Class
