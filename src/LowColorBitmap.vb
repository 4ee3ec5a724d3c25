''' <summary>
''' An image for one of the low-colour adapters: each pixel is a colour number of that adapter's
''' depth, and may be transparent.
''' </summary>
Public Class LowColorBitmap
    Public ReadOnly Adapter As NextGenGraphicsColorAdapter
    Private ReadOnly Pixels(,) As Byte
    Private ReadOnly TransparentPixels(,) As Boolean

    Public Sub New(Width As Integer, Height As Integer, Adapter As NextGenGraphicsColorAdapter)
        Me.Adapter = Adapter
        ReDim Pixels(Width - 1, Height - 1)
        ReDim TransparentPixels(Width - 1, Height - 1)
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

    Default Public Property Pixel(X As Integer, Y As Integer) As Byte
        Get
            Return Pixels(X, Y)
        End Get
        Set(value As Byte)
            Pixels(X, Y) = value
        End Set
    End Property

    Public Property Transparent(X As Integer, Y As Integer) As Boolean
        Get
            Return TransparentPixels(X, Y)
        End Get
        Set(value As Boolean)
            TransparentPixels(X, Y) = value
        End Set
    End Property
End Class
