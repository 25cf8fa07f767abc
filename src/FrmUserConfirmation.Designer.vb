<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUserConfirmation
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmUserConfirmation))
        Me.ChkOverRef = New System.Windows.Forms.CheckBox
        Me.Lbl_1 = New System.Windows.Forms.Label
        Me.Lbl_3 = New System.Windows.Forms.Label
        Me.Lbl_2 = New System.Windows.Forms.Label
        Me.BtnNo = New System.Windows.Forms.Button
        Me.BtnYes = New System.Windows.Forms.Button
        Me.ChkOverWeakParam = New System.Windows.Forms.CheckBox
        Me.Lbl_4 = New System.Windows.Forms.Label
        Me.pnlBorder = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'ChkOverRef
        '
        Me.ChkOverRef.AutoSize = True
        Me.ChkOverRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkOverRef.Location = New System.Drawing.Point(51, 97)
        Me.ChkOverRef.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ChkOverRef.Name = "ChkOverRef"
        Me.ChkOverRef.Size = New System.Drawing.Size(238, 17)
        Me.ChkOverRef.TabIndex = 7
        Me.ChkOverRef.Text = "Overwrite Existing Reference Ranges"
        Me.ChkOverRef.UseVisualStyleBackColor = True
        '
        'Lbl_1
        '
        Me.Lbl_1.AutoSize = True
        Me.Lbl_1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_1.Location = New System.Drawing.Point(43, 16)
        Me.Lbl_1.Name = "Lbl_1"
        Me.Lbl_1.Size = New System.Drawing.Size(430, 13)
        Me.Lbl_1.TabIndex = 6
        Me.Lbl_1.Text = "Test exists in Parameter / History / Default Parameters / Calculated Items."
        '
        'Lbl_3
        '
        Me.Lbl_3.AutoSize = True
        Me.Lbl_3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_3.Location = New System.Drawing.Point(43, 71)
        Me.Lbl_3.Name = "Lbl_3"
        Me.Lbl_3.Size = New System.Drawing.Size(280, 13)
        Me.Lbl_3.TabIndex = 8
        Me.Lbl_3.Text = "Reference Ranges will be added, if not existing."
        '
        'Lbl_2
        '
        Me.Lbl_2.AutoSize = True
        Me.Lbl_2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_2.Location = New System.Drawing.Point(43, 43)
        Me.Lbl_2.Name = "Lbl_2"
        Me.Lbl_2.Size = New System.Drawing.Size(397, 13)
        Me.Lbl_2.TabIndex = 9
        Me.Lbl_2.Text = "Replace existing Test Parameters using the File selected for upload?"
        '
        'BtnNo
        '
        Me.BtnNo.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(98, Byte), Integer), CType(CType(196, Byte), Integer))
        Me.BtnNo.Font = New System.Drawing.Font("Arial Unicode MS", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnNo.ForeColor = System.Drawing.Color.White
        Me.BtnNo.Location = New System.Drawing.Point(443, 175)
        Me.BtnNo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.BtnNo.Name = "BtnNo"
        Me.BtnNo.Size = New System.Drawing.Size(80, 30)
        Me.BtnNo.TabIndex = 11
        Me.BtnNo.Text = "No"
        Me.BtnNo.UseVisualStyleBackColor = False
        '
        'BtnYes
        '
        Me.BtnYes.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(98, Byte), Integer), CType(CType(196, Byte), Integer))
        Me.BtnYes.Font = New System.Drawing.Font("Arial Unicode MS", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnYes.ForeColor = System.Drawing.Color.White
        Me.BtnYes.Location = New System.Drawing.Point(358, 175)
        Me.BtnYes.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.BtnYes.Name = "BtnYes"
        Me.BtnYes.Size = New System.Drawing.Size(80, 30)
        Me.BtnYes.TabIndex = 10
        Me.BtnYes.Text = "Yes"
        Me.BtnYes.UseVisualStyleBackColor = False
        '
        'ChkOverWeakParam
        '
        Me.ChkOverWeakParam.AutoSize = True
        Me.ChkOverWeakParam.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkOverWeakParam.Location = New System.Drawing.Point(51, 122)
        Me.ChkOverWeakParam.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ChkOverWeakParam.Name = "ChkOverWeakParam"
        Me.ChkOverWeakParam.Size = New System.Drawing.Size(289, 17)
        Me.ChkOverWeakParam.TabIndex = 13
        Me.ChkOverWeakParam.Text = "Overwrite Existing Weak (editable) Parameters"
        Me.ChkOverWeakParam.UseVisualStyleBackColor = True
        '
        'Lbl_4
        '
        Me.Lbl_4.AutoSize = True
        Me.Lbl_4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_4.Location = New System.Drawing.Point(65, 143)
        Me.Lbl_4.Name = "Lbl_4"
        Me.Lbl_4.Size = New System.Drawing.Size(409, 13)
        Me.Lbl_4.TabIndex = 14
        Me.Lbl_4.Text = "(Excluding Host Name,Online Calibration,Cuvette Wash,Warn Low Rgt)"
        '
        'pnlBorder
        '
        Me.pnlBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBorder.Location = New System.Drawing.Point(14, 1)
        Me.pnlBorder.Name = "pnlBorder"
        Me.pnlBorder.Size = New System.Drawing.Size(505, 168)
        Me.pnlBorder.TabIndex = 15
        '
        'FrmUserConfirmation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(187, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(530, 210)
        Me.ControlBox = False
        Me.Controls.Add(Me.Lbl_4)
        Me.Controls.Add(Me.ChkOverWeakParam)
        Me.Controls.Add(Me.BtnNo)
        Me.Controls.Add(Me.BtnYes)
        Me.Controls.Add(Me.Lbl_2)
        Me.Controls.Add(Me.Lbl_3)
        Me.Controls.Add(Me.ChkOverRef)
        Me.Controls.Add(Me.Lbl_1)
        Me.Controls.Add(Me.pnlBorder)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "FrmUserConfirmation"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "User Confirmation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ChkOverRef As System.Windows.Forms.CheckBox
    Friend WithEvents Lbl_1 As System.Windows.Forms.Label
    Friend WithEvents Lbl_3 As System.Windows.Forms.Label
    Friend WithEvents Lbl_2 As System.Windows.Forms.Label
    Friend WithEvents BtnNo As System.Windows.Forms.Button
    Friend WithEvents BtnYes As System.Windows.Forms.Button
    Friend WithEvents ChkOverWeakParam As System.Windows.Forms.CheckBox
    Friend WithEvents Lbl_4 As System.Windows.Forms.Label
    Friend WithEvents pnlBorder As System.Windows.Forms.Panel
End Class
