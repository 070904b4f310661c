' Produces ranked word predictions for a typed context by layering extra sources onto the base
' n-gram probabilities in Probs: a recency word cache, a user-dictionary predictor (UP) and an
' optional semantic component. GetWordsforContext drives each request. When the context changes it
' recomputes Probs, then adds cache boosts or semantic-cache boosts, then applies the semantic
' geometric merge, and finally interpolates the user predictor's probabilities. It then asks
' GetWordList for the best words, skipping any word ID held in Filter. User words are appended to
' the base unigram list, and UP2SWLookup/SW2UPLookup map indices between the two vocabularies;
' OrigSize marks where the appended words start. The semantic mode is fixed once at construction
' by LoadSemPredictor.
Option Explicit On

Friend Class SWpredictor
    Inherits Predictor


    '********************Added in order to implement a User Dic via Predictor *******************
    Private CacheSize As Integer = 1000 '100->1000
    Private CacheFactor As Single
    Private mCache As Cache 'Cache class implementing a simple cache
    ''' <summary>
    ''' Keys are base word IDs from GetID and values are always 1; the whole table is passed to
    ''' GetWordList as the set of IDs never to predict.
    ''' </summary>
    Private Filter As Hashtable 'Hash set containing words which should not be predicted, e.g. <UNK> etc
    ''' <summary>
    ''' Snapshot of Filter taken right after it is built, restored at the start of each new word so
    ''' that only the current word's already-shown predictions stay excluded.
    ''' </summary>
    Private OrigFilter As Hashtable 'Backup of Filter
    Private UPOn As Boolean 'Determines whether UserPredictor is on or off
    Friend WithEvents UP As UserPredictor 'Userdic
    ''' <summary>
    ''' Value is -1 when the user word is not in the base vocabulary, because it comes straight from
    ''' IndexOf.
    ''' </summary>
    Private UP2SWLookup As Hashtable 'Hash table Lookup from UP.Unigrams(i) to LM.Unigrams(j)
    Private SW2UPLookup As Hashtable 'Hash table Lookup from LM.Unigrams(j) to UP.Unigrams(i)
    Private UserLMBinPath As String
    Private UserTextPath As String
    Friend Lambda_user, Lambda_base, Lambda_sem As Single

    Private LMBinFile, StoplistFile As String
    Friend mSemPredictor As SemPredictor
    Friend mSemCache As SemCache
    Private SemLambdas() As Single
    ''' <summary>
    ''' Index into this predictor's vocabulary for each semantic-model word, -1 when absent;
    ''' SW2SemLookup is the reverse map.
    ''' </summary>
    Private Sem2SWLookup() As Integer
    Private SW2SemLookup() As Integer
    Friend SemCacheNumNN As Integer = 10
    Friend SemCacheMinCos As Single = 0.3
    Friend SemCacheSize As Integer = 1000 '100->1000
    Private PBaseSum, PUserSum As Single
    ''' <summary>
    ''' Word IDs at or above this value are user words appended by AddUserUnigrams, not part of the
    ''' loaded base model.
    ''' </summary>
    Private OrigSize As Integer
    ''' <summary>
    ''' True while RecalcUP rebuilds the models, so GetWordsforContext skips user-probability
    ''' integration meanwhile.
    ''' </summary>
    Private UPLocked As Boolean
    ''' <summary>
    ''' -1 when the semantic files failed to load, 0 for none, 1 for the semantic cache, 2 for the
    ''' IWGI geometric merge; see LoadSemPredictor.
    ''' </summary>
    Private SemPredictionMode As Integer = 0
    Friend Language As String
    Friend DoCalcLambdas As Boolean

    ''' <summary>
    ''' Starts at -2, so the first call with any other VocSize builds Filter and OrigFilter.
    ''' </summary>
    Private VocabSize As Integer = -2
    ''' <summary>
    ''' Builds the predictor without a semantic component, so SemPredictionMode stays 0 and only the
    ''' word cache can be used.
    ''' </summary>
    Public Sub New(ByVal LMBinPath As String, ByVal UserLMBinPath As String, ByVal UserTextPath As String, ByVal StoplistPath As String, ByVal Lang As String)
        MyBase.New(LMBinPath)
        LMBinFile = LMBinPath
        StoplistFile = StoplistPath 'new
        UP = New UserPredictor(UserLMBinPath, UserTextPath)
        mCache = New Cache(CacheSize, StoplistPath) 'Create cache
        ' OrigSize must be read before the user words are appended, or the boundary between base
        ' and user IDs would be lost.
        OrigSize = LanguageModel.Unigrams.GetCount 'Keep track of original vocabulary size
        AddUserUnigrams(UP.LanguageModel.Unigrams.Items)
        ' Run after AddUserUnigrams so every non-empty user word already has a base index to map
        ' to.
        CreateWordIDLookUp()
        Lambda_user = 0.0
        Lambda_base = 1.0
        UPLocked = False
        DoCalcLambdas = True
        Me.UserLMBinPath = UserLMBinPath
        Me.UserTextPath = UserTextPath
        Language = Lang
    End Sub
    ''' <summary>
    ''' Builds the predictor with the semantic component and creates no word cache, so
    ''' GetWordsforContext can only take the semantic-cache branch here.
    ''' </summary>
    Public Sub New(ByVal LMBinPath As String, ByVal UserLMBinPath As String, ByVal UserTextPath As String, ByVal StoplistPath As String, ByVal Lang As String, ByVal SibySemMatrixPath As String, ByVal SibySemWordsPath As String, ByVal SibySemLambdasPath As String)
        MyBase.New(LMBinPath)
        ' Runs before the user words are appended, so SW2SemLookup covers only the base
        ' vocabulary; IntegrateSemProbsIWGI checks its length for that reason.
        SemPredictionMode = LoadSemPredictor(SibySemMatrixPath, SibySemWordsPath, SibySemLambdasPath)
        LMBinFile = LMBinPath
        StoplistFile = StoplistPath 'new
        UP = New UserPredictor(UserLMBinPath, UserTextPath)
        OrigSize = LanguageModel.Unigrams.GetCount 'Keep track of original vocabulary size
        AddUserUnigrams(UP.LanguageModel.Unigrams.Items)
        CreateWordIDLookUp()
        Lambda_user = 0.0
        Lambda_base = 1.0
        UPLocked = False
        DoCalcLambdas = True
        Me.UserLMBinPath = UserLMBinPath
        Me.UserTextPath = UserTextPath
        Language = Lang
    End Sub

    ''' <summary>
    ''' Returns up to Count predictions; CacheOn, UPOn and SemOn switch the extra sources, FilterASW
    ''' hides words already shown for the current word, and VocSize limits predictions to the most
    ''' probable words.
    ''' </summary>
    Public Function GetWordsforContext(ByVal Context As String, ByVal Count As Integer, ByVal CacheOn As Boolean, ByVal UPOn As Boolean, ByVal SemOn As Boolean, ByVal FilterASW As Boolean, ByVal VocSize As Integer) As String()

        If VocabSize <> VocSize Then
            VocabSize = VocSize
            InitializeFilter(VocabSize)
            OrigFilter = CType(Filter.Clone, Hashtable)
        End If
        Dim ContextandPredWord(0) As String
        ' As used here, element 0 is the partial word being typed, element 1 the last completed
        ' word, and the last element the context key compared with LastContext.
        ContextandPredWord = ParseContext(Context, MaxOrder)
        Dim CurrentWord As String = ContextandPredWord(0)
        ' Probabilities are only recomputed when the context changes; otherwise the previous
        ' Probs are reused.
        If LastContext <> ContextandPredWord(ContextandPredWord.Length - 1) Then 'If the context has changed
            LastContext = ContextandPredWord(ContextandPredWord.Length - 1)
            LastWord = ContextandPredWord(1)
            ' The word cache takes precedence; the semantic cache is used only when no word cache
            ' exists. The boosts are added after ProcessProbabilities, because it rebuilds Probs.
            If CacheOn And Not mCache Is Nothing Then
                mCache.AddToCache(LastWord, LanguageModel.GetID(LastWord))
                CacheFactor = mCache.GetFactor
                ProcessProbabilities(ContextandPredWord)
                ProcessCacheElems()
            ElseIf SemPredictionMode = 1 And SemOn = True Then
                mSemCache.AddToCache(LastWord, LanguageModel.GetID(LastWord), SemCacheNumNN, SemCacheMinCos)
                CacheFactor = 1 - mSemCache.GetLambdaCache
                ProcessProbabilities(ContextandPredWord)
                ProcessSemCacheElems()
            Else
                ProcessProbabilities(ContextandPredWord)
            End If

            ' IWGI runs after any cache boosts, so the geometric merge also covers cached words.
            If SemPredictionMode = 2 And SemOn = True Then
                mSemPredictor.ProcessProbabilities(LastWord, False)
                IntegrateSemProbsIWGI()
            End If

            ' User interpolation comes last, so Lambda_base scales everything added by the cache
            ' and semantic steps.
            If UPOn And (Not UPLocked) Then
                UP.ProcessProbabilities(ContextandPredWord)
                IntegrateUPprobs(Lambda_base, Lambda_user)
                UP.AddContext(Context)
            End If

        ElseIf LastWord = "." Then
            If SemPredictionMode = 1 Then
                CreateSemCache(SemCacheSize)
            ElseIf SemPredictionMode = 2 Then
                ResetContextVector()
            End If
        End If
        Dim PredWords() As String = GetWordList(Count, CurrentWord, Filter, -1)

        ' With an empty current word a new word is starting, so the filter is restored first. For
        ' example, words listed after typing "h" stay hidden for "he", but reappear at the next
        ' word.
        If FilterASW Then
            If CurrentWord = "" Then
                Filter = CType(OrigFilter.Clone, Hashtable)
                AddToFilter(PredWords)
            Else
                AddToFilter(PredWords)
            End If
        End If

        ' Typing the marker "[SemMode]" as the last word replaces the first prediction with a
        ' label for the active semantic mode, or "SP Off" when SemOn is false.
        If LastWord = "[SemMode]" Then
            If PredWords.Length > 0 Then
                Select Case SemPredictionMode
                    Case -1
                        PredWords(0) = "Files not found"
                    Case 0
                        PredWords(0) = "No SP loaded"
                    Case 1
                        PredWords(0) = "Sem. Cache"
                    Case 2
                        PredWords(0) = "IWGI"
                End Select
                If Not SemOn Then PredWords(0) = "SP Off"
            End If
        End If
        Return PredWords
    End Function
    ''' <summary>
    ''' Adds the cache weight once per container entry, so a word appearing twice in the cache gets
    ''' twice the boost; IDs not above zero are skipped.
    ''' </summary>
    Public Sub ProcessCacheElems()
        For Each CurrElem As Cache.CacheElem In mCache.Container
            If CurrElem.WordID > 0 Then
                Probs(CurrElem.WordID) += mCache.CFactor
                CheckSum += mCache.CFactor 'Include Lambda_cache
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads the Probs computed by the last prediction request; unknown or out-of-range IDs give 0.
    ''' </summary>
    Public Function GetProbforWord(ByVal item As String) As Single
        Dim WordID As Integer = LanguageModel.GetID(item)
        If WordID > 0 And WordID < Probs.Length Then Return Probs(WordID) Else Return 0
    End Function
    ''' <summary>
    ''' Appends each user word the base model lacks, with value -99, so it gets an ID at or above
    ''' OrigSize; Nothing entries and words already present are skipped.
    ''' </summary>
    Public Sub AddUserUnigrams(ByRef UserUnigrams() As String)
        For i As Integer = 0 To UserUnigrams.Length - 1
            If UserUnigrams(i) <> Nothing Then
                If LanguageModel.Unigrams.IndexOf(UserUnigrams(i)) < 0 Then
                    LanguageModel.Unigrams.Add(UserUnigrams(i), -99, False)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds both index maps from scratch; SW2UPLookup is keyed by base index and UP2SWLookup by
    ''' user index.
    ''' </summary>
    Public Sub CreateWordIDLookUp()
        UP2SWLookup = New Hashtable
        SW2UPLookup = New Hashtable
        For i As Integer = 0 To UP.LanguageModel.Unigrams.GetCount - 1
            Dim Uword As String = UP.LanguageModel.Unigrams.Item(i)
            Dim j As Integer = LanguageModel.Unigrams.IndexOf(Uword)
            UP2SWLookup.Add(i, j)
            SW2UPLookup.Add(j, i)
        Next
    End Sub
    Public Property SetLambda_base() As Single
        Get
            Return Lambda_base
        End Get
        Set(ByVal Value As Single)
            Lambda_base = Value
        End Set
    End Property

    Public Property SetLambda_user() As Single
        Get
            Return Lambda_user
        End Get
        Set(ByVal Value As Single)
            Lambda_user = Value
        End Set
    End Property
    ''' <summary>
    ''' Handles the UserPredictor's UnknownWord event by adding the word to the base vocabulary if
    ''' needed and remapping the user ID, so later IntegrateUPprobs calls can place its probability.
    ''' </summary>
    Public Sub InsertUnknownWord(ByVal Uword As String, ByVal UwordID As Integer) Handles UP.UnknownWord
        Dim i As Integer = LanguageModel.Unigrams.IndexOf(Uword)
        If i < 0 Then i = LanguageModel.Unigrams.Add(Uword, -99, False)
        If Not UP2SWLookup.ContainsKey(UwordID) Then
            UP2SWLookup.Add(UwordID, i)
            SW2UPLookup.Add(i, UwordID)
        Else
            UP2SWLookup.Remove(UwordID)
            UP2SWLookup.Add(UwordID, i)
            SW2UPLookup.Remove(i)
            SW2UPLookup.Add(i, UwordID)
        End If
    End Sub

    ''' <summary>
    ''' Linear interpolation: P = LambdaBase*Pbase + LambdaUser*Puser. For example, with weights
    ''' 0.99 and 0.01, base 0.2 and user 0.5 give 0.198 + 0.005 = 0.203.
    ''' </summary>
    Public Sub IntegrateUPprobs(ByVal LambdaBase As Single, ByVal LambdaUser As Single)
        Dim UPWord As String
        Dim SWID As Integer
        Dim ProbSum As Single = 0.0 'For Testing
        ' This updates the Lambda fields, but the loops below use the parameters passed in, so
        ' recalculated weights take effect on the next call.
        If DoCalcLambdas Then CalcLambdas(LastWord, Lambda_base, Lambda_user)

        For i As Integer = 0 To LanguageModel.Unigrams.GetCount - 1
            UPWord = LanguageModel.Unigrams(i)
            Probs(i) = (LambdaBase * Probs(i))
            ProbSum += Probs(i)
        Next
        '-----------------------------------------------------------------
        For i As Integer = 0 To UP.LanguageModel.Unigrams.GetCount - 1
            SWID = CType(UP2SWLookup.Item(i), Integer)
            ' User words with no base index (-1) are skipped; their probability mass is dropped.
            If SWID >= 0 Then
                Probs(SWID) = Probs(SWID) + LambdaUser * UP.Probs(i)
                ProbSum += LambdaUser * UP.Probs(i)
            End If
        Next
    End Sub
    Public Sub SaveUP()
        If Not UP Is Nothing Then
            UP.Save()
        End If
    End Sub
    ''' <summary>
    ''' Empties the user predictor and reloads the base model from file, which discards the appended
    ''' user words and resets OrigSize. The confirmation message is German for "de" and French
    ''' otherwise.
    ''' </summary>
    Public Sub ResetUP()
        If Not UP Is Nothing Then
            UP.Virginize()
            LanguageModel = New LM(LMBinFile)
            InitMaxOrder = LanguageModel.GetMaxOrder
            MaxOrder = InitMaxOrder
            UP2SWLookup = New Hashtable
            SW2UPLookup = New Hashtable
            mCache = New Cache(CacheSize, StoplistFile) 'Create cache
            OrigSize = LanguageModel.Unigrams.GetCount 'Keep track of original vocabulary size

            If Language = "de" Then
                MsgBox("Die dynamische Vorhersage wurde zurückgesetzt.")
            Else
                MsgBox("Le prédicteur dynamique a été vidé.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' The user weight is the ratio of user to base vocabulary size, clamped to [0.0001, 0.5]. For
    ''' example, 200 user words against 50,000 base entries gives 0.004 user and 0.996 base.
    ''' </summary>
    Public Sub CalcLambdas(ByVal LastWord As String, ByRef Lambda_base As Single, ByRef Lambda_user As Single)
        Dim LMUnigrams As Integer = LanguageModel.Unigrams.GetCount
        Dim LMUserUnigrams As Integer = UP.LanguageModel.Unigrams.GetCount
        Lambda_user = LMUserUnigrams / LMUnigrams
        If Lambda_user > 0.5 Then 'This should rather not happen in real life
            Lambda_user = 0.5
        End If
        If Lambda_user < 0.0001 Then
            Lambda_user = 0.0001
        End If
        Lambda_base = 1 - Lambda_user
    End Sub
    ''' <summary>
    ''' Rebuilds everything in dependency order: reload base, recalculate user model, re-append user
    ''' words, then remap. UPLocked keeps prediction from using the half-built maps.
    ''' </summary>
    Public Sub RecalcUP()
        UPLocked = True
        LanguageModel = New LM(LMBinFile)
        InitMaxOrder = LanguageModel.GetMaxOrder
        MaxOrder = InitMaxOrder
        UP2SWLookup = New Hashtable
        SW2UPLookup = New Hashtable
        mCache = New Cache(CacheSize, StoplistFile) 'Create cache
        OrigSize = LanguageModel.Unigrams.GetCount 'Keep track of original vocabulary size

        Me.UP.RecalculateUP()
        AddUserUnigrams(UP.LanguageModel.Unigrams.Items)
        CreateWordIDLookUp()
        MsgBox("Thread ReloadUP completed. Me.OrigSize is " & OrigSize)
        UPLocked = False
    End Sub
    ''' <summary>
    ''' Hides appended user words seen fewer than MinFreq times, in both Filter and OrigFilter so a
    ''' filter restore keeps them hidden. With MinFreq 3, a word used twice is not predicted.
    ''' </summary>
    Public Sub AddUPVocToFilter(ByVal MinFreq As Integer)
        Dim SWID, UPID, UPFreq As Integer
        If LanguageModel.Unigrams.mCount > OrigSize Then
            For i As Integer = OrigSize To LanguageModel.Unigrams.mCount - 1
                UPID = CType(SW2UPLookup.Item(i), Integer)
                UPFreq = UP.GetFreqbyID(UPID)
                If UPFreq < MinFreq Then
                    If Not Filter.ContainsKey(i) Then
                        Filter.Add(i, 1)
                        OrigFilter.Add(i, 1)
                    End If
                End If
            Next
        End If
    End Sub

    Public Property UPisOn() As Boolean
        Get
            Return UPOn
        End Get
        Set(ByVal Value As Boolean)
            UPOn = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns user words whose base ID is below neither OrigSize nor zero, that is, only words
    ''' absent from the loaded base model. With none, the result is a one-element array holding
    ''' Nothing.
    ''' </summary>
    Public Function GetUserVocabulary() As String()
        Dim Counter As Integer = 0
        Dim UserVocab(), StoreWord() As String
        Dim StoreID As Integer
        ReDim StoreWord(0)
        UserVocab = UP.GetUserVocab
        For i As Integer = 0 To UserVocab.Length - 1
            StoreID = LanguageModel.Unigrams.IndexOf(UserVocab(i))
            If StoreID < OrigSize Then Continue For
            ReDim Preserve StoreWord(Counter)
            StoreWord(Counter) = UserVocab(i)
            Counter += 1
        Next
        Return StoreWord
    End Function
    ''' <summary>
    ''' Opens the user dictionary dialog modally with this predictor, so the call blocks until it
    ''' closes.
    ''' </summary>
    Public Sub StartUVM()
        Dim UserVocMan As New UserDic(Me)
        UserVocMan.Focus()
        UserVocMan.ShowDialog()
    End Sub
    ''' <summary>
    ''' Builds the filter in three stages: sentence markers and punctuation, rare user words
    ''' (frequency below 3), then everything outside the VocabSize most probable words when
    ''' VocabSize is positive.
    ''' </summary>
    Private Sub InitializeFilter(ByVal VocabSize As Integer)
        Dim StringsToFilter() As String = {"<s>", "</s>", "<UNKNOWN>", "<NUMBER>", ",", ".", ";", ":", "!", "?", "-", " ", "(", ")", "%"}
        Filter = New Hashtable
        OrigFilter = New Hashtable
        For i As Integer = 0 To StringsToFilter.Length - 1
            If Not Filter.ContainsKey(LanguageModel.GetID(StringsToFilter(i))) Then Filter.Add(LanguageModel.GetID(StringsToFilter(i)), 1)
        Next
        AddUPVocToFilter(3)
        If VocabSize > 0 Then LimitVocab(VocabSize)
    End Sub
    Public Sub AddToFilter(ByRef PredWords() As String)
        For i As Integer = 0 To PredWords.Length - 1
            If Not Filter.ContainsKey(LanguageModel.GetID(PredWords(i))) Then Filter.Add(LanguageModel.GetID(PredWords(i)), 1)
        Next
    End Sub
    ''' <summary>
    ''' Scores words for a blank order-1 context, so this ranking is the unigram ranking. Because
    ''' arrays are reference types, QuickSort reorders Probs itself together with the IDs, ascending
    ''' by probability.
    ''' </summary>
    Friend Function GetIDsSortedByProb() As Integer()
        Dim ContextandPredWord() As String
        ContextandPredWord = ParseContext(" ", 1)
        ProcessProbabilities(ContextandPredWord)
        Dim IDssortedbyProb(Probs.Length - 1) As Integer
        For i As Integer = 0 To IDssortedbyProb.Length - 1
            IDssortedbyProb(i) = i
        Next
        QuickSort(Probs, IDssortedbyProb, 0, IDssortedbyProb.Length - 1)
        Return IDssortedbyProb
    End Function
    ''' <summary>
    ''' Walks the ascending ID list backwards, so the most probable word comes first.
    ''' </summary>
    Friend Function GetSortedWords() As String()
        Dim IDssortedbyProb() As Integer
        Dim SortedUnigrams() As String
        Dim Index As Integer = 0
        IDssortedbyProb = GetIDsSortedByProb()
        ReDim SortedUnigrams(IDssortedbyProb.Length - 1)
        For i As Integer = IDssortedbyProb.Length - 1 To 0 Step -1

            SortedUnigrams(Index) = LanguageModel.Unigrams.Item(IDssortedbyProb(i))
            Index += 1
        Next
        Return SortedUnigrams
    End Function
    ''' <summary>
    ''' Filters the lowest-probability IDs. With 1000 IDs and VocabSize 800, StopFilterindex is 200
    ''' and indices 0 through 200 are filtered, leaving 799 words.
    ''' </summary>
    Friend Sub LimitVocab(ByVal VocabSize As Integer)
        Dim Index As Integer = 0
        Dim StopFilterindex As Integer
        Dim IDssortedbyProb() As Integer = GetIDsSortedByProb()
        If IDssortedbyProb.Length < VocabSize Then Exit Sub
        StopFilterindex = IDssortedbyProb.Length - VocabSize
        For Index = 0 To StopFilterindex
            If Not Filter.ContainsKey(IDssortedbyProb(Index)) Then Filter.Add(IDssortedbyProb(Index), 1)
        Next
    End Sub
    ''' <summary>
    ''' Hoare-style quicksort around the middle value, ascending. Each swap moves the key and its
    ''' index together so IndicesToSort stays aligned; the shorter side is recursed first.
    ''' </summary>
    Private Sub QuickSort(ByVal ArrayToSort() As Single, ByRef IndicesToSort() As Integer, ByVal Low As Long, ByVal High As Long)
        Dim i As Long
        Dim j As Long
        Dim x, y As Single
        Dim z As Integer
        If Low > High Then Exit Sub
        i = (Low + High) \ 2
        x = ArrayToSort(CType(i, Int32))
        i = Low
        j = High

        Do
            While ArrayToSort(CType(i, Int32)) < x
                i = i + 1
            End While

            While ArrayToSort(CType(j, Int32)) > x
                j = j - 1
            End While
            If i <= j Then

                y = ArrayToSort(CType(j, Int32))
                z = IndicesToSort(CType(j, Int32))

                ArrayToSort(CType(j, Int32)) = ArrayToSort(CType(i, Int32))
                IndicesToSort(CType(j, Int32)) = IndicesToSort(CType(i, Int32))

                ArrayToSort(CType(i, Int32)) = y
                IndicesToSort(CType(i, Int32)) = z

                i = i + 1
                j = j - 1
            End If
        Loop While i <= j

        If j - Low < High - i Then
            QuickSort(ArrayToSort, IndicesToSort, Low, j)
            QuickSort(ArrayToSort, IndicesToSort, i, High)
        Else
            QuickSort(ArrayToSort, IndicesToSort, i, High)
            QuickSort(ArrayToSort, IndicesToSort, Low, j)
        End If
    End Sub
    ''' <summary>
    ''' Returns the semantic mode: -1 if the model files fail to load. Otherwise a faster machine
    ''' run of Benchmark (below 250 ms) gets IWGI (mode 2, or 0 if the lambda file fails), below 500
    ''' ms gets the semantic cache (mode 1), and anything slower gets none (0).
    ''' </summary>
    Private Function LoadSemPredictor(ByVal SibySemMatrixPath As String, ByVal SibySemWordsPath As String, ByVal SibySemLambdasPath As String) As Integer
        Dim SemmodePerf As Integer = 0
        Try
            mSemPredictor = New SemPredictor(SibySemMatrixPath, SibySemWordsPath)
            CreateSem2SWLookUp()
            mSemPredictor.InitSem2SW(Sem2SWLookup)
            CreateSW2SemLookup()
            SemmodePerf = 1
        Catch ex As Exception
            SemmodePerf = -1
            Return SemmodePerf
        End Try
        Dim BenchTime As Integer = Benchmark()
        If BenchTime < 250 Then
            Try
                LoadSemLambdas(SibySemLambdasPath)
                SemmodePerf = 2
            Catch e As Exception
                SemmodePerf = 0
            End Try
        ElseIf BenchTime < 500 Then
            CreateSemCache(SemCacheSize)
            SemmodePerf = 1
        Else
            SemmodePerf = 0
        End If
        Return SemmodePerf
    End Function
    ''' <summary>
    ''' Sized from the semantic vocabulary, so it must be rebuilt if either vocabulary changes.
    ''' </summary>
    Public Sub CreateSem2SWLookUp()
        Dim VocSize As Integer
        VocSize = mSemPredictor.LanguageModel.Unigrams.GetCount
        ReDim Sem2SWLookup(VocSize - 1) 'Initialisation needed depending on the dimensions in the SemPredictor
        For i As Integer = 0 To VocSize - 1
            Dim SWord As String = mSemPredictor.LanguageModel.Unigrams.Item(i)
            Dim j As Integer = LanguageModel.Unigrams.IndexOf(SWord)
            Sem2SWLookup(i) = j
        Next
    End Sub
    ''' <summary>
    ''' Covers only the base vocabulary as it is at this moment; words appended later fall outside
    ''' the array.
    ''' </summary>
    Public Sub CreateSW2SemLookup()
        Dim VocSize As Integer
        VocSize = LanguageModel.Unigrams.GetCount
        ReDim SW2SemLookup(VocSize - 1) 'Initialisation needed depending on the dimensions in the SemPredictor
        For i As Integer = 0 To VocSize - 1
            Dim SWord As String = LanguageModel.Unigrams.Item(i)
            Dim j As Integer = mSemPredictor.LanguageModel.Unigrams.IndexOf(SWord)
            SW2SemLookup(i) = j
        Next
    End Sub
    ''' <summary>
    ''' Also replaces the shared CacheSize, affecting later word caches.
    ''' </summary>
    Public Sub CreateSemCache(ByVal CSize As Integer)
        CacheSize = CSize
        mSemCache = New SemCache(CacheSize, mSemPredictor, LanguageModel.Unigrams)
    End Sub
    ''' <summary>
    ''' CachePosition counts down from the last index, so the first container element gets the
    ''' highest position in CalcDecayFactor. Each boost is Prob * decay * MaxProb.
    ''' </summary>
    Public Sub ProcessSemCacheElems()
        Dim CachePosition As Integer = mSemCache.Container.Count - 1
        Dim ProbIncrease As Single
        For Each CurrElem As SemCache.CacheElem In mSemCache.Container
            If CurrElem.WordID > 0 Then
                If SW2SemLookup(CurrElem.WordID) >= 0 And CurrElem.Prob < 1 Then
                    ProbIncrease = CurrElem.Prob * mSemCache.CalcDecayFactor(CachePosition) * mSemCache.MaxProb
                Else
                    ProbIncrease = CurrElem.Prob * mSemCache.CalcDecayFactor(CachePosition) * mSemCache.MaxProb
                End If
                Probs(CurrElem.WordID) += ProbIncrease
                CheckSum += ProbIncrease 'Include Lambda_cache
            End If
            CachePosition -= 1
        Next
    End Sub
    ''' <summary>
    ''' Weighted geometric mean per word: P = Pbase^(1-λ) * Psem^λ. For example, with λ 0.5, base
    ''' 0.04 and semantic 0.01 give sqrt(0.0004) = 0.02. Words with no semantic index normally keep
    ''' their base probability.
    ''' </summary>
    Public Sub IntegrateSemProbsIWGI()
        Dim Lambda, OneminusLambda As Single
        Dim SWID As Integer
        Dim ProbSum As Single = 0.0
        For i As Integer = 0 To LanguageModel.Unigrams.GetCount - 1
            If i < SW2SemLookup.Length Then
                SWID = SW2SemLookup(i)
            Else
                SWID = -1
            End If
            If SWID >= 0 Then
                Lambda = SemLambdas(SWID)
                OneminusLambda = (1 - Lambda)
                Probs(i) = Math.Pow(Probs(i), OneminusLambda) * Math.Pow(mSemPredictor.Probs(SWID), Lambda)
            ElseIf OneminusLambda = 0 Then
                Probs(i) = 0
            End If
            ProbSum += Probs(i)
        Next
        CheckSum = 0
    End Sub
    ''' <summary>
    ''' Times about twenty million multiply-add steps and returns the elapsed milliseconds, capped
    ''' at Integer.MaxValue; LoadSemPredictor compares the result against its 250 and 500 ms limits.
    ''' </summary>
    Private Function Benchmark() As Integer
        Dim T2 As Long = 20000000
        Dim mynumber As Single = 1.40000000001
        Dim mynumber2 As Single
        Dim myfactor As Single = 3.2
        Dim time1, time2 As Date
        time1 = Date.Now
        For i As Long = 0 To T2
            mynumber2 = mynumber * myfactor
            mynumber += 1
        Next
        time2 = Date.Now
        Dim myspan As TimeSpan = time2.Subtract(time1)
        Return CInt(Math.Min(myspan.TotalMilliseconds, Integer.MaxValue))
    End Function
    ''' <summary>
    ''' Reads one lambda per line in semantic vocabulary order and clamps it to [0, 0.5], so "0.8"
    ''' becomes 0.5 and "-0.1" becomes 0. A non-numeric line or extra lines throw, which
    ''' LoadSemPredictor turns into mode 0.
    ''' </summary>
    Public Sub LoadSemLambdas(ByVal Filename As String)
        Dim i As Integer = 0
        Dim Lambda As Single
        Dim ReadLine As String
        Dim ConstMin As Single = 0.0
        Dim ConstMax As Single = 0.5
        ReDim SemLambdas(mSemPredictor.LanguageModel.Unigrams.GetCount - 1)
        Using MyStreamReader As New System.IO.StreamReader(Filename)
            Do While MyStreamReader.Peek <> -1
                ReadLine = MyStreamReader.ReadLine
                Lambda = CSng(ReadLine)
                Lambda -= ConstMin
                If Lambda < 0 Then Lambda = 0
                If Lambda > ConstMax Then Lambda = ConstMax
                If Lambda > 1 Then Lambda = 1
                SemLambdas(i) = Lambda
                i += 1
            Loop
        End Using
    End Sub
    Public Sub ResetContextVector()
        mSemPredictor.ResetContextVector()
    End Sub
    ''' <summary>
    ''' Rebuilds the semantic cache empty at the current CacheSize.
    ''' </summary>
    Public Sub ResetSemCache()
        CreateSemCache(CacheSize)
    End Sub
End Class
