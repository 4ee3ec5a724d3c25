Imports System.Threading

''' <summary>
''' Represents a sound that the PC speaker can play.
''' </summary>
''' <remarks>
''' While these are also called IMF sounds, it doesn't have any of the registers that IMF sounds
''' normally have, it is thus given its own class with this function-specific code.
''' </remarks>
Public Class PcSpeakerSound

    ''' <summary>
    ''' If another sound with a lower priority is playing while this sound is requested to play,
    ''' the sound will not play.
    ''' </summary>
    Public Priority As UShort

    'Inverse frequency data for each note.
    'This is the divisor value to apply to 1,193,181 (timer frequency), and defines how long each note is played for.
    Public InvFreqData As New List(Of Byte)

    ''' <summary>
    ''' Plays the sound.
    ''' </summary>
    Public Sub Play()
        'Play sound
        For Each InvFreq In InvFreqData

            If InvFreq > 0 Then
                Console.Beep(1193181 / (InvFreq * &H3C), 7) 'Yes, that &H3C is 60, one minute.
            Else
                'Wait for a tick
                Thread.Sleep(7)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Plays the sound asynchronously.
    ''' </summary>
    Public Sub PlayAsync()
        ThreadPool.QueueUserWorkItem(Sub() Play())
    End Sub

    ''' <summary>
    ''' Loads a sound from a stream.
    ''' </summary>
    ''' <param name="Stream">The stream to load from, Expected to be located at the first position after the length label in the chunk.</param>
    ''' <param name="FromChunk">True if the Stream is located inside a Galaxy chunk, False if instead it is located directly at the start of the sound data.</param>
    ''' <returns>The PC speaker sound that was loaded.</returns>
    ''' <remarks></remarks>
    Public Shared Function Load(ByVal Stream As IO.Stream, Optional ByVal FromChunk As Boolean = True) As PcSpeakerSound
        Dim Result As New PcSpeakerSound, Length As UInteger

        If FromChunk Then
            'Read header
            Length = BaseOps.ReadUInteger(Stream)
            Result.Priority = BaseOps.ReadUShort(Stream)
            If Length > Stream.Length - Stream.Position Then Throw New IO.EndOfStreamException()
        Else
            Length = Stream.Length - Stream.Position
        End If

        'Read data
        For NoteID As UInteger = 1 To Length
            Result.InvFreqData.Add(Stream.ReadByte)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Saves a "PC Speaker Sound" as a Galaxy chunk.
    ''' </summary>
    ''' <param name="Stream">The stream to save as, will save starting from the position contained within the stream onwards.</param>
    ''' <param name="ToChunk">True if the sound should be saved as a Galaxy chunk, False if the sound data should be saved on it's own.</param>
    ''' <remarks></remarks>
    Public Sub Save(ByVal Stream As IO.Stream, Optional ByVal ToChunk As Boolean = True)
        'Write header
        If ToChunk Then
            BaseOps.WriteUInteger(Stream, InvFreqData.Count)
            BaseOps.WriteUShort(Stream, Priority)
        End If

        'Write data
        For Each InvFreq In InvFreqData
            Stream.WriteByte(InvFreq)
        Next

        'Write tail byte
        If ToChunk Then Stream.WriteByte(&HF0)
    End Sub
End Class
