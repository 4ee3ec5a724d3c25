''' <summary>
''' Checks the RLEB, RLEW, LZW, Carmack and Huffman coders of Compression by packing and unpacking
''' data and expecting the same bytes back. Hand-built Carmack streams test overlapping copies and
''' copies that reach too far back. Run feeds a byte array through any coder into a memory stream.
''' The shared Data mixes runs, lone bytes, flag bytes and 600 equal bytes.
''' </summary>
Public Class CompressionTests
    ''' <summary>
    ''' Lets Run accept any coder that reads one stream and writes another.
    ''' </summary>
    Private Delegate Sub Coder(Input As IO.Stream, Output As IO.Stream)

    Private Shared Function Run(Code As Coder, Data As Byte()) As Byte()
        Dim Output As New IO.MemoryStream
        Code(New IO.MemoryStream(Data), Output)
        Return Output.ToArray
    End Function

    ''' <summary>Runs, lone bytes, the flag itself and a run longer than one count can hold.</summary>
    Private Shared ReadOnly Data As Byte() = New Byte() {1, 2, 2, 2, 2, 2, 3, &HCD, &HAB, &HCD, &HAB, 4}.Concat(Enumerable.Repeat(CByte(9), 600)).Concat(Samples.Bytes(200, 1)).ToArray

    <Fact>
    Public Sub RLEBRoundTrip()
        ' &HCD is both the flag and a byte that occurs in Data itself, so literal flag bytes have
        ' to come through intact.
        Dim Packed = Run(Sub(I, O) Compression.CompressRLEB(I, &HCD, O), Data)
        Assert.True(Packed.Length < Data.Length)
        Assert.Equal(Data, Run(Sub(I, O) Compression.DecompressRLEB(I, &HCD, O), Packed))
    End Sub

    <Fact>
    Public Sub RLEWRoundTrip()
        Dim Packed = Run(Sub(I, O) Compression.CompressRLEW(I, &HABCD, O), Data)
        Assert.True(Packed.Length < Data.Length)
        Assert.Equal(Data, Run(Sub(I, O) Compression.DecompressRLEW(I, &HABCD, O), Packed))
        ' More equal words than one count can hold.
        Dim LongRun = Enumerable.Repeat(CByte(7), 2 * 70000).ToArray
        Assert.Equal(LongRun, Run(Sub(I, O) Compression.DecompressRLEW(I, &HABCD, O), Run(Sub(I, O) Compression.CompressRLEW(I, &HABCD, O), LongRun)))
    End Sub

    <Fact>
    Public Sub LZWRoundTrip()
        ' The same value 12 is given to both directions.
        Dim Packed = Run(Sub(I, O) Compression.CompressLZW(I, 12, O), Data)
        Assert.True(Packed.Length < Data.Length)
        Assert.Equal(Data, Run(Sub(I, O) Compression.DecompressLZW(I, 12, O), Packed))
    End Sub

    <Fact>
    Public Sub CarmackRoundTripEscapesNearAndFarWords()
        ' Read as little-endian words, the prefix is A701, A802, A700 and 0605. The first three
        ' have the high bytes A7 and A8 that Carmack copies use, so they must come back unchanged.
        Dim Words As Byte() = New Byte() {1, &HA7, 2, &HA8, 0, &HA7, 5, 6}.Concat(Data).ToArray
        Assert.Equal(Words, Run(AddressOf Compression.DecompressCarmack, Run(AddressOf Compression.CompressCarmack, Words)))
    End Sub

    <Fact>
    Public Sub CarmackCopiesLongerThanTheirDistanceRepeatTheWords()
        ' Words 1 and 2, then three words from two back, then six words from word 0.
        Assert.Equal({CByte(1), 0, 2, 0, 1, 0, 2, 0, 1, 0, 1, 0, 2, 0, 1, 0, 2, 0, 1, 0, 1, 0},
                     Run(AddressOf Compression.DecompressCarmack, {1, 0, 2, 0, 3, &HA7, 2, 6, &HA8, 0, 0}))
    End Sub

    <Fact>
    Public Sub CarmackCopyFromBeforeTheStartThrows()
        ' Word A7 02 asks for two words from 5 words back, with only one written.
        Assert.Throws(Of IO.InvalidDataException)(Sub() Run(AddressOf Compression.DecompressCarmack, {1, 0, 2, &HA7, 5}))
    End Sub

    <Fact>
    Public Sub CopyStreamCopiesFromThePositionToTheEnd()
        Dim Input As New IO.MemoryStream({CByte(1), 2, 3}) With {.Position = 1}
        Dim Output As New IO.MemoryStream
        ' Input starts at position 1, so only 2 and 3 are copied.
        Compression.CopyStream(Input, Output)
        Assert.Equal({CByte(2), 3}, Output.ToArray)
    End Sub

    ''' <summary>
    ''' Writes the tree to a stream and parses it back, so decoding uses the read dictionary and not
    ''' the objects that were built.
    ''' </summary>
    Private Shared Function WrittenDictionary(Tree As BinaryTreeNode(Of Byte)) As BinaryTreeNode(Of Byte)
        Dim File As New IO.MemoryStream
        Compression.WriteHuffmanTree(File, Tree)
        File.Position = 0
        Return Compression.ReadHuffmanTree(File)
    End Function

    ''' <summary>
    ''' Length is the number of output bytes to produce.
    ''' </summary>
    Private Shared Function Decompress(Packed As Byte(), Dictionary As BinaryTreeNode(Of Byte), Length As Integer) As Byte()
        Return Run(Sub(I, O) Compression.DecompressHuffman(I, Dictionary, Length, O), Packed)
    End Function

    <Fact>
    Public Sub RawCopyReadsBackThroughTheWrittenRecommendedDictionary()
        ' Raw Data decodes to itself through this dictionary, even after the dictionary is written
        ' and read back.
        Assert.Equal(Data, Decompress(Data, WrittenDictionary(GalaxyGraphics.RecommendedRecompressDict), Data.Length))
    End Sub

    <Fact>
    Public Sub CompressHuffmanReadsBackThroughItsWrittenDictionary()
        ' A lopsided tree: byte n lies n + 1 steps down, so codes differ in length.
        Dim Tree As New BinaryTreeNode(Of Byte)(254)
        ' The deepest branch holds 254 and 255 side by side, both 255 steps down.
        Tree = New BinaryTreeNode(Of Byte)(Tree, New BinaryTreeNode(Of Byte)(255))
        For Value = 253 To 0 Step -1
            Tree = New BinaryTreeNode(Of Byte)(New BinaryTreeNode(Of Byte)(CByte(Value)), Tree)
        Next
        ' Values 0–7 have codes of 1 to 8 steps.
        Dim Small = Data.Select(Function(B) CByte(B Mod 8)).ToArray
        Dim Packed = Run(Sub(I, O) Compression.CompressHuffman(I, Compression.HuffmanLinearDictionary(Tree), O), Small)
        Assert.Equal(Small, Decompress(Packed, WrittenDictionary(Tree), Small.Length))
        ' The original tree decodes the same data as the written and re-read one.
        Assert.Equal(Small, Decompress(Packed, Tree, Small.Length))
    End Sub

    <Fact>
    Public Sub DecompressHuffmanThrowsAtAPrematureEndUnlessAllowed()
        Dim Dictionary = WrittenDictionary(GalaxyGraphics.RecommendedRecompressDict)
        ' Two packed bytes cannot yield the three requested, so the call throws by default.
        Assert.Throws(Of InvalidOperationException)(Sub() Decompress({1, 2}, Dictionary, 3))
        Dim Output As New IO.MemoryStream
        ' With the final True, the shortfall is allowed and the bytes decoded so far are kept: 1
        ' and 2, since this dictionary copies bytes unchanged.
        Compression.DecompressHuffman(New IO.MemoryStream({1, 2}), Dictionary, 3, Output, True)
        Assert.Equal({CByte(1), CByte(2)}, Output.ToArray)
    End Sub
End Class
