' Reads and writes a table of tile properties for background tiles and masked foreground tiles.
' The table is stored column by column: each field is written for every tile in a row before the
' next field starts. Background tiles take two bytes each and foreground tiles take seven. Tile
' counts are given directly or taken from a settings object's inclusive start/end ranges. FromFile
' fills the two lists from the end of a stream, and ToFile writes them back in the same order.
Imports System.IO

Public Class GalaxyTiles
    Public BackTiles As New List(Of GalaxyBackTile)
    Public ForeTiles As New List(Of GalaxyForeTile)

    ''' <summary>
    ''' Used only by FromFile, which fills the empty lists itself.
    ''' </summary>
    Private Sub New()

    End Sub
    Public Sub New(ByVal Settings As GalaxyGraphicsChunkSettings)
        ' Ranges are inclusive, so TileStart 0 and TileEnd 17 give 18 placeholder tiles.
        For i = 1 To CUShort(Settings.TileEnd - Settings.TileStart) + 1
            BackTiles.Add(New GalaxyBackTile)
        Next
        For i = 1 To CUShort(Settings.MaskTileEnd - Settings.MaskTileStart) + 1
            ForeTiles.Add(New GalaxyForeTile)
        Next
    End Sub
    Public Sub New(ByVal BackTileCount As Integer, ByVal ForeTileCount As Integer)
        For i = 1 To BackTileCount
            BackTiles.Add(New GalaxyBackTile)
        Next
        For i = 1 To ForeTileCount
            ForeTiles.Add(New GalaxyForeTile)
        Next
    End Sub
    Public Shared Function FromFile(ByVal TileInfo As String, ByVal Settings As GalaxyGraphicsChunkSettings) As GalaxyTiles
        Dim BackTiles As UShort = CUShort(CUShort(Settings.TileEnd - Settings.TileStart) + 1)
        Dim ForeTiles As UShort = CUShort(CUShort(Settings.MaskTileEnd - Settings.MaskTileStart) + 1)
        Return FromFile(TileInfo, BackTiles, ForeTiles)
    End Function
    Public Shared Function FromFile(ByVal TileInfo As String, ByVal BackTileCount As UShort, ByVal ForeTileCount As UShort) As GalaxyTiles
        Using FSR As New FileStream(TileInfo, FileMode.Open, FileAccess.Read)
            Return FromFile(FSR, BackTileCount, ForeTileCount)
        End Using
    End Function
    Public Shared Function FromFile(ByVal TileInfo As Stream, ByVal Settings As GalaxyGraphicsChunkSettings) As GalaxyTiles
        Dim BackTiles As UShort = CUShort(CUShort(Settings.TileEnd - Settings.TileStart) + 1)
        Dim ForeTiles As UShort = CUShort(CUShort(Settings.MaskTileEnd - Settings.MaskTileStart) + 1)
        Return FromFile(TileInfo, BackTiles, ForeTiles)
    End Function
    Public Shared Function FromFile(ByVal TileInfo As Stream, ByVal BackTileCount As UShort, ByVal ForeTileCount As UShort) As GalaxyTiles
        ' Expected table size, for example 18 background and 10 foreground tiles give 36 + 70 =
        ' 106 bytes.
        Dim TileinfoBytes As UInteger = CUInt(BackTileCount * 2 + ForeTileCount * 7)
        ' A longer stream is read from its last TileinfoBytes bytes, which skips any data before
        ' the table. A shorter stream is read from its current position, and when its bytes run
        ' out ReadByte returns -1, which CByte rejects.
        If TileinfoBytes < TileInfo.Length Then
            TileInfo.Position = TileInfo.Length - TileinfoBytes
        End If
        Dim Result As New GalaxyTiles

        Dim BackValues(BackTileCount - 1, 1) As Byte
        ' The outer loop picks the field and the inner loop picks the tile, so every AnimTime byte
        ' comes before any AnimOffset byte.
        For i = 0 To 1
            For x = 1 To BackTileCount
                BackValues(x - 1, i) = CByte(TileInfo.ReadByte)
            Next
        Next
        For i = 1 To BackTileCount
            Dim GBG As New GalaxyBackTile
            GBG.AnimTime = BackValues(i - 1, 0)
            GBG.AnimOffset = BaseOps.ByteToSByte(BackValues(i - 1, 1))
            Result.BackTiles.Add(GBG)
        Next
        ' Column order is top, right, bottom, left, anim offset, packed flags, anim time.
        Dim ForeValues(ForeTileCount - 1, 6) As Byte
        For i = 0 To 6
            For x = 1 To ForeTileCount
                ForeValues(x - 1, i) = CByte(TileInfo.ReadByte)
            Next
        Next
        ' This closes the caller's stream as well, so it can't be read again afterwards.
        TileInfo.Close()
        For i = 1 To ForeTileCount
            Dim GFG As New GalaxyForeTile
            GFG.Top = CType(ForeValues(i - 1, 0), GalaxyTileTop)
            GFG.Right = CType(ForeValues(i - 1, 1), GalaxyTileSide)
            GFG.Bottom = CType(ForeValues(i - 1, 2), GalaxyTileBottom)
            GFG.Left = CType(ForeValues(i - 1, 3), GalaxyTileSide)
            GFG.AnimTime = ForeValues(i - 1, 6)
            ' The low seven bits hold Special and the high bit marks foreground, for example 131
            ' gives Special 3 with IsForeground True.
            GFG.Special = CType(CByte(ForeValues(i - 1, 5) Mod 128), GalaxyTileProps)
            GFG.IsForeground = ForeValues(i - 1, 5) > 127
            GFG.AnimOffset = BaseOps.ByteToSByte(ForeValues(i - 1, 4))
            Result.ForeTiles.Add(GFG)
        Next
        Return Result
    End Function

    Public Sub ToFile(ByVal TileInfo As String)
        ' FileMode.Create truncates an existing file, so the output holds only the table.
        Using FSW As New FileStream(TileInfo, FileMode.Create)
            ToFile(FSW)
        End Using
    End Sub
    Public Sub ToFile(ByVal TileInfo As Stream)
        ' Values are staged as UInt16 and narrowed to single bytes when written.
        Dim BackValues(BackTiles.Count - 1, 1) As UInt16
        Dim ForeValues(ForeTiles.Count - 1, 6) As UInt16
        For i = 1 To BackTiles.Count
            Dim GBG As GalaxyBackTile = BackTiles(i - 1)
            BackValues(i - 1, 0) = GBG.AnimTime
            BackValues(i - 1, 1) = BaseOps.SByteToByte(GBG.AnimOffset)
        Next
        For i = 1 To ForeTiles.Count
            Dim GFG As GalaxyForeTile = ForeTiles(i - 1)
            ForeValues(i - 1, 0) = CByte(GFG.Top)
            ForeValues(i - 1, 1) = CByte(GFG.Right)
            ForeValues(i - 1, 2) = CByte(GFG.Bottom)
            ForeValues(i - 1, 3) = CByte(GFG.Left)
            ForeValues(i - 1, 6) = GFG.AnimTime
            ' Reverses the packing in FromFile, so Special 3 on a foreground tile is stored as
            ' 131.
            ForeValues(i - 1, 5) = CUShort(GFG.Special + IIf(GFG.IsForeground, 128, 0))
            ForeValues(i - 1, 4) = BaseOps.SByteToByte(GFG.AnimOffset)
        Next

        ' The same column-major order as FromFile lets a written table be read back unchanged.
        ' Unlike FromFile, this leaves the stream open.
        For i = 0 To 1
            For j = 1 To BackTiles.Count
                TileInfo.WriteByte(CByte(BackValues(j - 1, i)))
            Next
        Next
        For i = 0 To 6
            For j = 1 To ForeTiles.Count
                TileInfo.WriteByte(CByte(ForeValues(j - 1, i)))
            Next
        Next


    End Sub
End Class
''' <summary>
''' Animation fields shared with foreground tiles through inheritance.
''' </summary>
Public Class GalaxyBackTile
    Public AnimTime As Byte
    Public AnimOffset As SByte

End Class
Public Class GalaxyForeTile
    Inherits GalaxyBackTile

    Public Top As GalaxyTileTop
    Public Bottom As GalaxyTileBottom
    Public Left As GalaxyTileSide
    Public Right As GalaxyTileSide
    Public Special As GalaxyTileProps
    Public IsForeground As Boolean
End Class
