''' <summary>
''' Holds a font's height and its glyph images, keyed by character code.
''' </summary>
Public Class NextGenFont
    Public Height As UShort
    Public Characters As New Dictionary(Of Integer, LowColorBitmap)     'Glyphs by character code

    Public Sub New(Height As UShort)
        Me.Height = Height
    End Sub
End Class
