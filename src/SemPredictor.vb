''' <summary>
''' Makes SibySem's word vectors act as a Predictor: each processing call feeds the last word into
''' SibySem's context and scores every vector row by its dot product with that context, writing the
''' results into the inherited Probs array. ProcessProbabilities sharpens the scores and normalizes
''' them into a distribution, while ProcessCosines keeps the clipped raw scores. InitSem2SW must run
''' first, because both processing methods read Sem2SWLookup for every row and skip rows whose entry
''' is negative. CalcDensityforWord and GetBestProbSum rank through inherited methods, so they see
''' whatever the last processing call left in Probs.
''' </summary>
Class SemPredictor
    Inherits Predictor
    Private SemObject As SibySem
    Private Words() As String
    Private Filter() As Integer
    Private numVecs As Integer

    Private Sumprobs As Single
    Private MinCos As Single
    Private Densities() As Single
    Friend ContrastFactor As Integer = 4
    ''' <summary>
    ''' Indexed by vector row; a negative entry excludes that row, which then gets a probability of
    ''' 0.
    ''' </summary>
    Friend Sem2SWLookup() As Integer

    Sub New(ByVal SibySemMatrixPath As String, ByVal SibySemWordsPath As String)
        SemObject = New SibySem(SibySemMatrixPath, SibySemWordsPath)
        numVecs = SemObject.GetNumVecsLoaded
        LanguageModel = New LM(1, SemObject.GetNumVecsLoaded, 0, 0, 0, 0)
        ReDim Probs(SemObject.GetNumVecsLoaded)
        LanguageModel.Unigrams = New ProbLex(SemObject.GetWords, Probs, Nothing, Nothing)
        ' InitializeFilter looks words up through LanguageModel, so it must run after the model is
        ' built.
        Filter = InitializeFilter()
        ReDim Probs(numVecs - 1)
        MaxOrder = 2
    End Sub
    ''' <summary>
    ''' Keeps the caller's array itself rather than a copy, so later changes by the caller take
    ''' effect here too.
    ''' </summary>
    Public Sub InitSem2SW(ByRef WordIDLookup() As Integer)
        Sem2SWLookup = WordIDLookup
    End Sub

    ''' <summary>
    ''' Updates the context with LastWord, then clips each included row's score at 0, raises it to
    ''' ContrastFactor and divides by the total, so included rows sum to 1. Example: scores 0.5 and
    ''' 0.9 become 0.0625 and 0.6561, with a total of 0.7186, giving about 0.087 and 0.913.
    ''' </summary>
    Public Sub ProcessProbabilities(ByVal LastWord As String, ByVal NewContext As Boolean)
        Dim i, idx As Integer
        Dim Densities(numVecs) As Integer
        idx = 0
        Sumprobs = 0.0
        CheckSum = 0.0
        MinCos = 0.0
        ' With NewContext set, the context restarts from this word alone; otherwise it is rebuilt
        ' from the cached recent words.
        SemObject.AddWord(LastWord, LanguageModel.Unigrams.IndexOf(LastWord), NewContext)
        For i = 0 To numVecs - 1

            If Sem2SWLookup(i) >= 0 Then
                Probs(i) = SemObject.CalcProb(i)
                ' Negative scores are cut to 0 before the power, since an even factor would turn
                ' them positive.
                If Probs(i) < 0 Then
                    Probs(i) = 0.0
                End If
                ' Raising to ContrastFactor sharpens differences: with 4, scores 0.5 and 0.9
                ' become 0.0625 and 0.6561.
                Probs(i) = Math.Pow(Probs(i), ContrastFactor)
                Sumprobs += Probs(i)
                If Probs(i) < MinCos Then
                    MinCos = Probs(i)
                End If
                idx += 1  'for sumprob mean calculation
            End If
        Next i
        ' Excluded rows are set to 0 explicitly, so no score from an earlier call stays in Probs.
        If Sumprobs > 0.0 Then
            For i = 0 To numVecs - 1
                If Sem2SWLookup(i) >= 0 Then
                    Probs(i) -= MinCos
                    Probs(i) /= Sumprobs
                Else
                    Probs(i) = 0.0
                End If
                CheckSum += Probs(i)
            Next i
        Else 'happens, e. g. if context vector deallocated 
            For i = 0 To numVecs - 1
                ' The fallback shares 1 evenly among the included entries; excluded ones get 0.
                If Sem2SWLookup(i) >= 0 Then Probs(i) = 1 / idx Else Probs(i) = 0.0
                CheckSum += Probs(i)
            Next i
        End If
        If Math.Abs(CheckSum - 1) > 0.01 Then
        End If
    End Sub
    ''' <summary>
    ''' Same context update as ProcessProbabilities, but Probs is replaced by a fresh array of
    ''' clipped scores with no power or normalization. Excluded rows stay 0 because the new array
    ''' starts zeroed, and Sumprobs stays 0.
    ''' </summary>
    Public Sub ProcessCosines(ByVal LastWord As String, ByVal NewContext As Boolean)
        Dim Costhetas() As Single
        Dim i As Integer
        Dim idx As Integer = 0
        Sumprobs = 0.0
        CheckSum = 0.0
        MinCos = 0.0
        ReDim Costhetas(numVecs - 1)
        SemObject.AddWord(LastWord, LanguageModel.Unigrams.IndexOf(LastWord), NewContext)
        For i = 0 To numVecs - 1
            If Sem2SWLookup(i) >= 0 Then
                Costhetas(i) = SemObject.CalcProb(i)
                If Costhetas(i) < 0 Then
                    Costhetas(i) = 0.0
                End If
            End If
        Next i
        Probs = Costhetas

    End Sub
    ''' <summary>
    ''' Scores a list of row IDs against the current context without touching the Probs field, which
    ''' the local array shadows. A negative ID yields -1.0, the same value CalcProb returns when no
    ''' context exists.
    ''' </summary>
    Public Function CalcDistforIDSet(ByRef IDs() As Integer) As Single()
        Dim i As Integer
        Dim Probs(IDs.Length - 1) As Single
        For i = 0 To Probs.Length - 1
            If IDs(i) > -1 Then
                Probs(i) = SemObject.CalcProb(IDs(i))
            Else
                Probs(i) = -1.0
            End If
        Next i
        Return Probs

    End Function

    Private Function InitializeFilter() As Integer()
        Dim filtered() As String = {"<s>", "</s>", "<UNKNOWN>", ",", ".", ";", ":", "!", "?", "-", " ", "(", ")", "%"}
        Dim Filterset(filtered.Length - 1) As Integer
        For i As Integer = 0 To filtered.Length - 1
            Filterset(i) = LanguageModel.GetID(filtered(i))
        Next i
        Return Filterset
    End Function

    Sub ResetContextVector()
        SemObject.ResetContextVector()
    End Sub

    ''' <summary>
    ''' Starts a fresh context holding only Word, ranks rows by the resulting probabilities, and
    ''' returns a text listing of ranks 1 to numNN - 1 with their scores, followed by their mean.
    ''' Example: numNN 3 with neighbour scores 0.4 and 0.2 gives 0.3; numNN 1 divides 0 by 0 and
    ''' reports NaN.
    ''' </summary>
    Public Function CalcDensityforWord(ByVal Word As String, ByVal numNN As Integer) As String
        Dim Density As Single = 0.0
        Dim idx As Integer = 0
        Dim idx2 As Integer = 0
        ProcessProbabilities(Word, True)
        Dim NN() As String = GetWordList(numNN, "", Nothing, -1)
        Dim NNBest() As Integer = GetBestIDs(numNN, "", Nothing, -1)
        Dim Buffer As String = ""

        ' Index 0, the word itself, is left out, so the mean is over the numNN - 1 others.
        For idx = 1 To numNN - 1
            Buffer &= idx & ". " & NN(idx) & " (" & Probs(NNBest(idx)) & ")" & Environment.NewLine
            Density += Probs(NNBest(idx))
        Next idx
        Buffer &= Environment.NewLine
        Dim retval As Single = Density / (numNN - 1)
        Buffer &= " Density for " & Word & ": " & retval
        Return Buffer
    End Function
    ''' <summary>
    ''' Sums Probs over the best NumBest IDs from the last processing call, skipping the top-ranked
    ''' one as CalcDensityforWord does.
    ''' </summary>
    Public Function GetBestProbSum(ByVal NumBest As Integer) As Single
        Dim idx As Integer = 0
        Dim Best() As Integer = GetBestIDs(NumBest, "", Nothing, -1)
        Dim Probsum As Single = 0.0
        For idx = 1 To Best.Length - 1
            Probsum += Probs(Best(idx))
        Next idx

        Return Probsum
    End Function

    ''' <summary>
    ''' Extends the context without rescoring, so Probs keeps its old values until the next
    ''' processing call.
    ''' </summary>
    Public Sub AddWordToContext(ByVal LastWord As String)
        SemObject.AddWord(LastWord, LanguageModel.Unigrams.IndexOf(LastWord), False)

    End Sub

    ''' <summary>
    ''' Total of the powered scores before normalization, taken from the last ProcessProbabilities
    ''' call.
    ''' </summary>
    ReadOnly Property GetSumProbs() As Single
        Get
            Return Sumprobs
        End Get
    End Property
End Class
