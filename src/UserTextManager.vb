Option Strict On
Imports System.Text.RegularExpressions
Friend Class UserTextManager

#Region "Local variables"
    Dim OldContext As String = ""
    Public UserTextPath As String
    Dim Text As String = ""
    Dim Loaded As Boolean = False
    Dim Count As Integer = 5

#End Region

    Public Sub New(ByVal TextPath As String)
        UserTextPath = TextPath
    End Sub

#Region "Reading and saving user text file"
    Public Function ReadUserText(ByVal FilePath As String) As String
        ' Code page 1252 is also used for writing, so accented letters like ä round-trip between
        ' save and read.
        Dim iStream As New System.IO.StreamReader(FilePath, System.Text.Encoding.GetEncoding(1252))
        Dim LineText As String
        Dim UserText As String = ""
        While iStream.Peek <> -1
            LineText = iStream.ReadLine

            'If we get an empty line, it doesn't matter
            If LineText <> "" Then

                LineText = FilterLine(LineText)

                'Add the text to the context
                UserText &= LineText & Environment.NewLine

            End If
        End While
        iStream.Close()
        Return UserText
    End Function

    Public Sub SaveUserText(ByVal FilePath As String, ByVal line As String, ByVal Append As Boolean)
        If Not System.IO.File.Exists(FilePath) Then
            System.IO.File.Create(FilePath).Close()
        End If
        Dim wStream As New System.IO.StreamWriter(FilePath, Append, System.Text.Encoding.GetEncoding(1252))
        wStream.WriteLine(line)
        wStream.Close()
    End Sub

    Public Sub DelUserText(ByVal FilePath As String)
        If Not System.IO.File.Exists(FilePath) Then
            System.IO.File.Create(FilePath).Close()
        End If
        Dim wStream As New System.IO.StreamWriter(FilePath, False, System.Text.Encoding.GetEncoding(1252))
        ' Opening with append off truncates the file, which leaves it empty; the text held in
        ' memory goes too, so a later Save does not write it back.
        wStream.Close()
        Text = ""
    End Sub

#End Region

#Region "Load & Save"
    Public Sub Load()
        If Not Loaded Then
            Dim OldText As String
            OldText = ReadUserText(UserTextPath)
            ' File text comes first and text added this session follows, keeping the original
            ' order.
            Text = OldText & Environment.NewLine & Text
            Loaded = True
        End If
    End Sub

    Public Sub Save()
        ' Once loaded, Text holds the file contents too and overwrites the file. Otherwise only
        ' this session's text is appended, so the file's contents are kept, and it is dropped from
        ' Text so that neither a later Save nor Load adds it twice.
        If Loaded Then
            SaveUserText(UserTextPath, Text, False)
        Else
            SaveUserText(UserTextPath, Text, True)
            Text = ""
        End If
    End Sub

#End Region

    Public Sub AddText(ByVal NewText As String)
        Text &= " " & NewText
    End Sub

#Region "ReplaceWords (Delete words from the user vocabulary)"
    Public Sub ReplaceWords(ByVal WordsToDelete() As String)
        Try
            ' A failed load is ignored, so deletion still runs on the text held in memory.
            Load()
        Catch e As Exception

        End Try

        For i As Integer = 0 To WordsToDelete.Length - 1
            ' Each word is a regex, and the match takes its delimiters with it. A second pass is
            ' needed because in " x x " the space shared by both matches is consumed by the first
            ' one.
            Text = System.Text.RegularExpressions.Regex.Replace(Text, "[\W\n\r\| ]" + WordsToDelete(i) + "[\W\r\n\| ]", "|")
            Text = System.Text.RegularExpressions.Regex.Replace(Text, "[\W\n\r\| ]" + WordsToDelete(i) + "[\W\r\n\| ]", "|")
            Text = System.Text.RegularExpressions.Regex.Replace(Text, "^" + WordsToDelete(i) + "[\W\r\n\| ]", "|")
            Text = System.Text.RegularExpressions.Regex.Replace(Text, "[\W\n\r\| ]" + WordsToDelete(i) + "$", "|")
        Next
        Text = System.Text.RegularExpressions.Regex.Replace(Text, "  +", " ")
        Text = System.Text.RegularExpressions.Regex.Replace(Text, "(\| ?)+", Environment.NewLine)

    End Sub
#End Region

    Public Function FilterLine(ByVal Line As String) As String
        ' Example: "  a\r\nb   c " becomes "a b c".
        Line = System.Text.RegularExpressions.Regex.Replace(Line, "[\r\n]+", " ")
        Line = System.Text.RegularExpressions.Regex.Replace(Line, "  +", " ")
        Line = Line.Trim()
        Return Line

    End Function

    Public ReadOnly Property UserText() As String
        Get
            Return Text
        End Get
    End Property

End Class
