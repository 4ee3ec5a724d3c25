''' <summary>
''' An image whose pixels are the 16 EGA colours, 0 to 15.
''' </summary>
Public Class SixteenColorBitmap
    ''' <summary>The 16 standard EGA colours as RGB, by colour number.</summary>
    Private Shared ReadOnly Palette As Integer() = {
        &H0, &HAA, &HAA00, &HAAAA, &HAA0000, &HAA00AA, &HAA5500, &HAAAAAA,
        &H555555, &H5555FF, &H55FF55, &H55FFFF, &HFF5555, &HFF55FF, &HFFFF55, &HFFFFFF}

    Private ReadOnly Pixels(,) As Byte

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
        ReDim Pixels(Width - 1, Height - 1)
    End Sub

    Public ReadOnly Property Width As Integer
        Get
            Return Pixels.GetLength(0)
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Pixels.GetLength(1)
        End Get
    End Property

    Default Public Property Pixel(ByVal X As Integer, ByVal Y As Integer) As Byte
        Get
            Return Pixels(X, Y)
        End Get
        Set(ByVal value As Byte)
            Pixels(X, Y) = value
        End Set
    End Property

    ''' <summary>Saves the image as a .bmp file in the EGA colours.</summary>
    Public Sub ToFile(ByVal Path As String)
        Using Bmp As New Drawing.Bitmap(Width, Height)
            For Y = 0 To Height - 1
                For X = 0 To Width - 1
                    Bmp.SetPixel(X, Y, Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(Palette(Pixels(X, Y)))))
                Next
            Next
            Bmp.Save(Path, Drawing.Imaging.ImageFormat.Bmp)
        End Using
    End Sub
End Class

''' <summary>
''' A 16-colour image with a mask bit for each pixel.
''' </summary>
Public Class MaskedSixteenColorBitmap
    Inherits SixteenColorBitmap

    Private ReadOnly MaskBits(,) As Boolean

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
        MyBase.New(Width, Height)
        ReDim MaskBits(Width - 1, Height - 1)
    End Sub

    Public Property Masked(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Get
            Return MaskBits(X, Y)
        End Get
        Set(ByVal value As Boolean)
            MaskBits(X, Y) = value
        End Set
    End Property
End Class
