Imports System.Text

''' <summary>
''' Holds one score per unigram ID in Probs, filled by backing off from the longest context to the
''' unigrams.
''' </summary>
Friend Class Predictor
    Friend Probs() As Single  'MUST be initialized manually with each new word( to length = unigrams count )
    Friend LanguageModel As LM 'the Language Model known by the Predictor

    ''' <summary>
    ''' The last whole word of the last computed context.
    ''' </summary>
    Friend LastWord As String = ". "   'used for resetting the probabilities
    ''' <summary>
    ''' The longest context of the last computed probabilities. Parsed contexts never end in a
    ''' space, so this start value never matches one and the first call always computes them.
    ''' </summary>
    Friend LastContext As String = ". "
    Friend InitMaxOrder As Int32       'Should be greatest order of every Predictor Model
    Friend MaxOrder As Int32      'Maximum ngram order used by this Predictor Model
    Friend CheckSum As Single       'For debugging and checking the lambda values
    Friend Verbose As Boolean = True

    Public Sub ProcessProbabilities(ByVal Contexts() As String) 'process the probabilities, call next function for each context
        ' Multiplied by the weight of each context order that is used, so the unigrams get the
        ' product: weights 0.4 and 0.5 leave 0.2.
        Dim Lambda As Single = 1 'init as 1, as this value will be decimated for each backoff
        CheckSum = 0 'sets back checksum
        ' ReDim fills Probs with zeros, and zero is the "not set yet" mark both loops test, so
        ' every word must start at zero.
        ReDim Probs(LanguageModel.GetUnigramsCount - 1) 'reset probs

        ' Contexts(0) is the word being typed and is never a context here; Contexts(order) holds
        ' order words, so it is looked up as an (order + 1)-gram.
        For order As Int32 = Contexts.Length - 1 To 1 Step -1  'go from highest Order trigram to bigram (backoffs go reverse)
            If MaxOrder > 1 Then
                ProcessContextProbs(Contexts(order), order + 1, Lambda) 'if order=1 (bigrams), we call with order=2
            End If
        Next

        For wid As Int32 = 0 To LanguageModel.GetUnigramsCount - 1
            If Probs(wid) = 0 Then 'skip items already set by a higher order model
                Dim UniProb As Double = LanguageModel.GetProb(wid)

                Dim FinalProb As Double
                ' Unigram values of -99 or lower get a score of 0.
                If UniProb > -99 Then
                    FinalProb = (UniProb * Lambda)
                Else
                    FinalProb = 0
                End If
                Probs(wid) = FinalProb
            End If

            If Verbose Then CheckSum += Probs(wid) 'a cheap checksum for the probabilities
        Next
        ' Subtracting 1 makes a set of scores that adds up to 1 read as 0, which is what the
        ' bounds test in GetWordsforContext checks for.
        If Verbose Then CheckSum -= 1
    End Sub


    ''' <summary>
    ''' AccBOW is ByRef: this order's words are scaled by the weight built up from the higher
    ''' orders, and then the caller's value is reduced for the next order down.
    ''' </summary>
    Public Sub ProcessContextProbs(ByVal Context As String, ByVal Order As Int32, ByRef AccBOW As Single) 'process the probabilities for one context
        Dim wID As Int32
        Dim mSuffixList As NgramSet.SuffixList = LanguageModel.GetSuffixes(Context, Order)
        Dim FinalProb As Single

        ' A context with no positive weight adds no words and leaves AccBOW as it is.
        If mSuffixList.BOW > 0 Then 'only process one order if it has backoff weight>0
            For i As Int32 = 0 To mSuffixList.mSuffixes.Length - 1  'go through the list of possible suffixwords
                wID = mSuffixList.mSuffixes(i).ID
                If Probs(wID) = 0 Then 'only take the prob if it hasn t been set by a higher order model
                    FinalProb = mSuffixList.mSuffixes(i).Prob * AccBOW 'take the BOW of the lower order to build the final probability
                    Probs(wID) = FinalProb
                End If
            Next
            AccBOW *= mSuffixList.BOW 'now decimate the lambda once again with the BOW
        End If
    End Sub

    Public Sub New(ByVal Filename As String)  'overload contructor
        LanguageModel = New LM(Filename)
        InitMaxOrder = LanguageModel.GetMaxOrder
        MaxOrder = InitMaxOrder
    End Sub

    ''' <summary>
    ''' Leaves LanguageModel unset; it must be assigned before any prediction call.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Function GetWordsforContext(ByVal Context As String, ByVal Count As Int32) As String()
        Dim mContexts(0) As String
        mContexts = ParseContext(Context, MaxOrder) 'extract list of ngram words
        Dim CurrentWord As String = mContexts(0)
        ' The longest context is compared, so a change further back with the same last word
        ' computes the scores again.
        If LastContext <> mContexts(mContexts.Length - 1) Then 'only process if the context is different from last (to save cpu time)
            LastContext = mContexts(mContexts.Length - 1)
            LastWord = mContexts(1)
            ProcessProbabilities(mContexts) 'calc all the probabilities

            'checksum test
            Try
                If CheckSum < -0.001 Or CheckSum > 0.001 Then
                    Dim checksumErrMsg As String = "Checksum out of bounds: " & CheckSum
                    checksumErrMsg &= Environment.NewLine & "at word: " & LastWord
                    ' Thrown and caught here only to show the message; prediction carries on with
                    ' these scores.
                    Throw New OverflowException(checksumErrMsg)
                End If
            Catch ex As OverflowException
                MessageBox.Show(ex.Message)
            End Try
        End If
        ' The word being typed is the prefix that candidates must start with.
        Dim stringList As String() = GetWordList(Count, CurrentWord)
        Return stringList
    End Function

    Public Function GetWordList(ByVal Count As Int32, _
                ByVal startingWith As String, _
                Optional ByVal wordsFilter As Hashtable = Nothing, _
                Optional ByVal minWordLength As Int32 = -1) As String()
        Dim IDS() As Int32 = GetBestIDs(Count, startingWith, wordsFilter, minWordLength)
        Dim StrArray() As String = LanguageModel.GetWords(IDS)
        Return StrArray
    End Function

    ''' <summary>
    ''' Probs must already hold the scores for the current context; the prefix narrows the IDs and
    ''' the scores rank them.
    ''' </summary>
    Public Function GetBestIDs(ByVal Count As Int32, _
               Optional ByVal startingWith As String = "", _
               Optional ByVal filter As Hashtable = Nothing, _
               Optional ByVal minLength As Int32 = -1) As Int32()
        Dim IDS() As Int32 = LanguageModel.GetItemsStartingWith(startingWith, minLength) 'gets ids starting with the searched prefix
        IDS = GetBestItemsInSubset(IDS, Probs, Count, False, filter) 'then filters them according to their probabilities
        Return IDS
    End Function

    ''' <summary>
    ''' Insertion into a sorted buffer of Count slots, highest first unless ascending. Returns fewer
    ''' than Count IDs when there are fewer candidates, and an empty array when there are none.
    ''' </summary>
    Private Function GetBestItemsInSubset(ByVal indexes() As Int32, ByVal values() As Single, ByVal Count As Int32, _
                Optional ByVal ascending As Boolean = False, Optional ByVal filter As Hashtable = Nothing) As Int32()
        Dim bestIndexes(Count - 1) As Int32
        Dim bestValues(Count - 1) As Single
        Dim numOfBests As Int32 = 0

        Dim curValue As Single
        Dim worstBestValue As Single

        For Each curIndex As Int32 In indexes
            ' IDs past the end of values are left out.
            If values.Length > curIndex Then
                curValue = values(curIndex)

                'skip item if our list of best items is full and the current item is not better than our worst best, 
                'or if the current item should be filtered out
                If Not (curValue > worstBestValue Xor ascending) AndAlso numOfBests >= Count Then GoTo NextIteration
                ' IDs whose filter entry is above zero are left out.
                If (filter IsNot Nothing) AndAlso filter(curIndex) > 0 Then GoTo NextIteration

                'search where a higher probability (lower index) was just found
                'this loop either:
                '-shifts the pointer to the correct (blank) position in the Best arrays
                '-stops and leaves the pointer where it is because the new value is not better than 
                '      its "left neighbour"
                Dim lowIndex As Int32 = numOfBests - 1
                ' In descending order the strict > puts a tie after the entries already held, so
                ' among equal scores the ID met first ranks higher.
                While (lowIndex >= 0) AndAlso (curValue > bestValues(lowIndex) Xor ascending)
                    lowIndex -= 1
                End While

                lowIndex += 1

                'increment numOfBests if it isn't equal to Count
                If numOfBests < Count Then numOfBests += 1

                'and shift indexes and values up from lowIndex, replacing the lowIndex element with the new best
                For j As Int32 = numOfBests - 1 To lowIndex + 1 Step -1
                    bestIndexes(j) = bestIndexes(j - 1)
                    bestValues(j) = bestValues(j - 1)
                Next j
                ' When the buffer is full, the shift has already overwritten the last slot, so the
                ' old worst entry falls out.
                bestIndexes(lowIndex) = curIndex
                bestValues(lowIndex) = curValue

                'update our worst best value if...
                If numOfBests = Count Then worstBestValue = bestValues(Count - 1)
            End If
NextIteration:
        Next curIndex

        If numOfBests < Count Then ReDim Preserve bestIndexes(numOfBests - 1)

        Return bestIndexes
    End Function

    ''' <summary>
    ''' Returns the word being typed in (0), then in (i) the i words before it. "the cat sa" with
    ''' MaxOrder 3 gives "sa", "cat", "the cat". Text ending in a space gives "" in (0).
    ''' </summary>
    Public Function ParseContext(ByVal RawContext As String, ByVal MaxOrder As Int32) As String()
        'the basic idea is :  "Lorem ipsum dolor amet, consectetur adipiscing elit" into "Lorem|ipsum|dolor|amet|,|consectetur|adipiscing|elit"
        Dim ContextList() As String
        Dim CurrentWord As String = ""

        ' An empty text parses to "" and ".", so the prediction is made as if after a sentence
        ' end.
        If RawContext = "" Then RawContext = ". " 'if there is no context, emulate one by putting a dot as last word
        If RawContext.Length > 100 Then 'we then keep the last 100 characters only for processing
            RawContext = RawContext.Substring(RawContext.Length - 100, 100)
        End If
        ' Must run before the "." and "," splits below, or "3.5" would break into separate tokens.
        CurrentWord = System.Text.RegularExpressions.Regex.Replace(RawContext, "[0-9]+[.,]?[0-9]*", "<NUMBER>") 'replaces any number with the <number> tag
        CurrentWord = CurrentWord.TrimStart() 'deletes whitespace at beginning of word
        CurrentWord = CurrentWord.Replace(" ", "|") 'replaces every whitespace by a pipe
        CurrentWord = CurrentWord.Replace(",", "|,") 'add a pipe before ,
        CurrentWord = CurrentWord.Replace(";", "|,") 'turn ; into a pipe and a comma
        CurrentWord = CurrentWord.Replace(".", "|.") 'add a pipe before .
        CurrentWord = CurrentWord.Replace("!", "|.") 'turn ! into a pipe and a dot
        CurrentWord = CurrentWord.Replace("?", "|.") 'turn ? into a pipe and a dot
        CurrentWord = CurrentWord.Replace(":", "|.") 'turn : into a pipe and a dot
        ' Input such as "a ,b" yields "a||,b" after the steps above; empty tokens would shift the
        ' word positions.
        CurrentWord = System.Text.RegularExpressions.Regex.Replace(CurrentWord, "\|\|+", "|") 'occurences of two or more pipes follwing one another become a single pipe
        CurrentWord = System.Text.RegularExpressions.Regex.Replace(CurrentWord, "^\|", "") 'remove eventual leading pipes
        ContextList = CurrentWord.Split("|"c) 'now we can split the text into the list of words (separated by the pipe in the text)


        'Now here we have an array (ContextList) of individual words and punctuation marks
        'example : "Lorem|ipsum|dolor"
        Dim iCountWords, iCountContexts As Int32
        iCountWords = ContextList.Length
        iCountContexts = Math.Min(iCountWords, MaxOrder) - 1 'if we have 5 words, and max order=3, we will have 2 words in the context (indexes 1 and 2)

        If MaxOrder > 1 And iCountContexts > 0 Then 'Bigrams and +
            Dim Contexts(iCountContexts) As String
            Contexts(0) = ContextList(iCountWords - 1)
            For i As Int32 = 1 To iCountContexts
                ' Walks back from the end, putting each earlier word in front, so Contexts(i)
                ' always holds exactly i words.
                Dim contextWord As String = ContextList(iCountWords - i - 1)
                If i > 1 Then
                    Contexts(i) = contextWord & " " & Contexts(i - 1)
                Else
                    Contexts(i) = contextWord
                End If
            Next
            Return Contexts
        ElseIf MaxOrder = 1 And iCountWords > 1 Then 'Unigrams Mode
            Dim Contexts(1) As String
            Contexts(0) = ContextList(iCountWords - 1)
            Contexts(1) = ContextList(iCountWords - 2)
            Return Contexts
        Else
            Dim Contexts(1) As String
            Contexts(0) = ContextList(0)
            Contexts(1) = ""
            Return Contexts
        End If
    End Function

    ''' <summary>
    ''' Replaces whatever follows the last space with the chosen item and adds a space: "the ca"
    ''' with "cat" gives "the cat ". With no space at all, the whole text is replaced.
    ''' </summary>
    Friend Function AddTextFromList(ByVal OldText As String, ByVal SelItem As String) As String
        Dim NewText As String = ""

        Dim pos As Int32 = OldText.LastIndexOf(" ")

        If pos = OldText.Length Then 'cursor at the end of Vocab Text
            NewText = OldText & SelItem
        ElseIf pos < OldText.Length Then 'cursor within Vocab Text
            NewText = OldText.Substring(0, pos + 1) & SelItem
        End If
        NewText = NewText & " "
        Return NewText
    End Function


    Public Property MaxNOrder() As Int32
        Get
            Return MaxOrder
        End Get
        Set(ByVal Value As Int32)
            ' Values outside 1 to 5 are ignored without an error. A new order computes the scores
            ' again at the next call.
            If Value > 0 And Value < 6 Then
                MaxOrder = Value
                LastContext = ". "
            End If
        End Set
    End Property
    Public ReadOnly Property GetInitMaxOrder() As Int32
        Get
            Return InitMaxOrder
        End Get
    End Property

    Public ReadOnly Property GetCheckSum() As String
        Get
            Return CheckSum.ToString
        End Get
    End Property
End Class
