<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Down
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_Down))
        Me.MenuItem_CheckUpdate = New System.Windows.Forms.MenuItem
        Me.MenuItem_Show = New System.Windows.Forms.MenuItem
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.MenuItem_Exit = New System.Windows.Forms.MenuItem
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.PrgX = New System.Windows.Forms.ProgressBar
        Me.GroupBox_Outer = New System.Windows.Forms.GroupBox
        Me.Cmd_Close = New System.Windows.Forms.Button
        Me.PrgX_All = New System.Windows.Forms.ProgressBar
        Me.LVX = New System.Windows.Forms.ListView
        Me.L_Status = New System.Windows.Forms.Label
        Me.Cmd_Update = New System.Windows.Forms.Button
        Me.Timer_Check = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox_Outer.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuItem_CheckUpdate
        '
        Me.MenuItem_CheckUpdate.DefaultItem = True
        Me.MenuItem_CheckUpdate.Index = 0
        Me.MenuItem_CheckUpdate.Text = "Check Update"
        '
        'MenuItem_Show
        '
        Me.MenuItem_Show.Index = 1
        Me.MenuItem_Show.Text = "Show"
        '
        'ContextMenu1
        '
        Me.ContextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem_CheckUpdate, Me.MenuItem_Show, Me.MenuItem_Exit})
        '
        'MenuItem_Exit
        '
        Me.MenuItem_Exit.Index = 2
        Me.MenuItem_Exit.Text = "Exit"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Visible = True
        '
        'PrgX
        '
        Me.PrgX.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PrgX.Location = New System.Drawing.Point(22, 312)
        Me.PrgX.Name = "PrgX"
        Me.PrgX.Size = New System.Drawing.Size(372, 11)
        Me.PrgX.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.PrgX.TabIndex = 7
        '
        'GroupBox_Outer
        '
        Me.GroupBox_Outer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox_Outer.Controls.Add(Me.Cmd_Close)
        Me.GroupBox_Outer.Controls.Add(Me.PrgX_All)
        Me.GroupBox_Outer.Controls.Add(Me.LVX)
        Me.GroupBox_Outer.Controls.Add(Me.L_Status)
        Me.GroupBox_Outer.Controls.Add(Me.PrgX)
        Me.GroupBox_Outer.Controls.Add(Me.Cmd_Update)
        Me.GroupBox_Outer.Location = New System.Drawing.Point(15, 11)
        Me.GroupBox_Outer.Name = "GroupBox_Outer"
        Me.GroupBox_Outer.Size = New System.Drawing.Size(415, 407)
        Me.GroupBox_Outer.TabIndex = 4
        Me.GroupBox_Outer.TabStop = False
        '
        'Cmd_Close
        '
        Me.Cmd_Close.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cmd_Close.AutoEllipsis = True
        Me.Cmd_Close.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cmd_Close.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmd_Close.Location = New System.Drawing.Point(212, 347)
        Me.Cmd_Close.Name = "Cmd_Close"
        Me.Cmd_Close.Size = New System.Drawing.Size(113, 33)
        Me.Cmd_Close.TabIndex = 1
        Me.Cmd_Close.Text = "關閉"
        Me.Cmd_Close.UseVisualStyleBackColor = True
        '
        'PrgX_All
        '
        Me.PrgX_All.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PrgX_All.Location = New System.Drawing.Point(22, 323)
        Me.PrgX_All.Name = "PrgX_All"
        Me.PrgX_All.Size = New System.Drawing.Size(372, 11)
        Me.PrgX_All.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.PrgX_All.TabIndex = 10
        '
        'LVX
        '
        Me.LVX.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LVX.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LVX.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LVX.Location = New System.Drawing.Point(22, 65)
        Me.LVX.Name = "LVX"
        Me.LVX.Size = New System.Drawing.Size(372, 246)
        Me.LVX.TabIndex = 2
        Me.LVX.UseCompatibleStateImageBehavior = False
        Me.LVX.View = System.Windows.Forms.View.Details
        '
        'L_Status
        '
        Me.L_Status.AutoSize = True
        Me.L_Status.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_Status.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.L_Status.Location = New System.Drawing.Point(18, 38)
        Me.L_Status.Name = "L_Status"
        Me.L_Status.Size = New System.Drawing.Size(72, 18)
        Me.L_Status.TabIndex = 3
        Me.L_Status.Text = "更新狀態"
        '
        'Cmd_Update
        '
        Me.Cmd_Update.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cmd_Update.AutoEllipsis = True
        Me.Cmd_Update.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmd_Update.Location = New System.Drawing.Point(87, 347)
        Me.Cmd_Update.Name = "Cmd_Update"
        Me.Cmd_Update.Size = New System.Drawing.Size(113, 33)
        Me.Cmd_Update.TabIndex = 0
        Me.Cmd_Update.Text = "更新"
        Me.Cmd_Update.UseVisualStyleBackColor = True
        '
        'Timer_Check
        '
        '
        'Form_Down
        '
        Me.AcceptButton = Me.Cmd_Update
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cmd_Close
        Me.ClientSize = New System.Drawing.Size(447, 431)
        Me.Controls.Add(Me.GroupBox_Outer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(360, 344)
        Me.Name = "Form_Down"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "線上更新"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.GroupBox_Outer.ResumeLayout(False)
        Me.GroupBox_Outer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItem_CheckUpdate As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Show As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem_Exit As System.Windows.Forms.MenuItem
    Private WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents PrgX As System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox_Outer As System.Windows.Forms.GroupBox
    Friend WithEvents LVX As System.Windows.Forms.ListView
    Friend WithEvents Cmd_Update As System.Windows.Forms.Button
    Friend WithEvents L_Status As System.Windows.Forms.Label
    Friend WithEvents PrgX_All As System.Windows.Forms.ProgressBar
    Friend WithEvents Cmd_Close As System.Windows.Forms.Button
    Friend WithEvents Timer_Check As System.Windows.Forms.Timer
End Class
