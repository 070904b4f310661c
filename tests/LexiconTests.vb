Imports System.IO
Imports Xunit
Imports WordPredictor

''' <summary>
''' The lexicons, n-gram tables, trees and array helpers that the models are built on.
''' </summary>
Public Class LexiconTests
    <Fact>
    Sub FrequencyLexiconKeepsItsSortTotalsAndTableThroughAddsLoadsAndClears()
        ' Adding a word already there keeps the frequency ranks.
        Dim Sorted As New FreqLex(True)
        Sorted.Add("c", 1)
        Sorted.Add("b", 3)
        Sorted.Add("a", 5)
        Sorted.Sort(True, True)
        Sorted.Add("a")
        Assert.Equal({"a", "b", "c"}, Sorted.GetSortedItems())

        ' A load replaces the totals, and the loaded lexicon, which has no comments, gives a sorted copy.
        Dim Buffer As New MemoryStream
        Sorted.SaveUnigrams(New BinaryWriter(Buffer))
        Buffer.Position = 0
        Dim Loaded As New FreqLex(True)
        Loaded.Add("z", 9)
        Loaded.LoadUnigrams(New BinaryReader(Buffer))
        Assert.Equal(9, Loaded.FrequenciesSum)
        Assert.Equal(3, Loaded.ObservedCount)
        Loaded.Sort(True, True)
        Assert.Equal({"a", "b", "c"}, Loaded.GetSortedCopy().Items)

        ' Cleared frequencies count again from 0.
        Loaded.ClearFrequencies()
        Loaded.Add("b", 2)
        Assert.Equal(2, Loaded(Loaded.IndexOf("b")))
        Assert.Equal(2, Loaded.FrequenciesSum)
    End Sub

    <Fact>
    Sub BaseUnigramsKeepTheirProbabilitySortAndGiveASortedCopy()
        Dim Files As New ModelFiles("dort -2", "chat -1.5", "le -1")
        Dim Unigrams = New LM(Files.Base).Unigrams
        Unigrams.Sort(True, True)
        Unigrams.Add("le", -1)
        Assert.Equal({"le", "chat", "dort"}, Unigrams.GetSortedItems())
        Assert.Equal({"le", "chat", "dort"}, Unigrams.GetSortedCopy().Items)
    End Sub

    <Fact>
    Sub SortedDictionaryPlacesNewWordsInItsOrder()
        Dim Ascending As New StringDic(2)
        Ascending.Add("b")
        Ascending.Add("d")
        Ascending.Sort(False, True)
        Ascending.Add("c")
        Assert.Equal({"b", "c", "d"}, Ascending.GetSortedItems())

        ' GetSortedItems sorts an unsorted dictionary in descending order.
        Dim Descending As New StringDic({"b", "d"})
        Assert.Equal({"d", "b"}, Descending.GetSortedItems())
        Descending.Add("c")
        Assert.Equal({"d", "c", "b"}, Descending.GetSortedItems())
    End Sub

    <Fact>
    Sub EmptyDictionaryTakesWords()
        Dim Trimmed As New StringDic()
        Trimmed.TrimToSize()
        Assert.Equal(0, Trimmed.Add("a"))
        Dim FromNone As New StringDic(New String() {})
        FromNone.Clear()
        Assert.Equal(0, FromNone.Add("a"))
        Assert.Equal("a", FromNone(0))
    End Sub

    <Fact>
    Sub SearchFromANodeWithoutChildrenLooksAtThatNode()
        Dim Nodes As New Tree
        Dim Leaf As Integer = Nodes.Add({1, 2})
        Assert.Empty(Nodes.FindNodesById(0, Leaf))
        ' A terminator holds a data index in FirstChild.
        Nodes.FirstChild(Leaf) = -1
        Assert.Equal({Leaf}, Nodes.FindNodesById(2, Leaf))
    End Sub

    <Fact>
    Sub ArrayInfoOfGenericElementsSkipsTheirTypeArguments()
        Dim IsJagged As Boolean
        Dim ElementType, BaseType As Type
        Assert.True(Arrays.GetArrayInfo(New List(Of Integer)() {}, IsJagged, ElementType, BaseType))
        Assert.False(IsJagged)
        Assert.Equal(GetType(List(Of Integer)), BaseType)
        Assert.Equal(GetType(List(Of Integer)), ElementType)
    End Sub

    <Fact>
    Sub UserBigramContextsKeepTheirSuffixesThroughSetsAndDeletes()
        Dim Model As New FreqLM(Path.Combine(ModelFile.TempDir(), "user.lm"), True)
        For Each Word As String In {"le", "un", "la", "table", "chat", "chien", "souris"}
            Model.Unigrams.Add(Word, 1)
        Next
        Dim Chat As Integer = Model.Unigrams.IndexOf("chat")
        Dim Chien As Integer = Model.Unigrams.IndexOf("chien")
        Model.AddNgram("le chat", 2)
        Model.AddNgram("un chien", 2)
        Model.AddNgram("table chat", 2)
        Dim Bigrams = Model.Bigrams

        ' Setting the suffixes of a new context adds it and leaves the others as they are.
        Bigrams.SetSuffixes("la", Bigrams.GetSuffixes("un"))
        Assert.Equal(Chat, Bigrams.GetSuffixes("le").GetID(0))
        Assert.Equal(Chien, Bigrams.GetSuffixes("la").GetID(0))

        ' The set has spare slots.
        Bigrams.DeleteWordInSuffixes(Chat)
        ' Only the contexts holding the whole word go.
        Bigrams.DeleteWord("le")
        Assert.False(Bigrams.ContainsContext("le"))
        Assert.True(Bigrams.ContainsContext("table"))
        ' A context added after a delete takes a slot of its own.
        Model.AddNgram("chat souris", 2)
        Assert.Equal(Chien, Bigrams.GetSuffixes("la").GetID(0))
        Assert.Equal(Model.Unigrams.IndexOf("souris"), Bigrams.GetSuffixes("chat").GetID(0))
    End Sub
End Class
