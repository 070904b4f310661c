' Keeps a bounded first-in first-out cache of recently typed words and gives it a score.
' AddToCache cleans each word and skips stopwords and the last two words added. A word with a
' vocabulary ID is enqueued with weight 1, followed by discounted nearest neighbours taken from
' the SemPredictor. CacheProbSum, which GetLambdaCache returns, weights each known entry by its
' queue position through CalcDecayFactor and MaxProb. Every AddToCache call resets the
' NoDecayPoint that this decay uses.
Imports System.IO
Imports System.Text

Friend Class SemCache
    ''' <summary>
    ''' WordID is -1 for a word with no vocabulary ID. Prob is the weight that CacheProbSum adds up.
    ''' </summary>
    Public Structure CacheElem
        Friend Word As String
        Friend WordID As Int32
        Friend Freq As Int32
        Friend Prob As Single
    End Structure

    Private Stoplistfile As String = "C:\brasara\Corpora\StopFR.txt"
    Private Stoplist As New Hashtable
    Private FilterStopwords As Boolean = True
    Private MaxSize As Int32
    ''' <summary>
    ''' Set to MaxSize / 3; the Double result is rounded into the integer, so a size of 20 gives 7.
    ''' </summary>
    Private StandardDev As Int32
    ''' <summary>
    ''' Length of the linear ramp in CalcDecayFactor; AddToCache replaces it with 15 * (NumNN - 2).
    ''' </summary>
    Private NoDecayPoint As Int32 = 15
    Public MaxProb As Single = 0.0001
    Private NNDiscount As Single = 0.5
    Public Container As Queue

    Private LastPos As Int32 = 0
    ''' <summary>
    ''' The last and second-to-last words enqueued, so a word typed again straight away is not
    ''' cached twice.
    ''' </summary>
    Private LWordInCache As String = ""
    Private SLWordInCache As String = ""
    Public CacheSm As Single 'Static cache probability
    Private NNList As Hashtable

    Private SWwords() As String
    Private mSemPred As SemPredictor
    Private Vocab As ProbLex

    Public Sub New(ByVal Size As Int32, ByRef SP As SemPredictor, ByRef mUnigrams As ProbLex)
        MaxSize = Size
        StandardDev = MaxSize / 3

        mSemPred = SP
        Vocab = mUnigrams
        ' The stoplist is read once here, using code page 1252.
        If FilterStopwords = True Then Stoplist = LoadStoplist(Stoplistfile, System.Text.Encoding.GetEncoding(1252))

        Container = New Queue
        NNList = New Hashtable
    End Sub

    Public Function LoadStoplist(ByVal Filename As String, ByVal Encoding As System.Text.Encoding) As Hashtable
        Dim Temp As String
        Dim SList As New Hashtable
        Using StopS As New System.IO.StreamReader(Filename, Encoding)
            Do While StopS.Peek <> -1
                Temp = StopS.ReadLine()
                If Temp <> "" Then
                    Dim lTemp As String = Temp.Trim
                    ' Each word is stored as written and with a capital first letter, so
                    ' capitalised forms also match. Repeats are skipped because Hashtable.Add
                    ' throws on a duplicate key.
                    If Not SList.ContainsKey(lTemp) Then SList.Add(lTemp, "1")
                    Temp = UCfirst(lTemp)
                    If Not SList.ContainsKey(Temp) Then SList.Add(Temp, "1")
                End If
            Loop
        End Using
        Return SList
    End Function

    ''' <summary>
    ''' A word of one character is returned in uppercase.
    ''' </summary>
    Public Function UCfirst(ByVal Word As String) As String 'first letter of word is in uppercase
        Dim prov, rest, temp As String

        temp = Word
        If temp.Length > 0 Then
            prov = temp.Substring(0, 1).ToUpper
            rest = temp.Substring(1, Word.Length - 1)
            temp = prov + rest
        End If

        Return temp
    End Function


    Public Sub AddToCache(ByVal Word As String, ByVal WordID As Int32, ByVal NumNN As Int32, ByVal MinCos As Single)
        Dim NewE, Temp As CacheElem
        Dim ThisPos As Int32 = 0 'Current position in the cache
        Dim HeadPos As Int32 = -1

        Word = FilterPunctuation(Word)
        ' NumNN = 3 gives 15. NumNN = 2 gives 0, which leaves only the Gaussian branch of
        ' CalcDecayFactor.
        NoDecayPoint = 15 * (NumNN - 2)
        ' Checked after the reset above, so a word that the filter empties still changes
        ' NoDecayPoint.
        If Word = "" Then Exit Sub

        If Word <> LWordInCache And Word <> SLWordInCache Then
            If FilterStopwords = False Or Stoplist.ContainsKey(Word) = False Then
                ' Only positive IDs get Prob 1 and neighbours. Any other word gets WordID -1 and
                ' keeps Prob 0, and CacheProbSum skips it.
                If WordID > 0 Then 'Word in cache
                    NewE.WordID = WordID
                    NewE.Word = Word
                    NewE.Freq = 1
                    NewE.Prob = 1
                    Container.Enqueue(NewE)
                    If NumNN > 1 Then
                        AddNNtoCache(Word, NumNN, MinCos, NNDiscount)
                    End If
                Else
                    NewE.WordID = -1
                    NewE.Word = Word
                    NewE.Freq = 1
                    Container.Enqueue(NewE)
                End If
                SLWordInCache = LWordInCache
                LWordInCache = Word
            End If
        End If

        ' Drops the oldest entries first, so after each call fewer than MaxSize entries remain,
        ' counting any neighbours just added.
        Do While Container.Count >= MaxSize
            Temp = Container.Dequeue()
        Loop
    End Sub

    Public Function CacheProbSum() As Single
        Dim ceil, WIndex As Int32

        Dim cacheE As CacheElem
        Dim Sum As Single = 0
        ' The queue enumerates from oldest to newest, so the oldest known entry gets the highest
        ' position. Unknown entries take no position.
        WIndex = Container.Count - 1

        For Each cacheE In Container
            If cacheE.WordID > 0 Then
                ceil = ceil + 1
                Sum = Sum + cacheE.Prob * CalcDecayFactor(WIndex) * MaxProb
                WIndex = WIndex - 1
            End If
        Next 'have to summarize the complete cache

        Return Sum
    End Function

    Public Function GetLambdaCache() As Single
        Return CacheProbSum()
    End Function

    Friend Function CalcDecayFactor(ByVal CachePos As Int32) As Single
        Dim Param, up, down As Single
        Dim CPosition As Int32 = CachePos
        CalcDecayFactor = 0

        up = NoDecayPoint
        down = StandardDev 'Standard Deviation
        ' Example with NoDecayPoint 15 and StandardDev 10: position 5 gives (5 - 1) / 15, about
        ' 0.27; position 20 gives e^(-0.5 * ((20 - 15) / 10)^2), about 0.88; position 0 gives 0.
        If CPosition < up And CPosition > 0 Then 'no decay in NoDecayPoint
            CPosition -= 1
            CalcDecayFactor = CPosition / up
        ElseIf CPosition > 0 Then 'Decay with gaussian curve
            Param = (-0.5) * ((CPosition - up) / down) ^ 2
            CalcDecayFactor = 1 * Math.Pow(Math.E, Param)
        Else
            CalcDecayFactor = 0
        End If
        'slope: solve (0;0) (NoDecayPoint;1), y = ax + b
        'Gaussian : Param = (-(1/2)) * ( ( X - up ) / down) ^2

    End Function

    ''' <summary>
    ''' Removes punctuation, quotes, tabs and line breaks, and shortens runs of spaces, so that
    ''' "word," matches the stoplist and the last-word checks.
    ''' </summary>
    Private Function FilterPunctuation(ByVal Word As String) As String
        Dim CurrentWord As String = Word

        CurrentWord = CurrentWord.Replace(",", "")
        CurrentWord = CurrentWord.Replace(".", "")
        CurrentWord = CurrentWord.Replace(";", "")
        CurrentWord = CurrentWord.Replace("!", "")
        CurrentWord = CurrentWord.Replace("?", "")
        CurrentWord = CurrentWord.Replace(":", "")
        CurrentWord = CurrentWord.Replace("(", "")
        CurrentWord = CurrentWord.Replace(")", "")
        CurrentWord = CurrentWord.Replace("/", "")
        CurrentWord = CurrentWord.Replace(vbTab, "")
        CurrentWord = CurrentWord.Replace(vbLf, "")
        CurrentWord = CurrentWord.Replace(vbCr, "")
        CurrentWord = CurrentWord.Replace("""", "")
        CurrentWord = CurrentWord.Replace(Environment.NewLine, "")
        CurrentWord = CurrentWord.Replace("   ", " ")
        CurrentWord = CurrentWord.Replace("  ", " ")

        Return CurrentWord
    End Function

    Public Function GetIDsInCache() As Int32()
        Dim i As Int32 = 0, CacheE As CacheElem
        ' Returns IDs from oldest to newest, including -1 for unknown words. An empty cache gives
        ' an empty array.
        Dim ret(Container.Count - 1) As Int32
        For Each CacheE In Container
            ret(i) = CacheE.WordID
            i += 1
        Next
        Return ret
    End Function

    Public Sub ReadInNN(ByVal Filename As String, ByVal Sem2SW As Hashtable)
        LoadStoplist(Filename, System.Text.Encoding.GetEncoding(1252))
    End Sub

    ''' <summary>
    ''' For "cat : dog - 0.8 mouse - 0.6", the key drops the character just before the colon, giving
    ''' "cat", and the rest splits into "dog - 0.8" and "mouse - 0.6".
    ''' </summary>
    Public Function ParseNNLine(ByVal Line As String, ByRef key As String) As Hashtable
        Dim Cpt, Pos As Int32
        Dim Word As String
        Dim Distance As Single
        Dim Temp() As String
        Dim HTable As New Hashtable

        Pos = Line.IndexOf(":")
        Word = Line.Substring(0, Pos - 1)
        key = Word
        Line = Line.Substring(Pos + 1)
        ' Split at each space that is followed by "word - ", so each item is "word - distance".
        Temp = System.Text.RegularExpressions.Regex.Split(Line, " (?=\S+ - )")
        ' Starts at 1 because the split leaves the text before the first item, which is empty in
        ' the example, at index 0. A word that appears twice throws on Hashtable.Add.
        For Cpt = 1 To Temp.Length - 1
            Pos = Temp(Cpt).IndexOf(" - ")
            If Pos > 0 Then
                Word = Temp(Cpt).Substring(0, Pos)
                Distance = Temp(Cpt).Substring(Pos + 3)
                HTable.Add(Word, Distance)
            End If
        Next
        Return HTable
    End Function

    Public Sub AddNNtoCache(ByVal Word As String, ByVal MaxNN As Int32, ByVal MinCos As Single, ByVal Discount As Single)   'Add Nearest Neighbours of Word to cache
        Dim rText As String = "Centroid: " & Word & Environment.NewLine
        mSemPred.ProcessCosines(Word, True) 'build probabilities for word
        Dim NewE As CacheElem
        Dim NearestList As String() = mSemPred.GetWordList(MaxNN, "", Nothing, -1)
        Dim NearestID() As Int32 = mSemPred.GetBestIDs(MaxNN, "", Nothing, -1)
        NearestList = mSemPred.LanguageModel.GetWords(NearestID)
        For i As Int32 = 1 To NearestList.Length - 1 'this time we dont add the centroid
            If NearestID(i) > 0 Then
                NewE.Word = NearestList(i)
                NewE.WordID = mSemPred.Sem2SWLookup(NearestID(i))
                NewE.Freq = 1
                ' With the Discount of 0.5 that AddToCache passes, a neighbour score of 0.6 gives
                ' Prob 0.3.
                NewE.Prob = mSemPred.Probs(NearestID(i)) * Discount
                ' The first neighbour whose discounted weight falls below MinCos ends the method,
                ' so no neighbour after it is added.
                If NewE.Prob < MinCos Then Exit Sub
                ' Neighbours are not checked against the stoplist or the last words, and the queue
                ' is trimmed only afterwards, in AddToCache.
                Container.Enqueue(NewE)
                rText &= i & ". " & NewE.Word & " (" & NewE.Prob & ")" & Environment.NewLine
            End If
        Next

    End Sub
End Class
