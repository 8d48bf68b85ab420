<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserInterface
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserInterface))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btn_ShowShutdowns = New System.Windows.Forms.ToolStripMenuItem()
        Me.btn_AddNewShutdown = New System.Windows.Forms.ToolStripMenuItem()
        Me.btn_CancelNextShutdown = New System.Windows.Forms.ToolStripMenuItem()
        Me.txt_NextShutdown = New System.Windows.Forms.ToolStripTextBox()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_CancelNextShutdownForm = New System.Windows.Forms.Button()
        Me.btn_CloseWindow = New System.Windows.Forms.Button()
        Me.txt_NextShutdownForm = New System.Windows.Forms.Label()
        Me.txt_Version = New System.Windows.Forms.TextBox()
        Me.txt_Footer = New System.Windows.Forms.RichTextBox()
        Me.lst_Shutdowns = New System.Windows.Forms.DataGridView()
        Me.NextRunDateTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btn_AddCustomShutdownTime = New System.Windows.Forms.Button()
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.lst_Shutdowns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btn_ShowShutdowns, Me.btn_AddNewShutdown, Me.btn_CancelNextShutdown, Me.txt_NextShutdown})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(261, 88)
        '
        'btn_ShowShutdowns
        '
        Me.btn_ShowShutdowns.Name = "btn_ShowShutdowns"
        Me.btn_ShowShutdowns.Size = New System.Drawing.Size(260, 22)
        Me.btn_ShowShutdowns.Text = "Show All Configured Shutdowns"
        '
        'btn_AddNewShutdown
        '
        Me.btn_AddNewShutdown.Name = "btn_AddNewShutdown"
        Me.btn_AddNewShutdown.Size = New System.Drawing.Size(260, 22)
        Me.btn_AddNewShutdown.Text = "Add a Custom Shutdown Time"
        '
        'btn_CancelNextShutdown
        '
        Me.btn_CancelNextShutdown.Name = "btn_CancelNextShutdown"
        Me.btn_CancelNextShutdown.Size = New System.Drawing.Size(260, 22)
        Me.btn_CancelNextShutdown.Text = "Cancel Next Shutdown"
        '
        'txt_NextShutdown
        '
        Me.txt_NextShutdown.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_NextShutdown.ForeColor = System.Drawing.Color.Black
        Me.txt_NextShutdown.Name = "txt_NextShutdown"
        Me.txt_NextShutdown.ReadOnly = True
        Me.txt_NextShutdown.Size = New System.Drawing.Size(200, 16)
        Me.txt_NextShutdown.Text = "Next shutdown at:"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Connecting to server..."
        Me.NotifyIcon1.Visible = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(300, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "This computer will attempt to shut down at the following times: "
        '
        'btn_CancelNextShutdownForm
        '
        Me.btn_CancelNextShutdownForm.Location = New System.Drawing.Point(12, 165)
        Me.btn_CancelNextShutdownForm.Name = "btn_CancelNextShutdownForm"
        Me.btn_CancelNextShutdownForm.Size = New System.Drawing.Size(334, 23)
        Me.btn_CancelNextShutdownForm.TabIndex = 5
        Me.btn_CancelNextShutdownForm.Text = "Cancel The Next Shutdown Attempt"
        Me.btn_CancelNextShutdownForm.UseVisualStyleBackColor = True
        '
        'btn_CloseWindow
        '
        Me.btn_CloseWindow.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn_CloseWindow.Location = New System.Drawing.Point(12, 219)
        Me.btn_CloseWindow.Name = "btn_CloseWindow"
        Me.btn_CloseWindow.Size = New System.Drawing.Size(334, 23)
        Me.btn_CloseWindow.TabIndex = 6
        Me.btn_CloseWindow.Text = "Close This Window"
        Me.btn_CloseWindow.UseVisualStyleBackColor = True
        '
        'txt_NextShutdownForm
        '
        Me.txt_NextShutdownForm.AutoSize = True
        Me.txt_NextShutdownForm.Location = New System.Drawing.Point(12, 141)
        Me.txt_NextShutdownForm.Name = "txt_NextShutdownForm"
        Me.txt_NextShutdownForm.Size = New System.Drawing.Size(201, 13)
        Me.txt_NextShutdownForm.TabIndex = 7
        Me.txt_NextShutdownForm.Text = "The next configured shutdown will be at: "
        '
        'txt_Version
        '
        Me.txt_Version.BackColor = System.Drawing.SystemColors.Control
        Me.txt_Version.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_Version.Location = New System.Drawing.Point(12, 251)
        Me.txt_Version.Name = "txt_Version"
        Me.txt_Version.ReadOnly = True
        Me.txt_Version.Size = New System.Drawing.Size(334, 13)
        Me.txt_Version.TabIndex = 11
        Me.txt_Version.Text = "Version"
        Me.txt_Version.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txt_Footer
        '
        Me.txt_Footer.BackColor = System.Drawing.SystemColors.Control
        Me.txt_Footer.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_Footer.Location = New System.Drawing.Point(12, 274)
        Me.txt_Footer.Multiline = False
        Me.txt_Footer.Name = "txt_Footer"
        Me.txt_Footer.ReadOnly = True
        Me.txt_Footer.Size = New System.Drawing.Size(334, 18)
        Me.txt_Footer.TabIndex = 12
        Me.txt_Footer.Text = "Footer"
        '
        'lst_Shutdowns
        '
        Me.lst_Shutdowns.AllowUserToAddRows = False
        Me.lst_Shutdowns.AllowUserToDeleteRows = False
        Me.lst_Shutdowns.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.lst_Shutdowns.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.lst_Shutdowns.ColumnHeadersVisible = False
        Me.lst_Shutdowns.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NextRunDateTime})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.lst_Shutdowns.DefaultCellStyle = DataGridViewCellStyle1
        Me.lst_Shutdowns.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.lst_Shutdowns.Location = New System.Drawing.Point(12, 37)
        Me.lst_Shutdowns.MultiSelect = False
        Me.lst_Shutdowns.Name = "lst_Shutdowns"
        Me.lst_Shutdowns.ReadOnly = True
        Me.lst_Shutdowns.RowHeadersVisible = False
        Me.lst_Shutdowns.RowTemplate.ReadOnly = True
        Me.lst_Shutdowns.Size = New System.Drawing.Size(334, 91)
        Me.lst_Shutdowns.TabIndex = 13
        '
        'NextRunDateTime
        '
        Me.NextRunDateTime.DataPropertyName = "NextRunDateTime"
        Me.NextRunDateTime.HeaderText = "NextRunDateTime"
        Me.NextRunDateTime.Name = "NextRunDateTime"
        Me.NextRunDateTime.ReadOnly = True
        '
        'btn_AddCustomShutdownTime
        '
        Me.btn_AddCustomShutdownTime.Location = New System.Drawing.Point(12, 192)
        Me.btn_AddCustomShutdownTime.Name = "btn_AddCustomShutdownTime"
        Me.btn_AddCustomShutdownTime.Size = New System.Drawing.Size(334, 23)
        Me.btn_AddCustomShutdownTime.TabIndex = 14
        Me.btn_AddCustomShutdownTime.Text = "Add a Custom Shutdown Time"
        Me.btn_AddCustomShutdownTime.UseVisualStyleBackColor = True
        '
        'Timer
        '
        Me.Timer.Interval = 15000
        '
        'UserInterface
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btn_CloseWindow
        Me.ClientSize = New System.Drawing.Size(358, 302)
        Me.Controls.Add(Me.btn_AddCustomShutdownTime)
        Me.Controls.Add(Me.lst_Shutdowns)
        Me.Controls.Add(Me.txt_Footer)
        Me.Controls.Add(Me.txt_Version)
        Me.Controls.Add(Me.txt_NextShutdownForm)
        Me.Controls.Add(Me.btn_CloseWindow)
        Me.Controls.Add(Me.btn_CancelNextShutdownForm)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserInterface"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Desktop Shutdown Service"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip1.PerformLayout()
        CType(Me.lst_Shutdowns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents btn_ShowShutdowns As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btn_CancelNextShutdown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txt_NextShutdown As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btn_CancelNextShutdownForm As System.Windows.Forms.Button
    Friend WithEvents btn_CloseWindow As System.Windows.Forms.Button
    Friend WithEvents txt_NextShutdownForm As System.Windows.Forms.Label
    Friend WithEvents txt_Version As System.Windows.Forms.TextBox
    Friend WithEvents txt_Footer As System.Windows.Forms.RichTextBox
    Friend WithEvents lst_Shutdowns As System.Windows.Forms.DataGridView
    Friend WithEvents btn_AddCustomShutdownTime As System.Windows.Forms.Button
    Friend WithEvents btn_AddNewShutdown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NextRunDateTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Timer As System.Windows.Forms.Timer

End Class
