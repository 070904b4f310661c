''' <summary>
''' Holds a fixed number of Vector slots, sized once at construction. SetVec builds each Vector from
''' its fields and position, and the default indexer reads it back. An out-of-range position breaks
''' into an attached debugger; the indexer then also throws.
''' </summary>
Friend Class Matrix
    Private Vectors() As Vector
    Private numVec As Int32

    Public Sub New(ByVal mNumVec As Int32)
        ReDim Vectors(mNumVec - 1)
        numVec = Vectors.Length
    End Sub

    Public Sub SetVec(ByVal VecFields() As Single, ByVal Pos As Int32)
        If Pos < numVec Then
            Vectors(Pos) = New Vector(VecFields, Pos)
        Else
            Diagnostics.Debugger.Break()
        End If
    End Sub

    Default Public ReadOnly Property GetVec(ByVal Pos As Int32) As Vector
        Get
            If Pos < numVec And Pos > -1 Then
                Return Vectors(Pos)
            Else
                Diagnostics.Debugger.Break()
                Throw New Exception
            End If
        End Get
    End Property

    Public ReadOnly Property NumVecs() As Int32
        Get
            Return numVec
        End Get
    End Property

End Class
