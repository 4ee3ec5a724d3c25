''' <summary>
'''   Tile sides (for next-generation formats).
''' </summary>
Public Enum GalaxyTileSide As Byte
    ''' <summary>
    '''   No surface at this side
    ''' </summary>
    Null = 0
    ''' <summary>
    '''   A full block surface
    ''' </summary>
    Block = 1
End Enum


''' <summary>
'''   Tile bottom (for next-generation formats).
''' </summary>
Public Enum GalaxyTileBottom As Byte
    ''' <summary>
    '''   No bottom
    ''' </summary>
    Null = 0
    ''' <summary>
    '''   Flat bottom
    ''' </summary>
    Flat = 1
    ''' <summary>
    '''   Bottom left slope
    ''' </summary>
    SlopeBotMid = 2
    ''' <summary>
    '''   Bottom right slope
    ''' </summary>
    SlopeMidTop = 3
    ''' <summary>
    '''   Bottom near left, far right slope
    ''' </summary>
    SlopeBotTop = 4
    ''' <summary>
    '''   Top near left, far right slope
    ''' </summary>
    SlopeMidBot = 5
    ''' <summary>
    '''   Top left slope
    ''' </summary>
    SlopeTopMid = 6
    ''' <summary>
    '''   Top right slope
    ''' </summary>
    SlopeTopBot = 7
    ''' <summary>
    '''   Pole extends through the tile
    ''' </summary>
    PoleThrough = 17
    ''' <summary>
    '''   Switch passage (R3) is unblocked
    ''' </summary>
    K6SwitchOff = 33
End Enum

''' <summary>
'''   Tile top (for next-generation formats).
''' </summary>
Public Enum GalaxyTileTop As Byte
    ''' <summary>
    '''   No top
    ''' </summary>
    Null = 0
    ''' <summary>
    '''   Flat top
    ''' </summary>
    Flat = 1
    ''' <summary>
    '''   Top right slope
    ''' </summary>
    SlopeTopMid = 2
    ''' <summary>
    '''   Bottom right slope
    ''' </summary>
    SlopeMidBot = 3
    ''' <summary>
    '''   Top near left, far right slope
    ''' </summary>
    SlopeTopBot = 4
    ''' <summary>
    '''   Bottom near left, far right slope
    ''' </summary>
    SlopeMidTop = 5
    ''' <summary>
    '''   Bottom left slope
    ''' </summary>
    SlopeBotMid = 6
    ''' <summary>
    '''   Top left slope
    ''' </summary>
    SlopeBotTop = 7
    ''' <summary>
    '''   Lethal tile
    ''' </summary>
    Kill = 9
    ''' <summary>
    '''   Pole grabbing top
    ''' </summary>
    FlatPole = 17
    ''' <summary>
    '''   Doesn’t seem to exist
    ''' </summary>
    K6SwitchOn = 33
    ''' <summary>
    '''   Switch passage (R3) has dropped
    ''' </summary>
    K6SwitchOff = 41
    ''' <summary>
    '''   A fuse
    ''' </summary>
    K5Fuse = 57
End Enum

''' <summary>
'''   For next-generation formats, storing back tile planes. 
'''   Back tile planes replace the “bottom” nibbles in version 0 maps.
''' </summary>
Public Enum GalaxyBackTilePlanes
    ''' <summary>
    '''   The animation time. Tiles should be flipped to their “opposite” (+/-) value
    ''' when this plane is odd. Only triggered on switch actuation.
    ''' </summary>
    AnimTime = 0
    ''' <summary>
    '''   Offset to other animation planes. This plane shows tile to display for
    ''' the current “animation mode.” Used for making a prop look a future way if active
    ''' and another way if inactive for switch (M1, R3) and animated floor 
    ''' (L5-7, L12-13) features. All “linear animating” props animate this way
    ''' and not in the sense of other games.
    ''' </summary>
    AnimOffset = 1
End Enum


''' <summary>
''' Indexes of the foreground planes. The four sides run clockwise from Top (0 to 3), then
''' AnimOffset, Special and AnimTime, for seven planes in all (0 to 6).
''' </summary>
Public Enum GalaxyForeTilePlanes
    Top = 0
    Right = 1
    Bottom = 2
    Left = 3
    AnimOffset = 4
    Special = 5
    AnimTime = 6
End Enum


''' <summary>
'''   Properties (for next-generation formats (Episode 4)).
'''   Previously they were “instances” in EpisodeK text maps.
''' </summary>
Public Enum GalaxyTileProps As Byte
    Null = 0
    Pole = &H1  ' K1, K4, K6-K9
    Door = &H2  ' K4-K7
    Kill = &H3  ' K4
    ''' <summary>
    ''' KDFireTop shares the value &amp;H2 with Door, so a stored 2 matches both names and
    ''' converting it back to a name cannot tell which one was meant.
    ''' </summary>
    KDFireTop = &H2 ' KD
    Centilife = &H4 ' K4-K7
    K45PlatSwitchOff = &H5
    K45PlatSwitchOn = &H6
    GemHoldRed = &H7
    GemHoldYel = &H8
    GemHoldBlu = &H9
    GemHoldGre = &HA
    K4WaterTop = &HB
    K4WaterRight = &HC
    K4WaterBottom = &HD
    K4WaterLeft = &HE
    K45BridgeSwitch = &HF
    K4Moon = &H10
    K56PathArrow = &H11
    K56Bridge = &H12
    K6ZapTop = &H13 ' K6, K7
    K56Teleport = &H14
    ' K9
    Point100 = &H15
    Point200 = &H16
    Point500 = &H17
    Point1000 = &H18
    Point2000 = &H19
    Point5000 = &H1A
    ExtraLife = &H1B
    Stunner = &H1C
    ''' <summary>
    ''' Values skip &amp;H1D between Stunner and K6ZapOff.
    ''' </summary>
    K6ZapOff = &H1E
    K5AmptonStop = &H1F
    K5SecDoor = &H20
    K5LeftElev = &H21
    K5RightElev = &H22
    KDExitTop = &H7F
End Enum


''' <summary>
''' Only EGA is set explicitly, so CGA, VGA and Mono become 1, 2 and 3. These differ from the
''' CommonLimitedPalettes values, so one enum cannot be cast into the other.
''' </summary>
Public Enum NextGenGraphicsColorAdapter As Integer
    EGA = 0
    CGA
    VGA
    Mono
    MCGA
End Enum

''' <summary>
''' CGA palettes take 1 to 6, each followed by its "i" variant. Vga, Ega and Mono each use a single
''' higher bit (8, 16, 32), so none of them overlaps a CGA value.
''' </summary>
Public Enum CommonLimitedPalettes As Integer
    Cga0 = 1
    Cga0i = 2
    Cga1 = 3
    Cga1i = 4
    Cga2 = 5
    Cga2i = 6

    Vga = 8

    Ega = 16

    Mono = &H20 ' FSE '92 bit 7
End Enum


''' <summary>
'''   Used in next-generation graphics (FSE) maps.
''' </summary>
Public Enum NextGenSpriteShifts As UInt16
    ''' <summary>
    ''' Each shift is a separate bit (1, 2, 4).
    ''' </summary>
    None = 1           ' This actually deserves inverting to make a something/nothing flag
    Rough = 1 << 1     ' Displacement of 8
    Smooth = 1 << 2    ' Displacement of 4
End Enum

''' <summary>
'''   Indicates when an item is eligible to be manually signed or when it is not.
''' </summary>
Public Enum VeriMapsSignState
    ''' <summary>
    ''' CantSign is 0, so an unset VeriMapsSignState reads as CantSign, not NotSigned.
    ''' </summary>
    CantSign

    NotSigned
    Signed
End Enum
