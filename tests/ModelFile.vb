Imports System.IO
Imports Xunit

' The dialogs and message boxes that tests close are found among all open forms.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes the files a WordPredictor loads. A base model is given as lines of text:
''' "word log10p" for a unigram, and "context words | BOW | word prob word prob ..." for the
''' suffixes of a context, whose order is the number of context words plus one.
''' </summary>
Friend Module ModelFile
    Function TempDir() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    Sub WriteBase(ByVal FileName As String, ByVal ParamArray Lines() As String)
        Dim Words As New List(Of String)
        Dim LogProbs As New List(Of Single)
        Dim Contexts(5) As List(Of String())
        For Order As Integer = 2 To 5
            Contexts(Order) = New List(Of String())
        Next
        Dim MaxOrder As Integer = 1
        For Each Line As String In Lines
            Dim Parts() As String = Line.Split("|"c)
            If Parts.Length = 1 Then
                Dim Fields() As String = Line.Split(" "c)
                Words.Add(Fields(0))
                LogProbs.Add(Single.Parse(Fields(1), Globalization.CultureInfo.InvariantCulture))
            Else
                Dim Order As Integer = Parts(0).Trim.Split(" "c).Length + 1
                MaxOrder = Math.Max(MaxOrder, Order)
                Contexts(Order).Add(Parts)
            End If
        Next
        Using Writer As New BinaryWriter(File.Create(FileName))
            Writer.Write(MaxOrder)
            Writer.Write(Words.Count)
            For Order As Integer = 2 To 5
                Writer.Write(Contexts(Order).Count)
            Next
            Writer.Write(Words.Count)
            For i As Integer = 0 To Words.Count - 1
                Writer.Write(Words(i))
                Writer.Write(LogProbs(i))
            Next
            For Order As Integer = 2 To 5
                If Contexts(Order).Count = 0 Then Continue For
                Writer.Write("<N-grams>")
                Writer.Write(Order)
                Writer.Write(Contexts(Order).Count)
                For Each Parts() As String In Contexts(Order)
                    Writer.Write(Parts(0).Trim)
                    Writer.Write(Number(Parts(1)))
                    Dim Fields() As String = Parts(2).Trim.Split(" "c)
                    Writer.Write(Fields.Length \ 2)
                    For i As Integer = 0 To Fields.Length - 1 Step 2
                        Writer.Write(Words.IndexOf(Fields(i)))
                        Writer.Write(Number(Fields(i + 1)))
                    Next
                Next
            Next
        End Using
    End Sub

    Private Function Number(ByVal Text As String) As Single
        Return Single.Parse(Text.Trim, Globalization.CultureInfo.InvariantCulture)
    End Function
End Module

''' <summary>
''' A base model, an empty user model and an empty user texts file in a new temp folder.
''' </summary>
Friend Class ModelFiles
    Public Shared ReadOnly BaseLines() As String = {
        "le -1", "la -1.1", "chat -1.5", "chien -1.6", "chaise -2", "maison -1.8", "dort -1.7", "mange -1.8", ". -1",
        "le | 0.5 | chat 0.3 chien 0.2 chaise 0.01",
        "chat | 0.5 | dort 0.5 mange 0.1",
        "le chat | 0.4 | mange 0.6"}
    Public ReadOnly Dir, Base, User, Texts As String

    Sub New(ByVal ParamArray Lines() As String)
        Dir = ModelFile.TempDir()
        Base = Path.Combine(Dir, "base.lm")
        User = Path.Combine(Dir, "user.lm")
        Texts = Path.Combine(Dir, "user.txt")
        ModelFile.WriteBase(Base, If(Lines.Length = 0, BaseLines, Lines))
        Dim EmptyUserModel As New Global.WordPredictor.FreqLM(User, True)
        File.WriteAllText(Texts, "")
    End Sub

    Function NewPredictor() As Global.WordPredictor.WordPredictor
        Return New Global.WordPredictor.WordPredictor(Base, User, Texts)
    End Function
End Class
