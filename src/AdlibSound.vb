''' <summary>
''' Reads and writes one AdLib sound. In chunk form it is a length-prefixed header (priority,
''' thirteen instrument bytes, three padding bytes and an octave byte), then the note bytes, then a
''' tail holding the instrument name. In raw form it is only note bytes. Load and Save mirror each
''' other field for field, so any change to the layout in one must be made in the other.
''' </summary>
Public Class AdlibSound
    'Header data
    ''' <summary>
    ''' If another sound with a lower priority is playing while this sound is requested to play,
    ''' the sound will not play.
    ''' </summary>
    Public Priority As UShort
    ''' <summary>
    ''' The instrument that the ADLIB sound uses.
    ''' </summary>
    Public Instrument As New OplInstrument
    Public Octave As Byte

    'Actual note data
    ''' <summary>
    ''' A list of Note values.
    ''' </summary>
    Public Notes As New List(Of Byte)

    ''' <summary>
    ''' With FromChunk False, every byte from the current position to the end becomes a note, and no
    ''' header or tail is read.
    ''' </summary>
    Public Shared Function Load(ByVal Stream As IO.Stream, Optional ByVal FromChunk As Boolean = True) As AdlibSound
        Dim Result As New AdlibSound, Length As UInteger

        If FromChunk Then
            'Read header
            Length = BaseOps.ReadUInteger(Stream)
            Result.Priority = BaseOps.ReadUShort(Stream)
            Result.Instrument.ModulatorCharacteristics = BaseOps.ReadByte(Stream)
            Result.Instrument.CarrierCharacteristics = BaseOps.ReadByte(Stream)
            Result.Instrument.ModulatorScale = BaseOps.ReadByte(Stream)
            Result.Instrument.CarrierScale = BaseOps.ReadByte(Stream)
            Result.Instrument.ModulatorAttack = BaseOps.ReadByte(Stream)
            Result.Instrument.CarrierAttack = BaseOps.ReadByte(Stream)
            Result.Instrument.ModulatorSustain = BaseOps.ReadByte(Stream)
            Result.Instrument.CarrierSustain = BaseOps.ReadByte(Stream)
            Result.Instrument.ModulatorWaveform = BaseOps.ReadByte(Stream)
            Result.Instrument.CarrierWaveform = BaseOps.ReadByte(Stream)
            Result.Instrument.Feedback = BaseOps.ReadByte(Stream)
            Result.Instrument.Voice = BaseOps.ReadByte(Stream)
            Result.Instrument.Mode = BaseOps.ReadByte(Stream)
            ' Skips the three bytes that Save fills with zeros between Mode and Octave.
            Stream.Position += 3
            Result.Octave = BaseOps.ReadByte(Stream)
            ' Rejects a declared note count larger than the bytes left, before any note is read.
            If Length > Stream.Length - Stream.Position Then Throw New IO.EndOfStreamException()
        Else
            Length = Stream.Length - Stream.Position
        End If

        'Read data
        For NoteID As UInteger = 1 To Length
            Result.Notes.Add(BaseOps.ReadByte(Stream))
        Next

        ' The tail is the marker byte Save writes, then the name; when at most one byte remains
        ' after the notes, the name is treated as absent and Instrument.Name keeps its default.
        If FromChunk Then
            'Read tail
            If Stream.Position + 1 >= Stream.Length Then
                Return Result
            End If
            ' Skips the marker byte without checking its value.
            Stream.Position += 1
            Result.Instrument.Name = BaseOps.ReadVarlenString(Stream)
        End If

        Return Result
    End Function

    Public Sub Save(ByVal Stream As IO.Stream, Optional ByVal ToChunk As Boolean = True)
        ' The length field is Notes.Count, so Load reads back exactly the notes written here.
        If ToChunk Then
            'Write header
            BaseOps.WriteUInteger(Stream, Notes.Count)
            BaseOps.WriteUShort(Stream, Priority)
            Stream.WriteByte(Instrument.ModulatorCharacteristics)
            Stream.WriteByte(Instrument.CarrierCharacteristics)
            Stream.WriteByte(Instrument.ModulatorScale)
            Stream.WriteByte(Instrument.CarrierScale)
            Stream.WriteByte(Instrument.ModulatorAttack)
            Stream.WriteByte(Instrument.CarrierAttack)
            Stream.WriteByte(Instrument.ModulatorSustain)
            Stream.WriteByte(Instrument.CarrierSustain)
            Stream.WriteByte(Instrument.ModulatorWaveform)
            Stream.WriteByte(Instrument.CarrierWaveform)
            Stream.WriteByte(Instrument.Feedback)
            Stream.WriteByte(Instrument.Voice)
            Stream.WriteByte(Instrument.Mode)
            Stream.Write(New Byte(2) {}, 0, 3)
            Stream.WriteByte(Octave)
        End If

        'Write data
        For Each Note In Notes
            Stream.WriteByte(Note)
        Next

        'Write tail
        If ToChunk Then
            Stream.WriteByte(&HF0)
            ' An empty name is written as a single 0 byte instead of a length-prefixed string.
            If Not Instrument.Name = "" Then
                BaseOps.WriteVarlenString(Stream, Instrument.Name)
            Else
                Stream.WriteByte(0)
            End If
        End If

    End Sub
End Class
