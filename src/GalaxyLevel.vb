''' <summary>
''' Holds one level as three planes of tile values in Data, indexed X, Y, plane and sized Width by
''' Height by three at construction. The default indexer reads and writes plane 0, Foreground plane
''' 1 and Infoplane plane 2. Values are stored as UInteger but exposed as UShort.
''' </summary>
Public Class GalaxyLevel

#Region "Properties"
    Private _Width As UInteger
    Public ReadOnly Property Width As UInteger
        Get
            Return _Width
        End Get
    End Property
    Private _Height As UInteger
    Public ReadOnly Property Height As UInteger
        Get
            Return _Height
        End Get
    End Property

    Public Name As String
    Public Sig As String
    Public Data(,,) As UInteger
#End Region

#Region "Geometry"
    Public Sub New(ByVal Width As UInteger, ByVal Height As UInteger)
        _Width = Width
        _Height = Height
        ' Upper bounds are sizes minus one, so Width 64 gives X indices 0 to 63; the bound 2 gives
        ' three planes.
        ReDim Data(Width - 1, Height - 1, 2)
    End Sub
#End Region

#Region "Data"
    Default Public Property Background(ByVal X As UInteger, ByVal Y As UInteger) As UShort
        Get
            Return Data(X, Y, 0)
        End Get
        Set(ByVal value As UShort)
            Data(X, Y, 0) = value
        End Set
    End Property

    Public Property Foreground(ByVal X As UInteger, ByVal Y As UInteger) As UShort
        Get
            Return Data(X, Y, 1)
        End Get
        Set(ByVal value As UShort)
            Data(X, Y, 1) = value
        End Set
    End Property

    Public Property Infoplane(ByVal X As UInteger, ByVal Y As UInteger) As UShort
        Get
            Return Data(X, Y, 2)
        End Get
        Set(ByVal value As UShort)
            Data(X, Y, 2) = value
        End Set
    End Property
#End Region

End Class
