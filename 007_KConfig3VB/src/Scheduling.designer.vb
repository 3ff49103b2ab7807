<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Scheduling
    Inherits KMain.KDialog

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
        Me.cmbxActiveMacro = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.dpTime = New System.Windows.Forms.DateTimePicker()
        Me.chbxSun = New System.Windows.Forms.CheckBox()
        Me.chbxMon = New System.Windows.Forms.CheckBox()
        Me.chbxTue = New System.Windows.Forms.CheckBox()
        Me.chbxWed = New System.Windows.Forms.CheckBox()
        Me.chbxThr = New System.Windows.Forms.CheckBox()
        Me.chbxFri = New System.Windows.Forms.CheckBox()
        Me.chbxSat = New System.Windows.Forms.CheckBox()
        Me.lstviewST = New System.Windows.Forms.ListView()
        Me.ActiveMacro = New System.Windows.Forms.ColumnHeader()
        Me.Time = New System.Windows.Forms.ColumnHeader()
        Me.RepeatEvery = New System.Windows.Forms.ColumnHeader()
        Me.Desc = New System.Windows.Forms.ColumnHeader()
        Me.txtDesc = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnApplay = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmbxActiveMacro
        '
        Me.cmbxActiveMacro.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbxActiveMacro.FormattingEnabled = True
        Me.cmbxActiveMacro.Location = New System.Drawing.Point(12, 60)
        Me.cmbxActiveMacro.Name = "cmbxActiveMacro"
        Me.cmbxActiveMacro.Size = New System.Drawing.Size(257, 21)
        Me.cmbxActiveMacro.TabIndex = 0
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label14.Location = New System.Drawing.Point(9, 89)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(38, 15)
        Me.Label14.TabIndex = 53
        Me.Label14.Text = "Time:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label4.Location = New System.Drawing.Point(9, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 15)
        Me.Label4.TabIndex = 57
        Me.Label4.Text = "Active Trigger:"
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(12, 199)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(51, 22)
        Me.btnAdd.TabIndex = 59
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Enabled = False
        Me.btnDelete.Location = New System.Drawing.Point(114, 199)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(51, 22)
        Me.btnDelete.TabIndex = 60
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnEdit
        '
        Me.btnEdit.Location = New System.Drawing.Point(63, 199)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(51, 22)
        Me.btnEdit.TabIndex = 61
        Me.btnEdit.Text = "Edit"
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'dpTime
        '
        Me.dpTime.CustomFormat = "HH:mm"
        Me.dpTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dpTime.Location = New System.Drawing.Point(12, 107)
        Me.dpTime.Name = "dpTime"
        Me.dpTime.ShowUpDown = True
        Me.dpTime.Size = New System.Drawing.Size(67, 20)
        Me.dpTime.TabIndex = 65
        '
        'chbxSun
        '
        Me.chbxSun.AutoSize = True
        Me.chbxSun.Location = New System.Drawing.Point(15, 169)
        Me.chbxSun.Name = "chbxSun"
        Me.chbxSun.Size = New System.Drawing.Size(45, 17)
        Me.chbxSun.TabIndex = 67
        Me.chbxSun.Text = "Sun"
        Me.chbxSun.UseVisualStyleBackColor = True
        '
        'chbxMon
        '
        Me.chbxMon.AutoSize = True
        Me.chbxMon.Location = New System.Drawing.Point(66, 169)
        Me.chbxMon.Name = "chbxMon"
        Me.chbxMon.Size = New System.Drawing.Size(47, 17)
        Me.chbxMon.TabIndex = 68
        Me.chbxMon.Text = "Mon"
        Me.chbxMon.UseVisualStyleBackColor = True
        '
        'chbxTue
        '
        Me.chbxTue.AutoSize = True
        Me.chbxTue.Location = New System.Drawing.Point(119, 169)
        Me.chbxTue.Name = "chbxTue"
        Me.chbxTue.Size = New System.Drawing.Size(45, 17)
        Me.chbxTue.TabIndex = 69
        Me.chbxTue.Text = "Tue"
        Me.chbxTue.UseVisualStyleBackColor = True
        '
        'chbxWed
        '
        Me.chbxWed.AutoSize = True
        Me.chbxWed.Location = New System.Drawing.Point(170, 169)
        Me.chbxWed.Name = "chbxWed"
        Me.chbxWed.Size = New System.Drawing.Size(49, 17)
        Me.chbxWed.TabIndex = 70
        Me.chbxWed.Text = "Wed"
        Me.chbxWed.UseVisualStyleBackColor = True
        '
        'chbxThr
        '
        Me.chbxThr.AutoSize = True
        Me.chbxThr.Location = New System.Drawing.Point(227, 169)
        Me.chbxThr.Name = "chbxThr"
        Me.chbxThr.Size = New System.Drawing.Size(42, 17)
        Me.chbxThr.TabIndex = 71
        Me.chbxThr.Text = "Thr"
        Me.chbxThr.UseVisualStyleBackColor = True
        '
        'chbxFri
        '
        Me.chbxFri.AutoSize = True
        Me.chbxFri.Location = New System.Drawing.Point(281, 169)
        Me.chbxFri.Name = "chbxFri"
        Me.chbxFri.Size = New System.Drawing.Size(37, 17)
        Me.chbxFri.TabIndex = 72
        Me.chbxFri.Text = "Fri"
        Me.chbxFri.UseVisualStyleBackColor = True
        '
        'chbxSat
        '
        Me.chbxSat.AutoSize = True
        Me.chbxSat.Location = New System.Drawing.Point(334, 169)
        Me.chbxSat.Name = "chbxSat"
        Me.chbxSat.Size = New System.Drawing.Size(42, 17)
        Me.chbxSat.TabIndex = 73
        Me.chbxSat.Text = "Sat"
        Me.chbxSat.UseVisualStyleBackColor = True
        '
        'lstviewST
        '
        Me.lstviewST.BackColor = System.Drawing.SystemColors.Window
        Me.lstviewST.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ActiveMacro, Me.Time, Me.RepeatEvery, Me.Desc})
        Me.lstviewST.GridLines = True
        Me.lstviewST.Location = New System.Drawing.Point(12, 227)
        Me.lstviewST.Name = "lstviewST"
        Me.lstviewST.Size = New System.Drawing.Size(573, 193)
        Me.lstviewST.TabIndex = 79
        Me.lstviewST.UseCompatibleStateImageBehavior = False
        Me.lstviewST.View = System.Windows.Forms.View.Details
        '
        'ActiveMacro
        '
        Me.ActiveMacro.Text = "Active Trigger"
        Me.ActiveMacro.Width = 162
        '
        'Time
        '
        Me.Time.Text = "Time"
        Me.Time.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Time.Width = 88
        '
        'RepeatEvery
        '
        Me.RepeatEvery.Text = "Repeat Every"
        Me.RepeatEvery.Width = 129
        '
        'Desc
        '
        Me.Desc.Text = "Description"
        Me.Desc.Width = 165
        '
        'txtDesc
        '
        Me.txtDesc.Location = New System.Drawing.Point(246, 107)
        Me.txtDesc.MaxLength = 50
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.Size = New System.Drawing.Size(339, 20)
        Me.txtDesc.TabIndex = 80
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label6.Location = New System.Drawing.Point(243, 89)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 15)
        Me.Label6.TabIndex = 81
        Me.Label6.Text = "Description:"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(510, 426)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 89
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label7.Location = New System.Drawing.Point(9, 141)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(82, 15)
        Me.Label7.TabIndex = 94
        Me.Label7.Text = "Repeat Every:"
        '
        'btnApplay
        '
        Me.btnApplay.Enabled = False
        Me.btnApplay.Location = New System.Drawing.Point(165, 199)
        Me.btnApplay.Name = "btnApplay"
        Me.btnApplay.Size = New System.Drawing.Size(51, 22)
        Me.btnApplay.TabIndex = 95
        Me.btnApplay.Text = "Apply"
        Me.btnApplay.UseVisualStyleBackColor = True
        '
        'Scheduling
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(595, 461)
        Me.Controls.Add(Me.btnApplay)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lstviewST)
        Me.Controls.Add(Me.chbxSat)
        Me.Controls.Add(Me.chbxFri)
        Me.Controls.Add(Me.chbxThr)
        Me.Controls.Add(Me.chbxWed)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.chbxTue)
        Me.Controls.Add(Me.chbxMon)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtDesc)
        Me.Controls.Add(Me.chbxSun)
        Me.Controls.Add(Me.btnEdit)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.cmbxActiveMacro)
        Me.Controls.Add(Me.dpTime)
        Me.ForeColor = System.Drawing.Color.Black
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Scheduling"
        Me.ShowIcon = False
        Me.Text = "Scheduling"
        Me.Controls.SetChildIndex(Me.dpTime, 0)
        Me.Controls.SetChildIndex(Me.cmbxActiveMacro, 0)
        Me.Controls.SetChildIndex(Me.Label14, 0)
        Me.Controls.SetChildIndex(Me.Label4, 0)
        Me.Controls.SetChildIndex(Me.btnAdd, 0)
        Me.Controls.SetChildIndex(Me.btnDelete, 0)
        Me.Controls.SetChildIndex(Me.btnEdit, 0)
        Me.Controls.SetChildIndex(Me.chbxSun, 0)
        Me.Controls.SetChildIndex(Me.txtDesc, 0)
        Me.Controls.SetChildIndex(Me.Label6, 0)
        Me.Controls.SetChildIndex(Me.chbxMon, 0)
        Me.Controls.SetChildIndex(Me.chbxTue, 0)
        Me.Controls.SetChildIndex(Me.Label7, 0)
        Me.Controls.SetChildIndex(Me.chbxWed, 0)
        Me.Controls.SetChildIndex(Me.chbxThr, 0)
        Me.Controls.SetChildIndex(Me.chbxFri, 0)
        Me.Controls.SetChildIndex(Me.chbxSat, 0)
        Me.Controls.SetChildIndex(Me.lstviewST, 0)
        Me.Controls.SetChildIndex(Me.btnClose, 0)
        Me.Controls.SetChildIndex(Me.btnApplay, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbxActiveMacro As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnEdit As System.Windows.Forms.Button
    Friend WithEvents dpTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents chbxSun As System.Windows.Forms.CheckBox
    Friend WithEvents chbxMon As System.Windows.Forms.CheckBox
    Friend WithEvents chbxTue As System.Windows.Forms.CheckBox
    Friend WithEvents chbxWed As System.Windows.Forms.CheckBox
    Friend WithEvents chbxThr As System.Windows.Forms.CheckBox
    Friend WithEvents chbxFri As System.Windows.Forms.CheckBox
    Friend WithEvents chbxSat As System.Windows.Forms.CheckBox
    Friend WithEvents lstviewST As System.Windows.Forms.ListView
    Friend WithEvents ActiveMacro As System.Windows.Forms.ColumnHeader
    Friend WithEvents Time As System.Windows.Forms.ColumnHeader
    Friend WithEvents RepeatEvery As System.Windows.Forms.ColumnHeader
    Friend WithEvents Desc As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnApplay As System.Windows.Forms.Button
End Class
