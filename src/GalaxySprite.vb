Imports System.Drawing

Public Class GalaxySprite
    Public HChunks As UShort                        'Horizontal size of sprite in chunks (1 chunk = 8 pixels)
    Public VSize As UShort                          'Vertical size of sprite in chunks (1 chunk = 8 pixels)
    Public Bound As Rectangle                       'The bounds of the sprite within the image
    Public HOffset As UShort                        'The direction to move on the horizontal direction to draw the sprite relative to a chunk
    Public VOffset As UShort                        'The direction to move on the vertical direction to draw the sprite relative to a chunk
    Public Flags As UShort                          'Internal flags used in the original game
    Public Image As MaskedSixteenColorBitmap   'Sprite graphic
End Class
