' Keeps a frequency-based trigram model. It has a unigram lexicon with counts, plus bigram and
' trigram sets that map a context string to a list of suffix word IDs with counts. The constructor
' either builds an empty model and writes it to disk at once, or loads an existing binary file.
' AddNgram splits an n-gram at its last space and looks up the final word in the lexicon. It then
' raises that word's count under the context. SaveBin writes a header of four integers followed by
' the sections, and LoadBin reads them back in the same order.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices


Friend Class FreqLM : Inherits LM

    Friend Unigrams As FreqLex         'All words in the lexicon
    Friend Bigrams As FreqNgramSet     'All recorded bigrams
    Friend Trigrams As FreqNgramSet    'All recorded trigrams
    ''' <summary>
    ''' Sized by ResizeUnigrams; the declared bounds give one slot until then.
    ''' </summary>
    Private Words(0 To 0) As String    'The unigrams in the lexicon
    Private Freqs(0 To 0) As Integer   'The unigrams' frequencies

    Public Sub New(ByVal Filename As String, ByVal NewLM As Boolean)
        ' A true NewLM replaces any existing file with an empty model.
        If NewLM Or Not File.Exists(Filename) Then 'Is there already such a LM ?
            Create(Filename)
        Else
            LoadBin(Filename)
        End If
    End Sub


    Public Sub Create(ByVal Filename As String)
        MaxOrder = 3
        Unigrams = New FreqLex(True)
        Bigrams = New FreqNgramSet(2, 1000)
        Trigrams = New FreqNgramSet(3, 1000)
        ' The empty model is saved straight away, so a later New with NewLM False finds a file to
        ' load.
        SaveBin(Filename)
    End Sub

    Public Sub Init(ByVal MaxOrder As Integer, ByVal UniFreq As Integer, Optional ByVal BiFreq As Integer = 0, Optional ByVal TriFreq As Integer = 0)
        ' The ReDim bound is inclusive, so UniFreq 5 gives Words and Freqs six slots, 0 to 5.
        ResizeUnigrams(UniFreq)        'Initialize
        ' Any previous lexicon is dropped; LoadBin refills this one through LoadUnigrams.
        Unigrams = New FreqLex(True)   'Initialize
        Me.MaxOrder = 3
        Select Case Me.MaxOrder
            Case 2
                Bigrams = New FreqNgramSet(2, BiFreq)
            Case 3
                Bigrams = New FreqNgramSet(2, BiFreq)
                Trigrams = New FreqNgramSet(3, TriFreq)
        End Select
    End Sub

    Friend Sub AddNgram(ByVal RawNgram As String, ByVal Order As Integer)
        Dim Querry As FreqNgramSet
        Dim Pos As Integer
        Dim Context As String
        Dim Phrase As String
        Dim PhraseID As Integer
        Dim NgramSuffixes As FreqNgramSet.SuffixList = Nothing

        ' Only orders 2 and 3 are stored; any other order returns without changes.
        Select Case Order
            Case 2
                If Not Bigrams Is Nothing Then Querry = Bigrams Else Throw New System.NullReferenceException("Me.Bigrams not initialized")
            Case 3
                If Not Trigrams Is Nothing Then Querry = Trigrams Else Throw New System.NullReferenceException("Me.Trigrams not initialized")
            Case Else
                Exit Sub
        End Select

        RawNgram = RawNgram.Trim
        ' For "the cat sat", Pos is 7, Context is "the cat" and Phrase is "sat".
        Pos = RawNgram.LastIndexOf(" "c)

        ' A single word with no space has no context and is ignored.
        If Pos = -1 Then Exit Sub
        Context = RawNgram.Substring(0, Pos)
        Phrase = RawNgram.Substring(Pos + 1, RawNgram.Length - Pos - 1)
        PhraseID = Unigrams.IndexOf(Phrase)
        ' The last word must already be in the lexicon, or the n-gram is dropped; the context
        ' words are not checked.
        If PhraseID = -1 Then Exit Sub

        If Querry.ContainsContext(Context) Then
            ' The list is edited through AddSuffix and then stored back under the same context.
            NgramSuffixes = Querry.GetSuffixes(Context)
            AddSuffix(NgramSuffixes, PhraseID)
            Querry.SetSuffixes(Context, NgramSuffixes)
        Else
            ' A context seen for the first time starts with one suffix whose count is 1.
            NgramSuffixes.Init()
            NgramSuffixes.SetID(0, PhraseID)
            NgramSuffixes.SetFreq(0, 1)
            Querry.AddNgram(Context, 1, NgramSuffixes)
        End If
        ' Counts every accepted occurrence, whether its context is new or repeated.
        Querry.FrequenciesSum += 1
    End Sub


    Public Sub AddSuffix(ByRef tempSuffixes As FreqNgramSet.SuffixList, ByVal SuffixID As Integer)
        Dim NewFreq As Integer
        Dim Index As Integer = tempSuffixes.IndexOf(SuffixID)

        ' A negative index means the ID is not yet among this context's suffixes.
        If Index < 0 Then 'Add suffix
            tempSuffixes.Enlarge(tempSuffixes.Length)
            ' After Enlarge, the new ID is written to the slot at Length - 1.
            Index = tempSuffixes.Length - 1
            tempSuffixes.SetID(Index, SuffixID)
            tempSuffixes.SetFreq(Index, 1)
        Else
            NewFreq = tempSuffixes.GetFreq(Index)
            NewFreq += 1
            tempSuffixes.SetFreq(Index, NewFreq)
        End If
        ' Raised on both paths, so each call adds exactly one to the list total.
        tempSuffixes.SuffixFreqSum += 1
    End Sub

    Public Sub LoadBin(ByVal Filename As String)
        Using RED As New BinaryReader(New FileStream(Filename, FileMode.Open))

            ' The fields are read in the order SaveBin writes them: order, then the unigram,
            ' bigram and trigram counts.
            MaxOrder = RED.ReadInt32
            UniFreq = RED.ReadInt32
            BiFreq = RED.ReadInt32
            TriFreq = RED.ReadInt32

            ' Init builds fresh containers, which the sections below then fill.
            Init(MaxOrder, UniFreq, BiFreq, TriFreq)

            ' A section is read only when its header count is above zero.
            If UniFreq > 0 Then
                Unigrams.LoadUnigrams(RED)
            End If

            If BiFreq > 0 Then
                Bigrams.LoadNgrams(RED)
            End If

            If TriFreq > 0 Then
                Trigrams.LoadNgrams(RED)
            End If

        End Using
    End Sub

    Public Sub SaveBin(ByVal Filename As String)
        Using WRITER As New BinaryWriter(New FileStream(Filename, FileMode.Create))
            WRITER.Write(MaxOrder)
            WRITER.Write(Unigrams.GetCount)

            If Not Bigrams Is Nothing Then
                ' A set that is absent is written with a header count of 0.
                WRITER.Write(Bigrams.GetCount)
            Else
                WRITER.Write(0)
            End If

            If Not Trigrams Is Nothing Then
                WRITER.Write(Trigrams.GetCount)
            Else
                WRITER.Write(0)
            End If

            Unigrams.SaveUnigrams(WRITER)

            If Not Bigrams Is Nothing Then
                Bigrams.SaveNgrams(WRITER)
            End If

            If Not Trigrams Is Nothing Then
                Trigrams.SaveNgrams(WRITER)
            End If

            If Not Quadrigrams Is Nothing Then
                Quadrigrams.SaveNgrams(WRITER)
            End If

            If Not Quintigrams Is Nothing Then
                Quintigrams.SaveNgrams(WRITER)
            End If

        End Using
    End Sub


    Public Sub SaveTxT(ByVal Filename As String)
        Using WRITER As New StreamWriter(New FileStream(Filename, FileMode.Create))
            WRITER.WriteLine(MaxOrder & "-gram model")
            ' These headers show frequency totals, not item counts; -1 marks a set that is absent.
            WRITER.WriteLine("# Unigrams: " & Unigrams.FrequenciesSum)

            If Not Bigrams Is Nothing Then
                WRITER.WriteLine("# Bigrams: " & Bigrams.FrequenciesSum)
            Else
                WRITER.WriteLine("# Bigrams: -1")
            End If

            If Not Trigrams Is Nothing Then
                WRITER.WriteLine("# Trigrams: " & Trigrams.FrequenciesSum)
            Else
                WRITER.WriteLine("# Trigrams: -1")
            End If

            Unigrams.SaveTxTUnigrams(WRITER)

            If Not Bigrams Is Nothing Then
                Bigrams.SaveTxTNgrams(WRITER, Unigrams)
            End If

            If Not Trigrams Is Nothing Then
                Trigrams.SaveTxTNgrams(WRITER, Unigrams)
            End If

        End Using
    End Sub

    Public Sub ResizeUnigrams(ByVal Size As Integer)
        ReDim Words(0 To Size)
        ReDim Freqs(0 To Size)
    End Sub

End Class
