Imports System.IO
Imports Xunit

Public Class ExampleTests
    <Fact>
    Sub ExamplePredictsForEachContextOnTheShippedData()
        ' This climbs four folders up from the test output folder to the data folder shipped with
        ' the project.
        Dim Data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "data")
        Dim Output As New StringWriter
        Dim Standard = Console.Out
        ' Program prints with Console.WriteLine, so its output is captured here and restored in
        ' Finally even when the run throws.
        Console.SetOut(Output)
        Try
            AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Example.exe"),
                {Path.Combine(Data, "fr.lm"), Path.Combine(Data, "user.lm"), Path.Combine(Data, "user.txt"), "le chat ", "la m"})
        Finally
            Console.SetOut(Standard)
        End Try
        Dim Lines = Output.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' Each line holds five words, since Program asks for 5 and turns filtering off.
        Assert.Equal("""le chat "": dort mange joue est le", Lines(0))
        Assert.Equal("""la m"": maison mer monde matin mange", Lines(1))
    End Sub
End Class
