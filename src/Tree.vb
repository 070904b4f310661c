' Stores a trie of integer ids as a flat array of TreeNode records in first-child/next-brother
' form, with slot 0 as the root, so walking a sequence of ids from the root reaches one node per
' prefix. GetChild scans one brother list and, when asked, calls InsertChild to append a node,
' doubling the array when full; GetNode chains GetChild over an id array, and GetEndingNodes
' collects the nodes with no positive first child below a node. A negative FirstChild is not a
' link but a value stored by callers, and it ends every child walk. SaveBin and LoadBin write and
' read the used nodes as three Int32 each, in the same field order.
Imports System.IO

<Serializable()> _
Friend Class Tree
    ''' <summary>
    ''' Number of used slots; slot 0 is the root, so after construction or Clear this is 1, not 0.
    ''' </summary>
    Protected Friend mCount As Integer
    Protected Friend mCapacity As Integer
    Protected Friend mNodes As TreeNode()

    ' Construction
    Public Sub New()
        Me.New(8)
    End Sub
    Public Sub New(capacity As Integer)
        If capacity <= 1 Then Throw New ArgumentOutOfRangeException("capacity")
        ' Slot 0 is reserved for the root; no node can link back to it, so 0 in a link field can
        ' mean "no node".
        mCount = 1
        Me.Capacity = capacity
    End Sub

    ' Element de noeud
    <Serializable()> _
Protected Friend Structure TreeNode    ' 12 o
        Dim Id As Integer			   ' Id (char)
        Dim FirstChild As Integer      ' Index du premier fils (0 si aucun, < 0 si index de donnée)
        Dim NextBrother As Integer     ' Index du frère suivant (0 si aucun, < 0 si index de donnée)

        Public Sub Clear()
            Id = 0
            FirstChild = 0
            NextBrother = 0
        End Sub
        Public Sub SetFields(id As Integer, firstChild As Integer, nextBrother As Integer)
            Me.Id = id
            Me.FirstChild = firstChild
            Me.NextBrother = nextBrother
        End Sub
    End Structure

    Public Sub New(fileName As String)
        ' Loads into this instance, so the node count and capacity come from the file rather than
        ' from the default of 8.
        Tree.LoadBin(fileName, Me)
    End Sub

    Public Sub New(stream As BinaryReader)
        Tree.LoadBin(stream, Me)
    End Sub

    ' Effacement
    Public Sub Clear()
        Dim index As Integer
        ' Only the used slots are zeroed, the root included; the array keeps its capacity, so
        ' Clear frees no memory.
        For index = 0 To mCount - 1
            mNodes(index).Clear()
        Next index
        mCount = 1
    End Sub

    ' Accès au nombre de noeuds
    Public ReadOnly Property Count As Integer
        Get
            Return mCount
        End Get
    End Property

    ' Accès à la capacité 
    Public Overridable Property Capacity As Integer
        Get
            Return mCapacity
        End Get
        Set(newValue As Integer)
            If newValue = mCapacity Then Return
            ' Shrinking below mCount is refused, so ReDim Preserve never cuts off a used node.
            If newValue < mCount Then Throw New ArgumentOutOfRangeException("newValue")
            mCapacity = newValue
            ReDim Preserve mNodes(mCapacity - 1)
        End Set
    End Property

    Public Sub TrimToSize()
        ' Drops the spare slots; the next InsertChild then doubles the capacity from mCount.
        Capacity = mCount
    End Sub

   ' Index du noeud principal
   Default Public ReadOnly Property NodeId(index As Integer) As Integer
      Get
         If index < 0 OrElse index >= mCount Then Throw New ArgumentOutOfRangeException("index")
         Return mNodes(index).Id
       End Get
    End Property

    ' Position premier fis
    Public Property FirstChild(index As Integer) As Integer
        Get
            If index < 0 OrElse index >= mCount Then Throw New ArgumentOutOfRangeException("index")
            Return mNodes(index).FirstChild
        End Get
        Set(Value As Integer)
            mNodes(index).FirstChild = Value
        End Set
    End Property

    ' Position frère suivant
    Public ReadOnly Property NextBrother(index As Integer) As Integer
        Get
            If index < 0 OrElse index >= mCount Then Throw New ArgumentOutOfRangeException("index")
            Return mNodes(index).NextBrother
        End Get
    End Property

    ' Obtention du premier fils correspondant à une lettre donnée (0 s'il n'existe pas)
   Public Function GetChild(index As Integer, _
                            childId As Integer, _
                            Optional autoAdd As Boolean = False, _
                            Optional ByRef previousBrother As Integer = -1, _
                            Optional ByRef found As Boolean = False) As Integer
      Dim childPos As Integer

      ' Recherche du fils
      found = False
      previousBrother = -1
      childPos = mNodes(index).FirstChild
      ' The loop runs only while the link is positive, so a node whose FirstChild holds a negative
      ' stored value is treated as childless.
      Do While childPos > 0
         If mNodes(childPos).Id = childId Then
            found = True
            Exit Do
         End If
         ' previousBrother ends as the last brother visited, so a missing child is appended at the
         ' end of the list and brothers keep their insertion order.
         previousBrother = childPos
         childPos = mNodes(childPos).NextBrother
      Loop

      ' Si le fils n'existe pas, on le crée
      If Not found Then
         If autoAdd Then
            childPos = InsertChild(index, childId, previousBrother)
         Else
            ' Without autoAdd a missing child gives -1, which GetNode uses to stop its descent.
            childPos = -1
         End If
      End If

        Return childPos
   End Function

   ' Retourne un fils par son index
   Public Function GetChildByPos(index As Integer, _
                                 childPos As Integer, _
                                 Optional ByRef childId As Integer = 0, _
                                 Optional ByRef previousBrother As Integer = -1) As Integer
      Dim i As Integer
      Dim found As Boolean
      Dim pos As Integer

      ' Vérifications
      If childPos < 0 Then Throw New ArgumentOutOfRangeException("childPos")

      ' Recherche
      found = True
      previousBrother = -1
      pos = mNodes(index).FirstChild
      ' Steps childPos links from the first child: childPos 0 returns the first child, and
      ' childPos 2 returns the third brother, or -1 if the list is shorter.
      For i = 0 To childPos - 1
         If pos <= 0 Then
            found = False
            Exit For
         End If
         previousBrother = pos
         pos = mNodes(pos).NextBrother
      Next i

      If found AndAlso pos > 0 Then
         childId = mNodes(pos).Id
      Else
         pos = -1
      End If

      Return pos
   End Function

   ' Retourne les positions des fils d'un noeud
   Public Function GetChilds(index As Integer) As Integer()
      Dim length As Integer
      Dim pos As Integer
      Dim childs As Integer()

      ' Starts with 4 slots and doubles; the final ReDim trims to the number found, giving an
      ' empty array when there are no children.
      length = 4
      ReDim childs(length - 1)
      pos = mNodes(index).FirstChild
      Dim i As Integer
      i = 0
      Do While pos > 0
         If i >= length Then
            length *= 2
            ReDim Preserve childs(length - 1)
         End If
         childs(i) = pos
         i += 1
         pos = mNodes(pos).NextBrother
      Loop
      ReDim Preserve childs(i - 1)

      Return childs
   End Function

   ' Retourne le noeud final pour une liste d'item donnée
   Public Function GetNode(ids As Integer(), _
                           Optional startIndex As Integer = 0, _
                           Optional count As Integer = -1, _
                           Optional startNode As Integer = 0, _
                           Optional autoAdd As Boolean = False, _
                           Optional ByRef found As Boolean = False) As Integer
      Dim i As Integer
      Dim node As Integer

      ' Vérifications
      If ids Is Nothing Then Throw New ArgumentNullException("ids")
      ' startIndex must fall inside ids, so an empty ids array is rejected even when count is 0.
      If startIndex < 0 OrElse startIndex >= ids.Length Then Throw New ArgumentOutOfRangeException("startIndex")
      If count < 0 Then count = ids.Length - startIndex
      If startIndex + count > ids.Length Then Throw New ArgumentOutOfRangeException("count")

      ' Parcours du noeud par index
      node = startNode
      ' Each id descends one level; found reflects only the last GetChild call, and with autoAdd
      ' every missing level is created, so the result is then never -1.
      For i = startIndex To startIndex + count - 1
        node = GetChild(node, ids(i), autoAdd, , found)
        If node < 0 Then Exit For
      Next

      Return node
    End Function

   ' Insère un fils de valeur donnée avant un noeud frère donné (position en fin si valeur 0)
   Private Function InsertChild(index As Integer, _
                                childId As Integer, _
                                previousBrother As Integer) As Integer
      Dim noBrother As Boolean
      Dim brother As Integer
      Dim child As Integer

      ' Recherche du frère suivant de previousBrother
      noBrother = previousBrother <= 0
      If Not noBrother Then
         brother = mNodes(previousBrother).NextBrother
      Else
         brother = mNodes(index).FirstChild
      End If

      ' Insertion du fils
      child = mCount
      ' Doubling happens before mCount grows so that slot child exists; e.g. capacity 8 with 8
      ' nodes becomes 16 and the new node lands in slot 8.
      If mCount = mCapacity Then Capacity *= 2
      mCount += 1
      If noBrother Then mNodes(index).FirstChild = child
      If Not noBrother Then mNodes(previousBrother).NextBrother = child
      mNodes(child).SetFields(childId, 0, brother)

      Return child
   End Function

   ' Ajout d'une valeur pour un noeud donné, retour de la cellule correspondant à la valeur
   Public Function Add(index As Integer, childId As Integer) As Integer
      Dim previousBrother As Integer
      Dim child As Integer

      ' GetChild is used only for previousBrother, the brother before a match or the last one in
      ' the list, so a new node is inserted even when a child with this id already exists, placed
      ' just before it.
      GetChild(index, childId, , previousBrother)
      child = InsertChild(index, childId, previousBrother)

      Return child
   End Function

   ' Ajout d'un tableau
   Public Function Add(ids As Integer(), Optional index As Integer = 0) As Integer
      Dim i As Integer

      ' Creates the missing part of the path one id per level from index and returns the last
      ' node; an empty ids array returns index unchanged.
      For i = 0 To ids.Length - 1
        index = GetChild(index, ids(i), True)
      Next

      Return index
    End Function

   ' Recherche de tous les noeuds d'un noeud
   Public Function FindNodesById(id As Integer, Optional startNode As Integer = 0, Optional maxCount As Integer = -1) As Integer()
      Dim count As Integer
      Dim allocated As Integer
      Dim nodes As Integer()
      Dim nextNode As Integer
      Dim toDo As New Stack

      ' Si le noeud de start n'a pas d'enfants, on traite directement le cas
      nextNode = mNodes(startNode).FirstChild
      ' The start node itself is tested only when it has no children; otherwise only its
      ' descendants are searched.
      If nextNode <= 0 Then
        If mNodes(startNode).Id = id Then
          ReDim nodes(0)
          nodes(0) = startNode
          Return nodes
        Else
          Return New Integer() {}
        End If
      Else
        toDo.Push(nextNode)
      End If

      ' Création de la liste préallouée
    allocated = 8
    ReDim nodes(allocated - 1)

    ' Parcours des noeuds
    Do While toDo.Count > 0 AndAlso count <> maxCount
      nextNode = toDo.Pop()
      If mNodes(nextNode).Id = id Then
        If count = allocated Then
          allocated *= 2
          ReDim Preserve nodes(allocated - 1)
        End If
        nodes(count) = nextNode
        count += 1
      End If
      If mNodes(nextNode).NextBrother > 0 Then toDo.Push(mNodes(nextNode).NextBrother)
      ' The brother is pushed before the first child, so the child pops first and the walk is
      ' depth-first.
      If mNodes(nextNode).FirstChild > 0 Then toDo.Push(mNodes(nextNode).FirstChild)
    Loop

    ' With no match count is 0 and this yields an empty array.
    ReDim Preserve nodes(count - 1)
    Return nodes
  End Function

    ' Retour de tous les noeuds terminaux
    Public Overridable Function GetEndingNodes(Optional startNode As Integer = 0, Optional maxCount As Integer = -1, Optional depthMin As Integer = 0) As Integer()
        ' Collects, depth-first, each node below startNode whose FirstChild is not positive, that
        ' is a leaf or a node holding a stored value, stopping after maxCount results when
        ' maxCount is positive.
        Dim count As Integer
        Dim allocated As Integer
        Dim nodes As Integer()
        Dim nextNode As Integer
        Dim depth As Integer
        Dim toDo As New Stack
        Dim depthes As Stack = Nothing

        ' Si le noeud de start n'a pas d'enfants, on traite directement le cas
        nextNode = mNodes(startNode).FirstChild
        If nextNode <= 0 Then
            ' A childless start node counts as depth 0, so it is returned only when depthMin is 0
            ' or less.
            If depthMin > 0 Then Return New Integer() {}
            ReDim nodes(0)
            nodes(0) = startNode
            Return nodes
        Else
            toDo.Push(nextNode)
            ' Depths go on a parallel stack only when depthMin is positive; otherwise depth stays
            ' 0, which passes any non-positive depthMin.
            If depthMin > 0 Then
                depthes = New Stack
                depthes.Push(0)
            End If
        End If

        ' Création de la liste préallouée
        allocated = 8
        ReDim nodes(allocated - 1)

        ' Parcours des noeuds
        Do While toDo.Count > 0 AndAlso count <> maxCount
            nextNode = toDo.Pop()
            If depthMin > 0 Then depth = depthes.Pop()
            ' Depth is 0 for the start node's children; e.g. StringDic with prefix "ab" and
            ' minLength 3 passes depthMin 1, so the end node of "abc", under 'c', is at depth 1
            ' and kept, while the end node of "ab" is at depth 0 and skipped.
            If mNodes(nextNode).FirstChild <= 0 AndAlso depth >= depthMin Then
                If count >= allocated Then
                    allocated *= 2
                    ReDim Preserve nodes(allocated - 1)
                End If
                nodes(count) = nextNode
                count += 1
            End If
            If mNodes(nextNode).NextBrother > 0 Then
                toDo.Push(mNodes(nextNode).NextBrother)
                ' A brother shares the current depth, while a first child is one level deeper.
                If depthMin > 0 Then depthes.Push(depth)
            End If
            If mNodes(nextNode).FirstChild > 0 Then
                toDo.Push(mNodes(nextNode).FirstChild)
                If depthMin > 0 Then depthes.Push(depth + 1)
            End If
        Loop

        ReDim Preserve nodes(count - 1)
        Return nodes
    End Function

    Public Sub SaveBin(stream As BinaryWriter)
        Dim index As Integer
        ' Ecriture du nombre de noeuds
        stream.Write(mCount)

        ' Ecriture des noeuds
        For index = 0 To mCount - 1
            ' The field order FirstChild, NextBrother, Id must match the reads in LoadBin; only
            ' used slots are written, not spare capacity.
            stream.Write(mNodes(index).FirstChild)
            stream.Write(mNodes(index).NextBrother)
            stream.Write(mNodes(index).Id)
        Next index

    End Sub

   Public Shared Function LoadBin(stream As BinaryReader, Optional data As Tree = Nothing) As Tree
      Dim index As Integer

      ' Creation les données
      If data Is Nothing Then data = New Tree

      ' Initialisation du nombre de noeuds
      data.mCount = stream.ReadInt32()
      ' mCount is set first so TrimToSize sizes mNodes to exactly the stored node count before the
      ' reads fill it, leaving capacity equal to count.
      data.TrimToSize()

      ' Lecture des noeuds
      With data
         For index = 0 To data.mCount - 1
          .mNodes(index).FirstChild = stream.ReadInt32()
          .mNodes(index).NextBrother = stream.ReadInt32()
            .mNodes(index).Id = stream.ReadInt32()
         Next index
      End With

        Return data
    End Function

    Public Sub SaveBin(fileName As String)
        ' FileMode.Create overwrites an existing file, and Using closes the writer and its
        ' underlying stream.
        Using stream As New BinaryWriter(New FileStream(fileName, FileMode.Create))
            SaveBin(stream)
        End Using
    End Sub

    Public Shared Function LoadBin(fileName As String, Optional data As Tree = Nothing) As Tree
        ' FileMode.Open throws if the file does not exist.
        Using stream As New BinaryReader(New FileStream(fileName, FileMode.Open))
            data = LoadBin(stream, data)
        End Using
        Return data
    End Function
End Class
