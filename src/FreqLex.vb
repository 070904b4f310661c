#Region "Imports"

Imports System.Collections
Imports System.Math
Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' A StringDic with in addition : 
'''    - a frequency table and the associated functions
'''    - a lexicographically based comparison function 
'''      e.g. usefull for storing unigrams
'''    
''' Each time a string is interned, an ID number is associated.
''' Each ID is also associated with a frequency.
''' <seealso cref="StringDic">StringDic</seealso>
''' </summary>
''' <remarks></remarks>
Friend Class FreqLex
    Inherits StringDic

    ' The name of the set of strings 
    Friend mName As String = ""

    ' The optional comments that describes the lexicon file
    Friend mComments As New ArrayList

    ' Frequencies 
    Protected Friend mFrequenciesEnabled As Boolean
    ' Mapping ID <==> frequency  (only if enabled)
    Friend mFrequencies As Integer()

    ' The sum of all frequencies (may be different from the total corpus
    ' size because of unk words)
    Friend mFrequenciesSum As Integer

    ' The number of observed items (with frq > 0)
    Friend mObservedCount As Integer

    ''' <summary>
    ''' When True together with mSorted, the rank arrays follow frequencies, so every frequency
    ''' change must either move the item's rank or drop the sort.
    ''' </summary>
    Friend mSortOnFrequencies As Boolean


    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="enableFrequencies"></param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal enableFrequencies As Boolean = False)
        MyBase.New(128)
        If enableFrequencies Then Me.EnableFrequencies()
    End Sub


    ''' <summary>
    ''' A Nothing frqs leaves frequency management disabled; otherwise it must match words one
    ''' for one, ID i taking frqs(i).
    ''' </summary>
    Public Sub New(ByVal words As String(), Optional ByVal frqs As Integer() = Nothing, _
                   Optional ByVal name As String = Nothing, _
                   Optional ByVal comments As ArrayList = Nothing)
        MyBase.New(128)
        If frqs IsNot Nothing AndAlso frqs.Length <> words.Length Then
            Throw New ArgumentException("Frqs.Length <> Words.Length")
        End If
        Init(name, comments, words, frqs) ' frqs can be set to null
    End Sub


    Private Sub Init(ByVal name As String, ByVal comments As ArrayList, _
                     ByVal items As String(), ByVal frqs As Integer())
        ' The arrays are stored by reference, so the caller's frqs becomes the frequency table
        ' itself and later writes on either side are shared.
        mName = name
        mComments = comments
        MyBase.Init(items)

        ' A Nothing frqs turns frequency management off, even if it was enabled before.
        mFrequenciesEnabled = frqs IsNot Nothing

        If mFrequenciesEnabled Then
            mFrequencies = frqs
            ' Derives the totals from the table, e.g. frqs {3, 0, 5} gives a sum of 8 and an
            ' observed count of 2.
            mFrequenciesSum = 0
            mObservedCount = 0
            For i = 0 To frqs.Length - 1
                mFrequenciesSum += frqs(i)
                If frqs(i) > 0 Then mObservedCount += 1
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Keeps the frequency table as long as the base capacity so any ID below capacity can
    ''' index it; Preserve keeps existing counts and new slots start at 0.
    ''' </summary>
    Protected Overrides Sub OnCapacityChanged(ByVal capacity As Integer)
        MyBase.OnCapacityChanged(capacity)
        If mFrequenciesEnabled Then
            ReDim Preserve mFrequencies(0 To capacity - 1)
        End If
    End Sub


    ''' <summary>
    ''' Same as <see cref="StringDic.Add">Add</see>(ByVal item As String, ByRef added as Boolean) 
    ''' but an optional frequency value is passed.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="added"></param>
    ''' <param name="frequency">Optional argument. Indicates the frequency to add (cumulating, positive value) to the item frequency.</param>
    ''' <returns>The ID of the added item</returns>
    ''' <remarks></remarks>
    Public Function Add(ByVal item As String, _
                        Optional ByVal frequency As Integer = Nothing, _
                        Optional ByRef added As Boolean = False) As Integer
        Dim id As Integer = MyBase.Add(item, added)

        If added AndAlso mSorted AndAlso mSortOnFrequencies Then
            mIndexToRank(id) = id
            mRankToIndex(id) = id
        End If

        ' frequency is converted to Boolean, so the default 0 skips the update and any
        ' non-zero value, negative included, goes through AddFrequency and its checks.
        If mFrequenciesEnabled AndAlso frequency Then
            AddFrequency(id, frequency)
        End If

        Return id
    End Function


#Region "Frequencies Management"

    Public ReadOnly Property FrequenciesEnabled() As Boolean
        Get
            Return mFrequenciesEnabled
        End Get
    End Property

    ''' <summary>
    ''' Can be safely called even if the frq management is already enabled.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableFrequencies()
        ' Returning early keeps the existing counts; only a first call allocates a zeroed
        ' table.
        If mFrequenciesEnabled Then Return ' already enabled 
        ReDim mFrequencies(0 To Capacity - 1)
        mObservedCount = 0
        mFrequenciesEnabled = True
    End Sub

    Public Sub ClearFrequencies()
        If mFrequenciesEnabled = False Then Return
        ReDim mFrequencies(0 To Capacity - 1)
        mObservedCount = 0
        mFrequenciesSum = 0
    End Sub


    ''' <summary>
    ''' Get/Set the frequencies associated the an item ID 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Overloads Property Frequency(ByVal index As Integer) As Integer
        Get
            If Not mFrequenciesEnabled Then Throw New Exception("Gestion des fréquences non activée.")
            Return mFrequencies(index)
        End Get
        Set(ByVal newValue As Integer)
            If Not mFrequenciesEnabled Then Throw New Exception("Gestion des fréquences non activée.")
            ' Setting the current value returns before any total or rank is touched.
            If newValue < 0 Then Throw New ArgumentOutOfRangeException("newValue")

            Dim oldFrq As Integer = mFrequencies(index)
            If newValue = oldFrq Then Return

            mFrequencies(index) = newValue
            RefreshOnItemFrequencyChanged(index, oldFrq, newValue)
        End Set
    End Property

    ''' <exception cref="ArgumentOutOfRangeException">If index < 0 or > GetCount -1 or if resulting frequency is negative</exception>
    ''' <exception cref="Exception">If the frequency management is not enabled</exception>
    Public Sub AddFrequency(ByVal index As Integer, ByVal frequency As Integer)
        ' The bound is the item count, not the capacity, so slots allocated but not yet used
        ' are rejected.
        If index < 0 OrElse index >= GetCount Then Throw New ArgumentOutOfRangeException("index")
        If Not mFrequenciesEnabled Then Throw New Exception("Gestion des fréquences non activée.")

        Dim oldFrq As Integer = mFrequencies(index)
        ' With VB's default overflow checking, a sum beyond the Integer range raises
        ' OverflowException before anything is stored.
        Dim newFrq As Integer = oldFrq + frequency
        ' Thrown before the store, so a rejected decrease leaves the frequency and totals
        ' unchanged.
        If newFrq < 0 Then Throw New ArgumentOutOfRangeException("frequency")

        mFrequencies(index) = newFrq
        RefreshOnItemFrequencyChanged(index, oldFrq, newFrq)
    End Sub


    ''' <summary>
    ''' Every frequency write goes through here so FrequenciesSum and ObservedCount stay in
    ''' step, e.g. 0 to 3 adds 3 to the sum and 1 to the observed count, and 3 to 0 reverses
    ''' both.
    ''' </summary>
    Private Sub RefreshOnItemFrequencyChanged(ByVal index As Integer, ByVal oldFrq As Integer, ByVal newFrq As Integer)
        mFrequenciesSum += (newFrq - oldFrq)
        If newFrq > 0 AndAlso oldFrq = 0 Then mObservedCount += 1
        If newFrq = 0 AndAlso oldFrq > 0 Then mObservedCount -= 1
        If mSorted AndAlso mSortOnFrequencies Then
            ' A persistent frequency sort moves just this item; a non-persistent one is
            ' dropped and must be rebuilt with Sort.
            If mSortPersistent Then RefreshFrequencySort(index, oldFrq, newFrq) _
            Else ClearSort()
        End If
    End Sub


    ''' <summary>
    ''' The sum of all frequencies 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FrequenciesSum() As Integer
        Get
            Return mFrequenciesSum
        End Get
    End Property


    ''' <summary>
    ''' Return the number of observed items (with frequency>0)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ObservedCount() As Integer
        Get
            Return mObservedCount
        End Get
    End Property

#End Region


#Region "Sort"

    Public ReadOnly Property IsAlphabeticSort() As Boolean
        Get
            Return mSorted AndAlso mSortAlpha
        End Get
    End Property

    Public ReadOnly Property IsFrequencySort() As Boolean
        Get
            Return mSorted AndAlso mSortOnFrequencies
        End Get
    End Property


    ''' <summary>
    ''' Overriden version to add the option of supporting a sort based on frequencies
    ''' </summary>
    ''' <param name="onFrequencies">if <c>True</c> sort depends on word frequencies</param>
    ''' <param name="descending">Sort order. if <c>True</c> , frequencies are sorted by descending order</param>
    ''' <param name="persistent">The sort is reinitialised at each add of new item or addFrequency method</param>
    ''' <remarks></remarks>
    Public Overloads Sub Sort(Optional ByVal onFrequencies As Boolean = False, _
                              Optional ByVal descending As Boolean = False, _
                              Optional ByVal persistent As Boolean = False)

        mSortOnFrequencies = onFrequencies
        If Not mSortOnFrequencies Then
            MyBase.Sort(descending, persistent)

        ElseIf mSortOnFrequencies Then

            If Not mFrequenciesEnabled Then Throw New Exception("Gestion des fréquences non activée.")
            ProcessSort(mFrequencies, descending, persistent)
        End If
    End Sub


    ''' <summary>
    ''' Resetting the flag stops later frequency changes from trying to maintain ranks.
    ''' </summary>
    Public Overrides Sub ClearSort()
        MyBase.ClearSort()
        mSortOnFrequencies = False
    End Sub


    ''' <summary>
    ''' Not affected by sort order
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSortedFrequencies() As Integer()
        If Not mSorted Then Throw New Exception("Sort not initialised")
        If Not mFrequenciesEnabled Then Throw New Exception("Freqency management not activated.")

        ' Position i holds the frequency of the item at rank i, matching GetSortedItems.
        Dim frqs(0 To mCount - 1) As Integer
        For i = 0 To mCount - 1
            frqs(i) = mFrequencies(mRankToIndex(i))
        Next
        Return frqs
    End Function

    Public Function GetSortedCopy() As FreqLex
        If Not mSorted Then Throw New Exception("Tri non initialisé")

        Dim items As String() = GetSortedItems()
        Dim frqs As Integer() = GetSortedFrequencies()

        ' The copy renumbers IDs in rank order; ArrayList.Clone is shallow, so both lexicons
        ' share the comment objects. A lexicon without comments gives a copy without them.
        Return New FreqLex(items, frqs, mName, If(mComments Is Nothing, Nothing, DirectCast(mComments.Clone, ArrayList)))
    End Function


    ''' <summary>
    ''' Called usually at each new AddFrequency operation 
    ''' </summary>
    ''' <param name="index">The index of the item which have an updated frequency</param>
    ''' <remarks></remarks>
    Private Sub RefreshFrequencySort(ByVal index As Integer, ByVal oldFrq As Integer, ByVal newFrq As Integer)
        Dim srcRank As Integer, dstRank As Integer, dstIndex As Integer, frq As Integer, i As Integer

        ' The walk assumes rank 0 holds the highest frequency. A raised item moves up past
        ' every neighbour whose frequency is not strictly greater, so it lands ahead of its
        ' equals: freqs by rank [9, 5, 5, 2] with the last item raised to 5 gives destination
        ' rank 1.
        If newFrq > oldFrq Then
            srcRank = mIndexToRank(index)
            i = srcRank
            While i <> 0
                dstIndex = mRankToIndex(i - 1)
                frq = mFrequencies(dstIndex)
                If newFrq < frq Then Exit While
                i = i - 1
            End While
            dstRank = i
        Else
            srcRank = mIndexToRank(index)
            i = srcRank
            While i <> GetCount - 1  ' pas Self.Count
                dstIndex = mRankToIndex(i + 1)
                frq = mFrequencies(dstIndex)
                If newFrq >= frq Then Exit While
                i = i + 1
            End While
            dstRank = i
        End If

        ' The item's own slot is never compared, since each walk starts from its neighbour.
        RefreshItemRank(index, srcRank, dstRank)
    End Sub

#End Region


#Region "Get best items"

    Public Function GetBestItems(ByVal count As Integer, _
                                 Optional ByVal prefix As String = Nothing, Optional ByVal filter As Integer() = Nothing, _
                                 Optional ByVal minLength As Integer = -1) As Integer()

        ' A null or empty prefix ranks the whole lexicon; any other prefix ranks only the
        ' matching items.
        If prefix Is Nothing OrElse prefix = "" Then Return GetBestItems(count, filter, minLength)

        Dim range As Integer() = GetItemsStartingWith(prefix, minLength)
        ' Rank values are passed with ascending True, so a lower rank wins and a sort must
        ' already be in place.
        Return GetBestItemsInSubset(range, mIndexToRank, count, True, filter)
    End Function


    ''' <summary>
    ''' Takes the first count items in rank order that pass the length and exclusion filters; a
    ''' minLength below 0 disables the length test.
    ''' </summary>
    Private Function GetBestItems(ByVal count As Integer, ByVal filter As Integer(), ByVal minLength As Integer) As Integer()
        Dim bestItems(0 To count - 1) As Integer
        Dim countFound As Integer = 0
        Dim i As Integer, j As Integer
        While i < mCount AndAlso countFound < count
            j = mRankToIndex(i)

            Dim mustExclude As Boolean = False
            If minLength >= 0 AndAlso mItems(j).Length < minLength Then
                mustExclude = True
            End If

            If filter IsNot Nothing AndAlso Array.IndexOf(filter, j) >= 0 Then mustExclude = True

            If Not mustExclude Then
                bestItems(countFound) = j
                countFound += 1
            End If
            i += 1
        End While
        ' Shrinks the result to the number found; none found gives an empty array.
        If countFound < count Then
            ReDim Preserve bestItems(0 To countFound - 1)
        End If
        Return bestItems
    End Function


    ''' <summary>
    ''' Welcome when it is possible to constraint a subset of indexes while sorted by
    ''' another external source of values.
    ''' EX : To limit to best words with a given prefix, the values of this prefix with
    ''' the index numbers are known from the StringDic.GetItemsStartingWith()
    ''' The values are stored in an array that can be sorted (index in a tmp array).
    ''' </summary>
    ''' <param name="indexes"></param>
    ''' <param name="values"></param>
    ''' <param name="count"></param>
    ''' <param name="ascending"></param>
    ''' <param name="filter"> if not null, Indexes to exclude from the selection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetBestItemsInSubset(ByVal indexes As Integer(), ByVal values As Integer(), ByVal count As Integer, _
                              Optional ByVal ascending As Boolean = False, _
                              Optional ByVal filter As Integer() = Nothing) As Integer()
        ' bestItems is kept ordered best first. Until count candidates are held every
        ' non-excluded one is inserted; after that only a candidate beating the worst kept
        ' value, stored in seuilMeilleur, gets in.
        Dim seuilMeilleur As Integer
        Dim bestItems As Integer() = New Integer(0 To count - 1) {}
        Dim bestValues As Integer() = New Integer(0 To count - 1) {}
        Dim bestCount As Integer = 0 ' Nombre de candidats dans le tableau
        Dim j As Integer, seuil As Integer

        For Each iOrigin As Integer In indexes
            Dim newBest As Integer = values(iOrigin)
            ' Xor True inverts the test, so with ascending a value equal to the worst kept one
            ' still gets in. Example with count 3, descending, values 4, 7, 5, 9: [4], [7, 4],
            ' [7, 5, 4], then 9 gives [9, 7, 5].
            If (newBest > seuilMeilleur Xor ascending) OrElse bestCount < count Then  ' si newBest suffisante
                Dim bMustInclude As Boolean = True
                If filter IsNot Nothing Then bMustInclude = Array.IndexOf(filter, iOrigin) < 0
                If bMustInclude Then               ' si index hors de la liste d'exclusions
                    seuil = bestCount - 1
                    ' Finds the insertion slot after every kept value the candidate does not
                    ' beat.
                    While seuil >= 0 AndAlso (newBest > bestValues(seuil) Xor ascending)
                        seuil -= 1
                    End While
                    seuil += 1
                    ' Once full, the shift below overwrites the last entry, so the worst
                    ' candidate drops out.
                    If bestCount < count Then bestCount += 1
                    For j = bestCount - 1 To seuil + 1 Step -1
                        bestItems(j) = bestItems(j - 1)
                        bestValues(j) = bestValues(j - 1)
                    Next
                    bestItems(seuil) = iOrigin
                    bestValues(seuil) = newBest
                    If bestCount = count Then
                        seuilMeilleur = bestValues(count - 1)
                    End If
                End If
            End If
        Next

        If bestCount < count Then
            ReDim Preserve bestItems(0 To bestCount - 1)
        End If
        Return bestItems
    End Function

#End Region


#Region "Load/Save"

    ''' <summary>
    ''' Reads the layout written by SaveUnigrams: an Int32 count, then per item a
    ''' length-prefixed string and an Int32 frequency. IDs follow file order, and name and
    ''' comments are set to Nothing.
    ''' </summary>
    Public Sub LoadUnigrams(ByRef rStream As IO.BinaryReader)
        Dim c As Integer = rStream.ReadInt32()
        Dim frqs(0 To c - 1) As Integer
        Dim items(0 To c - 1) As String

        For i = 0 To c - 1
            items(i) = rStream.ReadString()
            frqs(i) = rStream.ReadInt32()
        Next

        Init(Nothing, Nothing, items, frqs)
    End Sub

    ''' <summary>
    ''' Writes items in ID order, not rank order, and throws if frequency management is not
    ''' enabled.
    ''' </summary>
    Public Sub SaveUnigrams(ByRef wStream As IO.BinaryWriter)
        Dim c As Integer = GetCount()
        wStream.Write(c)

        Dim val As String
        For i = 0 To c - 1
            val = Items(i)
            wStream.Write(val)
            wStream.Write(Frequency(i))
        Next
    End Sub


    ''' <summary>
    ''' Text form: the count on one line, then one "word frequency" line per item in ID order.
    ''' </summary>
    Public Sub SaveTxTUnigrams(ByRef wStream As IO.StreamWriter)
        System.Console.WriteLine("<Unigrams> Count: ")
        Dim c As Integer = GetCount
        wStream.WriteLine(c)

        Dim val As String
        For i = 0 To c - 1
            val = Items(i)
            wStream.Write(val)
            wStream.WriteLine(" " & CStr(Frequency(i)))
        Next
    End Sub

#End Region

End Class
