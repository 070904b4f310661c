' Loads a fixed-size matrix of word vectors from a binary file and a word list that maps each
' distinct word to a row, then maintains a context vector built from a cache of recent words.
' AddWord records each word in the cache and either restarts the context from that word's row or
' rebuilds it as the sum of the cached rows. Alongside the context it keeps a normalized copy, and
' CalcProb takes dot products with that copy. The constructor must create Word2Offset, Words and
' Vectors before LoadBin and LoadWords fill them.
Imports System
Imports System.Text
Imports System.IO
Imports System.Math
Imports System.Collections


Class SibySem
    Private MatrixPathFR As String = "wordvec_fr.bin"
    Private WordsPathFR As String = "offset2word_fr.txt"
    Private MatrixPathDE As String = "wordvec_de.bin"
    Private WordsPathDE As String = "offset2word_de.txt"
    Private MatrixPathEN As String = "wordvec_en.bin"
    Private WordsPathEN As String = "offset2word_en.txt"
    Private MatrixPath As String = Application.StartupPath & "\..\..\Data\SibySem\"
    Private WordsPath As String = Application.StartupPath & "\..\..\Data\SibySem\"
    ''' <summary>
    ''' Fixed sizes: LoadBin reads exactly numVecs rows of numDims values, whatever the file holds.
    ''' </summary>
    Private numDims As Integer = 150
    Private numVecs As Integer = 80000
    ''' <summary>
    ''' Counts the Single values read, numVecs times numDims, not the vectors.
    ''' </summary>
    Private numVecsldd As Integer
    Private Vectors As Matrix
    Private Word2Offset As Hashtable  'maps words on position in Vectors
    Private Words() As String
    Private mPredictor As Predictor
    Private Count As Integer = 20
    Private NN() As String
    Private ContextVector As Vector
    Private NormContextVector As Vector
    Private SingVals As Vector
    Private CheckSum As Single  'to check if sum of probs is from 0. 1
    Private NullVector As Vector
    Private mCache As Cache
    ''' <summary>
    ''' Capacity passed to every new Cache.
    ''' </summary>
    Private ContextSize As Integer = 30


    Sub New(ByVal SibySemMatrixPath As String, ByVal SibySemWordsPath As String)
        MatrixPath = SibySemMatrixPath
        WordsPath = SibySemWordsPath

        Word2Offset = New Hashtable
        ReDim Words(numVecs - 1)
        Vectors = New Matrix(numVecs)

        LoadBin(MatrixPath, numDims, numVecs)
        LoadWords(WordsPath, System.Text.Encoding.GetEncoding(1252))
        mCache = New Cache(ContextSize, "")

        ContextVector = New Vector(numDims)
        NormContextVector = New Vector(numDims)
        NullVector = New Vector(numDims)
        NullVector.Init()

        ContextVector = NullVector
        NormContextVector.Init()

    End Sub

    ''' <summary>
    ''' Reads rows one after another, each as numDims consecutive Singles; a file that is too short
    ''' makes ReadSingle throw EndOfStreamException.
    ''' </summary>
    Public Sub LoadBin(ByVal Path As String, ByVal numDims As Integer, ByVal numVecs As Integer)
        Dim i, j As Integer
        Dim read As BinaryReader
        Dim TempVector(numDims - 1) As Single
        Dim mOffset As Integer = 0

        Dim matrixsum As Single = 0.0

        read = New BinaryReader(New FileStream(Path, FileMode.Open))

        For i = 0 To numVecs - 1
            For j = 0 To numDims - 1
                TempVector(j) = read.ReadSingle()
                mOffset += 1
                matrixsum += TempVector(j)
            Next j
            Vectors.SetVec(TempVector, i)
        Next i

        numVecsldd = mOffset
        read.Close()
    End Sub

    Public Function GetNumVecsLoaded() As Integer
        Return numVecs
    End Function

    ''' <summary>
    ''' Gives each distinct line the next free offset, so duplicates are skipped and later words
    ''' shift up: lines a, b, a, c map a to 0, b to 1 and c to 2. More than numVecs distinct lines
    ''' overflow Words.
    ''' </summary>
    Public Sub LoadWords(ByVal Filename As String, ByVal Encoding As System.Text.Encoding)
        Dim i As Integer = 0
        Using Reader As StreamReader = New StreamReader(Filename, Encoding)
            Do Until (Reader.Peek = -1)
                Dim tmp As String = Reader.ReadLine
                If Not Word2Offset.ContainsKey(tmp) Then
                    Word2Offset.Add(tmp, i)
                    Words(i) = tmp
                    i += 1
                End If
            Loop
        End Using

    End Sub
    ''' <summary>
    ''' Reads one value per line with CSng, which follows the current culture; more than numDims
    ''' lines overflow the array.
    ''' </summary>
    Public Sub LoadSingVals(ByVal Filename As String, ByVal Encoding As System.Text.Encoding)
        Dim i As Integer = 0
        Dim values(numDims - 1) As Single
        Using Reader As StreamReader = New StreamReader(Filename, Encoding)
            Do Until (Reader.Peek = -1)
                Dim tmp As String = Reader.ReadLine
                values(i) = CSng(tmp)
                i += 1
            Loop
        End Using
        SingVals = New Vector(values, -1)
    End Sub

    Public Function GetFields(ByVal Pos As Integer) As Single()
        Return Vectors(Pos).Fields()
    End Function

    Public Function GetVecforWord(ByVal Word As String) As Vector
        ' An unknown word gives Nothing.
        If Not Word2Offset.ContainsKey(Word) Then Return Nothing
        Dim Pos As Integer = CInt(Word2Offset.Item(Word))
        Dim Vec As Vector = Vectors(Pos)
        Return Vec
    End Function

    ''' <summary>
    ''' Creates the file if it is missing, then appends or overwrites depending on Append.
    ''' </summary>
    Public Sub SaveLog(ByVal LogFile As String, ByVal line As String, ByVal Append As Boolean)
        If Not System.IO.File.Exists(LogFile) Then
            System.IO.File.Create(LogFile).Close()
        End If
        Dim Writer As New System.IO.StreamWriter(LogFile, Append, System.Text.Encoding.GetEncoding(1252))
        Writer.WriteLine(line)
        Writer.Close()
    End Sub

    ''' <summary>
    ''' Returns the dot product of the row with the normalized context, which is a cosine only if
    ''' the row itself has unit length; -1.0 marks a missing context.
    ''' </summary>
    Public Function CalcProb(ByVal VecOffset As Integer) As Single
        Dim Prob As Single = 0.0
        If ContextVector Is Nothing Then
            Return -1.0
        End If
        Prob = System.Convert.ToSingle(Vectors(VecOffset).Dotproduct(NormContextVector))
        Return Prob

    End Function

    Public Sub AddWord(ByVal Word As String, ByVal WordID As Integer, ByVal NewContext As Boolean)
        Dim SemOffset As Integer
        Dim CacheID As Integer
        Dim NewVector As New Vector(numDims)
        ' Words without a language model ID change neither the cache nor the context.
        If WordID < 0 Then
            Exit Sub
        End If
        If Word2Offset.ContainsKey(Word) Then
            SemOffset = CInt(Word2Offset.Item(Word))
            NewVector = Vectors(SemOffset)
        Else  'word not in semsit. lexicon
            NewVector = NullVector
        End If

        ' A new context starts from an empty cache, so the words before it drop out.
        If NewContext Then mCache = New Cache(ContextSize, "")
        CacheID = mCache.AddToCache(Word, WordID)

        ' A new or missing context takes the word's row itself, unnormalized, for both vectors;
        ' otherwise the sum of the cached rows is normalized into a separate copy.
        If ContextVector Is Nothing Or NewContext Then
            ContextVector = New Vector(numDims)
            NormContextVector = New Vector(numDims)
            ContextVector = NewVector
            NormContextVector = NewVector
        Else  'recalculate context vector from cache
            ContextVector = CalcContextVector(mCache.GetIDsInCache())
            NormContextVector = ContextVector.CloneNorm()
        End If

    End Sub
    ''' <summary>
    ''' Cache IDs are used directly as rows of Vectors, and IDs of 0 or below are skipped. Each Add
    ''' returns a new vector, so the stored rows stay unchanged.
    ''' </summary>
    Public Function CalcContextVector(ByVal CacheIDs() As Integer) As Vector
        Dim i As Integer
        Dim NewContextVector As New Vector(ContextVector.NumDims)
        For i = 0 To CacheIDs.Length - 1
            If CacheIDs(i) > 0 Then
                NewContextVector = NewContextVector.Add(Vectors(CacheIDs(i)))
            End If
        Next i
        Return NewContextVector
    End Function
    ''' <summary>
    ''' Zeroes both vectors in place and empties the cache, so later scores are 0 until a word is
    ''' added; it does nothing when ContextVector is Nothing.
    ''' </summary>
    Public Sub ResetContextVector()
        If ContextVector IsNot Nothing Then
            ContextVector.Init()
            NormContextVector.Init()
            mCache = New Cache(ContextSize, "")
        End If

    End Sub
    ReadOnly Property NearestNeighbours() As String()
        Get
            Return NN
        End Get
    End Property

    ReadOnly Property GetCount() As Integer
        Get
            Return Count
        End Get
    End Property
    ''' <summary>
    ''' Euclidean length of the unnormalized context.
    ''' </summary>
    ReadOnly Property GetCvectorLength() As Double
        Get
            Return ContextVector.VLength()
        End Get
    End Property

    ReadOnly Property GetCheckSum() As Single
        Get
            Return CheckSum
        End Get
    End Property

    ReadOnly Property GetWords() As String()
        Get
            Return Words
        End Get
    End Property


End Class
