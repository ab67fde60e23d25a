''' <summary>
''' Doubly linked list in which each node is itself a clsLinkedList. The list object uses First,
''' Last, Current and the count, while nodes use only objData, intIndex and their Next/Previous
''' links. A node's intIndex is its 0-based position and stays consecutive.
''' </summary>
Public Class clsLinkedList

    Private FirstNode As clsLinkedList
    Private LastNode As clsLinkedList
    Private CurrentNode As clsLinkedList
    Private NextNode As clsLinkedList
    Private PreviousNode As clsLinkedList

    Private objData As Object = Nothing
    Private intIndex As Integer = 0
    Private blnNoMore As Boolean
    Private intNodeCount As Integer = 0
    Private intPosition As Integer = intIndex
    Private intForwardCount As Integer = 0
    Private intBackwardCount As Integer = 0

    ''' <summary>
    ''' Return total nodes in the List
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function Count() As Integer
        Return intNodeCount
    End Function

    ''' <summary>
    ''' Return list Index
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks>Always starts from 0</remarks>
    Public Function Index() As Integer
        Return intPosition
    End Function

    ''' <summary>
    ''' Return list # of nodes before current node
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks>Always begins with 0 if no forwarding process occured</remarks>
    Public Function GetListForwardCount() As Integer
        Return intPosition
    End Function

    ''' <summary>
    ''' Return list # of nodes after current node
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function GetListBackwardCount() As Integer
        ' Number of nodes after the current one. Example: 5 nodes at position 1 gives 5 - 1 -
        ' 1 = 3.
        Return intNodeCount - intPosition - 1
    End Function

    ''' <summary>
    ''' Add node into list
    ''' </summary>
    ''' <param name="inData">data to be stored into the node</param>
    ''' <remarks>InsertNode handles everything to keep current node as expected, first/last node as well</remarks>
    Public Sub InsertNode(ByVal inData As Object)
        ' Always appends at the tail and makes the new node current. The new node's intIndex
        ' is the old count.
        CurrentNode = New clsLinkedList
        CurrentNode.objData = inData
        If FirstNode Is Nothing Then
            intIndex = 0
            intPosition = intIndex
            CurrentNode.intIndex = 0
            intNodeCount = 1
            CurrentNode.NextNode = Nothing
            CurrentNode.PreviousNode = Nothing
            FirstNode = CurrentNode
            LastNode = FirstNode
        Else
            CurrentNode.intIndex = intNodeCount
            intNodeCount += 1
            LastNode.NextNode = CurrentNode
            CurrentNode.PreviousNode = LastNode
            LastNode = CurrentNode
            intPosition = CurrentNode.intIndex
        End If
    End Sub

    ''' <summary>
    ''' Replace data at current node in the list
    ''' </summary>
    ''' <remarks>This function handles the current node correctly</remarks>
    Public Sub ReplaceDataInCurrentNode(ByVal inData As Object)
        ' Needs a current node; on an empty list this throws NullReferenceException.
        CurrentNode.objData = inData
    End Sub

    ''' <summary>
    ''' Remove current node from list
    ''' </summary>
    ''' <remarks>THis functions handles the case when current node is in the beginning, middle or at the end</remarks>
    Public Sub RemoveCurrentNode()
        Dim ChangeNode As clsLinkedList
        If Not CurrentNode Is Nothing Then
            ' After removal the current node moves to the following node, or to the previous
            ' one when the tail is removed.
            If intPosition < intNodeCount - 1 Then
                ' 1. NOT AT THE END OF THE LIST
                '    1a. At FIRST NODE
                If intPosition = 0 Then
                    FirstNode = CurrentNode.NextNode
                    FirstNode.PreviousNode = Nothing
                    CurrentNode = FirstNode
                Else
                    ' 1b. Between FIRST and LAST nodes
                    CurrentNode.NextNode.PreviousNode = CurrentNode.PreviousNode
                    CurrentNode.PreviousNode.NextNode = CurrentNode.NextNode
                    CurrentNode = CurrentNode.NextNode
                End If
                ChangeNode = CurrentNode
                ' Every node from the new current one to the tail moves down one place.
                ' Example: with 5 nodes, removing position 1 turns former nodes 2, 3, 4 into
                ' 1, 2, 3, and intPosition becomes 1. The loop uses the old count, so it stops
                ' on the tail without stepping past it.
                For x As Integer = CurrentNode.intIndex To intNodeCount - 1
                    ChangeNode.intIndex -= 1
                    If x < intNodeCount - 1 Then
                        ChangeNode = ChangeNode.NextNode
                    End If
                Next
                intPosition = CurrentNode.intIndex
            Else
                ' 2. AT THE END OF THE LIST
                '    2a. Removing first node and that is the last node
                If intPosition = 0 Then
                    FirstNode = Nothing
                    LastNode = Nothing
                    CurrentNode = Nothing
                    intPosition = 0
                Else
                    '   2b. there are more nodes before this node
                    LastNode = CurrentNode.PreviousNode
                    LastNode.NextNode = Nothing
                    CurrentNode = LastNode
                    intPosition = CurrentNode.intIndex
                End If
            End If
            intNodeCount -= 1
        End If
    End Sub

    ''' <summary>
    ''' Return first node in the list (Start at index 0)
    ''' </summary>
    ''' <returns>Node data stored in a node or -1 if there is no node at all</returns>
    ''' <remarks>Funtion makes the first node current node</remarks>
    Public Function GetFirst() As Object
        If FirstNode Is Nothing Then
            ' -1 is returned as a Long. Stored data equal to -1L can't be told apart from "no
            ' node".
            Return -1L
        Else
            CurrentNode = FirstNode
            intPosition = CurrentNode.intIndex
            Return CurrentNode.objData
        End If
    End Function

    ''' <summary>
    ''' Return node following current node
    ''' </summary>
    ''' <returns>Node data stored in a node or -1 if there is no more after current node</returns>
    ''' <remarks>Function makes the found Node current node</remarks>
    Public Function GetNext() As Object
        ' Past the tail, the current node stays on the last node.
        If CurrentNode Is Nothing Or intPosition >= intNodeCount - 1 Then
            CurrentNode = LastNode
            Return -1L
        Else
            CurrentNode = CurrentNode.NextNode
            intPosition = CurrentNode.intIndex
            Return CurrentNode.objData
        End If
    End Function

    ''' <summary>
    ''' Return node before the current node of the list
    ''' </summary>
    ''' <returns>Node data stored in a node or -1 if there is no more before current node</returns>
    ''' <remarks>Function makes the found Node current node</remarks>
    Public Function GetPrevious() As Object
        ' Before the head, the current node stays on the first node.
        If CurrentNode Is Nothing Or intPosition < 1 Then
            CurrentNode = FirstNode
            Return -1L
        Else
            CurrentNode = CurrentNode.PreviousNode
            intPosition = CurrentNode.intIndex
            Return CurrentNode.objData
        End If
    End Function

    ''' <summary>
    ''' Return current node of the list
    ''' </summary>
    ''' <returns>Node data stored in the current node</returns>
    ''' <remarks>Items in the list do not change, the current node stays the same</remarks>
    Public Function GetCurrent() As Object
        ' Needs a current node; an empty list throws NullReferenceException.
        intPosition = CurrentNode.intIndex
        Return CurrentNode.objData
    End Function

    ''' <summary>
    ''' Remove all nodes from the list
    ''' </summary>
    Public Sub Clear()
        ' Dropping First, Last and Current leaves the nodes unreferenced.
        FirstNode = Nothing
        LastNode = Nothing
        CurrentNode = Nothing
        intNodeCount = 0
        intPosition = 0
    End Sub
End Class
