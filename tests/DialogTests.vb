Imports System.Windows.Forms
Imports Xunit
Imports WordPredictor

Public Class DialogTests
    <Fact>
    Sub UserVocabularyDialogListsAndRemovesUserWords()
        Dim Files As New ModelFiles()
        Dim Predictor = Files.NewPredictor()
        Predictor.FilterAlreadyShownWords = False
        UserModelTests.Type(Predictor, 3, "le zorglub ", "le zorglub dort ", "le zoulou ", "le zoulou dort ")
        Predictor.SaveUserPredictor()

        Dim Listed, Left As String()
        ' ShowUserVocabulary returns only once its dialog is closed, so the dialog is driven from
        ' this timer's tick, which runs on the same thread's message loop while the dialog is
        ' open.
        Dim Driver As New Timer With {.Interval = 200}
        AddHandler Driver.Tick,
            Sub()
                Driver.Stop()
                Dim Dialog = Application.OpenForms.OfType(Of UserDic).Single
                Listed = Dialog.lstVocab.Items.Cast(Of String).ToArray
                Dialog.lstVocab.SelectedItem = "zoulou"
                ' This is armed before the click, because removing a word raises a message box
                ' that would otherwise block the rest of the tick.
                UserModelTests.CloseNextMessageBox()
                Dialog.btnRemove.PerformClick()
                Left = Dialog.lstVocab.Items.Cast(Of String).ToArray
                Dialog.btnClose.PerformClick()
            End Sub
        Driver.Start()
        Predictor.ShowUserVocabulary()

        Assert.Equal({"zorglub", "zoulou"}, Listed.OrderBy(Function(W) W))
        Assert.Equal({"zorglub"}, Left)
        Assert.Equal({"zorglub"}, Predictor.Predict("le zo", 3))
        Predictor.SaveUserPredictor()
        Dim Saved = IO.File.ReadAllText(Files.Texts)
        ' The three typed rounds leave zorglub three times in the saved texts, while the removed
        ' zoulou is gone from them entirely.
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(Saved, "zorglub").Count)
        Assert.DoesNotContain("zoulou", Saved)
    End Sub
End Class
