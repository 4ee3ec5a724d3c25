''' <summary>
''' Maps the eight-character plane names stored in a map header to Galaxy tileinfo plane slots, with
''' one dictionary for background planes and one for foreground planes. TedLevels.FromFiles uses it
''' to place the named planes in slot order, and ToFiles reverses it to write the names back.
''' Standard supplies the default name set.
''' </summary>
Public Class MapTHeadTileinfoTranslator
    Public Background As New Dictionary(Of String, GalaxyBackTilePlanes)

    Public Foreground As New Dictionary(Of String, GalaxyForeTilePlanes)

    Shared Function Standard() As MapTHeadTileinfoTranslator
        Return New MapTHeadTileinfoTranslator With {
            .Background = New Dictionary(Of String, GalaxyBackTilePlanes) From {
                {"Anim", GalaxyBackTilePlanes.AnimOffset},
                {"Speed", GalaxyBackTilePlanes.AnimTime}
            },
            .Foreground = New Dictionary(Of String, GalaxyForeTilePlanes) From {
                {"North", GalaxyForeTilePlanes.Top},
                {"East", GalaxyForeTilePlanes.Right},
                {"South", GalaxyForeTilePlanes.Bottom},
                {"West", GalaxyForeTilePlanes.Left},
                {"Manim", GalaxyForeTilePlanes.AnimOffset},
                {"Mspeed", GalaxyForeTilePlanes.AnimTime},
                {"Intile", GalaxyForeTilePlanes.Special}
            }
        }
    End Function
End Class
