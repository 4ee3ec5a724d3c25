Public Class ImfSound
    ''' <summary>
    ''' IMF sequence file data
    ''' </summary>
    ''' <remarks>IMF sequences aren't named in uninjected Galaxy games.</remarks>
    Public Instructions As New List(Of OplInstruction) 'ImfSequence Data

    ''' <summary>
    ''' I don't know what this is for.
    ''' </summary>
    Public TagBlock() As Byte 'Tag data

    Public Shared Function Load(ByVal Stream As IO.Stream, Optional ByVal FromChunk As Boolean = True) As ImfSound
        Dim Result As New ImfSound, MaxID As Integer

        'Read header
        If FromChunk Then
            MaxID = BaseOps.ReadUShort(Stream) / 4
        Else
            MaxID = (Stream.Length - Stream.Position) / 4
        End If

        'Read data
        For SeqID As Integer = 1 To MaxID
            Result.Instructions.Add(New OplInstruction With {
                .Register = CByte(Stream.ReadByte),
                .Data = CByte(Stream.ReadByte),
                .Delay = BaseOps.ReadUShort(Stream)
            })
        Next

        'Read tagblock if needed
        If FromChunk AndAlso Stream.Position < Stream.Length Then
            Dim Tags(Stream.Length - Stream.Position - 1) As Byte
            Stream.Read(Tags, 0, Tags.Length)
            Result.TagBlock = Tags
        End If

        Return Result
    End Function

    Public Sub Save(ByVal Stream As IO.Stream, Optional ByVal ToChunk As Boolean = True)
        If ToChunk Then
            'Write header
            BaseOps.WriteUShort(Stream, Instructions.Count * 4)
        End If

        'Write data
        For Each Instruction In Instructions
            Stream.WriteByte(Instruction.Register)
            Stream.WriteByte(Instruction.Data)
            BaseOps.WriteUShort(Stream, Instruction.Delay)
        Next

        'Write tags
        If ToChunk AndAlso (Not (TagBlock Is Nothing)) Then
            Stream.Write(TagBlock, 0, TagBlock.Length)
        End If
    End Sub
End Class
