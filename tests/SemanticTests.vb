Imports System.IO
Imports Xunit

''' <summary>
''' The semantic files: 80,000 words, a matrix of 80,000 x 150 Singles with "os" and "chien" on
''' one axis, "ours" opposite them, "mur" a short way along it, "chat" on another axis and every
''' other row zero, and a lambda of 0.5 for each word.
''' </summary>
Public Class SemanticFiles
    Public ReadOnly Matrix, Words, Lambdas As String

    Sub New()
        Dim Dir = ModelFile.TempDir()
        Matrix = Path.Combine(Dir, "wordvec.bin")
        Words = Path.Combine(Dir, "words.txt")
        Lambdas = Path.Combine(Dir, "lambdas.txt")
        Dim Named() As String = {"<s>", "os", "chien", "chat", "le", "ours", "mur"}
        Dim FirstAxis() As Single = {0, 1, 1, 0, 0, -1, 0.3F}
        Using Writer As New StreamWriter(Words, False, Text.Encoding.GetEncoding(1252))
            For i As Integer = 0 To 79999
                Writer.WriteLine(If(i < Named.Length, Named(i), "mot" & i))
            Next
        End Using
        Using Writer As New BinaryWriter(New BufferedStream(File.Create(Matrix)))
            Dim Zero(149) As Single
            For i As Integer = 0 To 79999
                For Dimension As Integer = 0 To 149
                    If Dimension = 0 AndAlso i < FirstAxis.Length Then
                        Writer.Write(FirstAxis(i))
                    Else
                        Writer.Write(If(i = 3 AndAlso Dimension = 1, 1.0F, 0.0F))
                    End If
                Next
            Next
        End Using
        File.WriteAllLines(Lambdas, Enumerable.Repeat((0.5F).ToString(), 80000))
    End Sub
End Class

Public Class SemanticTests
    Implements IClassFixture(Of SemanticFiles)

    Private ReadOnly Sem As SemanticFiles
    Private ReadOnly Files As New ModelFiles("le -1", "chat -1.5", "chien -1.5", "os -2", "ours -1.5", ". -1")

    Sub New(ByVal Sem As SemanticFiles)
        Me.Sem = Sem
    End Sub

    Private Function NewPredictor() As Global.WordPredictor.WordPredictor
        Return New Global.WordPredictor.WordPredictor(Files.Base, Files.User, Files.Texts, Sem.Matrix, Sem.Words, Sem.Lambdas)
    End Function

    <Fact>
    Sub SemanticPredictorRanksWordsCloseToTheContextFirst()
        Dim Plain = Files.NewPredictor()
        Plain.FilterAlreadyShownWords = False
        Assert.Equal({"chat", "chien"}, Plain.Predict("os ch", 2))
        Assert.Equal({"ours"}, Plain.Predict("mur o", 1))
        Dim Predictor = NewPredictor()
        Predictor.FilterAlreadyShownWords = False
        ' The context "mur" is shorter than 1 and points to "os"; "ours" points the other way.
        Assert.Equal({"os"}, Predictor.Predict("mur o", 1))
        Assert.Equal({"chien", "chat"}, Predictor.Predict("os ch", 2))
    End Sub

    <Fact>
    Sub SemanticPredictorCanBeSwitchedOffOnlyWhenLoaded()
        Dim Predictor = NewPredictor()
        Predictor.FilterAlreadyShownWords = False
        Assert.True(Predictor.SemanticPredictorLoaded)
        Assert.Equal("IWGI", Predictor.Predict("[SemMode] ", 1)(0))
        Predictor.SemanticPredictorOn = False
        Assert.Equal("SP Off", Predictor.Predict("[SemMode] ", 1)(0))
        Assert.Equal({"chat", "chien"}, Predictor.Predict("os ch", 2))

        Dim Plain = Files.NewPredictor()
        Plain.SemanticPredictorOn = True
        Assert.False(Plain.SemanticPredictorOn)
    End Sub

    <Fact>
    Sub NeighbourLinesGiveEachNeighbourItsDistance()
        ' The cache's constructor reads a stoplist from a fixed path; parsing a line needs none of it.
        Dim Cache = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Global.WordPredictor.SemCache)), Global.WordPredictor.SemCache)
        Dim Key As String = Nothing
        Dim Neighbours = Cache.ParseNNLine("chat : chien - 0.8 peut-être - 0.5", Key)
        Assert.Equal("chat", Key)
        Assert.Equal(0.8F, CSng(Neighbours("chien")))
        Assert.Equal(0.5F, CSng(Neighbours("peut-être")))
    End Sub
End Class
