<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmInitializeTestParameters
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmInitializeTestParameters))
        Me.ChkListTests = New System.Windows.Forms.CheckedListBox
        Me.GrpInitTests = New System.Windows.Forms.GroupBox
        Me.OptSelectiveTests = New System.Windows.Forms.RadioButton
        Me.OptAllTests = New System.Windows.Forms.RadioButton
        Me.CmdClear = New System.Windows.Forms.Button
        Me.CmdOk = New System.Windows.Forms.Button
        Me.LblIndication = New System.Windows.Forms.Label
        Me.CmdCancel = New System.Windows.Forms.Button
        Me.GrpInitTests.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChkListTests
        '
        Me.ChkListTests.CheckOnClick = True
        Me.ChkListTests.ColumnWidth = 260
        Me.ChkListTests.Enabled = False
        Me.ChkListTests.Font = New System.Drawing.Font("Arial Unicode MS", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkListTests.FormattingEnabled = True
        Me.ChkListTests.HorizontalScrollbar = True
        Me.ChkListTests.IntegralHeight = False
        Me.ChkListTests.Location = New System.Drawing.Point(3, 29)
        Me.ChkListTests.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkListTests.MultiColumn = True
        Me.ChkListTests.Name = "ChkListTests"
        Me.ChkListTests.Size = New System.Drawing.Size(520, 145)
        Me.ChkListTests.TabIndex = 574
        '
        'GrpInitTests
        '
        Me.GrpInitTests.Controls.Add(Me.OptSelectiveTests)
        Me.GrpInitTests.Controls.Add(Me.OptAllTests)
        Me.GrpInitTests.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GrpInitTests.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.GrpInitTests.Location = New System.Drawing.Point(3, -5)
        Me.GrpInitTests.Name = "GrpInitTests"
        Me.GrpInitTests.Size = New System.Drawing.Size(520, 32)
        Me.GrpInitTests.TabIndex = 573
        Me.GrpInitTests.TabStop = False
        '
        'OptSelectiveTests
        '
        Me.OptSelectiveTests.AutoSize = True
        Me.OptSelectiveTests.Checked = True
        Me.OptSelectiveTests.Font = New System.Drawing.Font("Arial Unicode MS", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptSelectiveTests.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.OptSelectiveTests.Location = New System.Drawing.Point(74, 9)
        Me.OptSelectiveTests.Name = "OptSelectiveTests"
        Me.OptSelectiveTests.Size = New System.Drawing.Size(125, 19)
        Me.OptSelectiveTests.TabIndex = 1
        Me.OptSelectiveTests.TabStop = True
        Me.OptSelectiveTests.Text = "Selective Test(s)"
        Me.OptSelectiveTests.UseVisualStyleBackColor = True
        '
        'OptAllTests
        '
        Me.OptAllTests.AutoSize = True
        Me.OptAllTests.Font = New System.Drawing.Font("Arial Unicode MS", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptAllTests.Location = New System.Drawing.Point(313, 9)
        Me.OptAllTests.Name = "OptAllTests"
        Me.OptAllTests.Size = New System.Drawing.Size(76, 19)
        Me.OptAllTests.TabIndex = 0
        Me.OptAllTests.Text = "All Tests"
        Me.OptAllTests.UseVisualStyleBackColor = True
        '
        'CmdClear
        '
        Me.CmdClear.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(98, Byte), Integer), CType(CType(196, Byte), Integer))
        Me.CmdClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdClear.ForeColor = System.Drawing.Color.White
        Me.CmdClear.Location = New System.Drawing.Point(358, 175)
        Me.CmdClear.Name = "CmdClear"
        Me.CmdClear.Size = New System.Drawing.Size(80, 30)
        Me.CmdClear.TabIndex = 576
        Me.CmdClear.Text = "CLEAR"
        Me.CmdClear.UseVisualStyleBackColor = False
        '
        'CmdOk
        '
        Me.CmdOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(98, Byte), Integer), CType(CType(196, Byte), Integer))
        Me.CmdOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdOk.ForeColor = System.Drawing.Color.White
        Me.CmdOk.Location = New System.Drawing.Point(273, 175)
        Me.CmdOk.Name = "CmdOk"
        Me.CmdOk.Size = New System.Drawing.Size(80, 30)
        Me.CmdOk.TabIndex = 575
        Me.CmdOk.Text = "OK"
        Me.CmdOk.UseVisualStyleBackColor = False
        '
        'LblIndication
        '
        Me.LblIndication.AutoSize = True
        Me.LblIndication.Location = New System.Drawing.Point(13, 251)
        Me.LblIndication.Name = "LblIndication"
        Me.LblIndication.Size = New System.Drawing.Size(0, 13)
        Me.LblIndication.TabIndex = 577
        '
        'CmdCancel
        '
        Me.CmdCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(98, Byte), Integer), CType(CType(196, Byte), Integer))
        Me.CmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdCancel.ForeColor = System.Drawing.Color.White
        Me.CmdCancel.Location = New System.Drawing.Point(443, 175)
        Me.CmdCancel.Name = "CmdCancel"
        Me.CmdCancel.Size = New System.Drawing.Size(80, 30)
        Me.CmdCancel.TabIndex = 579
        Me.CmdCancel.Text = "CANCEL"
        Me.CmdCancel.UseVisualStyleBackColor = False
        '
        'FrmInitializeTestParameters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(187, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(530, 210)
        Me.Controls.Add(Me.CmdCancel)
        Me.Controls.Add(Me.LblIndication)
        Me.Controls.Add(Me.CmdClear)
        Me.Controls.Add(Me.CmdOk)
        Me.Controls.Add(Me.ChkListTests)
        Me.Controls.Add(Me.GrpInitTests)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Navy
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmInitializeTestParameters"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Upload Test Parameters"
        Me.GrpInitTests.ResumeLayout(False)
        Me.GrpInitTests.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ChkListTests As System.Windows.Forms.CheckedListBox
    Friend WithEvents GrpInitTests As System.Windows.Forms.GroupBox
    Friend WithEvents OptSelectiveTests As System.Windows.Forms.RadioButton
    Friend WithEvents OptAllTests As System.Windows.Forms.RadioButton
    Friend WithEvents CmdClear As System.Windows.Forms.Button
    Friend WithEvents CmdOk As System.Windows.Forms.Button
    Friend WithEvents LblIndication As System.Windows.Forms.Label
    Friend WithEvents CmdCancel As System.Windows.Forms.Button
End Class
