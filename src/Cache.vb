''' <summary>
''' A queue of the most recent words. Each known word in it raises its probability by CFactor.
''' </summary>
Friend Class Cache
    Public Structure CacheElem
        Friend Word As String
        Friend WordID As Int32
    End Structure

    Private MaxSize As Int32
    Private Stoplist As New Hashtable
    Public CFactor As Single = 0.0001
    Public Container As Queue

    ''' <summary>
    ''' The stoplist, one word a line, is read only when a path is given; its words are never cached.
    ''' </summary>
    Public Sub New(ByVal Size As Int32, ByVal StoplistPath As String)
        MaxSize = Size
        Container = New Queue
        If StoplistPath <> "" Then
            For Each StopWord As String In IO.File.ReadAllLines(StoplistPath)
                Stoplist(StopWord.Trim) = 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the new element's position in the queue, or -1 for a stopword. The oldest elements
    ''' leave once the queue holds more than MaxSize.
    ''' </summary>
    Public Function AddToCache(ByVal Word As String, ByVal WordID As Int32) As Int32
        If Stoplist.ContainsKey(Word) Then Return -1
        Dim NewE As CacheElem
        NewE.Word = Word
        NewE.WordID = WordID
        Container.Enqueue(NewE)
        Do While Container.Count > MaxSize
            Container.Dequeue()
        Loop
        Return Container.Count - 1
    End Function

    ''' <summary>
    ''' IDs come oldest first.
    ''' </summary>
    Public Function GetIDsInCache() As Int32()
        Dim i As Int32 = 0
        Dim ret(Container.Count - 1) As Int32
        For Each CacheE As CacheElem In Container
            ret(i) = CacheE.WordID
            i += 1
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The probability mass the cache adds: CFactor for each known word in it.
    ''' </summary>
    Public Function GetFactor() As Single
        Dim Known As Int32 = 0
        For Each CacheE As CacheElem In Container
            If CacheE.WordID > 0 Then Known += 1
        Next
        Return Known * CFactor
    End Function
End Class
