Imports System.Drawing

''' <summary>
''' An image whose pixels are the 16 EGA colours, 0 to 15.
''' </summary>
Public Class SixteenColorBitmap
    ''' <summary>The 16 standard EGA colours, by colour number.</summary>
    Private Shared ReadOnly Palette As Color() = {
        Color.FromArgb(0, 0, 0), Color.FromArgb(0, 0, &HAA), Color.FromArgb(0, &HAA, 0), Color.FromArgb(0, &HAA, &HAA),
        Color.FromArgb(&HAA, 0, 0), Color.FromArgb(&HAA, 0, &HAA), Color.FromArgb(&HAA, &H55, 0), Color.FromArgb(&HAA, &HAA, &HAA),
        Color.FromArgb(&H55, &H55, &H55), Color.FromArgb(&H55, &H55, &HFF), Color.FromArgb(&H55, &HFF, &H55), Color.FromArgb(&H55, &HFF, &HFF),
        Color.FromArgb(&HFF, &H55, &H55), Color.FromArgb(&HFF, &H55, &HFF), Color.FromArgb(&HFF, &HFF, &H55), Color.FromArgb(&HFF, &HFF, &HFF)}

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
        Using Bmp As New Bitmap(Width, Height)
            For Y = 0 To Height - 1
                For X = 0 To Width - 1
                    Bmp.SetPixel(X, Y, Palette(Pixels(X, Y)))
                Next
            Next
            Bmp.Save(Path, Imaging.ImageFormat.Bmp)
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
