''' <summary>
''' Represents a musical instrument for OPL2 players (like the SoundBlaster) to play.
''' </summary>
Public Class OplInstrument

    'Instrument data
    Public ModulatorCharacteristics As Byte
    Public CarrierCharacteristics As Byte
    Public ModulatorScale As Byte
    Public CarrierScale As Byte
    Public ModulatorAttack As Byte
    Public CarrierAttack As Byte
    Public ModulatorSustain As Byte
    Public CarrierSustain As Byte
    Public ModulatorWaveform As Byte
    Public CarrierWaveform As Byte
    Public Feedback As Byte
    Public Voice As Byte
    Public Mode As Byte
    Public Unknown() As Byte
    Public Name As String
End Class
