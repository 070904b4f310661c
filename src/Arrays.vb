Option Strict Off
Option Explicit Off

Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Shared helpers for inspecting arrays at runtime; the private constructor prevents instances.
''' </summary>
Friend Class Arrays

#Region "Methods Without Addditional Required Information"
    Private Sub New()
        ' Don't let instances of this type get Created.
    End Sub

    Public Shared Function IsArray(ByVal obj As Object) As Boolean
        ' Nothing is reported as not being an array, never as an error.
        If obj Is Nothing Then Return False

        Return obj.GetType.IsArray()
    End Function


    Private Shared Sub TestIsArray()
        Dim result As Boolean

        result = Arrays.IsArray(3)         ' Will be False.
        result = Arrays.IsArray(Nothing)   ' Will be False.

        ' The following will set result to True.
        result = Arrays.IsArray(New Integer() {})
    End Sub

#End Region

#Region "Methods Requiring Additional Information"
    ''' <summary>
    ''' Gets information about an instance of an array.
    ''' </summary>
    ''' <param name="obj">The Object that is expected to be an array.</param>
    ''' <param name="isJagged">True if this is a jagged array. False if it is not.</param>
    ''' <param name="elementType">The type of the elements of the array.</param>
    ''' <param name="baseType">The innermost element type of the array.</param>
    ''' <remarks>
    ''' <p>
    ''' You should use the simpler Arrays.IsArray() function instead of this function if 
    ''' the information returned by this function is not needed.
    ''' </p>
    ''' </remarks>
    ''' <returns>True if this is an array. False if it is not.</returns>
    Public Shared Function GetArrayInfo( _
            ByVal obj As Object, _
            Optional ByRef isJagged As Boolean = False, _
            Optional ByRef elementType As System.Type = Nothing, _
            Optional ByRef baseType As System.Type = Nothing) As Boolean

        ' Outputs are reset first, so for Nothing or a non-array they come back as False and
        ' Nothing.
        isJagged = False
        elementType = Nothing
        baseType = Nothing

        ' Cannot be a non-array if Nothing.

        If obj Is Nothing Then Return False

        ' Get the type and make sure it is an array.

        Dim typ As Type = obj.GetType()
        ' Parsing uses the type's full name. For "System.Int32[][]", the first '[' is at 12 and
        ' the last at 14, giving the base type "System.Int32". A multidimensional
        ' "System.Int32[,]" has only one '[', so it is not jagged.
        Dim isArrayType As Boolean = typ.IsArray

        If Not isArrayType Then Return isArrayType

        ' Get the full name.

        Dim name As String = typ.FullName

        ' Get the position of the first left bracket that marks the start of the array
        ' dimensions: the length of the innermost element type's name, since the brackets of
        ' generic type arguments come before it.

        Dim innermost As Type = typ
        Do While innermost.IsArray
            innermost = innermost.GetElementType()
        Loop
        Dim firstLeftBracket As Integer = innermost.FullName.Length

        ' Get the base type name.

        Dim baseTypeName As String = name.Substring(0, firstLeftBracket)

        ' Get the base type.

        baseType = Type.GetType(baseTypeName)

        ' Get the position of the last left bracket, which marks the
        ' start of the outermost array dimensions.

        Dim lastLeftBracket As Integer = name.LastIndexOf("["c)

        ' Determine if this is jagged.

        isJagged = (firstLeftBracket <> lastLeftBracket)

        ' If this is not jagged, then the element type is the same as the 
        ' base type.

        If Not isJagged Then

            elementType = baseType

        Else

            ' For a jagged array, the element type is the inner array type.

            Dim elementTypeName As String = name.Substring(0, lastLeftBracket)

            ' The element type is the name without the outermost brackets; "System.Int32[][]"
            ' gives "System.Int32[]". Type.GetType returns Nothing if the name cannot be resolved.
            elementType = Type.GetType(elementTypeName)

        End If

        ' Return the result.

        Return isArrayType

    End Function

    ''' <summary>
    ''' Gets the type of the elements. Returns nothing if the object parameter is not 
    ''' an array.
    ''' </summary>
    ''' <param name="array">The presumed array.</param>
    ''' <returns>The type of the elements, or Nothing if array is not an array.</returns>
    Public Shared Function GetElementType(ByVal array As Object) As Type

        Dim elementType As System.Type = Nothing
        Dim isJagged As Boolean = False
        Dim baseType As System.Type = Nothing

        ' The Boolean result is dropped; a non-array or Nothing simply leaves elementType as
        ' Nothing.
        GetArrayInfo(array, isJagged, elementType, baseType)

        Return elementType

    End Function
#End Region

End Class
