<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_UpdateReadme
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Txt_Readme = New System.Windows.Forms.TextBox()
        Me.Cmd_OK = New System.Windows.Forms.Button()
        Me.Cmd_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Txt_Readme
        '
        Me.Txt_Readme.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Txt_Readme.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Txt_Readme.Location = New System.Drawing.Point(12, 12)
        Me.Txt_Readme.Multiline = True
        Me.Txt_Readme.Name = "Txt_Readme"
        Me.Txt_Readme.ReadOnly = True
        Me.Txt_Readme.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.Txt_Readme.Size = New System.Drawing.Size(400, 240)
        Me.Txt_Readme.TabIndex = 2
        '
        'Cmd_OK
        '
        Me.Cmd_OK.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cmd_OK.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmd_OK.Location = New System.Drawing.Point(87, 265)
        Me.Cmd_OK.Name = "Cmd_OK"
        Me.Cmd_OK.Size = New System.Drawing.Size(113, 33)
        Me.Cmd_OK.TabIndex = 0
        Me.Cmd_OK.Text = "更新"
        Me.Cmd_OK.UseVisualStyleBackColor = True
        '
        'Cmd_Cancel
        '
        Me.Cmd_Cancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cmd_Cancel.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmd_Cancel.Location = New System.Drawing.Point(224, 265)
        Me.Cmd_Cancel.Name = "Cmd_Cancel"
        Me.Cmd_Cancel.Size = New System.Drawing.Size(113, 33)
        Me.Cmd_Cancel.TabIndex = 1
        Me.Cmd_Cancel.Text = "取消"
        Me.Cmd_Cancel.UseVisualStyleBackColor = True
        '
        'Form_UpdateReadme
        '
        Me.AcceptButton = Me.Cmd_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cmd_Cancel
        Me.ClientSize = New System.Drawing.Size(424, 310)
        Me.Controls.Add(Me.Txt_Readme)
        Me.Controls.Add(Me.Cmd_OK)
        Me.Controls.Add(Me.Cmd_Cancel)
        Me.MinimizeBox = False
        Me.Name = "Form_UpdateReadme"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "更新說明"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Txt_Readme As System.Windows.Forms.TextBox
    Friend WithEvents Cmd_OK As System.Windows.Forms.Button
    Friend WithEvents Cmd_Cancel As System.Windows.Forms.Button
End Class
