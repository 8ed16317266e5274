<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Main
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_Main))
        Me.Timer_Conn = New System.Windows.Forms.Timer(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu()
        Me.Timer_Hide = New System.Windows.Forms.Timer(Me.components)
        Me.LVX = New System.Windows.Forms.ListView()
        Me.L_Status = New System.Windows.Forms.Label()
        Me.MenuItem_CheckUpdate = New System.Windows.Forms.MenuItem()
        Me.GroupBox_Outer = New System.Windows.Forms.GroupBox()
        Me.Cmd_Close = New System.Windows.Forms.Button()
        Me.Cmd_Update = New System.Windows.Forms.Button()
        Me.Panel_Prg = New System.Windows.Forms.Panel()
        Me.MenuItem_Exit = New System.Windows.Forms.MenuItem()
        Me.MenuItem_Show = New System.Windows.Forms.MenuItem()
        Me.GroupBox_Outer.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer_Conn
        '
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Box.jpg")
        Me.ImageList1.Images.SetKeyName(1, "Box_Back.jpg")
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Visible = True
        '
        'Timer_Hide
        '
        Me.Timer_Hide.Interval = 50
        '
        'LVX
        '
        Me.LVX.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LVX.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LVX.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LVX.Location = New System.Drawing.Point(22, 65)
        Me.LVX.Name = "LVX"
        Me.LVX.Size = New System.Drawing.Size(317, 206)
        Me.LVX.TabIndex = 8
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
        Me.L_Status.Size = New System.Drawing.Size(107, 18)
        Me.L_Status.TabIndex = 9
        Me.L_Status.Text = "Update Status"
        '
        'MenuItem_CheckUpdate
        '
        Me.MenuItem_CheckUpdate.DefaultItem = True
        Me.MenuItem_CheckUpdate.Index = -1
        Me.MenuItem_CheckUpdate.Text = "Check Update"
        '
        'GroupBox_Outer
        '
        Me.GroupBox_Outer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox_Outer.Controls.Add(Me.Cmd_Close)
        Me.GroupBox_Outer.Controls.Add(Me.Cmd_Update)
        Me.GroupBox_Outer.Controls.Add(Me.Panel_Prg)
        Me.GroupBox_Outer.Controls.Add(Me.LVX)
        Me.GroupBox_Outer.Controls.Add(Me.L_Status)
        Me.GroupBox_Outer.Location = New System.Drawing.Point(15, 11)
        Me.GroupBox_Outer.Name = "GroupBox_Outer"
        Me.GroupBox_Outer.Size = New System.Drawing.Size(360, 358)
        Me.GroupBox_Outer.TabIndex = 10
        Me.GroupBox_Outer.TabStop = False
        '
        'Cmd_Close
        '
        Me.Cmd_Close.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cmd_Close.AutoEllipsis = True
        Me.Cmd_Close.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmd_Close.Location = New System.Drawing.Point(195, 293)
        Me.Cmd_Close.Name = "Cmd_Close"
        Me.Cmd_Close.Size = New System.Drawing.Size(113, 33)
        Me.Cmd_Close.TabIndex = 1
        Me.Cmd_Close.Text = "Close"
        Me.Cmd_Close.UseVisualStyleBackColor = True
        '
        'Cmd_Update
        '
        Me.Cmd_Update.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Cmd_Update.AutoEllipsis = True
        Me.Cmd_Update.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmd_Update.Location = New System.Drawing.Point(70, 293)
        Me.Cmd_Update.Name = "Cmd_Update"
        Me.Cmd_Update.Size = New System.Drawing.Size(113, 33)
        Me.Cmd_Update.TabIndex = 0
        Me.Cmd_Update.Text = "Update"
        Me.Cmd_Update.UseVisualStyleBackColor = True
        '
        'Panel_Prg
        '
        Me.Panel_Prg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel_Prg.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Prg.Location = New System.Drawing.Point(2, 335)
        Me.Panel_Prg.Name = "Panel_Prg"
        Me.Panel_Prg.Size = New System.Drawing.Size(356, 19)
        Me.Panel_Prg.TabIndex = 13
        '
        'MenuItem_Exit
        '
        Me.MenuItem_Exit.Index = -1
        Me.MenuItem_Exit.Text = "Exit"
        '
        'MenuItem_Show
        '
        Me.MenuItem_Show.Index = -1
        Me.MenuItem_Show.Text = "Show"
        '
        'Form_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 393)
        Me.Controls.Add(Me.GroupBox_Outer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(280, 344)
        Me.Name = "Form_Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "線上更新"
        Me.GroupBox_Outer.ResumeLayout(False)
        Me.GroupBox_Outer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer_Conn As System.Windows.Forms.Timer
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Private WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Timer_Hide As System.Windows.Forms.Timer
    Friend WithEvents LVX As System.Windows.Forms.ListView
    Friend WithEvents L_Status As System.Windows.Forms.Label
    Friend WithEvents MenuItem_CheckUpdate As System.Windows.Forms.MenuItem
    Friend WithEvents GroupBox_Outer As System.Windows.Forms.GroupBox
    Friend WithEvents MenuItem_Exit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Show As System.Windows.Forms.MenuItem
    Friend WithEvents Panel_Prg As System.Windows.Forms.Panel
    Friend WithEvents Cmd_Close As System.Windows.Forms.Button
    Friend WithEvents Cmd_Update As System.Windows.Forms.Button

End Class
