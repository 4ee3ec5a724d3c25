Public Class GalaxyTerminator
    '[Header]
    Public HSize As UShort      'Horizontal size of terminator in bytes
    Public VSize As UShort      'Vertical size of terminator in pixels
    '[Data]
    Public Data(,) As Byte      '[X][Y]

    'For use when creating a new terminator
    Public Sub New(ByVal Width As UShort, ByVal Height As UShort)
        HSize = Width
        VSize = Height
        ReDim Data(HSize - 1, VSize - 1)
    End Sub
End Class
