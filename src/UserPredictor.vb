Partial Friend Class UserPredictor
    Inherits Predictor

#Region "Local variables"

    Friend UTM As UserTextManager
    Friend LanguageModel As FreqLM

    Private OrigSize As Integer
    Private mLastAdded As String

    Private UPFilename As String
    Private CurrentText As String

    Private MinFreq As Integer = 3
#End Region

#Region "Local Events"

    Public Event UnknownWord(ByVal Uword As String, ByVal UwordID As Integer)

#End Region

#Region "Constructor"
    Public Sub New(ByVal LMBinPath As String, ByVal UserTextPath As String)
        LanguageModel = New FreqLM(LMBinPath, False)
        ' "." works as a sentence-start marker. The first word passed to AddContext is learned
        ' unless it is "." itself.
        LastWord = "."
        UTM = New UserTextManager(UserTextPath)
        UPFilename = LMBinPath
        Me.UserTextPath = UserTextPath
    End Sub

#End Region

#Region "Save"
    Public Sub Save()
        Try
            ' The model is saved before the user text, so if SaveBin throws, UTM.Save is skipped
            ' as well.
            LanguageModel.SaveBin(Me.UPFilename)
            UTM.Save()
        Catch e As Exception
            MsgBox("Could not save data of user predictor! at path " + UPFilename)
        End Try
    End Sub
#End Region

    Public Sub AddUnigram(ByVal Word As String)
        Dim Freq As Integer
        Dim WordID As Integer
        ' Words rejected by GoodWord never enter the vocabulary and never raise UnknownWord.
        If GoodWord(Word) Then
            WordID = LanguageModel.Unigrams.IndexOf(Word)
            If WordID < 0 Then
                Freq = 1
                WordID = LanguageModel.Unigrams.Add(Word, Freq, False)
                ' Raised only for words that are new, and it carries the id just assigned.
                RaiseEvent UnknownWord(Word, WordID)
            Else
                LanguageModel.Unigrams.Add(Word, 1, False)
            End If
        End If
    End Sub

    Public Function GoodWord(ByVal Word As String) As Boolean
        'Determines wether a word is a possible password or not (in which cases
        'it wouldn't be added to the vocabulary. Of course, this method can be
        'expanded to filter any other kind of "wrong" words that should not be added
        Dim MinLength As Integer = 1
        Dim MaxLength As Integer = 20
        Dim GoodW As Boolean = False
        ' Accepts only the listed letters and the hyphen. For example, "Straße" and "e-mail" pass,
        ' and "abc1" fails. The + quantifier also rejects the empty string.
        GoodW = System.Text.RegularExpressions.Regex.IsMatch(Word, "^[a-zA-ZäöüÄÖÜßéèÉÈàÀêçôÔêÊîÎùÙ-]+$")
        If Word.Length < MinLength Then GoodW = False
        If Word.Length > MaxLength Then GoodW = False
        ' These checks force the result to false on their own, independent of the letter pattern
        ' above.
        If System.Text.RegularExpressions.Regex.IsMatch(Word, "[0-9]") Then GoodW = False
        If System.Text.RegularExpressions.Regex.IsMatch(Word, "<NUMBER>") Then GoodW = False
        If System.Text.RegularExpressions.Regex.IsMatch(Word, "\s") Then GoodW = False

        Return GoodW

    End Function

    Public Sub AddBigram(ByVal Context As String)
        LanguageModel.AddNgram(Context, 2)
    End Sub

    Public Sub AddTrigram(ByVal Context As String)
        LanguageModel.AddNgram(Context, 3)
    End Sub

    Public Sub AddContext(ByVal Context As String)
        ' From the cases below: cTokens(1) is the word to learn, cTokens(2) is its bigram and
        ' cTokens(3) its trigram. At least two tokens are required.
        Dim cTokens() As String = ParseContext(Context, 4)
        Dim BiGram As String
        Dim TriGram As String

        'Split the context in its components so we can add it bit by bit to the
        'Lanquage Model
        'Contexts only get added if the current and previous words are different.
        'Otherwise, the context doesn't give us usefull information. It really
        'divides the algorithm in two - non repetitive contexts are actually
        'learned, repetitive ones are simply used at cache ones.

        If LastWord <> cTokens(1) Then
            ' This counts the n-gram entries that follow the word. More than two adds no n-grams,
            ' but the word is still recorded as text.
            Select Case cTokens.Length - 2
                Case 0 'this means we have only one word in our context (the one to be added)
                    AddUnigram(cTokens(1))
                Case 1
                    AddUnigram(cTokens(1))
                    BiGram = cTokens(2)
                    AddBigram(BiGram)
                Case 2
                    AddUnigram(cTokens(1))
                    BiGram = cTokens(2)
                    AddBigram(BiGram)
                    TriGram = cTokens(3)
                    AddTrigram(TriGram)
            End Select

            UTM.AddText(cTokens(1))
        End If
        ' LastWord is updated even for repeats, so a run like "the the the" is learned only once.
        LastWord = cTokens(1)

    End Sub

    Public Sub ProcessProbabilities(ByVal Contexts() As String)
        Dim uLMTrigramFreq As Integer
        Dim uLMTrigramPrefFreqSum As Integer
        Dim uLMTriProb As Single
        Dim uLMBigramID As Integer
        Dim uSumOfProbs As Single

        Dim UnigramIDs() As Integer = Nothing
        Dim UnigramFreqs() As Integer = Nothing
        Dim LexFreqs() As Integer
        Dim TrigramIDs() As Integer
        Dim TrigramFreqs() As Integer
        Dim TrigramsSum As Integer
        Dim UnigramsSum As Integer
        Dim UnigramsNr As Integer
        Dim uBigramsPrefFreqSum As Integer
        Dim uShrinkingFact As Single
        Dim uBigramFreq As Integer

        Dim TrigramsNr As Integer
        Dim BiPref As Integer
        Dim TriPref As Integer
        Dim Vi As Integer

        Dim uLMUniProb As Single

        Dim mProbs() As Single

        ' Contexts(1) is the bigram prefix and Contexts(2) the trigram prefix. A negative id means
        ' that level is skipped.
        If Contexts.Length > 1 Then
            BiPref = LanguageModel.Bigrams.Item(Contexts(1))
        Else
            BiPref = -1
        End If
        If Contexts.Length > 2 Then
            TriPref = LanguageModel.Trigrams.Item(Contexts(2))
        Else
            TriPref = -1
        End If

        ReDim mProbs(LanguageModel.Unigrams.GetCount - 1)
        LexFreqs = LanguageModel.Unigrams.mFrequencies
        UnigramsSum = LanguageModel.Unigrams.mFrequenciesSum
        Dim BigramFreq As Integer
        Dim TrigramFreq As Integer
        If BiPref >= 0 Then
            UnigramIDs = LanguageModel.Bigrams.GetIDs(BiPref)
            UnigramFreqs = LanguageModel.Bigrams.GetFreqs(BiPref)
            uBigramsPrefFreqSum = LanguageModel.Bigrams.GetSuffixFreqSum(BiPref)
            UnigramsNr = UnigramIDs.Length
        End If
        'uShrinkingFact: We start at 1.
        '               For Unigrams: It will be the shrinking factor that all further bigram models will multiply
        '               For Bigrams: If a new Unigram Model has been added, the shrinking factor will be again the
        '                  current shrinking factor times the new one. That way, all the unigrams not seen in 1,
        '                  2 or more trigrams will have the cumulative shrinking factor
        '               For trigrams: the same thing happens above
        uShrinkingFact = 1
        'The absolute discount will always be 0.5
        uLMTriProb = 0.5
        If TriPref >= 0 Then
            TrigramIDs = LanguageModel.Trigrams.GetIDs(TriPref)
            TrigramFreqs = LanguageModel.Trigrams.GetFreqs(TriPref)
            TrigramsSum = LanguageModel.Trigrams.GetSuffixFreqSum(TriPref)
            TrigramsNr = TrigramIDs.Length
            For T As Integer = 0 To TrigramsNr - 1
                Vi = TrigramIDs(T)
                TrigramFreq = TrigramFreqs(T)
                uLMTrigramFreq = TrigramFreq
                uLMTrigramPrefFreqSum = TrigramsSum
                ' Absolute discounting: each seen suffix gets (freq - 0.5) / sum. For suffix
                ' frequencies 3 and 1 (sum 4) this gives 0.625 and 0.125.
                uLMTriProb = CType(uShrinkingFact * (uLMTrigramFreq / uLMTrigramPrefFreqSum - 0.5 / uLMTrigramPrefFreqSum), Single)
                mProbs(Vi) = uLMTriProb
                uSumOfProbs += uLMTriProb

                ' Words that already have a probability are removed from the unigram and bigram
                ' totals, so lower levels share only what is left.
                UnigramsSum -= LexFreqs(Vi)

                uLMBigramID = Array.IndexOf(UnigramIDs, Vi)
                uBigramFreq = UnigramFreqs(uLMBigramID)
                uBigramsPrefFreqSum -= uBigramFreq


                UnigramsNr -= 1
            Next
            ' This is the probability mass held back for unseen words. In the example, 0.5 * 2 / 4
            ' = 0.25, which equals 1 - 0.625 - 0.125.
            uShrinkingFact = 0.5 * TrigramsNr / TrigramsSum
        End If

        If BiPref >= 0 AndAlso UnigramsNr > 0 Then
            For B As Integer = 0 To UnigramIDs.Length - 1
                Vi = UnigramIDs(B)
                ' 0.0 means no higher level has set this word yet, so trigram-seen words keep
                ' their trigram probability.
                If mProbs(Vi) = 0.0 Then
                    uBigramFreq = UnigramFreqs(B)
                    uLMTriProb = CType(uShrinkingFact * (uBigramFreq / uBigramsPrefFreqSum - 0.5 / uBigramsPrefFreqSum), Single)
                    mProbs(Vi) = uLMTriProb
                    uSumOfProbs += uLMTriProb

                    UnigramsSum -= LexFreqs(Vi)
                End If
            Next

            ' The leftover mass is multiplied in, so unigrams receive what is left after both the
            ' trigram and the bigram level.
            uShrinkingFact *= CType(0.5 * UnigramsNr / uBigramsPrefFreqSum, Single)
        End If
        'uLMUniProb: If we get to this point and we know that there are new words not having
        '            been seen as trigrams or as bigrams. So, Unigrams that are not already used
        '            have a common probability of 1/(Size of the lexicon) multiplied by the shrinking
        '            factor so far
        For Vi = 0 To LanguageModel.Unigrams.GetCount - 1
            If mProbs(Vi) = Nothing Then
                ' Remaining words share the leftover mass in proportion to their lexicon
                ' frequency, over the frequencies of the words not yet covered.
                uLMUniProb = CType(uShrinkingFact * Me.LanguageModel.Unigrams.mFrequencies(Vi) / UnigramsSum, Single)
                mProbs(Vi) = uLMUniProb
                uSumOfProbs += uLMUniProb
            End If
        Next
        If LanguageModel.Unigrams.GetCount > 0 Then
            Me.Probs = mProbs
        Else
            ' With an empty lexicon, Probs still gets a single slot.
            ReDim Me.Probs(0)
        End If
    End Sub


    Default Public ReadOnly Property GetFreqbyWord(ByVal Word As String) As Integer
        Get
            Return LanguageModel.Unigrams(LanguageModel.Unigrams.IndexOf(Word))
        End Get
    End Property

    Public ReadOnly Property GetFreqbyID(ByVal ID As Integer) As Integer
        Get
            Return LanguageModel.Unigrams(ID)
        End Get
    End Property


    Public Function GetProbforWord(ByVal PredWord As String) As Single
        Dim PredID As Integer = LanguageModel.Unigrams.IndexOf(PredWord)
        Dim UserProb As Single
        If PredID > -1 Then
            ' Probs is indexed by unigram id as of the last ProcessProbabilities call, so that
            ' call must follow any growth of the vocabulary.
            UserProb = Probs(PredID)
        Else
            UserProb = 0
        End If
        Return UserProb
    End Function

    Public Function GetUserVocab() As String()
        Dim i As Integer
        Dim UsVocab(LanguageModel.Unigrams.GetCount - 1) As String
        For i = 0 To LanguageModel.Unigrams.GetCount - 1
            UsVocab(i) = LanguageModel.Unigrams.Item(i)
        Next
        Return UsVocab
    End Function

#Region "Learn"
    Public Sub Learn(ByVal UserText As String)
        Dim Text As String = UserText
        Dim Context As String
        ' Only the first character of NewLine is used as the separator. Any leftover line-feed is
        ' turned into a space and trimmed by FilterLine.
        Dim LastLine() As String = Text.Split(New Char() {Environment.NewLine})
        For Each Line As String In LastLine
            If Line <> "" Then
                'Get an index for every word in the text
                Dim Wp2 As String
                Dim Wp1 As String
                Wp1 = ""
                ' Both previous words are cleared per line, so bigrams and trigrams never span two
                ' lines.
                Wp2 = ""

                Line = UTM.FilterLine(Line)
                For Each Word As String In Line.Split(" ")
                    If Word <> "" Then
                        AddUnigram(Word)
                    End If
                    If Wp1 <> "" And Word <> "" Then
                        Context = Wp1 + " " + Word
                        AddBigram(Context)
                    End If
                    If Wp2 <> "" And Wp1 <> "" And Word <> "" Then
                        Context = Wp2 + " " + Wp1 + " " + Word
                        AddTrigram(Context)
                    End If
                    Wp2 = Wp1
                    Wp1 = Word
                Next
            End If
        Next

    End Sub
#End Region

#Region "Recalculate & Virginize"
    Public Sub RecalculateUP()
        LanguageModel = New FreqLM(UPFilename, True)
        ' Learns from UTM.UserText as it stands. That text includes the file contents only after
        ' UTM.Load has run.
        Learn(UTM.UserText)
        LanguageModel.SaveBin(Me.UPFilename)
    End Sub
    Private UserTextPath As String

    Public Sub Virginize()
        LanguageModel = New FreqLM(UPFilename, True)
        LanguageModel.SaveBin(Me.UPFilename)
        ' Truncates the user text file, so the reset model and the stored text start empty
        ' together.
        UTM.DelUserText(Me.UserTextPath)
    End Sub

#End Region

End Class
