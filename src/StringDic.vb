''' <summary> String placement dictionary using a tree </summary>
Friend Class StringDic

   '===================================
   ' Implémentation
   '===================================

#Region "Implémentation"

   ''' <summary>
   ''' Each word is a path of character nodes ending in a node with id 0, whose FirstChild holds the
   ''' word's index in mItems.
   ''' </summary>
   Friend mTree As Tree        ' Stockage des éléments dans un arbre
   Protected Friend mCapacity As Integer
  Protected Friend mCount As Integer
  ''' <summary>
  ''' mItems has mCapacity slots; only the first mCount hold words, and a stored word keeps its
  ''' index.
  ''' </summary>
  Protected Friend mItems As String()

   Protected Friend mSorted As Boolean
   Protected Friend mSortAlpha As Boolean
   Protected Friend mSortDescending As Boolean
   Protected Friend mSortPersistent As Boolean
   ''' <summary>
   ''' Inverse maps: mRankToIndex(mIndexToRank(i)) = i for every stored index i. Both are Nothing
   ''' while mSorted is False.
   ''' </summary>
   Protected Friend mIndexToRank As Integer()
   Protected Friend mRankToIndex As Integer()

   ' Initialisation
   Private Sub Init(capacity As Integer)
      ' Capacity is set before mTree exists; OnCapacityChanged touches only the arrays.
      Me.Capacity = capacity
      mTree = New Tree
      mCount = 0
   End Sub

#End Region

   '===================================
   ' Interface
   '===================================

#Region "Interface"

   ' Construction
   Public Sub New(Optional capacity As Integer = 128)
      ' Add grows by doubling, and from 1 when a TrimToSize has left the capacity at 0.
      If capacity <= 0 Then Throw New ArgumentOutOfRangeException("capacity")
      Init(capacity)
   End Sub

   Protected Sub Init(items As String())
      Init(items.Length)
      ' A count of -1 adds the whole array; words repeated in items are stored once.
      AddRange(items, 0, -1)
   End Sub

   Public Sub New(items As String())
      If items Is Nothing Then Throw New ArgumentNullException("items")
      Init(items)
   End Sub

   ' Effacement
   Public Overridable Sub Clear()
      ' The sort goes first so the rank arrays are dropped rather than left describing removed
      ' items.
      ClearSort()
      ' Only the used slots are cleared; the array keeps its capacity.
      Array.Clear(mItems, 0, mCount)
      mCount = 0
      mTree.Clear()
    End Sub

#Region "Présence"

   ' Retourne les ids d'item
   Private Function GetItemIds(item As String) As Integer()
      Dim ids As Integer()
      Dim i As Integer

      ' One extra slot holds the 0 terminator, so "car" and "cart" end on different nodes and a
      ' stored "cart" does not make "car" a stored word. "ab" gives three ids, the last being 0.
      ReDim ids(item.Length)
      For i = 0 To item.Length - 1
         ids(i) = Asc(item(i))
      Next i
      ids(item.Length) = 0

      Return ids
   End Function

#End Region

#Region "Accès aux données"

   ' Retourne l'index d'un noeud final
   Private Function GetIndexFromNode(node As Integer) As Integer
      ' Terminal nodes hold -index-1, always negative, which GetChild reads as no children. Index
      ' 0 is stored as -1, index 5 as -6.
      Return -mTree.mNodes(node).FirstChild - 1
   End Function

   ' Pose l'index sur un noeud final
   Private Sub SetIndexToNode(node As Integer, index As Integer)
      mTree.mNodes(node).FirstChild = -index - 1
   End Sub

#End Region

#End Region

   '===================================
   ' Méthodes et propriétés publiques
   '===================================

   '-----------------------------------
   ' Informations sur le dictionnaire
   '-----------------------------------

#Region "Présence"

   ' Indique si le dictionnaire contient un item
   Public Function Contains(item As String) As Boolean
      Dim ids As Integer()

      If item Is Nothing Then Throw New ArgumentNullException("item")
      ids = GetItemIds(item)
      ' Node 0 is the root and a missing path gives -1, so a stored word yields a positive node.
      Return mTree.GetNode(ids) > 0
   End Function

   ' Retourne l'index d'un item dans le dictionnaire
   Public Function IndexOf(item As String) As Integer
      Dim ids As Integer()
      Dim node As Integer

      If item Is Nothing Then Throw New ArgumentNullException("item")
      ids = GetItemIds(item)
      node = mTree.GetNode(ids)
      ' Same decoding as GetIndexFromNode.
      If node < 0 Then Return -1
      Return -mTree.mNodes(node).FirstChild - 1
   End Function

#End Region

   '-----------------------------------
   ' Capacité du tableau
   '-----------------------------------

#Region "Capacité"

   ' Evènement post changement de capacité
   Protected Overridable Sub OnCapacityChanged(value As Integer)
    ' The rank arrays are resized alongside only when a sort exists, since they are Nothing
    ' otherwise.
    ReDim Preserve mItems(value - 1)
      If mSorted Then
         ReDim Preserve mIndexToRank(value - 1)
         ReDim Preserve mRankToIndex(value - 1)
      End If
   End Sub

   ' Capacité du tableau
   Public Overridable Property Capacity As Integer
      Get
         Return mCapacity
      End Get
      Set(value As Integer)
         ' An empty items array asks for 0 slots, which must still allocate the arrays.
         If value = mCapacity AndAlso mItems IsNot Nothing Then Return
         ' Shrinking below mCount would drop stored words.
         If value < mCount Then Throw New ArgumentOutOfRangeException("Value")
         mCapacity = value
         OnCapacityChanged(mCapacity)
      End Set
   End Property

   ' Rend la mémoire allouée non utilisée au système
   Public Overridable Sub TrimToSize()
      ' Both the item array and the tree shrink to their used size; the next Add doubles again.
      Capacity = mCount
      mTree.TrimToSize()
   End Sub

#End Region

   '-----------------------------------
   ' Liste
   '-----------------------------------

#Region "Items"

   ' Nombre d'items dans le dictionnaire
   Public ReadOnly Property GetCount As Integer
      Get
         Return mCount
      End Get
    End Property

    ' Retourne l'item d'index donné
    Default Public ReadOnly Property Item(index As Integer) As String
        Get
            ' Checked against mCount rather than the array length, because slots past mCount are
            ' spare capacity.
            If index < 0 OrElse index >= mCount Then Throw New ArgumentOutOfRangeException("index")
            Return mItems(index)
        End Get
    End Property

   ' Retourne la liste interne des items
   Public ReadOnly Property Items As String()
      Get
         ' The internal array itself, of length Capacity; entries past GetCount are Nothing.
         Return mItems
      End Get
    End Property

    ' Retourne les items dont les index sont donnés
    Public Function GetItems(indexes As Integer()) As String()
        Dim items As String()
        Dim i As Integer

        If indexes Is Nothing Then Return Nothing
        ReDim items(indexes.Length - 1)
        For i = 0 To indexes.Length - 1
            items(i) = mItems(indexes(i))
        Next i

        Return items
    End Function

   ' Retourne les tokens commencants par value
   Public Function GetItemsStartingWith(value As String, Optional minLength As Integer = 0) As Integer()
      Dim ids As Integer()
      Dim node As Integer
      Dim nodes As Integer()
      Dim i As Integer
      Dim add As Boolean
      Dim outCount As Integer
      Dim indexes As Integer()

      ' Si value est vide, on retourne la liste des items
      If value Is Nothing Then Throw New ArgumentNullException("value")
      ' An empty prefix is handled here because GetNode rejects an empty id array. Every word
      ' matches, filtered by length only, in index order.
      If value = "" Then
         ReDim indexes(mCount - 1)
         For i = 0 To mCount - 1
            add = True
            If minLength > 0 AndAlso _
               mItems(i).Length < minLength Then
               add = False
            End If
            If add Then
               indexes(outCount) = i
               outCount += 1
            End If
         Next i
         ' Shrinks to the number kept; with none kept the result is an empty array.
         If outCount < mCount Then ReDim Preserve indexes(outCount - 1)
         Return indexes
      End If

      ' Recherche le noeud principal correspondant au texte
      ids = GetStartItemIds(value)
      node = mTree.GetNode(ids)

      ' On ajoute les index de tous les items dont la racine correspond au mot clé
      If node < 0 Then
         ReDim indexes(-1)
      Else
         ' Turns the total minimum length into a depth below the prefix node: a word k characters
         ' longer than the prefix has its terminator at depth k. Prefix "ca" with minLength 4
         ' gives depthMin 2, keeping "cart" (depth 2) but not "cat" (depth 1). A minLength at or
         ' below the prefix length filters nothing. Results come in tree-walk order, not rank
         ' order.
         nodes = mTree.GetEndingNodes(node, , minLength - value.Length)
         ReDim indexes(nodes.Length - 1)
         For i = 0 To nodes.Length - 1
            indexes(i) = -mTree.mNodes(nodes(i)).FirstChild - 1
         Next i
      End If

      Return indexes
   End Function

    ' Retourne les id d'items avec un début donné
    Private Function GetStartItemIds(value As String) As Integer()
        Dim ids As Integer()
        Dim i As Integer

        ReDim ids(value.Length - 1)
        For i = 0 To value.Length - 1
            ids(i) = Asc(value(i))
        Next
        Return ids
    End Function

#End Region

   '-----------------------------------
   ' Tri
   '-----------------------------------

#Region "Tri"

   ' Indique si les items sont triés
   Public ReadOnly Property Sorted As Boolean
      Get
         Return mSorted
      End Get
    End Property

    ' Retourne vrai si le tri est croissant
    Public ReadOnly Property IsAscendingSort As Boolean
        Get
            Return mSorted AndAlso Not mSortDescending
        End Get
    End Property

    ' Retourne vrai si le tri est décroissant
    Public ReadOnly Property IsDescendingSort As Boolean
        Get
            Return mSorted AndAlso mSortDescending
        End Get
    End Property

    ' Retourne vrai si un tri a été demandé comme persistant
    Public ReadOnly Property PersistentSort As Boolean
        Get
            Return mSorted AndAlso mSortPersistent
        End Get
    End Property

    ' Obtention du rank
    Public ReadOnly Property ItemAtRank(rank As Integer) As Integer
        Get
            If Not mSorted Then Throw New Exception("Tri non initialisé")
            ' Returns the item index at the given rank.
            Return mRankToIndex(rank)
        End Get
    End Property

    ' Obtention du rank
    Public ReadOnly Property ItemRank(index As Integer) As Integer
        Get
            If Not mSorted Then Throw New Exception("Tri non initialisé")
            ' Returns the rank of the given item index.
            Return mIndexToRank(index)
        End Get
    End Property

   ' Trie le dictionnaire
   Public Overridable Sub Sort(Optional descending As Boolean = False, _
                               Optional persistent As Boolean = False)
      ' Only mCount entries are ranked, so spare slots are ignored.
      ProcessSort(mItems, descending, persistent)
      ' Marks a sort built from the item strings; OnItemAdd maintains ranks only for such sorts.
      mSortAlpha = True
    End Sub

    ' Execute un tri
    Protected Sub ProcessSort(values As Array, descending As Boolean, persistent As Boolean)
        mRankToIndex = Sorting.GetMap(values, descending, 0, mCount)
        mIndexToRank = Sorting.ReverseMap(mRankToIndex, 0)
        mSorted = True
        mSortDescending = descending
        mSortPersistent = persistent
    End Sub

   ' Efface les informations de tri
   Public Overridable Sub ClearSort()
      mSorted = False
      mSortAlpha = False
      mSortDescending = False
      mSortPersistent = False
      mRankToIndex = Nothing
      mIndexToRank = Nothing
   End Sub

   ' Retourne le tableau des items
   Public Overridable Function GetSortedItems() As String()
      Dim zones As String()
      Dim i As Integer

      ' An unsorted dictionary gets a descending, persistent sort here, so later Adds update the
      ' ranks instead of clearing them.
      If Not mSorted Then Sort(True, True)

      ReDim zones(mCount - 1)
      For i = 0 To mCount - 1
         zones(i) = mItems(mRankToIndex(i))
      Next i
      Return zones
    End Function

    ' Actualise le rang d'un item
    Protected Sub RefreshItemRank(index As Integer, oldRank As Integer, newRank As Integer)
        Dim rank As Integer
        Dim idx As Integer

        ' Moves one item from oldRank to newRank and shifts the items between by one place,
        ' keeping both maps inverse. Ranks A,B,C,D with D moved from 3 to 1 become A,D,B,C.
        If newRank < oldRank Then
            If newRank = oldRank Then Return
            ' Assignement with zone right shift
            For rank = oldRank - 1 To newRank Step -1
                idx = mRankToIndex(rank)
                mRankToIndex(rank + 1) = idx
                mIndexToRank(idx) = rank + 1
            Next
            mRankToIndex(newRank) = index
            mIndexToRank(index) = newRank
        ElseIf newRank > oldRank Then
            ' Assignement with zone left shift
            For rank = oldRank + 1 To newRank
                idx = mRankToIndex(rank)
                mRankToIndex(rank - 1) = idx
                mIndexToRank(idx) = rank - 1
            Next
            mRankToIndex(newRank) = index
            mIndexToRank(index) = newRank
        End If
    End Sub

    ' Actualise le tri après l'ajout d'un item
    Protected Overridable Sub RefreshSortOnItemAdd(item As String, index As Integer)
        Dim idx As Integer
        Dim newRank As Integer
        ' The new item is put at the last rank, GetCount - 1, which is why OnItemAdd runs after
        ' mCount is incremented; the search starts with the rank before it.
        Dim oldRank As Integer = GetCount - 1
        Dim rank As Integer = oldRank - 1
        mRankToIndex(oldRank) = index
        mIndexToRank(index) = oldRank

        ' Recherche du rang du nouvel item
        Do While rank >= 0
            idx = mRankToIndex(rank)
            If (item > mItems(idx)) Xor mSortDescending Then Exit Do
            rank -= 1
        Loop
        rank += 1
        newRank = rank

        RefreshItemRank(index, oldRank, newRank)
    End Sub
#End Region

   '-----------------------------------
   ' Ajout/suppression d'items
   '-----------------------------------

#Region "Add/remove"

    ' Evènement d'ajout d'un item
    Protected Overridable Sub OnItemAdd(item As String, index As Integer)
        ' Si le tableau est trié en ordre alphabétique
        '  et que le tri est désiré persistant
        '  on actualise le tri
        If mSorted AndAlso mSortAlpha Then
            ' A non-persistent sort is dropped on add rather than left stale.
            If mSortPersistent Then
                RefreshSortOnItemAdd(item, index)
            Else
                ClearSort()
            End If
        End If
    End Sub

    ' Ajout d'un item
    Public Overridable Function Add(item As String, Optional ByRef added As Boolean = False) As Integer
        Dim ids As Integer()
        Dim found As Boolean
        Dim node As Integer
        Dim index As Integer

        ' Obtention des noeuds
        If item Is Nothing Then Throw New ArgumentNullException("item")
        ids = GetItemIds(item)
        ' found is True only when the whole path, terminator included, already existed; otherwise
        ' the missing nodes are created and node is the new terminator.
        node = mTree.GetNode(ids, , , , True, found)
        added = Not found

        ' Si l'item existe déjà, on retourne son index
        If found Then
            index = -mTree.mNodes(node).FirstChild - 1
        Else
            ' Ajout de l'item
            index = mCount
            ' mCount is the next free index; the terminator is tagged before the word is stored.
            mTree.mNodes(node).FirstChild = -index - 1

            ' Insertion dans la liste de données
            If index >= Capacity Then Capacity = Math.Max(Capacity * 2, 1)
            mItems(index) = item

            ' Mise à jour de la liste
            mCount += 1

            ' Runs after mCount is incremented, as RefreshSortOnItemAdd expects.
            OnItemAdd(item, index)
        End If

        Return index
    End Function

   ' Ajout d'une liste d'items
   Public Overridable Function AddRange(items As String(), _
                                         Optional startIndex As Integer = 0, _
                                         Optional count As Integer = -1) As Integer
      Dim i As Integer
      Dim added As Boolean
      Dim duplicates As Integer

      ' Verification des arguments
      If items Is Nothing Then Throw New ArgumentNullException("items")
      ' A startIndex equal to the length adds nothing, so an empty items array passes.
      If startIndex < 0 OrElse startIndex > items.Length Then Throw New ArgumentOutOfRangeException("startIndex")
      ' -1 means to the end: with 5 items and startIndex 2, indexes 2 to 4 are added.
      If count < 0 Then count = items.Length - startIndex
      If startIndex + count > items.Length Then Throw New ArgumentOutOfRangeException("count")

      ' Ajout des données
      For i = startIndex To startIndex + count - 1
         Add(items(i), added)
         If Not added Then duplicates += 1
      Next i

      ' Counts words already present, including repeats inside items.
      Return duplicates
   End Function

#End Region

End Class
