' Stores n-grams of one order as contexts, each mapped by the Context2ID hashtable to an integer
' id that indexes a SuffixList in Ngrams, holding suffix word ids with frequencies and a
' per-context frequency sum. AddNgram hands out ids from NextID and grows the array one slot at a
' time; SetSuffixes replaces an existing context's list or adds a new one. SaveNgrams writes a
' marker string, order, context count and total frequency, then per context its string, suffix
' count, suffix sum and id/frequency pairs, and LoadNgrams reads that layout back through
' AddNgram. Deleting a word only removes keys from Context2ID and adjusts the counters; the slots
' in Ngrams stay, so ids stay valid.
Option Strict On

Friend Class FreqNgramSet
    Inherits NgramSet

#Region "Local Variables"
    ''' <summary>
    ''' Indexed by context id. The array can be longer than NextID, so slots at NextID and beyond
    ''' are spare capacity.
    ''' </summary>
    Dim Ngrams() As SuffixList
    ''' <summary>
    ''' The id the next context gets. Unlike Count it does not go down when contexts are deleted,
    ''' so a new context never takes the id of a live one.
    ''' </summary>
    Dim NextID As Integer
    ''' <summary>
    ''' Running total of context frequencies: written by SaveNgrams, exposed as FrequenciesSum, and
    ''' lowered by each context's suffix sum when DeleteWordFromPrefixes removes it.
    ''' </summary>
    Dim FreqSum As Integer

#End Region

#Region "Local Structures"
    ''' <summary>
    ''' Suffix ids and frequencies are kept as entries of one SuffixData array; Length is the array
    ''' length, and every loop over suffixes in this class uses Length rather than the Count field.
    ''' </summary>
    Structure SuffixList
        Dim mSuffixes() As SuffixData
        Dim Count As Integer
        ''' <summary>
        ''' Taken as given from AddNgram's argument or the caller's list, not summed from the
        ''' entries here.
        ''' </summary>
        Dim SuffixFreqSum As Integer

        Public Function Length() As Integer
            Return mSuffixes.Length
        End Function

        Public Sub Init()
            ' An upper bound of 0 gives a single entry with id 0 and frequency 0.
            ReDim mSuffixes(0)
        End Sub

        Public Sub Enlarge(ByVal Size As Integer)
            ' Size is an upper bound, so Enlarge(n - 1) yields n entries; Preserve keeps existing
            ' entries that still fit.
            ReDim Preserve mSuffixes(Size)
        End Sub

        Public Sub SetID(ByVal Pos As Integer, ByVal ID As Integer)
            mSuffixes(Pos).ID = ID
        End Sub

        Public Sub SetFreq(ByVal Pos As Integer, ByVal Freq As Integer)
            mSuffixes(Pos).Freq = Freq
        End Sub

        Public Function GetID(ByVal Pos As Integer) As Integer
            Return mSuffixes(Pos).ID
        End Function

        Public Function GetFreq(ByVal Pos As Integer) As Integer
            Return mSuffixes(Pos).Freq
        End Function

        Public Function GetSuffixFreqSum() As Integer
            Return SuffixFreqSum
        End Function

        ''' <summary>
        ''' The scan does not stop at a match, so with duplicate ids the last position wins: ids {4,
        ''' 7, 4} and 4 give 2; no match gives -1.
        ''' </summary>
        Public Function IndexOf(ByVal SuffixID As Integer) As Integer
            Dim Pos As Integer = -1
            For i As Integer = 0 To mSuffixes.Length - 1
                If mSuffixes(i).ID = SuffixID Then Pos = i
            Next
            Return Pos
        End Function

    End Structure

    Structure SuffixData
        Dim ID As Integer
        Dim Freq As Integer
    End Structure
#End Region

#Region "New"
    ''' <summary>
    ''' Creates a new N-gram set.
    ''' </summary>
    ''' <param name="Order">The order of the n-grams (1 for unigrams, 2 for bigrams etc.)</param>
    ''' <param name="MaxSize">The initial capacity for n-grams. This capacity is automatically increased but the initialization will be faster if an adequate capacity is provided. </param>
    Public Sub New(ByVal Order As Integer, ByVal MaxSize As Integer)
        Me.Order = Order
        Count = 0
        FreqSum = 0
        Me.MaxSize = MaxSize
        Context2ID = New Hashtable
        ' An upper bound of MaxSize gives MaxSize + 1 slots.
        ReDim Ngrams(MaxSize)
    End Sub

#End Region

#Region "LoadNgrams"
    Public Sub LoadNgrams(ByRef rStream As IO.BinaryReader)
        Dim Context As String = Nothing

        Dim SuffixID As Integer
        Dim SuffixFreq As Integer
        Dim NoOfSuffixes As Integer
        Dim SuffixFreqSum As Integer

        Dim Suffixes As New SuffixList
        'Without the loop, reading the Stream would be done in the wrong way.
        While Context <> "<N-grams>"
            Context = rStream.ReadString
        End While

        ' Same order as SaveNgrams writes; the saved context count lands in MaxSize and sets how
        ' many context records the loop reads.
        Order = rStream.ReadInt32
        MaxSize = rStream.ReadInt32
        FreqSum = rStream.ReadInt32
        ReDim Ngrams(MaxSize - 1)

        For j As Integer = 0 To MaxSize - 1
            Context = rStream.ReadString
            NoOfSuffixes = rStream.ReadInt32
            SuffixFreqSum = rStream.ReadInt32
            ' For 3 suffixes this gives entries 0 to 2; ReDim Preserve allocates a new array, so
            ' each added context gets its own array although Suffixes is reused.
            Suffixes.Enlarge(NoOfSuffixes - 1)
            For i As Integer = 0 To NoOfSuffixes - 1
                SuffixID = rStream.ReadInt32
                Suffixes.SetID(i, SuffixID)
                SuffixFreq = rStream.ReadInt32
                Suffixes.SetFreq(i, SuffixFreq)
            Next

            ' Ids are reassigned in read order starting at the current NextID. Context ids can
            ' therefore differ from the ones in use when the file was saved.
            AddNgram(Context, SuffixFreqSum, Suffixes)
        Next
    End Sub
#End Region

#Region "SaveNgrams"
    Public Sub SaveNgrams(ByRef wStream As IO.BinaryWriter)
        ' The marker string is what LoadNgrams scans for before reading the header.
        wStream.Write("<N-grams>")
        wStream.Write(Order)
        wStream.Write(Count)
        wStream.Write(FreqSum)
        For Each mKey In Context2ID.Keys
            Dim Context As String = CType(mKey, String)
            wStream.Write(Context)
            Dim mSuffixes As SuffixList = GetSuffixes(Context)
            ' The array length is stored as the suffix count, and exactly that many id/frequency
            ' pairs follow.
            wStream.Write(mSuffixes.Length)
            wStream.Write(mSuffixes.SuffixFreqSum)
            For i As Integer = 0 To mSuffixes.Length - 1
                wStream.Write(mSuffixes.GetID(i))
                wStream.Write(mSuffixes.GetFreq(i))
            Next
        Next
    End Sub
#End Region

    Public Sub SaveTxTNgrams(ByRef wStream As System.IO.StreamWriter, ByRef Unigrams As FreqLex)
        ' Suffix ids are turned into words through Unigrams, so they must be valid ids in that
        ' lexicon.
        wStream.WriteLine("<" & Order & "-grams>")
        wStream.WriteLine("Count: " & Count)
        wStream.WriteLine("FreqSum: " & FrequenciesSum)
        For Each mKey In Context2ID.Keys
            Dim Context As String = CType(mKey, String)
            wStream.WriteLine("[" & Context & "]")
            Dim mSuffixes As SuffixList = GetSuffixes(Context)
            wStream.Write(mSuffixes.Length)
            For i As Integer = 0 To mSuffixes.Length - 1
                wStream.Write("    {" & Unigrams.Item(mSuffixes.GetID(i)) & "}")
                wStream.WriteLine(" " & mSuffixes.GetFreq(i))
            Next
        Next
    End Sub

    Public Sub SaveLogFile(ByVal LogFile As String, ByVal line As String, ByVal Encoding As System.Text.Encoding)
        If Not System.IO.File.Exists(LogFile) Then
            ' Created and closed first so the appending StreamWriter below always opens an
            ' existing file.
            System.IO.File.Create(LogFile).Close()
        End If
        Dim wStream As New System.IO.StreamWriter(LogFile, True, Encoding)
        wStream.WriteLine(line)
        wStream.Close()
    End Sub


    Public Function GetSuffixes(ByVal Context As String) As SuffixList
        Dim ContextID As Integer
        Dim mSuffixes As New SuffixList
        ' A context not in the set comes back with Count -1 and no suffix array; a found one is a
        ' copy of the structure that still shares its suffix array with the set.
        mSuffixes.Count = -1
        If ContainsContext(Context) Then
            ContextID = CType(Context2ID.Item(Context), Integer)
            mSuffixes = Ngrams(ContextID)
        End If
        Return mSuffixes
    End Function

    Public Function GetIDs(ByVal ContextID As Integer) As Integer()
        Dim mSuffixes As SuffixList = Ngrams(ContextID)
        ' An upper bound of Length - 1 gives exactly Length elements.
        Dim mIDs(mSuffixes.Length - 1) As Integer
        For i As Integer = 0 To mSuffixes.Length - 1
            mIDs(i) = mSuffixes.GetID(i)
        Next
        Return mIDs
    End Function

    Public Function GetFreqs(ByVal ContextID As Integer) As Integer()
        Dim mSuffixes As SuffixList = Ngrams(ContextID)
        Dim mFreqs(mSuffixes.Length - 1) As Integer
        For i As Integer = 0 To mSuffixes.Length - 1
            mFreqs(i) = mSuffixes.GetFreq(i)
        Next
        Return mFreqs
    End Function

    Public Function GetSuffixFreqSum(ByVal ContextID As Integer) As Integer
        Return Ngrams(ContextID).SuffixFreqSum
    End Function

#Region "AddNgram"
    Public Sub AddNgram(ByVal Context As String, ByVal FreqSum As Integer, ByVal Suffixes As SuffixList)
        ' Ids come from NextID, not Count, so after deletions new contexts never reuse an id.
        Dim ContextID As Integer = NextID
        ' Grows by exactly one slot when the spare capacity is used up.
        If Ngrams.Length <= ContextID Then
            ReDim Preserve Ngrams(ContextID)
        End If
        Ngrams(ContextID) = Suffixes
        Ngrams(ContextID).SuffixFreqSum = FreqSum
        ' Hashtable.Add throws on a key already present, which is why SetSuffixes checks
        ' ContainsContext before calling here.
        Context2ID.Add(Context, ContextID)
        Count += 1
        NextID += 1
    End Sub
#End Region

    Public Sub SetSuffixes(ByVal Context As String, ByVal mSuffixList As SuffixList)
        Dim ContextID As Integer
        ' A context that is not in the set yet is added with these suffixes.
        If ContainsContext(Context) Then
            ContextID = CType(Context2ID.Item(Context), Integer)
            ' The context keeps its id; the set's FreqSum is not adjusted in either branch.
            Ngrams(ContextID) = mSuffixList
        Else
            AddNgram(Context, mSuffixList.SuffixFreqSum, mSuffixList)
        End If
    End Sub

    Public Property FrequenciesSum() As Integer
        Get
            Return FreqSum
        End Get
        Set(ByVal Value As Integer)
            FreqSum = Value
        End Set
    End Property

    Public Function ContainsContext(ByVal Context As String) As Boolean
        Return Context2ID.ContainsKey(Context)
    End Function

#Region " DeleteWord"
    Public Sub DeleteWordFromPrefixes(ByVal Word As String)
        ' Keys are copied into an ArrayList so that removing entries does not disturb the
        ' enumeration.
        For Each mKey As String In New ArrayList(Context2ID.Keys)
            ' Every context that holds Word as one of its words is removed.
            If Array.IndexOf(mKey.Split(" "c), Word) >= 0 Then
                Dim ContID As Integer = CType(Context2ID.Item(mKey), Integer)
                ' With contexts "a b" and "b c", deleting "b" removes both, lowers Count by 2 and
                ' FreqSum by both suffix sums; their Ngrams slots and NextID stay unchanged.
                Dim FreqSum As Integer = GetSuffixFreqSum(ContID)
                Me.FreqSum -= FreqSum
                Context2ID.Remove(mKey)
                Count -= 1
            End If
        Next
    End Sub

    Public Sub DeleteWordInSuffixes(ByVal WordID As Integer)
        ' Only the ids given so far hold a suffix list; later slots are spare.
        For i As Integer = 0 To NextID - 1
            Dim SuffList As SuffixList = Ngrams(i)
            For j As Integer = 0 To SuffList.Length - 1
                If SuffList.GetID(j) = WordID Then
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Only the contexts holding the word are removed here.
    ''' </summary>
    Public Sub DeleteWord(ByVal Word As String)
        DeleteWordFromPrefixes(Word)
    End Sub
#End Region

    Public Function ContainedInContext(ByVal Word As String) As Boolean
    End Function

    ''' <summary>
    ''' Builds a copy one shorter without position Pos: three lists with Pos 1 give a two-element
    ''' array of lists 0 and 2.
    ''' </summary>
    Public Function RemoveElemAtPos(ByRef mNgrams() As SuffixList, ByVal Pos As Integer) As SuffixList()
        Dim j As Integer = 0
        Dim NewNgrams() As SuffixList
        If Pos >= 0 And Pos < mNgrams.Length Then
            ReDim NewNgrams(mNgrams.Length - 2)
            For i As Integer = 0 To mNgrams.Length - 1
                If i <> Pos Then
                    NewNgrams(j) = mNgrams(i)
                    j += 1
                End If
            Next
        Else
            ' An out-of-range Pos returns the same array unchanged.
            NewNgrams = mNgrams
        End If
        Return NewNgrams
    End Function

End Class
