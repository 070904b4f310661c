Imports System.IO


''' <summary>
''' mProbabilities runs parallel to the base items and is indexed by item ID.
''' </summary>
Friend Class ProbLex
    Inherits StringDic

    Friend mName As String = ""
    Friend mComments As System.Collections.ArrayList = New ArrayList
    Friend mProbabilities() As Single
    Friend mObservedCount As Int32
    Friend mSortOnProbabilities As Boolean

    ''' <summary>
    ''' The probs array itself is kept, not copied. Only entries above zero are counted as observed.
    ''' </summary>
    Private Shadows Sub Init(ByVal name As String, ByVal comments As ArrayList, _
  ByVal items() As String, ByVal probs() As Single)
        mName = name
        mComments = comments

        MyBase.Init(items)

        mProbabilities = probs

        mObservedCount = 0
        For id As Int32 = 0 To probs.Length - 1
            If probs(id) > 0 Then mObservedCount += 1
        Next
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal words() As String, ByVal probs() As Single, Optional ByVal name As String = Nothing, Optional ByVal comments As ArrayList = Nothing)
        MyBase.New()

        Init(name, comments, words, probs)
    End Sub
    ''' <summary>
    ''' Keeps mProbabilities the same length as the item storage and keeps existing values, so
    ''' AddProb can index new IDs.
    ''' </summary>
    Protected Overrides Sub OnCapacityChanged(ByVal capacity As Integer)
        MyBase.OnCapacityChanged(capacity)

        ReDim Preserve mProbabilities(capacity - 1)
    End Sub
    Public Overloads Function Add(ByVal item As String, ByVal LogP As Single, _
        Optional ByRef added As Boolean = False) As Integer
        Dim id As Int32 = MyBase.Add(item, added)

        ' Gives a new ID a rank equal to itself, so the rank maps stay usable without sorting
        ' again; an item already there keeps its rank.
        If added AndAlso mSorted AndAlso mSortOnProbabilities Then
            mIndexToRank(id) = id
            mRankToIndex(id) = id
        End If

        'don't require Me.Sort() to be called after each Me.Add interruption
        AddProb(id, LogP)

        Return id
    End Function

    ''' <summary>
    ''' Until a new array is set, reading or setting a probability fails on Nothing.
    ''' </summary>
    Public Sub ClearProbabilities()
        mProbabilities = Nothing
        mObservedCount = 0
    End Sub

    Default Public Property Probability(ByVal index As Integer) As Single
        Get
            Return mProbabilities(index)
        End Get
        Set(ByVal Value As Single)
            ' Only negative values are accepted here; Add and AddProb store any value without this
            ' check.
            If Value >= 0 Then
                Throw New System.ArgumentOutOfRangeException("Probability")
            Else
                mProbabilities(index) = Value
            End If
        End Set
    End Property
    Public Sub AddProb(ByVal ID As Int32, ByVal LogP As Single)
        ' Bounded by the item count, not by the array capacity.
        If ID < 0 OrElse ID >= Me.GetCount Then Throw New ArgumentOutOfRangeException("index")
        mProbabilities(ID) = LogP
    End Sub
    Public ReadOnly Property ObservedCount() As Integer
        Get
            Return mObservedCount
        End Get
    End Property
    Public ReadOnly Property IsAlphabeticSort() As Boolean
        Get
            Return mSorted AndAlso mSortAlpha
        End Get
    End Property
    Public ReadOnly Property IsProbSort() As Boolean
        Get
            Return mSorted AndAlso mSortOnProbabilities
        End Get
    End Property
    Public Overloads Sub Sort(Optional ByVal onProbabilities As Boolean = False, Optional ByVal descending As Boolean = False, Optional ByVal persistent As Boolean = False)
        ' Stored before sorting so that IsProbSort reports which key the ranks follow.
        mSortOnProbabilities = onProbabilities

        If Not mSortOnProbabilities Then
            MyBase.Sort(descending, persistent)
        ElseIf mSortOnProbabilities Then
            ProcessSort(mProbabilities, descending, persistent)
        End If
    End Sub
    Public Overrides Sub ClearSort()
        MyBase.ClearSort()
        'one more:
        mSortOnProbabilities = False
    End Sub
    Public Function GetSortedProbabilities() As Single()
        If Not mSorted Then Throw New Exception("Sort not initialised.")

        Dim probs(mCount - 1) As Single

        For rank As Int32 = 0 To mCount - 1
            probs(rank) = mProbabilities(mRankToIndex(rank))
        Next rank

        Return probs
    End Function

    ''' <summary>
    ''' The copy's IDs follow the current ranks, so in the copy ID and rank are the same. The
    ''' comment list is a shallow clone, or Nothing when this lexicon has none.
    ''' </summary>
    Public Function GetSortedCopy() As ProbLex
        If Not mSorted Then Throw New Exception("Sort not initialised.")

        Dim words() As String = GetSortedItems()
        Dim probs() As Single = GetSortedProbabilities()

        Dim items As New ProbLex(words, probs, mName, If(mComments Is Nothing, Nothing, CType(mComments.Clone, ArrayList)))

        Return items
    End Function
    ''' <summary>
    ''' With a prefix, matches are ranked by ascending rank, so a lower rank is better; without one,
    ''' ranks are walked in order.
    ''' </summary>
    Public Overloads Function GetBestItems(ByVal count As Integer, Optional ByVal prefix As String = Nothing, Optional ByVal filter() As Integer = Nothing, Optional ByVal minLength As Integer = -1) As Integer()
        If prefix Is Nothing OrElse prefix = "" Then
            Return GetBestItems(count, filter, minLength)
        Else
            Dim bestIDs() As Int32 = GetItemsStartingWith(prefix, minLength)

            Return GetBestItemsInSubset(bestIDs, mIndexToRank, count, True, filter)
            'now that we have a list of possible matches, get the best items from within it
        End If
    End Function
    ''' <summary>
    ''' Depends on mRankToIndex matching the last sort, and stops once count items are accepted. The
    ''' filter is searched linearly for each item.
    ''' </summary>
    Private Overloads Function GetBestItems(ByVal count As Integer, ByVal filter() As Integer, ByVal minLength As Integer) As Integer()
        Dim bestIDs(count - 1) As Int32
        Dim numOfBests As Int32 = 0

        Dim curID As Int32
        Dim skipSearch As Boolean

        For searchIndex As Int32 = 0 To mCount - 1
            If numOfBests >= count Then Exit For

            curID = mRankToIndex(searchIndex)

            'figure out if our current item can be skipped because we want to filter it out somehow

            skipSearch = False

            If minLength >= 0 AndAlso mItems(curID).Length() < minLength Then
                skipSearch = True
            End If
            If filter IsNot Nothing AndAlso Array.IndexOf(filter, curID) >= 0 Then
                skipSearch = True
            End If

            If Not skipSearch Then
                bestIDs(numOfBests) = curID

                numOfBests += 1
            End If
        Next searchIndex

        If numOfBests < count Then ReDim Preserve bestIDs(numOfBests - 1)

        Return bestIDs
    End Function
    ''' <summary>
    ''' Same selection as in Predictor, but on Int32 values with an array filter and no bounds check
    ''' on values.
    ''' </summary>
    Friend Overloads Shared Function GetBestItemsInSubset(ByVal indexes() As Int32, ByVal values() As Int32, _
        ByVal count As Integer, Optional ByVal ascending As Boolean = False, _
        Optional ByVal filter() As Int32 = Nothing) As Integer()
        Dim bestIndexes(count - 1) As Int32
        Dim bestValues(count - 1) As Int32
        Dim numOfBests As Int32 = 0

        Dim curValue As Int32
        Dim worstBestValue As Int32

        For Each curIndex As Int32 In indexes
            curValue = values(curIndex)

            'skip item if our list of best items is full and the current item is not better than our worst best, 
            'or if the current item should be filtered out
            If Not (curValue > worstBestValue Xor ascending) AndAlso numOfBests >= count Then GoTo NextIteration
            If (filter IsNot Nothing) AndAlso Array.IndexOf(filter, curIndex) >= 0 Then GoTo NextIteration

            'search where a higher probability (lower index) was just found
            'this loop either:
            '-shifts the pointer to the correct (blank) position in the Best arrays
            '-stops and leaves the pointer where it is because the new value is not better than 
            '      its "left neighbour"
            Dim lowIndex As Int32 = numOfBests - 1
            While (lowIndex >= 0) AndAlso (curValue > bestValues(lowIndex) Xor ascending)
                lowIndex -= 1
            End While

            lowIndex += 1

            'increment numOfBests if it isn't equal to Count
            If numOfBests < count Then numOfBests += 1

            'and shift indexes and values up from lowIndex, replacing the lowIndex element with the new best
            For j As Int32 = numOfBests - 1 To lowIndex + 1 Step -1
                bestIndexes(j) = bestIndexes(j - 1)
                bestValues(j) = bestValues(j - 1)
            Next j
            bestIndexes(lowIndex) = curIndex
            bestValues(lowIndex) = curValue

            'update our worst best value if...
            If numOfBests = count Then worstBestValue = bestValues(count - 1)
NextIteration:
        Next curIndex

        If numOfBests < count Then ReDim Preserve bestIndexes(numOfBests - 1)

        Return bestIndexes
    End Function
    ''' <summary>
    ''' Format: an Int32 count, then for each item a length-prefixed string and a Single, as
    ''' SaveUnigrams writes them. Name and comments become Nothing.
    ''' </summary>
    Public Sub LoadUnigrams(ByRef rStream As BinaryReader)
        Dim unigramsCount As Int32 = rStream.ReadInt32()
        Dim strUnigrams(unigramsCount - 1) As String
        Dim unigramProbs(unigramsCount - 1) As Single
        Dim unigramsIndex As Int32

        For unigramsIndex = 0 To unigramsCount - 1
            strUnigrams(unigramsIndex) = rStream.ReadString()
            unigramProbs(unigramsIndex) = rStream.ReadSingle()
        Next unigramsIndex

        Init(Nothing, Nothing, strUnigrams, unigramProbs)
    End Sub

    ''' <summary>
    ''' Writes in ID order, not in sorted order, so a reload keeps the same IDs.
    ''' </summary>
    Public Sub SaveUnigrams(ByRef wStream As BinaryWriter)
        Dim unigramsCount As Int32 = Me.GetCount()

        wStream.Write(unigramsCount)

        Dim u As Int32
        For u = 0 To unigramsCount - 1
            Dim unigram As String = mItems(u)
            wStream.Write(unigram)
            wStream.Write(Me(u))
        Next
    End Sub
End Class
