''' <summary>
''' Dialog that lists the user vocabulary of a given predictor; its labels are localized for "fr"
''' and "de" only.
''' </summary>
Friend Class UserDic
    Inherits System.Windows.Forms.Form

    Dim Vocab() As String
    Dim mPredictor As SWpredictor

#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        AddHandler btnRemove.Click, AddressOf btnRemove_Click
    End Sub

#End Region

    Public Sub New(ByRef mPred As SWpredictor)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        mPredictor = mPred
        SetLabels(mPredictor.Language)
        FillList(mPredictor)
        ' Keeps the dialog above the calling window until the close button clears it again.
        Me.TopMost = True

        AddHandler btnRemove.Click, AddressOf btnRemove_Click
    End Sub


    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.TopMost = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Deletes the selected words from the user texts, rebuilds the user model from what is left
    ''' and lists the user vocabulary again.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Selected(lstVocab.SelectedItems.Count - 1) As String
        lstVocab.SelectedItems.CopyTo(Selected, 0)
        mPredictor.UP.UTM.ReplaceWords(Selected)
        mPredictor.RecalcUP()
        lstVocab.Items.Clear()
        FillList(mPredictor)
    End Sub

    Public Sub FillList(ByRef mPredictor As SWpredictor)
        Vocab = mPredictor.GetUserVocabulary
        For m = 0 To Vocab.Length - 1
            ' Entries equal to Nothing are skipped; in VB an empty string also compares equal to
            ' Nothing, so blank entries are never listed.
            If Vocab(m) <> Nothing Then lstVocab.Items.Add(Vocab(m))
        Next m
    End Sub

    Public Sub SetLabels(ByVal Lang As String)
        ' Any language other than "fr" or "de" keeps the French texts set by the designer.
        If Lang = "fr" Then
            Me.Text = "Gestion du vocabulaire"
            Me.lblHeader.Text = "Vocabulaire utilisateur:"
            Me.btnRemove.Text = "Enlever les mots selectionnés"
            Me.btnClose.Text = "Fermer"
        End If
        If Lang = "de" Then
            Me.Text = "Wortschatzsverwaltung"
            Me.lblHeader.Text = "Benutzerwortschatz verwalten"
            Me.btnRemove.Text = "Ausgewählte Wörter löschen"
            Me.btnClose.Text = "Schließen"
        End If
    End Sub

End Class
