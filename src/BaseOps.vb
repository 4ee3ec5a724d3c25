''' <summary>
''' Reads and writes the little-endian numbers and the one-byte-per-character strings that the
''' game files are made of.
''' </summary>
Public Module BaseOps
    ''' <summary>Reads one byte, and throws at the end of the stream.</summary>
    Public Function ReadByte(Stream As IO.Stream) As Byte
        Dim Value As Integer = Stream.ReadByte
        If Value < 0 Then Throw New IO.EndOfStreamException
        Return CByte(Value)
    End Function

    Public Function ReadUShort(Stream As IO.Stream) As UShort
        Dim Low As UShort = ReadByte(Stream)
        Return Low Or (CUShort(ReadByte(Stream)) << 8)
    End Function

    Public Function ReadUInteger(Stream As IO.Stream) As UInteger
        Dim Low As UInteger = ReadUShort(Stream)
        Return Low Or (CUInt(ReadUShort(Stream)) << 16)
    End Function

    Public Sub WriteUShort(Stream As IO.Stream, Value As UShort)
        Stream.Write(UShortToByte(Value), 0, 2)
    End Sub

    Public Sub WriteUInteger(Stream As IO.Stream, Value As UInteger)
        Stream.Write(UIntegerToByte(Value), 0, 4)
    End Sub

    ''' <summary>The two bytes of a value, low byte first.</summary>
    Public Function UShortToByte(Value As UShort) As Byte()
        Return {CByte(Value And &HFF), CByte(Value >> 8)}
    End Function

    ''' <summary>The four bytes of a value, lowest byte first.</summary>
    Public Function UIntegerToByte(Value As UInteger) As Byte()
        Return {CByte(Value And &HFF), CByte((Value >> 8) And &HFF), CByte((Value >> 16) And &HFF), CByte(Value >> 24)}
    End Function

    ''' <summary>Reads exactly Length bytes, one character each, and returns those before the first zero byte.</summary>
    Public Function ReadString(Stream As IO.Stream, Length As UInteger) As String
        Dim Builder As New System.Text.StringBuilder
        Dim Ended As Boolean = False
        For I As UInteger = 1 To Length
            Dim Character As Byte = ReadByte(Stream)
            If Character = 0 Then Ended = True
            If Not Ended Then Builder.Append(Chr(Character))
        Next
        Return Builder.ToString
    End Function

    ''' <summary>Writes exactly Length bytes: the text's characters, cut or padded with zeros to that length.</summary>
    Public Sub WriteString(Stream As IO.Stream, Text As String, Length As UInteger)
        For I As Integer = 0 To CInt(Length) - 1
            Stream.WriteByte(If(I < Len(Text), CByte(Asc(Text(I))), CByte(0)))
        Next
    End Sub

    ''' <summary>Reads a length byte, then that many characters.</summary>
    Public Function ReadVarlenString(Stream As IO.Stream) As String
        Return ReadString(Stream, ReadByte(Stream))
    End Function

    ''' <summary>Writes the text's length in one byte, then its characters.</summary>
    Public Sub WriteVarlenString(Stream As IO.Stream, Text As String)
        Stream.WriteByte(CByte(Len(Text)))
        WriteString(Stream, Text, Len(Text))
    End Sub

    ''' <summary>The byte with its bit order reversed, so bit 0 becomes bit 7.</summary>
    Public Function ReverseBits(Value As Byte) As Byte
        Dim Result As Byte = 0
        For I As Integer = 0 To 7
            Result = (Result << 1) Or ((Value >> I) And 1)
        Next
        Return Result
    End Function

    Public Function ByteToSByte(Value As Byte) As SByte
        Return CSByte(If(Value > 127, CInt(Value) - 256, Value))
    End Function

    Public Function SByteToByte(Value As SByte) As Byte
        Return CByte(If(Value < 0, Value + 256, Value))
    End Function

    ''' <summary>Value rounded up to the next multiple of Multiple.</summary>
    Public Function MultipleRoundUp(Value As Integer, Multiple As Integer) As Integer
        Return ((Value + Multiple - 1) \ Multiple) * Multiple
    End Function
End Module
