' Wraps an SWpredictor for callers that supply model files by name, and validates those names and
' files before loading. Both constructors always load with the language "fr". The constructor used
' also fixes whether the semantic predictor can ever be switched on. Predict hands the context and
' the current switches to GetWordsforContext, then records the context, its last word and the
' returned words for the Last* properties. The user and semantic switches and the filter flag are
' read on every Predict call, so changing them affects the next prediction only.
Option Explicit On
Option Strict On

Imports System.IO


Public Class WordPredictor

    ''' -----------------------------------------------------------------------------------------------------------------
    ''' ATTRIBUTES
    ''' -----------------------------------------------------------------------------------------------------------------
    Private _predictor As SWpredictor

    ''' <summary>
    ''' These three switches and the filter flag below are passed to GetWordsforContext on each
    ''' Predict call.
    ''' </summary>
    Private _userPredictorOn As Boolean
    Private _semPredictorOn As Boolean
    Private _semPredictorLoaded As Boolean
    Private _filterAlreadyShownWords As Boolean

    Private _context As String = ""
    Private _currentWord As String = ""
    ''' <summary>
    ''' Declared with upper bound -1 so it starts as an empty array. LastPredictedWords then returns
    ''' a zero-length array rather than Nothing before the first Predict.
    ''' </summary>
    Private _predictedWords(-1) As String


    ''' -----------------------------------------------------------------------------------------------------------------
    ''' CONSTRUCTOR(S)
    ''' -----------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal languageModelFileName As String, _
                   ByVal userLanguageModelFileName As String, _
                   ByVal userTextsFileName As String)

        ' Nothing and "" are both rejected with ArgumentNullException.
        If String.IsNullOrEmpty(languageModelFileName) Then Throw New ArgumentNullException("languageModelFileName")
        If String.IsNullOrEmpty(userLanguageModelFileName) Then Throw New ArgumentNullException("userLanguageModelFileName")
        If String.IsNullOrEmpty(userTextsFileName) Then Throw New ArgumentNullException("userTextsFileName")

        ' Only the two model files are checked for existence here; the user texts file is checked
        ' only for a non-empty name.
        If Not File.Exists(languageModelFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", languageModelFileName))
        If Not File.Exists(userLanguageModelFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", userLanguageModelFileName))

        ' Any exception from loading is replaced by a plain Exception carrying only "Loading
        ' error.", without the original as inner exception, so callers get no detail about which
        ' file failed.
        Try
            _predictor = New SWpredictor(languageModelFileName, userLanguageModelFileName, userTextsFileName, "", "fr")
        Catch ex As Exception
            Throw New Exception("Loading error.")
        End Try

        _filterAlreadyShownWords = True

        ' No semantic files were given, so the semantic predictor stays off and not loaded. The
        ' SemanticPredictorOn setter then ignores attempts to turn it on.
        _userPredictorOn = True
        _semPredictorOn = False
        _semPredictorLoaded = False

    End Sub

    Public Sub New(ByVal languageModelFileName As String, _
                    ByVal userLanguageModelFileName As String, _
                    ByVal userTextsFileName As String, _
                    ByVal semanticMatrixFileName As String, _
                    ByVal semanticWordsFileName As String, _
                    ByVal semanticLambdasFileName As String)

        If String.IsNullOrEmpty(languageModelFileName) Then Throw New ArgumentNullException("languageModelFileName")
        If String.IsNullOrEmpty(userLanguageModelFileName) Then Throw New ArgumentNullException("userLanguageModelFileName")
        If String.IsNullOrEmpty(userTextsFileName) Then Throw New ArgumentNullException("userTextsFileName")
        If String.IsNullOrEmpty(semanticMatrixFileName) Then Throw New ArgumentNullException("semanticMatrixFileName")
        If String.IsNullOrEmpty(semanticWordsFileName) Then Throw New ArgumentNullException("semanticWordsFileName")
        If String.IsNullOrEmpty(semanticLambdasFileName) Then Throw New ArgumentNullException("semanticLambdasFileName")

        If Not File.Exists(languageModelFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", languageModelFileName))
        If Not File.Exists(userLanguageModelFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", userLanguageModelFileName))
        If Not File.Exists(semanticMatrixFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", semanticMatrixFileName))
        If Not File.Exists(semanticWordsFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", semanticWordsFileName))
        If Not File.Exists(semanticLambdasFileName) Then Throw New FileNotFoundException("File 'FILE' not found.".Replace("FILE", semanticLambdasFileName))

        Try
            _predictor = New SWpredictor( _
                languageModelFileName, _
                userLanguageModelFileName, _
                userTextsFileName, _
                "", _
                "fr", _
                semanticMatrixFileName, _
                semanticWordsFileName, _
                semanticLambdasFileName)
        Catch ex As Exception
            Throw New Exception("Loading error.")
        End Try

        _filterAlreadyShownWords = True

        _userPredictorOn = True
        _semPredictorOn = True
        ' Marking the semantic predictor as loaded is what allows SemanticPredictorOn to be
        ' changed later.
        _semPredictorLoaded = True

    End Sub


    ''' -----------------------------------------------------------------------------------------------------------------
    ''' METHODS
    ''' -----------------------------------------------------------------------------------------------------------------
    Public Function Predict(ByVal context As String, ByVal count As Integer) As String()

        ' A Nothing context is treated as empty text.
        If context Is Nothing Then context = ""
        ' The current word is the text after the last space. For example, "le chat" gives "chat",
        ' while "le chat " gives "" because Split yields a trailing empty part. Split always
        ' returns at least one element, so the length check never skips.
        Dim contextParts() As String = context.Split(" "c)
        Dim currentWord As String = ""
        If contextParts.Length > 0 Then currentWord = contextParts(contextParts.Length - 1)

        Dim words() As String = _
            _predictor.GetWordsforContext( _
                context, count, False, _userPredictorOn, _
                _semPredictorOn, _filterAlreadyShownWords, -1 _
            )

        ' These are stored only after GetWordsforContext returns. If it throws, the Last*
        ' properties keep the values from the previous call.
        _context = context
        _currentWord = currentWord
        _predictedWords = words

        Return words

    End Function

    Public Property FilterAlreadyShownWords() As Boolean
        Get
            Return _filterAlreadyShownWords
        End Get
        Set(ByVal Value As Boolean)
            _filterAlreadyShownWords = Value
        End Set
    End Property

    Public ReadOnly Property LastContext() As String
        Get
            Return _context
        End Get
    End Property

    Public ReadOnly Property LastCurrentWord() As String
        Get
            Return _currentWord
        End Get
    End Property

    Public ReadOnly Property LastPredictedWords() As String()
        Get
            ' Returns the stored array itself, so changes a caller makes to its elements also show
            ' in later reads until the next Predict.
            Return _predictedWords
        End Get
    End Property

    Public Property UserPredictorOn() As Boolean
        Get
            Return _userPredictorOn
        End Get
        Set(ByVal Value As Boolean)
            _userPredictorOn = Value
        End Set
    End Property

    Public Sub ResetUserPredictor()
        _predictor.ResetUP()
    End Sub

    Public Sub SaveUserPredictor()
        _predictor.SaveUP()
    End Sub

    Public Sub ShowUserVocabulary()
        _predictor.StartUVM()
    End Sub


    Public ReadOnly Property SemanticPredictorLoaded() As Boolean
        Get
            Return _semPredictorLoaded
        End Get
    End Property

    Public Property SemanticPredictorOn() As Boolean
        Get
            Return _semPredictorOn
        End Get
        Set(ByVal Value As Boolean)
            ' When no semantic files were loaded, the assignment is silently dropped, so the value
            ' stays False.
            If _semPredictorLoaded = False Then Exit Property
            _semPredictorOn = Value
        End Set
    End Property

 

End Class
