Imports FMod.BaseOps
''' <summary>
''' Holds audio chunks keyed by index, kept as raw bytes until a typed property decodes them.
''' </summary>
Public Class GalaxyAudio
    Public ChunkSettings As GalaxyAudioChunkSettings
    ''' <summary>
    ''' A chunk stays here until it is first decoded, then moves into one of the typed caches.
    ''' RawData can read from either place.
    ''' </summary>
    Private ReadOnly RawChunks As New Dictionary(Of Integer, IO.MemoryStream)
    Private ReadOnly PcSpeakerSounds As New Dictionary(Of Integer, PcSpeakerSound)
    Private ReadOnly AdlibSounds As New Dictionary(Of Integer, AdlibSound)
    Private ReadOnly ImfSounds As New Dictionary(Of Integer, ImfSound)
    Public Shared Function FromFiles(Audio As String, AudioHed As String, Settings As GalaxyAudioChunkSettings, Optional AudioDct As String = "") As GalaxyAudio
        Using AudioPtr As New IO.FileStream(Audio, IO.FileMode.Open, IO.FileAccess.Read), AudioHedPtr As New IO.FileStream(AudioHed, IO.FileMode.Open, IO.FileAccess.Read),
              AudioDctPtr As IO.FileStream = If(AudioDct <> "", New IO.FileStream(AudioDct, IO.FileMode.Open, IO.FileAccess.Read), Nothing)
            Return FromFiles(AudioPtr, AudioHedPtr, AudioDctPtr, Settings)
        End Using
    End Function
    ''' <summary>
    ''' Disposes all three streams. Header offsets are read until the stream ends or a zero appears
    ''' after the first entry, and chunk n spans offsets n to n+1.
    ''' </summary>
    Public Shared Function FromFiles(Audio As IO.Stream, AudioHed As IO.Stream, AudioDct As IO.Stream, Settings As GalaxyAudioChunkSettings) As GalaxyAudio
        Dim RetAudio As New GalaxyAudio
        Dim HuffTree As BinaryTreeNode(Of Byte) = Nothing
        If AudioDct IsNot Nothing Then
            HuffTree = Compression.ReadHuffmanTree(AudioDct)
            AudioDct.Dispose()
        End If
        Dim Offsets As New List(Of UInteger)
        Do Until AudioHed.Position = AudioHed.Length
            Dim Offs = ReadUInteger(AudioHed)
            If Offsets.Count > 0 And Offs = 0 Then
                Exit Do
            Else
                Offsets.Add(Offs)
            End If
        Loop
        AudioHed.Dispose()
        For i = 1 To Offsets.Count - 1
            ' For example, offsets 0, 10, 10, 25 give chunk 0 of 10 bytes, chunk 1 empty and
            ' skipped, and chunk 2 of 15 bytes.
            Dim ChunkLen = CInt(Offsets(i)) - CInt(Offsets(i - 1))
            If ChunkLen > 0 Then
                Try
                    Audio.Position = Offsets(i - 1)
                    Dim ChunkData As New IO.MemoryStream
                    If AudioDct Is Nothing Then
                        Dim RawBytes(ChunkLen - 1) As Byte
                        Audio.Read(RawBytes, 0, ChunkLen)
                        ChunkData.Write(RawBytes, 0, ChunkLen)
                    Else
                        ' When a dictionary is present, each chunk begins with a 4-byte decoded
                        ' length ahead of the Huffman data.
                        Dim DecompLen = ReadUInteger(Audio)
                        Dim CompressedDataStream As New IO.MemoryStream
                        Dim CompressedData(ChunkLen - 1) As Byte
                        Audio.Read(CompressedData, 0, ChunkLen)
                        CompressedDataStream.Write(CompressedData, 0, ChunkLen)
                        CompressedDataStream.Position = 0
                        Compression.DecompressHuffman(CompressedDataStream, HuffTree, DecompLen, ChunkData, False)
                        CompressedDataStream.Dispose()
                    End If
                    ChunkData.Position = 0
                    ' A chunk whose read or decode throws InvalidOperationException is never
                    ' added, so HasChunk reports it as absent.
                    RetAudio.RawChunks.Add(i - 1, ChunkData)
                Catch ex As InvalidOperationException
                End Try
            End If
        Next
        Audio.Dispose()
        RetAudio.ChunkSettings = Settings
        Return RetAudio
    End Function
    ''' <summary>
    ''' Default property. On first access the raw chunk is parsed, cached, removed from RawChunks
    ''' and its stream disposed, and later calls hit the cache. The setter discards raw bytes but
    ''' leaves the other typed caches untouched.
    ''' </summary>
    Default Public Property PcSpeakerSound(Chunk As Integer) As PcSpeakerSound
        Get
            If PcSpeakerSounds.ContainsKey(Chunk) Then
                Return PcSpeakerSounds(Chunk)
            ElseIf RawChunks.ContainsKey(Chunk) AndAlso RawChunks(Chunk) IsNot Nothing Then
                Using Data = RawChunks(Chunk)
                    Dim Snd = FMod.PcSpeakerSound.Load(Data, True)
                    PcSpeakerSounds.Add(Chunk, Snd)
                    RawChunks.Remove(Chunk)
                    Return Snd
                End Using
            Else
                Return Nothing ' only way left
            End If
        End Get
        Set(value As PcSpeakerSound)
            RawChunks.Remove(Chunk)
            PcSpeakerSounds(Chunk) = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same lazy decode-and-cache as the speaker property, but with the Adlib cache.
    ''' </summary>
    Public Property AdlibSound(Chunk As Integer) As AdlibSound
        Get
            If AdlibSounds.ContainsKey(Chunk) Then
                Return AdlibSounds(Chunk)
            ElseIf RawChunks.ContainsKey(Chunk) AndAlso RawChunks(Chunk) IsNot Nothing Then
                Using Data = RawChunks(Chunk)
                    Dim Snd = FMod.AdlibSound.Load(Data, True)
                    AdlibSounds.Add(Chunk, Snd)
                    RawChunks.Remove(Chunk)
                    Return Snd
                End Using
            Else
                Return Nothing ' only way left
            End If
        End Get
        Set(value As AdlibSound)
            RawChunks.Remove(Chunk)
            AdlibSounds(Chunk) = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same lazy decode-and-cache, but with the IMF cache.
    ''' </summary>
    Public Property ImfSong(Chunk As Integer) As ImfSound
        Get
            If ImfSounds.ContainsKey(Chunk) Then
                Return ImfSounds(Chunk)
            ElseIf RawChunks.ContainsKey(Chunk) AndAlso RawChunks(Chunk) IsNot Nothing Then
                Using Data = RawChunks(Chunk)
                    Dim Snd = ImfSound.Load(Data, True)
                    ImfSounds.Add(Chunk, Snd)
                    RawChunks.Remove(Chunk)
                    Return Snd
                End Using
            Else
                Return Nothing ' only way left
            End If
        End Get
        Set(value As ImfSound)
            RawChunks.Remove(Chunk)
            ImfSounds(Chunk) = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter prefers raw bytes, then re-serializes a decoded sound, checking speaker, Adlib
    ''' and IMF in that order. The setter replaces the chunk with raw bytes and drops every decoded
    ''' form.
    ''' </summary>
    Public Property RawData(Chunk As Integer) As Byte()
        Get
            If RawChunks.ContainsKey(Chunk) Then
                Dim Data = RawChunks(Chunk)
                If Data IsNot Nothing Then
                    Return Data.ToArray
                Else
                    Return Nothing
                End If
            Else
                Dim Data As New IO.MemoryStream
                If PcSpeakerSounds.ContainsKey(Chunk) Then
                    Dim Snd = PcSpeakerSounds(Chunk)
                    If Snd Is Nothing Then
                        Return Nothing
                    Else
                        Snd.Save(Data, True)
                    End If
                ElseIf AdlibSounds.ContainsKey(Chunk) Then
                    Dim Snd = AdlibSounds(Chunk)
                    If Snd Is Nothing Then
                        Return Nothing
                    Else
                        Snd.Save(Data, True)
                    End If
                ElseIf ImfSounds.ContainsKey(Chunk) Then
                    Dim Snd = ImfSounds(Chunk)
                    If Snd Is Nothing Then
                        Return Nothing
                    Else
                        Snd.Save(Data, True)
                    End If
                Else
                    Return Nothing
                End If
                Return Data.ToArray
            End If
        End Get
        Set(value As Byte())
            PcSpeakerSounds.Remove(Chunk)
            AdlibSounds.Remove(Chunk)
            ImfSounds.Remove(Chunk)
            RawChunks(Chunk) = New IO.MemoryStream(Value)
        End Set
    End Property
    ''' <summary>
    ''' Returns True when any of the four stores holds a non-Nothing entry for the chunk.
    ''' </summary>
    Public Function HasChunk(Chunk As Integer) As Boolean
        Return RawChunks.ContainsKey(Chunk) AndAlso RawChunks(Chunk) IsNot Nothing OrElse
            PcSpeakerSounds.ContainsKey(Chunk) AndAlso PcSpeakerSounds(Chunk) IsNot Nothing OrElse
            AdlibSounds.ContainsKey(Chunk) AndAlso AdlibSounds(Chunk) IsNot Nothing OrElse
            ImfSounds.ContainsKey(Chunk) AndAlso ImfSounds(Chunk) IsNot Nothing
    End Function
    ''' <summary>
    ''' The dictionary file written holds the graphics recommended tree. The chunk bytes themselves
    ''' go out uncoded, with a 4-byte length prefix only when a dictionary path is given.
    ''' </summary>
    Public Sub ToFiles(Audio As String, AudioHed As String, Optional AudioDct As String = "")
        If AudioDct <> "" Then
            Dim AudioDctPtr As New IO.FileStream(AudioDct, IO.FileMode.Create)
            Compression.WriteHuffmanTree(AudioDctPtr, GalaxyGraphics.RecommendedRecompressDict)
            AudioDctPtr.Dispose()
        End If
        Dim AudioPtr As New IO.FileStream(Audio, IO.FileMode.Create)
        Dim AudioHedPtr As New IO.FileStream(AudioHed, IO.FileMode.Create)
        ' The offset table starts at 0 and then gets each chunk's end position, giving ImfEnd+2
        ' entries. An absent chunk repeats the previous offset and so reads back as empty.
        WriteUInteger(AudioHedPtr, 0)
        For i = 0 To ChunkSettings.ImfEnd
            Dim ChData = RawData(i)
            If ChData IsNot Nothing Then
                If AudioDct <> "" Then WriteUInteger(AudioPtr, CUInt(ChData.Length))
                AudioPtr.Write(ChData, 0, ChData.Length)
            End If
            WriteUInteger(AudioHedPtr, CUInt(AudioPtr.Position))
        Next
        AudioHedPtr.Dispose()
        AudioPtr.Dispose()
    End Sub
    ''' <summary>
    ''' Finds where IMF chunks begin by scanning down from NormalStart-1 to MinId+1 for an empty
    ''' chunk and returning the index after it. For example, with NormalStart 10, MinId 3, and chunk
    ''' 7 empty while chunks 8 and 9 are not, i=9 and i=8 fail and i=7 matches, returning 8. With no
    ''' empty chunk found it returns MinId+1. AudioHed is read from its current position and left
    ''' open.
    ''' </summary>
    Public Shared Function FindFirstImfChunk(AudioHed As IO.Stream, NormalStart As Integer, MinId As Integer) As Integer
        Dim Offsets As New List(Of UInteger)
        Do Until AudioHed.Position = AudioHed.Length
            Dim Offs = ReadUInteger(AudioHed)
            If Offsets.Count > 0 And Offs = 0 Then
                Exit Do
            Else
                Offsets.Add(Offs)
            End If
        Loop
        For i = NormalStart - 1 To MinId + 1 Step -1
            If CUInt(Offsets(i + 1) - Offsets(i)) = 0 Then Return i + 1
        Next
        Return MinId + 1
    End Function
End Class
''' <summary>
''' Chunk index ranges per sound type. In this file only ImfEnd is read, as the last chunk ToFiles
''' writes.
''' </summary>
Public Class GalaxyAudioChunkSettings
    Public PcSpeakerStart As Integer
    Public PcSpeakerEnd As Integer
    Public AdlibStart As Integer
    Public AdlibEnd As Integer
    Public ImfStart As Integer
    Public ImfEnd As Integer
End Class
