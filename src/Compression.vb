Public Module Compression

#Region "ByteOps"
    ''' <summary>Copies the bytes from the input stream's position to its end to another stream.</summary>
    ''' <param name="Input">The stream to copy bytes from.</param>
    ''' <param name="Output">The stream to copy bytes to.</param>
    Public Sub CopyStream(Input As IO.Stream, Output As IO.Stream)
        Input.CopyTo(Output)
    End Sub

    ''' <summary>Compresses a stream to a byte-based RLE format using the given flag. Runs are stored as the flag, the run length and the repeated byte.</summary>
    ''' <param name="Data">The stream to RLE-compress.</param>
    ''' <param name="Flag">The RLE flag.</param>
    ''' <param name="Output">The stream to output the RLE-compressed data to.</param>
    Public Sub CompressRLEB(Data As IO.Stream, Flag As Byte, Output As IO.Stream)
        Do
            Dim CurrByte As Byte = ReadByte(Data)
            Dim Count As Byte = 0
            Do Until (Data.Position = Data.Length) Or Count = 254
                If ReadByte(Data) <> CurrByte Then
                    Data.Position -= 1
                    Exit Do
                End If
                Count += 1
            Loop
            If Count >= 3 Or CurrByte = Flag Then
                Output.WriteByte(Flag)
                Output.WriteByte(Count + 1)
                Output.WriteByte(CurrByte)
            Else
                Data.Position -= Count
                Output.WriteByte(CurrByte)
            End If
        Loop Until Data.Position = Data.Length
    End Sub

    ''' <summary>Uncompresses a stream from a byte-based RLE format using the given flag. Runs are stored as the flag, the run length and the repeated byte.</summary>
    ''' <param name="Data">The stream to RLE-decompress.</param>
    ''' <param name="Flag">The RLE flag.</param>
    ''' <param name="Output">The stream to output the RLE-decompressed data to.</param>
    Public Sub DecompressRLEB(Data As IO.Stream, Flag As Byte, Output As IO.Stream)
        Do
            Dim CurrByte As Byte = ReadByte(Data)
            If CurrByte = Flag Then
                Dim Rep As Byte = ReadByte(Data)
                CurrByte = ReadByte(Data)
                For i As Integer = 1 To Rep
                    Output.WriteByte(CurrByte)
                Next i
            Else : Output.WriteByte(CurrByte)
            End If
        Loop Until Data.Position = Data.Length
    End Sub

    ''' <summary>Compresses a stream to a word-based RLE format using the given flag. Runs are stored as the flag, the run length and the repeated word.</summary>
    ''' <param name="Data">The stream to RLE-compress.</param>
    ''' <param name="Flag">The RLE flag.</param>
    ''' <param name="Output">The stream to output the RLE-compressed data to.</param>
    Public Sub CompressRLEW(Data As IO.Stream, Flag As UInt16, Output As IO.Stream)
        Do
            Dim CurrWord As UInt16 = ReadUShort(Data)
            Dim Count As UInt16 = 0
            Do Until (Data.Position = Data.Length) Or Count = 65534
                If ReadUShort(Data) <> CurrWord Then
                    Data.Position -= 2
                    Exit Do
                End If
                Count += 1
            Loop
            If Count >= 3 Or CurrWord = Flag Then
                WriteUShort(Output, Flag)
                WriteUShort(Output, Count + 1)
                WriteUShort(Output, CurrWord)
            Else
                Data.Position -= 2 * Count
                WriteUShort(Output, CurrWord)
            End If
        Loop Until Data.Position = Data.Length
    End Sub

    ''' <summary>Uncompresses a stream from a word-based RLE format using the given flag. Runs are stored as the flag, the run length and the repeated word.</summary>
    ''' <param name="Data">The stream to RLE-decompress.</param>
    ''' <param name="Flag">The RLE flag.</param>
    ''' <param name="Output">The stream to output the RLE-decompressed data to.</param>
    Public Sub DecompressRLEW(Data As IO.Stream, Flag As UInt16, Output As IO.Stream)
        Do
            Dim CurrWord As UInt16 = ReadUShort(Data)
            If CurrWord = Flag Then
                Dim Rep As UInt16 = ReadUShort(Data)
                CurrWord = ReadUShort(Data)
                For i As Integer = 1 To Rep
                    WriteUShort(Output, CurrWord)
                Next i
            Else : WriteUShort(Output, CurrWord)
            End If
        Loop Until Data.Position = Data.Length
    End Sub

    ''' <summary>Compresses a stream using standard LZW compression (used in GIF and TIFF files). The compression process begins with a hash table which includes all (more specifically, the first 256) possible bytes. As the data is read into the compressor, a list of bytes is built up (this will be used as the hash).
    ''' The list is compared against the hash table - specifically, when no match is found, the output will be the position in the table of the same list with the last byte removed, written with the number of bits needed for the table size, and then the failed list will be added to the table and a new list will be built starting with its final byte.
    ''' After each addition, the size of the table is checked to see if it has reached 2^size, where size is the current number of output bits - if so, the number of bits is incremented. When finished, the empty bits of the last byte (if any) are filled with 0.</summary>
    ''' <param name="Data">The stream to LZW-compress.</param>
    ''' <param name="MaxBits">The maximum code length in bits, which limits the size of the dictionary table.</param>
    ''' <param name="Output">The stream to output the LZW-compressed data to.</param>
    Public Sub CompressLZW(Data As IO.Stream, MaxBits As Byte, Output As IO.Stream)
        Dim CurrCodeLen As Byte = Nothing, CompSeq As New List(Of Byte), Dict As New List(Of Byte())
        For i As Integer = 0 To 255
            Dict.Add({i})
        Next i
        Dict.Add(New Byte() {}) 'placeholder for 256 (which will never actually be found or output)
        Dict.Add(New Byte() {}) 'place for 257 (end-of-data mark)
        CurrCodeLen = 9
        Dim AddCode = Sub(Code As UInt32)
                          If Code = 256 Then Throw New InvalidOperationException
                          For i As Integer = CurrCodeLen To 1 Step -1
                              If (Code - (2 ^ (i - 1))) >= 0 Then
                                  Code -= 2 ^ (i - 1)
                                  CompSeq.Add(1)
                              Else : CompSeq.Add(0)
                              End If
                          Next i
                      End Sub
        Dim AddToDict = Function(Entry As Byte()) As Boolean
                            If Dict.Count < (2 ^ MaxBits) Then
                                Dict.Add(Entry)
                                If Dict.Count = 2 ^ CurrCodeLen Then CurrCodeLen = Math.Min(CurrCodeLen + 1, MaxBits)
                                Return True
                            Else : Return False
                            End If
                        End Function
        Dim FindInDict = Function(Bytes As Byte()) As UInt32
                             For i As Integer = 1 To Dict.Count
                                 If Dict(i - 1).Count = Bytes.Count AndAlso Dict(i - 1).SequenceEqual(Bytes) Then Return i - 1
                             Next i
                             Throw New NotFiniteNumberException
                         End Function
        Dim IsInDict = Function(Bytes As Byte()) As Boolean
                              For i As Integer = 1 To Dict.Count
                                  If Dict(i - 1).Length = Bytes.Length AndAlso Dict(i - 1).SequenceEqual(Bytes) Then Return True
                              Next i
                              Return False
                          End Function
        Dim CurrEntry As Byte() = {}
        Do While Not Data.Position = Data.Length
            Dim CurrByte As Byte = Data.ReadByte
            Dim EntryPlusOne As Byte() = CurrEntry.Concat({CurrByte}).ToArray
            If IsInDict.Invoke(EntryPlusOne) Then
                CurrEntry = EntryPlusOne
            Else
                AddCode.Invoke(FindInDict(CurrEntry))
                AddToDict.Invoke(EntryPlusOne)
                CurrEntry = {CurrByte}
            End If
        Loop
        AddCode.Invoke(FindInDict(CurrEntry))
        AddCode.Invoke(257)
        Do Until CompSeq.LongCount Mod 8 = 0
            CompSeq.Add(0)
        Loop
        For i As Long = 1 To CompSeq.LongCount \ 8
            Dim CurrByte As Byte = 0
            For i2 As Integer = 0 To 7
                If CompSeq((i - 1) * 8 + i2) = 1 Then CurrByte += 2 ^ (7 - i2)
            Next i2
            Output.WriteByte(CurrByte)
        Next i
    End Sub

    ''' <summary>Uncompresses a stream in standard LZW compression format (as used in GIF and TIFF files). The uncompression process begins with a hash table which contains an indexed set of all (more specifically, the first 256) possible bytes, followed by the table reset code (256) and the end-of-data code (257).
    ''' Then, the compressed data will be parsed into "codes", each a number of bits which starts at 9 and increases as the number of entries in the table increases, up to the given maximum.
    ''' If the code found is the End-Of-Data code, the decompression will end immediately. The table reset code is not supported and causes an error.
    ''' Otherwise, the decompression will take one of two possible paths:
    ''' If the index is within the table, the table entry will be output.
    ''' If the index is beyond the table's bounds, the decompressor will output the previously output entry followed by its own first byte.
    ''' In both cases, the previously output entry followed by the first byte of the newly output entry is added to the table.</summary>
    ''' <param name="Data">The stream to LZW-decompress.</param>
    ''' <param name="MaxBits">The maximum code length in bits, which limits the size of the dictionary table.</param>
    ''' <param name="Output">The stream to output the LZW-decompressed data to.</param>
    Public Sub DecompressLZW(Data As IO.Stream, MaxBits As Byte, Output As IO.Stream)
        Dim CurrCodeLen As Byte = Nothing, DeCompSeq As New Queue(Of Byte), Dict As New List(Of Byte())
        For i As Integer = 0 To 255
            Dict.Add({i})
        Next i
        Dict.Add(New Byte() {}) 'placeholder for 256 (which will never actually be found or output)
        Dict.Add(Nothing)
        CurrCodeLen = 9
        Do Until Data.Position = Data.Length
            Dim CurrByte As Byte = Data.ReadByte
            For i As Integer = 7 To 0 Step -1
                If CurrByte - (2 ^ i) >= 0 Then
                    CurrByte -= 2 ^ i
                    DeCompSeq.Enqueue(1)
                Else : DeCompSeq.Enqueue(0)
                End If
            Next i
        Loop
        Dim ReadFromQueue = Function() As UInt32
                                Dim Code As UInt32 = Nothing
                                For i As Integer = CurrCodeLen To 1 Step -1
                                    If DeCompSeq.Dequeue = 1 Then Code += 2 ^ (i - 1)
                                Next i
                                Return Code
                            End Function
        Dim WriteByteArr = Sub(DecompData As Byte())
                               Output.Write(DecompData, 0, DecompData.Length)
                           End Sub
        Dim AddToDict = Sub(Entry As Byte())
                            If Dict.Count < (2 ^ MaxBits) Then
                                Dict.Add(Entry)
                                If Dict.Count = (2 ^ CurrCodeLen) - 1 Then CurrCodeLen = Math.Min(CurrCodeLen + 1, MaxBits)
                            End If
                        End Sub
        Dim CurrCode As UInt32 = ReadFromQueue.Invoke()
        Dim LastCodeUncompArr As Byte() = Dict(CurrCode)
        WriteByteArr.Invoke(LastCodeUncompArr)
        Do
            CurrCode = ReadFromQueue.Invoke()
            If CurrCode = 257 Then Exit Do
            If CurrCode = 256 Then Throw New InvalidOperationException
            Dim CurrCodeUncompArr As Byte()
            If CurrCode < Dict.Count Then
                CurrCodeUncompArr = Dict(CurrCode)
            Else : CurrCodeUncompArr = LastCodeUncompArr.Concat({LastCodeUncompArr(0)}).ToArray
            End If
            WriteByteArr.Invoke(CurrCodeUncompArr)
            AddToDict.Invoke(LastCodeUncompArr.Concat({CurrCodeUncompArr(0)}).ToArray)
            LastCodeUncompArr = CurrCodeUncompArr
        Loop
    End Sub

    ''' <summary>Compresses a stream in Carmack word-based compression format. Words whose high byte is 167 or 168 are escaped as a 0 byte, the high byte and the low byte; all other words are simply written as-is. 
    ''' Assumed to be little-endian.</summary>
    ''' <param name="Data">The stream to Carmack-compress.</param>
    ''' <param name="Output">The stream to output the Carmack-compressed data to.</param>
    Public Sub CompressCarmack(Data As IO.Stream, Output As IO.Stream)
        Do Until Data.Position = Data.Length
            Dim CurrWord As UInt16 = ReadUShort(Data)
            Dim CurrWordBytes As Byte() = UShortToByte(CurrWord)
            If CurrWordBytes(1) = 167 Or CurrWordBytes(1) = 168 Then
                Output.Write({0, CurrWordBytes(1), CurrWordBytes(0)}, 0, 3)
            Else : WriteUShort(Output, CurrWord)
            End If
        Loop
    End Sub

    ''' <summary>Uncompresses a stream in Carmack word-based compression format. A word with the high byte 167 copies the given number of words from a relative offset back in the output, one with the high byte 168 copies them from an absolute offset; escaped words (low byte 0) are followed by the byte to write, and all other words are simply written as-is. 
    ''' Assumed to be little-endian.</summary>
    ''' <param name="Data">The stream to Carmack-decompress.</param>
    ''' <param name="Output">The stream to output the Carmack-decompressed data to.</param>
    Public Sub DecompressCarmack(Data As IO.Stream, Output As IO.Stream)
        Dim StartPos As UInt32 = Output.Position
        Do Until Data.Position = Data.Length
            Dim CurrWord As UInt16 = ReadUShort(Data)
            Dim CurrWordBytes As Byte() = UShortToByte(CurrWord)
            If CurrWordBytes(0) = 0 And (CurrWordBytes(1) = 167 Or CurrWordBytes(1) = 168) Then
                Output.Write({Data.ReadByte, CurrWordBytes(1)}, 0, 2)
            ElseIf CurrWordBytes(1) = 167 Then
                Dim rOffset As Byte = ReadByte(Data), CurrPos As UInt32 = Output.Position
                Dim SrcPos As Long = CLng(CurrPos) - 2L * rOffset
                If SrcPos < StartPos OrElse SrcPos > CurrPos Then Throw New IO.InvalidDataException
                Output.Position = SrcPos
                Dim Buffer(2 * CurrWordBytes(0) - 1) As Byte
                Output.Read(Buffer, 0, CInt(Math.Min(CLng(2 * CurrWordBytes(0)), CurrPos - SrcPos)))
                ' A run longer than its distance back repeats the words it has just copied.
                For i As Long = CurrPos - SrcPos To Buffer.Length - 1
                    Buffer(i) = Buffer(i - (CurrPos - SrcPos))
                Next i
                Output.Position = CurrPos
                Output.Write(Buffer, 0, 2 * CurrWordBytes(0))
            ElseIf CurrWordBytes(1) = 168 Then
                Dim rOffset As UInt16 = ReadUShort(Data), CurrPos As UInt32 = Output.Position
                Dim SrcPos As Long = CLng(StartPos) + 2L * rOffset
                If SrcPos < StartPos OrElse SrcPos > CurrPos Then Throw New IO.InvalidDataException
                Output.Position = SrcPos
                Dim Buffer(2 * CurrWordBytes(0) - 1) As Byte
                Output.Read(Buffer, 0, CInt(Math.Min(CLng(2 * CurrWordBytes(0)), CurrPos - SrcPos)))
                ' A run longer than its distance back repeats the words it has just copied.
                For i As Long = CurrPos - SrcPos To Buffer.Length - 1
                    Buffer(i) = Buffer(i - (CurrPos - SrcPos))
                Next i
                Output.Position = CurrPos
                Output.Write(Buffer, 0, 2 * CurrWordBytes(0))
            Else
                WriteUShort(Output, CurrWord)
            End If
        Loop
    End Sub
#End Region

#Region "BitOps"
    Friend RecommendedHuffmanRecompressDictStorer As BinaryTreeNode(Of Byte)

    ''' <summary>Creates/gets the recommended Huffmann recompression dictionary.</summary>
    ''' <returns>A 256-value fully balanced Huffman dictionary in which each byte's code is its own eight bits, lowest first, so data packed with it is stored unchanged.</returns>
    Friend Function GenRecommendedHuffmanRecompressDict() As BinaryTreeNode(Of Byte)
        Dim MkBTN As Func(Of Byte, Byte, BinaryTreeNode(Of Byte)) = Function(Depth As Byte, StartID As Byte) As BinaryTreeNode(Of Byte)
                                                                        If Depth = 0 Then
                                                                            Return New BinaryTreeNode(Of Byte)(ReverseBits(StartID))
                                                                        Else
                                                                            Dim ChildNodes(1) As BinaryTreeNode(Of Byte)
                                                                            For i As Integer = 0 To 1
                                                                                ChildNodes(i) = MkBTN(Depth - 1, StartID + (i * 2 ^ (Depth - 1)))
                                                                            Next i
                                                                            Return New BinaryTreeNode(Of Byte)(ChildNodes(0), ChildNodes(1))
                                                                        End If
                                                                    End Function
        Return MkBTN(8, 0)
    End Function

    ''' <summary>Reads a binary tree node from the given stream. Used for Huffmann compression and decompression, as well as the storage of Huffmann dictionary files.
    ''' Tree format: 255 entries, each holding the left and right child of a node; entry 254 is the root node. UShorts 0 to 255 represent values 0 to 255, while values of 256 and higher refer to the sub-node stored in entry (value - 256).</summary>
    ''' <param name="DictionaryFile">The stream storing the dictionary.</param>
    ''' <returns>The dictionary stream in the form of a binary tree node.</returns>
    Public Function ReadHuffmanTree(DictionaryFile As IO.Stream) As BinaryTreeNode(Of Byte)
        Dim NodeCache As Tuple(Of UInt16, UInt16)() = New Tuple(Of UInt16, UInt16)(254) {}
        For i As Integer = 0 To 254
            NodeCache(i) = Tuple.Create(Of UInt16, UInt16)(ReadUShort(DictionaryFile), ReadUShort(DictionaryFile))
        Next i
        Dim ReadBTN As Func(Of UInt16, BinaryTreeNode(Of Byte)) = Function(NextNode As UInt32) As BinaryTreeNode(Of Byte)
                                                                      Dim ChildNodes As Tuple(Of UInt16, UInt16) = NodeCache(NextNode)
                                                                      Dim Node1, Node2 As BinaryTreeNode(Of Byte)
                                                                      If ChildNodes.Item1 < 256 Then
                                                                          Node1 = New BinaryTreeNode(Of Byte)(ChildNodes.Item1)
                                                                      Else : Node1 = ReadBTN(ChildNodes.Item1 - 256)
                                                                      End If
                                                                      If ChildNodes.Item2 < 256 Then
                                                                          Node2 = New BinaryTreeNode(Of Byte)(ChildNodes.Item2)
                                                                      Else : Node2 = ReadBTN(ChildNodes.Item2 - 256)
                                                                      End If
                                                                      Return New BinaryTreeNode(Of Byte)(Node1, Node2)
                                                                  End Function
        Return ReadBTN(254)
    End Function

    ''' <summary>Writes a binary tree node to the given stream. Used for Huffmann compression and decompression, as well as the storage of Huffmann dictionary files.
    ''' Tree format: 255 entries, each holding the left and right child of a node; entry 254 is the root node. UShorts 0 to 255 represent values 0 to 255, while values of 256 and higher refer to the sub-node stored in entry (value - 256).</summary>
    ''' <param name="DictionaryFile">The stream to store the dictionary in.</param>
    ''' <param name="Data">The dictionary stream in the form of a binary tree node.</param>
    Public Sub WriteHuffmanTree(DictionaryFile As IO.Stream, Data As BinaryTreeNode(Of Byte))
        Dim NodeCache(254)() As UInt16
        Dim GetNextNodeCacheLoc = Function() As Byte
                                      For i As Integer = 254 To 0 Step -1
                                          If NodeCache(i) Is Nothing Then Return i
                                      Next i
                                      Throw New ArgumentOutOfRangeException
                                  End Function
        Dim WriteBTN As Func(Of BinaryTreeNode(Of Byte), Byte) = Function(CurrNode As BinaryTreeNode(Of Byte)) As Byte
                                                                     Dim CurrElementArr(1) As UInt16
                                                                     Dim CurrElementLoc As Byte = GetNextNodeCacheLoc.Invoke()
                                                                     NodeCache(CurrElementLoc) = CurrElementArr
                                                                     For i As Integer = 0 To 1
                                                                         If CurrNode(i).HasValue Then
                                                                             CurrElementArr(i) = CurrNode(i).Value
                                                                         Else : CurrElementArr(i) = WriteBTN(CurrNode(i)) + 256
                                                                         End If
                                                                     Next i
                                                                     Return CurrElementLoc
                                                                 End Function
        WriteBTN.Invoke(Data)
        For i As Integer = 0 To 254
            WriteUShort(DictionaryFile, NodeCache(i)(0))
            WriteUShort(DictionaryFile, NodeCache(i)(1))
        Next i
    End Sub

    ''' <summary>Converts a dictionary virtual binary tree into a linear dictionary. The linear dictionary consists of a dictionary containing all byte values found in the tree and, for each, an array consisting of the sides of the binary tree through which that byte is reachable from the root.</summary>
    ''' <param name="HuffmanTree">The binary tree node to base the linear dictionary on.</param>
    ''' <returns>The associated linear dictionary.</returns>
    Public Function HuffmanLinearDictionary(HuffmanTree As BinaryTreeNode(Of Byte)) As Dictionary(Of Byte, BinaryTreeNode(Of Byte).ChildSide())
        Dim Dict As New Dictionary(Of Byte, BinaryTreeNode(Of Byte).ChildSide())
        Dim Unbalance As Action(Of BinaryTreeNode(Of Byte), List(Of BinaryTreeNode(Of Byte).ChildSide)) = Sub(Node As BinaryTreeNode(Of Byte), Path As List(Of BinaryTreeNode(Of Byte).ChildSide))
                                                                                                              If Node.HasValue Then
                                                                                                                  Dict.Add(Node.Value, Path.ToArray)
                                                                                                                  Exit Sub
                                                                                                              End If
                                                                                                              For i As Integer = 0 To 1
                                                                                                                  Dim NewPath As List(Of BinaryTreeNode(Of Byte).ChildSide) = Path.ToList
                                                                                                                  NewPath.Add(i)
                                                                                                                  Unbalance.Invoke(Node(i), NewPath)
                                                                                                              Next i
                                                                                                          End Sub
        Unbalance.Invoke(HuffmanTree, New List(Of BinaryTreeNode(Of Byte).ChildSide)())
        Return Dict
    End Function

    ''' <summary>(Uses Huffman compression.) Compresses bits to bytes using a Huffman compression dictionary (see documentation of , where 1 = read right -> and 0 = read left <-).</summary>
    ''' <param name="Data">The stream to Huffman-compress.</param>
    ''' <param name="Output">The stream to output the Huffman-compressed data to.</param>
    Public Sub CompressHuffman(Data As IO.Stream, Dictionary As Dictionary(Of Byte, BinaryTreeNode(Of Byte).ChildSide()), Output As IO.Stream)
        Dim CompSeq As New Queue(Of Byte)
        Do Until Data.Position = Data.Length
            Dim CurrByte As Byte = Data.ReadByte
            For Each Side As BinaryTreeNode(Of Byte).ChildSide In Dictionary(CurrByte)
                CompSeq.Enqueue(Side)
            Next Side
        Loop
        Do Until CompSeq.LongCount Mod 8 = 0
            CompSeq.Enqueue(0)
        Loop
        Do Until CompSeq.LongCount = 0
            Dim CurrByte As Byte = 0
            For i As Integer = 7 To 0 Step -1
                CurrByte += CompSeq.Dequeue * (2 ^ i)
            Next i
            Output.WriteByte(ReverseBits(CurrByte))
        Loop
    End Sub

    ''' <summary>(Uses Huffman compression.) Decompresses a Huffman-compressed data stream using the given dictionary (see documentation of , where 1 = read right -> and 0 = read left <-).</summary>
    ''' <param name="Data">The stream to Huffman-decompress.</param>
    ''' <param name="Output">The stream to output the Huffman-decompressed data to.</param>
    Public Sub DecompressHuffman(Data As IO.Stream, Dictionary As BinaryTreeNode(Of Byte), DecompSize As UInt32, Output As IO.Stream, Optional AllowPrematureEnd As Boolean = False)
        Dim DeCompSeq As New Queue(Of Byte)
        Do Until Data.Position = Data.Length
            Dim CurrByte As Byte = ReverseBits(Data.ReadByte)
            For i As Integer = 7 To 0 Step -1
                If CurrByte - (2 ^ i) >= 0 Then
                    CurrByte -= 2 ^ i
                    DeCompSeq.Enqueue(1)
                Else : DeCompSeq.Enqueue(0)
                End If
            Next i
        Loop
        For i As UInt32 = 1 To DecompSize
            Dim BinTree As BinaryTreeNode(Of Byte) = Dictionary
            Do Until BinTree.HasValue
                Try
                    Dim CurrByte As Byte = DeCompSeq.Dequeue
                    BinTree = BinTree(CurrByte)
                Catch ex As InvalidOperationException
                    If AllowPrematureEnd Then Exit Sub Else Throw
                End Try
            Loop
            Output.WriteByte(BinTree.Value)
        Next i
    End Sub
#End Region

End Module
