Imports System.IO
Imports Xunit
Imports WordPredictor

Public Class PredictionTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temp folder of model
    ''' files.
    ''' </summary>
    Private ReadOnly Files As New ModelFiles()

    <Fact>
    Sub PredictsNextWordsAndCompletionsFromTheBaseModel()
        Dim Predictor = Files.NewPredictor()
        Predictor.FilterAlreadyShownWords = False
        ' chat 0.3 and chien 0.2 come from the bigram context "le", while le itself backs off to
        ' BOW 0.5 x 10^-1 = 0.05, ahead of chaise at 0.01.
        Assert.Equal({"chat", "chien", "le"}, Predictor.Predict("le ", 3))
        ' Only three words start with "ch", so asking for five gives three.
        Assert.Equal({"chat", "chien", "chaise"}, Predictor.Predict("le ch", 5))
        Assert.Equal({"mange", "dort", "le"}, Predictor.Predict("le chat ", 3))
    End Sub

    <Fact>
    Sub BacksOffFromTrigramsToBigramsToUnigrams()
        Dim Model As New Predictor(Files.Base)
        Model.ProcessProbabilities(Model.ParseContext("le chat ", Model.MaxOrder))
        Dim Prob = Function(Word As String) Model.Probs(Model.LanguageModel.GetID(Word))
        Assert.Equal(0.6F, Prob("mange"), 5)
        Assert.Equal(0.5F * 0.4F, Prob("dort"), 5)
        Assert.Equal(0.1F * 0.5F * 0.4F, Prob("le"), 5)
        Model.ProcessProbabilities(Model.ParseContext("maison ", Model.MaxOrder))
        ' The unknown context "maison" leaves the unigram probability 10^-1 unscaled rather than
        ' multiplied by a BOW.
        Assert.Equal(0.1F, Prob("le"), 5)
    End Sub

    <Fact>
    Sub ChecksumWarningStaysQuietWhenNotVerbose()
        Dim Model As New Predictor(Files.Base) With {.Verbose = False}
        Dim Closer = UserModelTests.CloseNextMessageBox()
        Model.GetWordsforContext("le ", 3)
        ' The closer stops itself only after closing a box, so still being enabled means none was
        ' shown.
        Assert.True(Closer.Enabled, "A message box was shown.")
        Closer.Stop()
    End Sub

    <Fact>
    Sub ConstructorRejectsMissingNamesAndFilesAndUnreadableModels()
        Assert.Throws(Of ArgumentNullException)(Function() New Global.WordPredictor.WordPredictor("", Files.User, Files.Texts))
        Assert.Throws(Of FileNotFoundException)(Function() New Global.WordPredictor.WordPredictor(Files.Base & ".none", Files.User, Files.Texts))
        File.WriteAllBytes(Files.Base, {1, 2, 3})
        ' Assert.Throws needs the exact type, so a corrupt model surfaces here as a plain
        ' Exception.
        Dim Failure = Assert.Throws(Of Exception)(Function() Files.NewPredictor())
        Assert.Equal("Loading error.", Failure.Message)
    End Sub

    <Fact>
    Sub FilterAlreadyShownWordsOffersNewWordsForTheSameContext()
        Dim Predictor = Files.NewPredictor()
        Dim First = Predictor.Predict("le ch", 1)
        ' With filtering on, repeating a context offers a word not already shown for it.
        Assert.NotEqual(First, Predictor.Predict("le ch", 1))
        Predictor.FilterAlreadyShownWords = False
        Assert.Equal(Predictor.Predict("le ma", 1), Predictor.Predict("le ma", 1))
    End Sub

    <Fact>
    Sub RemembersTheLastPrediction()
        Dim Predictor = Files.NewPredictor()
        Assert.Empty(Predictor.LastPredictedWords)
        Dim Words = Predictor.Predict("le chat do", 2)
        Assert.Equal(Words, Predictor.LastPredictedWords)
        Assert.Equal("le chat do", Predictor.LastContext)
        ' The current word is the part of the context after its last space.
        Assert.Equal("do", Predictor.LastCurrentWord)
    End Sub
End Class
