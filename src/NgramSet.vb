Imports System.IO

''' <summary>
''' The n-grams of one order of a back-off model, keyed by context string. Each context maps
''' through Context2ID to an id, and that id indexes Ngrams, which holds the context's back-off
''' weight and its suffixes with their conditional probabilities.
''' </summary>
Friend Class NgramSet
    Friend Order As Integer
    Friend Count As Integer
    Friend MaxSize As Integer
    Friend Context2ID As Hashtable
    Dim Ngrams() As SuffixList

    ''' <summary>
    ''' BOW is the linear back-off weight of the context; 0 marks a context that is not in the set.
    ''' </summary>
    Structure SuffixList
        Dim BOW As Single
        Dim mSuffixes() As SuffixData
    End Structure

    ''' <summary>
    ''' ID is the unigram id of the suffix word and Prob its linear conditional probability.
    ''' </summary>
    Structure SuffixData
        Dim ID As Integer
        Dim Prob As Single
    End Structure

    Public Sub New()
        Context2ID = New Hashtable
    End Sub

    ''' <summary>
    ''' The id of a context, -1 when the set does not hold it.
    ''' </summary>
    Public ReadOnly Property Item(ByVal Context As String) As Integer
        Get
            If Context2ID.ContainsKey(Context) Then Return CInt(Context2ID(Context))
            Return -1
        End Get
    End Property

    Public Function GetCount() As Integer
        Return Count
    End Function

    Public Function GetSuffixes(ByVal Context As String) As SuffixList
        Dim ContextID As Integer = Item(Context)
        If ContextID < 0 Then Return New SuffixList
        Return Ngrams(ContextID)
    End Function

    ''' <summary>
    ''' Format: the string "&lt;N-grams&gt;", Int32 order, Int32 number of contexts, then per context
    ''' its string, Single BOW, Int32 number of suffixes, and per suffix Int32 id and Single prob.
    ''' </summary>
    Public Sub LoadNgrams(ByRef rStream As BinaryReader)
        Dim Context As String = Nothing
        While Context <> "<N-grams>"
            Context = rStream.ReadString
        End While
        Order = rStream.ReadInt32
        Count = rStream.ReadInt32
        ReDim Ngrams(Count - 1)
        For ContextID As Integer = 0 To Count - 1
            Context = rStream.ReadString
            Ngrams(ContextID).BOW = rStream.ReadSingle
            ReDim Ngrams(ContextID).mSuffixes(rStream.ReadInt32 - 1)
            For i As Integer = 0 To Ngrams(ContextID).mSuffixes.Length - 1
                Ngrams(ContextID).mSuffixes(i).ID = rStream.ReadInt32
                Ngrams(ContextID).mSuffixes(i).Prob = rStream.ReadSingle
            Next
            Context2ID.Add(Context, ContextID)
        Next
    End Sub

    Public Sub SaveNgrams(ByRef wStream As BinaryWriter)
        wStream.Write("<N-grams>")
        wStream.Write(Order)
        wStream.Write(Count)
        For Each mKey As String In Context2ID.Keys
            Dim mSuffixList As SuffixList = GetSuffixes(mKey)
            wStream.Write(mKey)
            wStream.Write(mSuffixList.BOW)
            wStream.Write(mSuffixList.mSuffixes.Length)
            For Each Suffix As SuffixData In mSuffixList.mSuffixes
                wStream.Write(Suffix.ID)
                wStream.Write(Suffix.Prob)
            Next
        Next
    End Sub
End Class
