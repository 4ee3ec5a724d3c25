''' <summary>
''' A collection of parameters that turns a PC speaker into a primative Adlib card.
''' </summary>
''' <remarks>Effectively a single frame of a primative VGM sound.</remarks>
Public Class OplInstruction

    ''' <summary>
    ''' The register on the OPL2 that this instruction affects.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>This appears to be some form of binary OR between previously encountered registers, as the original IMF player kept an internal 256 byte large array.</remarks>
    Public Register As Byte

    ''' <summary>
    ''' The data to load in to the register to play this sound.
    ''' </summary>
    Public Data As Byte

    ''' <summary>
    ''' The time to wait (in sixteenths, counting upwards from the first instruction)
    ''' while playing this sound before playing the NEXT sound.
    ''' </summary>
    ''' <remarks>This value needs to be less than or equal to the time to the pause,
    ''' which is determined by the Wait Front Value x 4.</remarks>
    Public Delay As UShort

End Class
