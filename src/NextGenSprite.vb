Public Class NextGenSprite
    Public HChunks As UShort                        'Horizontal size in units of bits per pixel * 2 pixels
    Public VSize As UShort                          'Vertical size in pixels
    Public HOffset As UShort
    Public VOffset As UShort
    Public Bound As Drawing.Rectangle               'The bounds of the sprite within the image
    Public Shifts As NextGenSpriteShifts
    Public Image As LowColorBitmap
End Class
