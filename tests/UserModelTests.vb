Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports WordPredictor

Public Class UserModelTests
    Private ReadOnly Files As New ModelFiles()

    ''' <summary>
    ''' Teaches the predictor by predicting each context in turn and then ". " to end the round,
    ''' since Predict is how these tests feed typed text to the user model.
    ''' </summary>
    Friend Shared Sub Type(ByVal Predictor As Global.WordPredictor.WordPredictor, ByVal Times As Integer, ByVal ParamArray Contexts() As String)
        For i As Integer = 1 To Times
            For Each Context As String In Contexts
                Predictor.Predict(Context, 3)
            Next
            Predictor.Predict(". ", 3)
        Next
    End Sub

    ''' <summary>
    ''' Closes the next message box shown on this thread. The timer returned stops once it has
    ''' closed one.
    ''' </summary>
    Friend Shared Function CloseNextMessageBox() As Timer
        ' A Windows Forms timer ticks on this thread's message loop, which keeps running while a
        ' modal message box is shown, so the tick can find and close it; callers check Enabled or
        ' Stop it.
        Dim Closer As New Timer With {.Interval = 100}
        AddHandler Closer.Tick, Sub()
                                    For Each Form As Form In Application.OpenForms
                                        If Form.GetType.Name = "MessageBoxForm" Then
                                            Closer.Stop()
                                            Form.Close()
                                            ' The loop is left once a form is closed, since
                                            ' closing it changes Application.OpenForms.
                                            Exit For
                                        End If
                                    Next
                                End Sub
        Closer.Start()
        Return Closer
    End Function

    <Fact>
    Sub UserPredictorOnLearnsTypedWordsAndOffLearnsNothing()
        Dim Predictor = Files.NewPredictor()
        Predictor.FilterAlreadyShownWords = False
        Predictor.UserPredictorOn = False
        Type(Predictor, 3, "le zorglub ", "le zorglub dort ")
        ' With learning off, the three rounds teach nothing, and the base model has no word
        ' starting with "zo".
        Assert.DoesNotContain("zorglub", Predictor.Predict("le zo", 3))
        Predictor.UserPredictorOn = True
        Type(Predictor, 3, "le zorglub ", "le zorglub dort ")
        Assert.Equal({"zorglub"}, Predictor.Predict("le zo", 3))
    End Sub

    <Fact>
    Sub SavedUserModelLoadsAgainAndPredictsWordsTypedThreeTimes()
        Dim Predictor = Files.NewPredictor()
        ' The empty model's size is the baseline that the saved model must exceed.
        Dim EmptySize = New FileInfo(Files.User).Length
        Type(Predictor, 3, "le zorglub ", "le zorglub dort ")
        ' zoulou is typed only twice, and the reloaded predictor must not offer it.
        Type(Predictor, 2, "le zoulou ", "le zoulou dort ")
        Predictor.SaveUserPredictor()
        Assert.True(New FileInfo(Files.User).Length > EmptySize)
        ' The typed rounds reach the texts file with a "." between them.
        Assert.Contains("zorglub dort . zorglub dort", File.ReadAllText(Files.Texts))

        Dim Reloaded = Files.NewPredictor()
        Reloaded.FilterAlreadyShownWords = False
        Assert.Equal({"zorglub"}, Reloaded.Predict("le zo", 3))
    End Sub

    <Fact>
    Sub ResetUserPredictorForgetsWhatWasLearned()
        Dim Predictor = Files.NewPredictor()
        Predictor.FilterAlreadyShownWords = False
        Type(Predictor, 3, "le zorglub ", "le zorglub dort ")
        Predictor.SaveUserPredictor()
        Type(Predictor, 3, "le zoulou ")
        ' Reset shows a message box, which is closed here so the call returns.
        CloseNextMessageBox()
        Predictor.ResetUserPredictor()
        Assert.Empty(Predictor.Predict("le zo", 3))
        Assert.Equal("", File.ReadAllText(Files.Texts))
        ' Opening with False reads the user model file back, and reset has left it with no
        ' unigrams.
        Assert.Equal(0, New FreqLM(Files.User, False).Unigrams.GetCount)
        ' What was typed before the reset is not saved after it.
        Predictor.SaveUserPredictor()
        Assert.DoesNotContain("zoulou", File.ReadAllText(Files.Texts))
    End Sub

    <Fact>
    Sub UserModelDiscountsEachLevelAndPassesTheRestDown()
        Dim UP As New UserPredictor(Files.User, Files.Texts)
        ' The counts are a 3, b 4, c 2, d 1 and e 1; after "a b" come c twice and d once, and
        ' after "b" come c twice and d and e once each.
        UP.Learn("a b c" & Environment.NewLine & "a b c" & Environment.NewLine & "a b d" & Environment.NewLine & "b e")
        ' With order 3, the last two words "a b" form the trigram context.
        UP.ProcessProbabilities(UP.ParseContext("a b ", 3))
        Dim Prob = Function(Word As String) UP.GetProbforWord(Word)
        ' Trigram "a b": c 2, d 1 of 3.
        Assert.Equal(1.5F / 3, Prob("c"), 5)
        Assert.Equal(0.5F / 3, Prob("d"), 5)
        ' Bigram "b": e 1 of the 1 left once c and d are taken, scaled by the trigram's held-back 0.5 * 2 / 3.
        Dim TrigramRest As Single = 0.5F * 2 / 3
        Assert.Equal(TrigramRest * 0.5F / 1, Prob("e"), 5)
        ' Unigrams a (3) and b (4) share what the bigram level held back.
        Dim BigramRest As Single = TrigramRest * 0.5F * 1 / 1
        Assert.Equal(BigramRest * 3 / 7, Prob("a"), 5)
        Assert.Equal(BigramRest * 4 / 7, Prob("b"), 5)
        ' The sum is 2/3 + 1/6 + 1/6 = 1, because each level hands down all that it held back.
        Assert.Equal(1.0F, UP.Probs.Sum, 5)
    End Sub

    <Fact>
    Sub UserModelSurvivesSaveAndLoad()
        Dim UP As New UserPredictor(Files.User, Files.Texts)
        UP.Learn("le chat dort" & Environment.NewLine & "le chat mange")
        UP.LanguageModel.SaveBin(Files.User)
        Dim Loaded As New FreqLM(Files.User, False)
        ' Items holds slots past GetCount, and the first GetCount of them are the words in
        ' first-seen order.
        Assert.Equal({"le", "chat", "dort", "mange"}, Loaded.Unigrams.Items.Take(Loaded.Unigrams.GetCount))
        Assert.Equal(2, Loaded.Unigrams(Loaded.Unigrams.IndexOf("chat")))
        Assert.Equal(2, Loaded.Bigrams.GetSuffixFreqSum(Loaded.Bigrams.Item("le")))
        Dim Suffixes = Loaded.Trigrams.GetSuffixes("le chat")
        Assert.Equal(2, Suffixes.SuffixFreqSum)
        ' GetFreq takes a position in the context's suffix list, which IndexOf finds from the
        ' word's unigram id.
        Assert.Equal(1, Suffixes.GetFreq(Suffixes.IndexOf(Loaded.Unigrams.IndexOf("mange"))))
    End Sub
End Class
