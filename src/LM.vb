Imports System.IO

''' <summary>
''' Back-off n-gram language model: unigrams with log10 probabilities in a ProbLex, and one
''' NgramSet for each order from 2 to MaxOrder.
''' </summary>
Friend Class LM
    Friend MaxOrder As Integer
    Friend UniFreq, BiFreq, TriFreq, QuadFreq, QuintFreq As Integer
    Friend Unigrams As ProbLex
    Friend Bigrams, Trigrams, Quadrigrams, Quintigrams As NgramSet

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An empty model of the given shape.
    ''' </summary>
    Public Sub New(ByVal MaxOrder As Integer, ByVal UniFreq As Integer, ByVal BiFreq As Integer, _
                   ByVal TriFreq As Integer, ByVal QuadFreq As Integer, ByVal QuintFreq As Integer)
        Me.MaxOrder = MaxOrder
        Me.UniFreq = UniFreq
        Me.BiFreq = BiFreq
        Me.TriFreq = TriFreq
        Me.QuadFreq = QuadFreq
        Me.QuintFreq = QuintFreq
        Unigrams = New ProbLex
    End Sub

    ''' <summary>
    ''' Binary model: six Int32 (MaxOrder and the unigram to 5-gram counts), the unigram section as
    ''' ProbLex.LoadUnigrams reads it, then an n-gram section for each order whose count is above 0.
    ''' </summary>
    Public Sub New(ByVal Filename As String)
        Dim RED As New BinaryReader(New FileStream(Filename, FileMode.Open, FileAccess.Read))
        Try
            MaxOrder = RED.ReadInt32
            UniFreq = RED.ReadInt32
            BiFreq = RED.ReadInt32
            TriFreq = RED.ReadInt32
            QuadFreq = RED.ReadInt32
            QuintFreq = RED.ReadInt32
            Unigrams = New ProbLex
            Unigrams.LoadUnigrams(RED)
            If BiFreq > 0 Then Bigrams = LoadNgramSet(RED)
            If TriFreq > 0 Then Trigrams = LoadNgramSet(RED)
            If QuadFreq > 0 Then Quadrigrams = LoadNgramSet(RED)
            If QuintFreq > 0 Then Quintigrams = LoadNgramSet(RED)
        Finally
            RED.Close()
        End Try
    End Sub

    Private Function LoadNgramSet(ByVal RED As BinaryReader) As NgramSet
        Dim Ngrams As New NgramSet
        Ngrams.LoadNgrams(RED)
        Return Ngrams
    End Function

    Public Function GetUnigramsCount() As Integer
        Return Unigrams.GetCount
    End Function

    Public Function GetMaxOrder() As Integer
        Return MaxOrder
    End Function

    Public Function GetID(ByVal Word As String) As Integer
        Return Unigrams.IndexOf(Word)
    End Function

    Public Function GetWords(ByVal IDs() As Integer) As String()
        Return Unigrams.GetItems(IDs)
    End Function

    Public Function GetItemsStartingWith(ByVal Prefix As String, ByVal MinLength As Integer) As Integer()
        Return Unigrams.GetItemsStartingWith(Prefix, MinLength)
    End Function

    ''' <summary>
    ''' The linear probability of a unigram. Values of -99 and below mark words without one (the
    ''' user words appended by SWpredictor) and are returned as they are.
    ''' </summary>
    Public Function GetProb(ByVal ID As Integer) As Single
        Dim LogP As Single = Unigrams(ID)
        If LogP <= -99 Then Return LogP
        Return CSng(Math.Pow(10, LogP))
    End Function

    ''' <summary>
    ''' The suffixes of a context of Order - 1 words; an unknown context or order gives BOW 0.
    ''' </summary>
    Public Function GetSuffixes(ByVal Context As String, ByVal Order As Integer) As NgramSet.SuffixList
        Dim Ngrams As NgramSet = Nothing
        Select Case Order
            Case 2
                Ngrams = Bigrams
            Case 3
                Ngrams = Trigrams
            Case 4
                Ngrams = Quadrigrams
            Case 5
                Ngrams = Quintigrams
        End Select
        If Ngrams Is Nothing Then Return New NgramSet.SuffixList
        Return Ngrams.GetSuffixes(Context)
    End Function
End Class
