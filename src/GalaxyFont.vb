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
            Dim NewArray(Widths(CharID) - 1, Height - 1) As Byte
            NewCharData(CharID) = NewArray
        Next
        CharacterData = NewCharData 'Take completed result

    End Sub
#End Region

    ''' <summary>
    ''' One bitmap per character, white where the character is set. A character of width 0 or
    ''' without data has no bitmap and gives Nothing.
    ''' </summary>
    Public Function ToBitmaps() As List(Of SixteenColorBitmap)
        Dim Result As New List(Of SixteenColorBitmap)
        For CharID As Integer = 0 To 255
            If HSize(CharID) = 0 Or CharacterData(CharID) Is Nothing Then
                Result.Add(Nothing)
                Continue For
            End If
            Dim Bmp As New SixteenColorBitmap(HSize(CharID), VSize)
            For Y = 0 To VSize - 1
                For X = 0 To HSize(CharID) - 1
                    If CharacterData(CharID)(X, Y) <> 0 Then Bmp(X, Y) = 15
                Next
            Next
            Result.Add(Bmp)
        Next
        Return Result
    End Function
End Class
