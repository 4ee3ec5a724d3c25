''' <summary>
''' Checks that PC speaker, Adlib and IMF sounds keep their contents when saved and loaded, both
''' inside a GalaxyAudio archive and as loose data. The archive is checked with and without a
''' dictionary file. Truncated chunks must throw. The builder functions return a new, equal sound on
''' each call. Saved captures the bytes a Save call writes, so the expected and loaded sounds are
''' compared by those bytes rather than as objects.
''' </summary>
Public Class AudioTests
    ''' <summary>
    ''' Directory that receives the archive files this class writes.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()

    Private Shared Function PcSpeaker() As PcSpeakerSound
        Dim Sound As New PcSpeakerSound With {.Priority = 3}
        ' The data includes 0 and 255, so bytes at both ends of the range must survive.
        Sound.InvFreqData.AddRange({CByte(40), 0, 255})
        Return Sound
    End Function

    Private Shared Function Adlib(Name As String) As AdlibSound
        Dim Sound As New AdlibSound With {.Priority = 5, .Octave = 4}
        Sound.Instrument.ModulatorCharacteristics = 1
        Sound.Instrument.CarrierWaveform = 2
        Sound.Instrument.Mode = 3
        Sound.Instrument.Name = Name
        Sound.Notes.AddRange({CByte(10), 20, 30})
        Return Sound
    End Function

    ''' <summary>
    ''' The first delay of 300 is above 255, so a delay stored in a single byte would not come back
    ''' as 300.
    ''' </summary>
    Private Shared Function Imf() As ImfSound
        Dim Sound As New ImfSound With {.TagBlock = {CByte(7), 8}}
        Sound.Instructions.Add(New OplInstruction With {.Register = &HB0, .Data = &H21, .Delay = 300})
        Sound.Instructions.Add(New OplInstruction With {.Register = &H20, .Data = 1, .Delay = 0})
        Return Sound
    End Function

    ''' <summary>
    ''' Runs the given Save into a fresh memory stream and returns every byte written. ToChunk is
    ''' passed straight through: the archive checks use True, and the loose-data test uses False.
    ''' </summary>
    Private Shared Function Saved(Save As Action(Of IO.Stream, Boolean), ToChunk As Boolean) As Byte()
        Dim Stream As New IO.MemoryStream
        Save(Stream, ToChunk)
        Return Stream.ToArray
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub GalaxyAudioRoundTrip(WithDictionary As Boolean)
        ' Seven chunks: 0–1 PC speaker, 2–4 Adlib, 5–6 IMF. Only 0, 2, 3 and 6 are filled below,
        ' which gives the HasChunk pattern True, False, True, True, False, False, True checked
        ' after loading.
        Dim Settings As New GalaxyAudioChunkSettings With {.PcSpeakerStart = 0, .PcSpeakerEnd = 1, .AdlibStart = 2, .AdlibEnd = 4, .ImfStart = 5, .ImfEnd = 6}
        ' Starts from empty streams, so the archive holds no sounds until they are assigned.
        Dim Audio = GalaxyAudio.FromFiles(New IO.MemoryStream, New IO.MemoryStream, Nothing, Settings)
        Audio(0) = PcSpeaker()
        Audio.AdlibSound(2) = Adlib("Piano")
        Audio.AdlibSound(3) = Adlib("")
        Audio.ImfSong(6) = Imf()
        ' In the False case the empty path makes both saving and loading go without a dictionary
        ' file.
        Dim Dct = If(WithDictionary, IO.Path.Combine(Folder, "AUDIODCT"), "")
        Audio.ToFiles(IO.Path.Combine(Folder, "AUDIO"), IO.Path.Combine(Folder, "AUDIOHED"), Dct)

        Dim Loaded = GalaxyAudio.FromFiles(IO.Path.Combine(Folder, "AUDIO"), IO.Path.Combine(Folder, "AUDIOHED"), Settings, Dct)
        Assert.Equal({True, False, True, True, False, False, True}, Enumerable.Range(0, 7).Select(AddressOf Loaded.HasChunk))
        Assert.Equal(Saved(AddressOf PcSpeaker().Save, True), Saved(AddressOf Loaded(0).Save, True))
        Assert.Equal("Piano", Loaded.AdlibSound(2).Instrument.Name)
        Assert.Equal(Saved(AddressOf Adlib("Piano").Save, True), Saved(AddressOf Loaded.AdlibSound(2).Save, True))
        ' Chunk 3 is read as raw bytes, which must equal what Save writes in chunk form.
        Assert.Equal(Saved(AddressOf Adlib("").Save, True), Loaded.RawData(3))
        Assert.Equal(Saved(AddressOf Imf().Save, True), Saved(AddressOf Loaded.ImfSong(6).Save, True))
        ' Chunk 5 is in the IMF range but was never set, so it loads as Nothing.
        Assert.Null(Loaded.ImfSong(5))
        Using Head As New IO.FileStream(IO.Path.Combine(Folder, "AUDIOHED"), IO.FileMode.Open)
            ' Chunk 5 is empty, so the music starts at 6.
            Assert.Equal(6, GalaxyAudio.FindFirstImfChunk(Head, 7, 2))
        End Using
    End Sub

    <Fact>
    Public Sub SoundsLoadAndSaveWithoutTheChunkHeader()
        ' Data written with False is read with False, so both directions agree on the headerless
        ' form.
        Dim Speaker = PcSpeakerSound.Load(New IO.MemoryStream(Saved(AddressOf PcSpeaker().Save, False)), False)
        Assert.Equal(PcSpeaker().InvFreqData, Speaker.InvFreqData)
        Dim Music = AdlibSound.Load(New IO.MemoryStream(Saved(AddressOf Adlib("x").Save, False)), False)
        Assert.Equal(Adlib("x").Notes, Music.Notes)
        Dim Song = ImfSound.Load(New IO.MemoryStream(Saved(AddressOf Imf().Save, False)), False)
        ' The IMF song is compared by its re-saved bytes, and the 300 delay is then checked on its
        ' own.
        Assert.Equal(Saved(AddressOf Imf().Save, False), Saved(AddressOf Song.Save, False))
        Assert.Equal(300, Song.Instructions(0).Delay)
        ' Sound data that starts after other bytes of the stream.
        Dim Behind As New IO.MemoryStream({CByte(9)}.Concat(Saved(AddressOf PcSpeaker().Save, False)).ToArray) With {.Position = 1}
        ' The sound begins at position 1, after the 9, so Load must start at the stream's current
        ' position and not at its start.
        Assert.Equal(PcSpeaker().InvFreqData, PcSpeakerSound.Load(Behind, False).InvFreqData)
    End Sub

    <Fact>
    Public Sub SoundChunksShorterThanTheirLengthThrow()
        Dim Speaker = Saved(AddressOf PcSpeaker().Save, True)
        ' The first 7 bytes are only part of the chunk, so loading must fail with
        ' EndOfStreamException rather than return a short sound.
        Assert.Throws(Of IO.EndOfStreamException)(Sub() PcSpeakerSound.Load(New IO.MemoryStream(Speaker.Take(7).ToArray)))
        Dim Music = Saved(AddressOf Adlib("").Save, True)
        Assert.Throws(Of IO.EndOfStreamException)(Sub() AdlibSound.Load(New IO.MemoryStream(Music.Take(24).ToArray)))
    End Sub

    <Fact>
    Public Sub PcSpeakerSoundPlayReturns()
        ' Only checks that Play returns without throwing.
        PcSpeaker().Play()
    End Sub
End Class
