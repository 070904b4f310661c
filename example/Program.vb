''' <summary>
''' Creates a WordPredictor on the base model, user model and user texts files given as the first
''' three arguments, and prints the words predicted for each further argument, a context such as
''' "le chat " or "la m".
''' </summary>
Module Program
    Sub Main(ByVal Args() As String)
        Dim Predictor As New WordPredictor.WordPredictor(Args(0), Args(1), Args(2))
        ' Each context is shown all its best words, not only those the previous ones left out.
        Predictor.FilterAlreadyShownWords = False
        For i As Integer = 3 To Args.Length - 1
            Console.WriteLine("""" & Args(i) & """: " & String.Join(" ", Predictor.Predict(Args(i), 5)))
        Next
    End Sub
End Module
