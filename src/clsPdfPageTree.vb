''' <summary>
''' Models the page tree as nodes linked both ways: AddChild sets the child's Parent, and assigning
''' a page dictionary points the page back at its node. Inherited entries are resolved from a node's
''' own dictionary up through its ancestors. Pages are found by a depth-first search on PageNumber,
''' and modified pages are gathered by the same kind of walk.
''' </summary>
Class clsPDFPageTree

    Private _parent As clsPDFPageTree
    Private _childs As New List(Of clsPDFPageTree)
    Private _dictionnary As ClsPdfPageInformation
    ''' <summary>
    ''' -1 marks a node with no page number, and GetPageInformation(-1) matches the first such node.
    ''' </summary>
    Private _pageNumber As Integer = -1
    Private _objectNumber, _generationNumber As Long

    Public Sub New()

    End Sub

    Public Property PageNumber() As Integer
        Get
            Return _pageNumber
        End Get
        Set(ByVal Value As Integer)
            _pageNumber = Value
        End Set
    End Property

    Public ReadOnly Property IsLeafPage() As Boolean
        Get
            Return _childs.Count = 0
        End Get
    End Property

    Public Property PageInformationDictionnary() As ClsPdfPageInformation
        Get
            Return _dictionnary
        End Get
        Set(ByVal Value As ClsPdfPageInformation)
            ' Every node needs a dictionary before GetInheritedAttribute or GetPagesModified reach
            ' it, since both use it unchecked.
            _dictionnary = Value
            _dictionnary.Parent = Me
        End Set
    End Property

    Public Property Parent() As clsPDFPageTree
        Get
            Return _parent
        End Get
        Set(ByVal Value As clsPDFPageTree)
            _parent = Value
        End Set
    End Property

    ''' <summary>
    ''' The nearest value wins: with Rotate set only on the root, a leaf without it gets the root's
    ''' value.
    ''' </summary>
    Public Function GetInheritedAttribute(ByVal attribute As String) As clsPdfBaseObject
        Dim item As clsPdfBaseObject
        item = _dictionnary.Item(attribute)
        If Not item Is Nothing Then Return item
        If Not Parent Is Nothing Then Return Parent.GetInheritedAttribute(attribute)
        Return Nothing
    End Function

    Public Function GetPageInformation(ByVal pageNumber As Integer) As ClsPdfPageInformation
        ' The node is checked before its children, so the first match in pre-order is returned.
        If _pageNumber = pageNumber Then
            Return _dictionnary
        ElseIf Not Me.IsLeafPage Then
            For Each child As clsPDFPageTree In _childs
                Dim page As ClsPdfPageInformation
                page = child.GetPageInformation(pageNumber)
                If Not page Is Nothing Then
                    Return page
                End If
            Next
            Return Nothing
        Else
            Return Nothing
        End If
    End Function

    Public Sub AddChild(ByVal child As clsPDFPageTree)
        child.Parent = Me
        _childs.Add(child)
    End Sub

    Friend ReadOnly Property GetPagesModified() As List(Of ClsPdfPageInformation)
        Get
            Dim pages As New List(Of ClsPdfPageInformation)
            PagesModified(Me, pages)
            Return pages
        End Get
    End Property

    Friend Property GenerationNumber() As Long
        Get
            Return _generationNumber
        End Get
        Set(ByVal Value As Long)
            _generationNumber = Value
        End Set
    End Property

    Friend Property ObjectNumber() As Long
        Get
            Return _objectNumber
        End Get
        Set(ByVal Value As Long)
            _objectNumber = Value
        End Set
    End Property

    Private Sub PagesModified(ByVal pageTree As clsPDFPageTree, ByRef pagesList As List(Of ClsPdfPageInformation))
        ' Pre-order walk that adds each node whose dictionary is flagged Dirty, intermediate nodes
        ' included.
        If pageTree.PageInformationDictionnary.Dirty Then pagesList.Add(pageTree.PageInformationDictionnary)
        For Each child As clsPDFPageTree In pageTree._childs
            Me.PagesModified(child, pagesList)
        Next
    End Sub
End Class
