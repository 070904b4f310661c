<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserDic
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lstVocab As System.Windows.Forms.ListBox
    Friend WithEvents ctlHeader As System.Windows.Forms.Label
    Friend WithEvents ctlClose As System.Windows.Forms.Button
    Friend WithEvents ctlRemove As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ctlHeader = New System.Windows.Forms.Label
        Me.lstVocab = New System.Windows.Forms.ListBox
        Me.ctlClose = New System.Windows.Forms.Button
        Me.ctlRemove = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ctlHeader
        '
        Me.ctlHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ctlHeader.Location = New System.Drawing.Point(16, 8)
        Me.ctlHeader.Name = "ctlHeader"
        Me.ctlHeader.Size = New System.Drawing.Size(312, 24)
        Me.ctlHeader.TabIndex = 0
        Me.ctlHeader.Text = "Vocabulaire utilisateur :  "
        '
        'lstVocab
        '
        Me.lstVocab.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstVocab.ItemHeight = 20
        Me.lstVocab.Location = New System.Drawing.Point(32, 40)
        Me.lstVocab.Name = "lstVocab"
        Me.lstVocab.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstVocab.Size = New System.Drawing.Size(288, 344)
        Me.lstVocab.TabIndex = 1
        '
        'ctlClose
        '
        Me.ctlClose.Location = New System.Drawing.Point(208, 408)
        Me.ctlClose.Name = "ctlClose"
        Me.ctlClose.Size = New System.Drawing.Size(112, 48)
        Me.ctlClose.TabIndex = 3
        Me.ctlClose.Text = "Fermer"
        '
        'ctlRemove
        '
        Me.ctlRemove.Location = New System.Drawing.Point(40, 408)
        Me.ctlRemove.Name = "ctlRemove"
        Me.ctlRemove.Size = New System.Drawing.Size(112, 48)
        Me.ctlRemove.TabIndex = 4
        Me.ctlRemove.Text = "Supprimer les mots selectionnés"
        '
        'UserDic
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(352, 482)
        Me.Controls.Add(Me.ctlRemove)
        Me.Controls.Add(Me.ctlClose)
        Me.Controls.Add(Me.lstVocab)
        Me.Controls.Add(Me.ctlHeader)
        Me.Name = "UserDic"
        Me.Text = "Gestion du vocabulaire"
        Me.ResumeLayout(False)

    End Sub

End Class
