Public Class GalaxyFont
    Public HSize() As Byte                  'Horizontal size of each char (index is char id)
    Public VSize As UShort                  'Vertical size in pixels
    Public CharacterData()(,) As Byte       'Character Pixel Data ([CharID][X][Y])

#Region "Constructors"
    Public Sub New(ByVal Widths() As Byte, ByVal Height As UShort)
        VSize = Height 'Take easy value
        HSize = Widths

        'Forcibly init character data array
        Dim NewCharData(255)(,) As Byte
        For CharID As Integer = 0 To 255
            Dim NewArray(Widths(CharID), Height - 1) As Byte
            NewCharData(CharID) = NewArray
        Next
        CharacterData = NewCharData 'Take completed result

    End Sub
#End Region
End Class
