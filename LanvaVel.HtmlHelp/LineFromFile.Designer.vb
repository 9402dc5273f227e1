<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LineFromFile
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
        Me.components = New System.ComponentModel.Container()
        Me.txtLine = New System.Windows.Forms.TextBox()
        Me.btnNextLine = New System.Windows.Forms.Button()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.btnNextFile = New System.Windows.Forms.Button()
        Me.txtLineNumber = New System.Windows.Forms.TextBox()
        Me.txtCharNumber = New System.Windows.Forms.TextBox()
        Me.btnShowChar = New System.Windows.Forms.Button()
        Me.txtChar = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'txtLine
        '
        Me.txtLine.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLine.Font = New System.Drawing.Font("Courier New", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtLine.Location = New System.Drawing.Point(12, 51)
        Me.txtLine.Multiline = True
        Me.txtLine.Name = "txtLine"
        Me.txtLine.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLine.Size = New System.Drawing.Size(879, 250)
        Me.txtLine.TabIndex = 0
        Me.txtLine.Text = "12345678901234567890123456789012345678901234567890123456789012345678901234567890" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "1=81" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'btnNextLine
        '
        Me.btnNextLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNextLine.Location = New System.Drawing.Point(529, 21)
        Me.btnNextLine.Name = "btnNextLine"
        Me.btnNextLine.Size = New System.Drawing.Size(107, 26)
        Me.btnNextLine.TabIndex = 1
        Me.btnNextLine.Text = "След.Строка"
        Me.btnNextLine.UseVisualStyleBackColor = True
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(12, 25)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(51, 17)
        Me.lblFile.TabIndex = 2
        Me.lblFile.Text = "Label1"
        '
        'btnNextFile
        '
        Me.btnNextFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNextFile.Location = New System.Drawing.Point(816, 22)
        Me.btnNextFile.Name = "btnNextFile"
        Me.btnNextFile.Size = New System.Drawing.Size(75, 26)
        Me.btnNextFile.TabIndex = 3
        Me.btnNextFile.Text = "NextFile"
        Me.btnNextFile.UseVisualStyleBackColor = True
        '
        'txtLineNumber
        '
        Me.txtLineNumber.Location = New System.Drawing.Point(468, 22)
        Me.txtLineNumber.Name = "txtLineNumber"
        Me.txtLineNumber.Size = New System.Drawing.Size(46, 22)
        Me.txtLineNumber.TabIndex = 4
        Me.txtLineNumber.Text = "1"
        '
        'txtCharNumber
        '
        Me.txtCharNumber.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCharNumber.Location = New System.Drawing.Point(468, 308)
        Me.txtCharNumber.Name = "txtCharNumber"
        Me.txtCharNumber.Size = New System.Drawing.Size(46, 22)
        Me.txtCharNumber.TabIndex = 5
        Me.txtCharNumber.Text = "80"
        '
        'btnShowChar
        '
        Me.btnShowChar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnShowChar.Location = New System.Drawing.Point(529, 307)
        Me.btnShowChar.Name = "btnShowChar"
        Me.btnShowChar.Size = New System.Drawing.Size(152, 26)
        Me.btnShowChar.TabIndex = 6
        Me.btnShowChar.Text = "Показать символ ->"
        Me.btnShowChar.UseVisualStyleBackColor = True
        '
        'txtChar
        '
        Me.txtChar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtChar.BackColor = System.Drawing.Color.LemonChiffon
        Me.txtChar.Location = New System.Drawing.Point(687, 308)
        Me.txtChar.Name = "txtChar"
        Me.txtChar.Size = New System.Drawing.Size(204, 22)
        Me.txtChar.TabIndex = 7
        Me.txtChar.Text = "1234567890"
        '
        'LineFromFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(903, 361)
        Me.Controls.Add(Me.txtChar)
        Me.Controls.Add(Me.btnShowChar)
        Me.Controls.Add(Me.txtCharNumber)
        Me.Controls.Add(Me.txtLineNumber)
        Me.Controls.Add(Me.btnNextFile)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.btnNextLine)
        Me.Controls.Add(Me.txtLine)
        Me.Name = "LineFromFile"
        Me.Text = "LineFromFile"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLine As System.Windows.Forms.TextBox
    Friend WithEvents btnNextLine As System.Windows.Forms.Button
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents btnNextFile As System.Windows.Forms.Button
    Friend WithEvents txtLineNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtCharNumber As System.Windows.Forms.TextBox
    Friend WithEvents btnShowChar As System.Windows.Forms.Button
    Friend WithEvents txtChar As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
