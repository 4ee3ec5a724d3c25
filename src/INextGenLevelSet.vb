''' <summary>
'''   Describes a level set that is next-generation.
''' </summary>
Public Interface INextGenLevelSet

    ''' <summary>
    ''' Keys are Byte, so a set holds at most 256 levels, numbered 0 to 255.
    ''' </summary>
    Property Levels As Dictionary(Of Byte, GalaxyLevel)

    ''' <summary>
    '''   Has tile required info for next-generation formats.
    ''' </summary>
    ReadOnly Property HasTileinfo As Boolean
    ''' <summary>
    '''   GxTT tileinfo
    ''' </summary>
    ReadOnly Property TileSize As Integer

    ''' <summary>
    '''   Loaded from an ancillary file if exists and there is ever a case 
    '''   where it’s not possible to link a TILEINFO file (e. g. prompt).
    ''' </summary>
    Property Tileinfo As GalaxyTiles

    ''' <summary>
    ''' Returns one of three states rather than a Boolean.
    ''' </summary>
    ReadOnly Property IsVeriMapsSigned As VeriMapsSignState
    ReadOnly Property Signer As String
    ReadOnly Property SignedHash As Byte()
    ReadOnly Property Hash As Byte()
    Property SigningCert As VeriMapsCertificate
End Interface
