Public Class GalaxyB800
    Public HSize As UShort      'Horizontal size of B800 text in chars
    Public VSize As UShort      'Vertical size of B800 text in chars
    Public Data(,) As GalaxyB800Char       'X, Y

    'For use when creating a new B800 text
    Public Sub New(ByVal Width As UShort, ByVal Height As UShort)
        HSize = Width
        VSize = Height
        ReDim Data(Width - 1, Height - 1)
    End Sub

    Public Class GalaxyB800Char
        Public Character As Char
        Public BackColor As Byte
        Public ForeColor As Byte
    End Class

End Class
