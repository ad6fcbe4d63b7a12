<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog()
        Me.OpenButton = New System.Windows.Forms.Button()
        Me.versionlabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.QuickSearchRadio = New System.Windows.Forms.RadioButton()
        Me.FullSearchRadio = New System.Windows.Forms.RadioButton()
        Me.FoundLabel = New System.Windows.Forms.Label()
        Me.ExtractB = New System.Windows.Forms.Button()
        Me.InjectB = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'OpenFileDialog2
        '
        Me.OpenFileDialog2.FileName = "OpenFileDialog2"
        '
        'OpenButton
        '
        Me.OpenButton.Location = New System.Drawing.Point(12, 12)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(438, 24)
        Me.OpenButton.TabIndex = 3
        Me.OpenButton.Text = "Open"
        Me.OpenButton.UseVisualStyleBackColor = True
        '
        'versionlabel
        '
        Me.versionlabel.AutoSize = True
        Me.versionlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.versionlabel.Location = New System.Drawing.Point(456, 18)
        Me.versionlabel.Name = "versionlabel"
        Me.versionlabel.Size = New System.Drawing.Size(46, 13)
        Me.versionlabel.TabIndex = 677
        Me.versionlabel.Text = "ver-x.x.x"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(352, 141)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(150, 35)
        Me.Label1.TabIndex = 679
        Me.Label1.Text = "No saves found!" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pending further use."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(15, 136)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(377, 38)
        Me.ProgressBar1.TabIndex = 680
        '
        'QuickSearchRadio
        '
        Me.QuickSearchRadio.AutoSize = True
        Me.QuickSearchRadio.Checked = True
        Me.QuickSearchRadio.Location = New System.Drawing.Point(15, 205)
        Me.QuickSearchRadio.Name = "QuickSearchRadio"
        Me.QuickSearchRadio.Size = New System.Drawing.Size(90, 17)
        Me.QuickSearchRadio.TabIndex = 681
        Me.QuickSearchRadio.TabStop = True
        Me.QuickSearchRadio.Text = "Quick Search"
        Me.QuickSearchRadio.UseVisualStyleBackColor = True
        Me.QuickSearchRadio.Visible = False
        '
        'FullSearchRadio
        '
        Me.FullSearchRadio.AutoSize = True
        Me.FullSearchRadio.Enabled = False
        Me.FullSearchRadio.Location = New System.Drawing.Point(15, 228)
        Me.FullSearchRadio.Name = "FullSearchRadio"
        Me.FullSearchRadio.Size = New System.Drawing.Size(78, 17)
        Me.FullSearchRadio.TabIndex = 682
        Me.FullSearchRadio.Text = "Full Search"
        Me.FullSearchRadio.UseVisualStyleBackColor = True
        Me.FullSearchRadio.Visible = False
        '
        'FoundLabel
        '
        Me.FoundLabel.AutoSize = True
        Me.FoundLabel.Location = New System.Drawing.Point(12, 56)
        Me.FoundLabel.Name = "FoundLabel"
        Me.FoundLabel.Size = New System.Drawing.Size(134, 13)
        Me.FoundLabel.TabIndex = 683
        Me.FoundLabel.Text = "Save(s) found: Not started."
        '
        'ExtractB
        '
        Me.ExtractB.Enabled = False
        Me.ExtractB.Location = New System.Drawing.Point(12, 88)
        Me.ExtractB.Name = "ExtractB"
        Me.ExtractB.Size = New System.Drawing.Size(218, 24)
        Me.ExtractB.TabIndex = 684
        Me.ExtractB.Text = "Extract"
        Me.ExtractB.UseVisualStyleBackColor = True
        '
        'InjectB
        '
        Me.InjectB.Enabled = False
        Me.InjectB.Location = New System.Drawing.Point(236, 88)
        Me.InjectB.Name = "InjectB"
        Me.InjectB.Size = New System.Drawing.Size(214, 24)
        Me.InjectB.TabIndex = 685
        Me.InjectB.Text = "Inject"
        Me.InjectB.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(514, 184)
        Me.Controls.Add(Me.InjectB)
        Me.Controls.Add(Me.ExtractB)
        Me.Controls.Add(Me.FoundLabel)
        Me.Controls.Add(Me.FullSearchRadio)
        Me.Controls.Add(Me.QuickSearchRadio)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.versionlabel)
        Me.Controls.Add(Me.OpenButton)
        Me.Name = "Form1"
        Me.Text = "Bootleg GBA Save Extractor and Injector"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents OpenFileDialog2 As OpenFileDialog
    Friend WithEvents OpenButton As Button
    Friend WithEvents versionlabel As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents QuickSearchRadio As RadioButton
    Friend WithEvents FullSearchRadio As RadioButton
    Friend WithEvents FoundLabel As Label
    Friend WithEvents ExtractB As Button
    Friend WithEvents InjectB As Button
End Class
