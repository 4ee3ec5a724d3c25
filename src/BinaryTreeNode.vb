''' <summary>
''' A node of a binary tree: either a leaf that holds a value, or a branch with a left and a
''' right child. Huffman dictionaries are such trees.
''' </summary>
Public Class BinaryTreeNode(Of T)
    Public Enum ChildSide
        Left = 0
        Right = 1
    End Enum

    Private ReadOnly Children() As BinaryTreeNode(Of T)
    Private ReadOnly NodeValue As T

    ''' <summary>A leaf.</summary>
    Public Sub New(Value As T)
        NodeValue = Value
    End Sub

    ''' <summary>A branch.</summary>
    Public Sub New(Left As BinaryTreeNode(Of T), Right As BinaryTreeNode(Of T))
        Children = {Left, Right}
    End Sub

    Public ReadOnly Property HasValue As Boolean
        Get
            Return Children Is Nothing
        End Get
    End Property

    Public ReadOnly Property Value As T
        Get
            Return NodeValue
        End Get
    End Property

    Default Public ReadOnly Property Item(Side As ChildSide) As BinaryTreeNode(Of T)
        Get
            Return Children(Side)
        End Get
    End Property
End Class
