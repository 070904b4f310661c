''' <summary>
''' Holds a fixed-length array of Single values plus an offset tag, with arithmetic that returns new
''' vectors and with zeroing and normalization done in place. Add, Subtract and Dotproduct throw
''' ArgumentException when the lengths differ. Clone and CloneNorm give independent copies without
''' the offset.
''' </summary>
Class Vector
    Private mFields() As Single
    Private mNumDims As Integer
    Private mOffset As Integer
    ''' <summary>
    ''' Copies the array, so the caller's later edits don't reach this vector.
    ''' </summary>
    Public Sub New(ByVal vecFields() As Single, ByVal Offset As Integer)
        mFields = CType(vecFields.Clone(), Single())
        mNumDims = mFields.Length
        mOffset = Offset
    End Sub
    Public Sub New(ByVal Length As Integer)
        ReDim mFields(Length - 1)
        mNumDims = mFields.Length

    End Sub
    ''' <summary>
    ''' Leaves mFields Nothing and NumDims 0, so Init does nothing.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub Init()
        Dim i As Integer = 0
        For i = 0 To NumDims - 1
            Fields(i) = 0.0
        Next
    End Sub

    ''' <summary>
    ''' The getter hands out the internal array, so writes through it change this vector, which
    ''' Init, Normalize and Clone rely on; the setter stores a copy.
    ''' </summary>
    Public Property Fields() As Single()
        Get
            Return mFields
        End Get
        Set(ByVal Value() As Single)
            mFields = CType(Value.Clone(), Single())

            mNumDims = mFields.Length
        End Set
    End Property

    Public ReadOnly Property NumDims() As Integer
        Get
            Return mNumDims
        End Get
    End Property

    Public Property Offset() As Integer
        Get
            Return mOffset
        End Get
        Set(ByVal Value As Integer)
            mOffset = Value
        End Set
    End Property
    ''' <summary>
    ''' Element-wise sum into a new vector with offset 0: (1, 2) plus (3, 4) gives (4, 6).
    ''' </summary>
    Public Function Add(ByVal Arg2 As Vector) As Vector
        Dim i As Integer
        Dim Result As New Vector(NumDims)
        If (NumDims <> Arg2.NumDims) Then
            Throw New ArgumentException("Vector dimensions don't match in function Add().")
        End If
        For i = 0 To NumDims - 1
            Result.mFields(i) = mFields(i) + Arg2.mFields(i)
        Next i
        Return Result
    End Function
    Public Function Subtract(ByVal Arg2 As Vector) As Vector
        Dim i As Integer
        Dim Result As New Vector(NumDims)
        If (NumDims <> Arg2.NumDims) Then
            Throw New ArgumentException("Vector dimensions don't match in function Subtract().")
        End If
        For i = 0 To NumDims - 1
            Result.mFields(i) = mFields(i) - Arg2.mFields(i)
        Next i
        Return Result
    End Function

    ''' <summary>
    ''' Accumulates in Single, unlike VLength, which uses Double.
    ''' </summary>
    Public Function Dotproduct(ByVal Arg2 As Vector) As Single
        Dim i As Integer
        Dim Result As Single = 0.0
        If (NumDims <> Arg2.NumDims) Then
            Throw New ArgumentException("Vector dimensions don't match in function Dotproduct().")
        End If
        For i = 0 To NumDims - 1
            Result += (mFields(i) * Arg2.mFields(i))
        Next i
        Return Result
    End Function

    ''' <summary>
    ''' Euclidean length: (3, 4) gives 5.
    ''' </summary>
    Public Function VLength() As Double
        Dim i As Integer, Length As Double
        For i = 0 To mNumDims - 1
            Length += (mFields(i) * mFields(i))
        Next
        Length = Math.Sqrt(Length)
        Return Length
    End Function

    ''' <summary>
    ''' Scales in place to unit length; a zero vector stays all zeros instead of dividing by zero.
    ''' </summary>
    Public Sub Normalize()
        Dim ctr As Integer
        Dim VecLength As Double = VLength()
        For ctr = 0 To NumDims - 1
            If VecLength <> 0 Then
                Fields(ctr) /= VecLength
            Else
                Fields(ctr) = 0
            End If
        Next ctr
    End Sub

    Public Function Clone() As Vector
        Dim ctr As Integer
        Dim NewVector As New Vector(mNumDims)
        For ctr = 0 To NewVector.NumDims - 1
            NewVector.Fields(ctr) = Fields(ctr)
        Next ctr
        Return NewVector
    End Function

    ''' <summary>
    ''' Returns a unit-length copy and leaves this vector unchanged: (3, 4) gives (0.6, 0.8), and a
    ''' zero vector gives zeros.
    ''' </summary>
    Public Function CloneNorm() As Vector
        Dim ctr As Integer
        Dim NewVector As New Vector(mNumDims)
        Dim VectorLength As Double = VLength()
        For ctr = 0 To NewVector.NumDims - 1
            If VectorLength <> 0 Then
                NewVector.Fields(ctr) = Fields(ctr) / VectorLength
            Else
                NewVector.Fields(ctr) = 0
            End If
        Next ctr
        Return NewVector
    End Function

End Class
