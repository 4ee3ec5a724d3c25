Public Class GalaxyGraphicsChunkSettings
    Public PictTable As UShort
    Public MaskPictTable As UShort
    Public SpriteTable As UShort
    Public FontStart As UShort                  'Offset of first font
    Public FontEnd As UShort                    'Offset of last font
    Public PicsStart As UShort                  'Offset of first picture
    Public PicsEnd As UShort                    'Offset of last picture
    Public MaskPicsStart As UShort              'Offset of first masked picture
    Public MaskPicsEnd As UShort                'Offset of last masked picture
    Public SpriteStart As UShort                'Offset of first sprite
    Public SpriteEnd As UShort                  'Offset of last sprite
    Public SmallTiles As UShort                 'Offset of unmasked group of 35 tiles with descriptors
    Public MaskSmallTiles As UShort             'Offset of masked group of 35 tiles with descriptors
    Public TileStart As UShort                  'Offset of first unmasked tile
    Public TileEnd As UShort                    'Offset of last unmasked tile
    Public MaskTileStart As UShort              'Offset of first masked tile
    Public MaskTileEnd As UShort                'Offset of last masked tile
    Public ExitText As UShort                   'Various ACSII text chunks
    Public TerminatorStart As UShort            'Terminator pictures (Only Wolf3D Use I Think)
    Public TerminatorEnd As UShort
    Public NoMemoryText As UShort               'Out Of Mem Error
    Public HelpStart As UShort
    Public HelpEnd As UShort
    Public DemoStart As UShort
    Public DemoEnd As UShort
    Public UnknownStart As UShort
    Public UnknownEnd As UShort
    Public EOF As UShort
    Public _HeaderEntryLength As UShort = 3I   'Length of index entry in the file header, in bytes.
    Public _SmallUnmaskedChunkLength As UShort 'Length in bytes of the Small Unmasked chunk (if any)
    Public _SmallMaskedChunkLength As UShort   'Length length of the Small Masked chunk (if any)
    Public _UnmaskedTileChunkLength As UShort = 128I 'Length of an unmasked tile chunk (if any)
    Public _MaskedTileChunkLength As UShort = 160I   'Length of a masked tile chunk (if any)
    Public _TilesOnly As Boolean                'True if this only contains the 'Tile 8' data chunks.
    Public _LevelTilesOnly As Boolean           'True if this only contains the 'Tile 16' level stuff
    Public _DecompStart As UShort               'Start of chunks that need to be pre-decompressed (for further audio use)
    Public _DecompEnd As UShort                 'End of said chunks

    'Return the decompressed size of a chunk, given its ID.
    Public Function DecompSize(ByVal ChunkID As UShort) As UInteger
        Dim Length As UInteger

        'Tiles
        If (ChunkID >= Me.TileStart) And (ChunkID <= Me.TileEnd) Then
            Length = _UnmaskedTileChunkLength
        ElseIf (ChunkID >= Me.MaskTileStart) And (ChunkID <= Me.MaskTileEnd) Then
            Length = _MaskedTileChunkLength
            'Small Tiles
        ElseIf ChunkID = Me.SmallTiles Then
            Length = _SmallUnmaskedChunkLength
        ElseIf ChunkID = Me.MaskSmallTiles Then
            Length = _SmallMaskedChunkLength
        Else
            Length = 0UI
        End If

        Return Length
    End Function
End Class
