<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLoadDefaultPara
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
        Dim BoldFont As New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Dim ButtonColor As System.Drawing.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(98, Byte), Integer), CType(CType(196, Byte), Integer))
        Me.tcUploadValues = New System.Windows.Forms.TabControl
        Me.tbpUploadTest = New System.Windows.Forms.TabPage
        Me.BtnTestUpload = New System.Windows.Forms.Button
        Me.lblTestFolderPathHd = New System.Windows.Forms.Label
        Me.txtTestFolderPath = New System.Windows.Forms.TextBox
        Me.tbpUploadCons = New System.Windows.Forms.TabPage
        Me.BtnConsUpload = New System.Windows.Forms.Button
        Me.lblConsFileHd = New System.Windows.Forms.Label
        Me.txtConsFilePath = New System.Windows.Forms.TextBox
        Me.LvwErrorList = New System.Windows.Forms.ListView
        Me.lblPath = New System.Windows.Forms.Label
        Me.lblLogPathInfo = New System.Windows.Forms.Label
        Me.lblStatus = New System.Windows.Forms.Label
        Me.lblStatusMessage = New System.Windows.Forms.Label
        Me.lblVersionNo = New System.Windows.Forms.Label
        Me.BtnExit = New System.Windows.Forms.Button
        Me.ofdUploadCntrls = New System.Windows.Forms.OpenFileDialog
        Me.fbdUploadTest = New System.Windows.Forms.FolderBrowserDialog
        Me.tcUploadValues.SuspendLayout()
        Me.tbpUploadTest.SuspendLayout()
        Me.tbpUploadCons.SuspendLayout()
        Me.SuspendLayout()
        '
        'tcUploadValues
        '
        Me.tcUploadValues.Controls.Add(Me.tbpUploadTest)
        Me.tcUploadValues.Controls.Add(Me.tbpUploadCons)
        Me.tcUploadValues.Location = New System.Drawing.Point(12, 12)
        Me.tcUploadValues.Name = "tcUploadValues"
        Me.tcUploadValues.SelectedIndex = 0
        Me.tcUploadValues.Size = New System.Drawing.Size(656, 100)
        Me.tcUploadValues.TabIndex = 0
        '
        'tbpUploadTest
        '
        Me.tbpUploadTest.Controls.Add(Me.BtnTestUpload)
        Me.tbpUploadTest.Controls.Add(Me.lblTestFolderPathHd)
        Me.tbpUploadTest.Controls.Add(Me.txtTestFolderPath)
        Me.tbpUploadTest.Location = New System.Drawing.Point(4, 22)
        Me.tbpUploadTest.Name = "tbpUploadTest"
        Me.tbpUploadTest.Size = New System.Drawing.Size(648, 74)
        Me.tbpUploadTest.TabIndex = 0
        Me.tbpUploadTest.Text = "Upload Test"
        '
        'BtnTestUpload
        '
        Me.BtnTestUpload.BackColor = ButtonColor
        Me.BtnTestUpload.ForeColor = System.Drawing.Color.White
        Me.BtnTestUpload.Location = New System.Drawing.Point(10, 22)
        Me.BtnTestUpload.Name = "BtnTestUpload"
        Me.BtnTestUpload.Size = New System.Drawing.Size(150, 30)
        Me.BtnTestUpload.TabIndex = 0
        Me.BtnTestUpload.Text = "Upload Test"
        Me.BtnTestUpload.UseVisualStyleBackColor = False
        '
        'lblTestFolderPathHd
        '
        Me.lblTestFolderPathHd.AutoSize = True
        Me.lblTestFolderPathHd.Location = New System.Drawing.Point(175, 10)
        Me.lblTestFolderPathHd.Name = "lblTestFolderPathHd"
        Me.lblTestFolderPathHd.Text = "Test Folder :"
        '
        'txtTestFolderPath
        '
        Me.txtTestFolderPath.Location = New System.Drawing.Point(175, 30)
        Me.txtTestFolderPath.Name = "txtTestFolderPath"
        Me.txtTestFolderPath.ReadOnly = True
        Me.txtTestFolderPath.Size = New System.Drawing.Size(460, 20)
        Me.txtTestFolderPath.TabStop = False
        '
        'tbpUploadCons
        '
        Me.tbpUploadCons.Controls.Add(Me.BtnConsUpload)
        Me.tbpUploadCons.Controls.Add(Me.lblConsFileHd)
        Me.tbpUploadCons.Controls.Add(Me.txtConsFilePath)
        Me.tbpUploadCons.Location = New System.Drawing.Point(4, 22)
        Me.tbpUploadCons.Name = "tbpUploadCons"
        Me.tbpUploadCons.Size = New System.Drawing.Size(648, 74)
        Me.tbpUploadCons.TabIndex = 1
        Me.tbpUploadCons.Text = "Upload Consumable"
        '
        'BtnConsUpload
        '
        Me.BtnConsUpload.BackColor = ButtonColor
        Me.BtnConsUpload.ForeColor = System.Drawing.Color.White
        Me.BtnConsUpload.Location = New System.Drawing.Point(10, 22)
        Me.BtnConsUpload.Name = "BtnConsUpload"
        Me.BtnConsUpload.Size = New System.Drawing.Size(150, 30)
        Me.BtnConsUpload.TabIndex = 0
        Me.BtnConsUpload.Text = "Upload Consumable"
        Me.BtnConsUpload.UseVisualStyleBackColor = False
        '
        'lblConsFileHd
        '
        Me.lblConsFileHd.AutoSize = True
        Me.lblConsFileHd.Location = New System.Drawing.Point(175, 10)
        Me.lblConsFileHd.Name = "lblConsFileHd"
        Me.lblConsFileHd.Text = "Consumable File :"
        '
        'txtConsFilePath
        '
        Me.txtConsFilePath.Location = New System.Drawing.Point(175, 30)
        Me.txtConsFilePath.Name = "txtConsFilePath"
        Me.txtConsFilePath.ReadOnly = True
        Me.txtConsFilePath.Size = New System.Drawing.Size(460, 20)
        Me.txtConsFilePath.TabStop = False
        '
        'LvwErrorList
        '
        Me.LvwErrorList.FullRowSelect = True
        Me.LvwErrorList.GridLines = True
        Me.LvwErrorList.Location = New System.Drawing.Point(12, 120)
        Me.LvwErrorList.Name = "LvwErrorList"
        Me.LvwErrorList.Size = New System.Drawing.Size(656, 300)
        Me.LvwErrorList.TabIndex = 1
        Me.LvwErrorList.View = System.Windows.Forms.View.Details
        '
        'lblPath
        '
        Me.lblPath.AutoSize = True
        Me.lblPath.Location = New System.Drawing.Point(12, 430)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Text = "Log File :"
        '
        'lblLogPathInfo
        '
        Me.lblLogPathInfo.AutoSize = True
        Me.lblLogPathInfo.Location = New System.Drawing.Point(80, 430)
        Me.lblLogPathInfo.Name = "lblLogPathInfo"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 455)
        Me.lblStatus.Name = "lblStatus"
        '
        'lblStatusMessage
        '
        Me.lblStatusMessage.AutoSize = True
        Me.lblStatusMessage.Location = New System.Drawing.Point(300, 455)
        Me.lblStatusMessage.Name = "lblStatusMessage"
        Me.lblStatusMessage.Visible = False
        '
        'lblVersionNo
        '
        Me.lblVersionNo.AutoSize = True
        Me.lblVersionNo.Location = New System.Drawing.Point(12, 490)
        Me.lblVersionNo.Name = "lblVersionNo"
        '
        'BtnExit
        '
        Me.BtnExit.BackColor = ButtonColor
        Me.BtnExit.Font = New System.Drawing.Font("Arial Unicode MS", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.ForeColor = System.Drawing.Color.White
        Me.BtnExit.Location = New System.Drawing.Point(588, 480)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(80, 30)
        Me.BtnExit.TabIndex = 2
        Me.BtnExit.Text = "Exit"
        Me.BtnExit.UseVisualStyleBackColor = False
        '
        'FrmLoadDefaultPara
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(187, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(680, 520)
        Me.Controls.Add(Me.tcUploadValues)
        Me.Controls.Add(Me.LvwErrorList)
        Me.Controls.Add(Me.lblPath)
        Me.Controls.Add(Me.lblLogPathInfo)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblStatusMessage)
        Me.Controls.Add(Me.lblVersionNo)
        Me.Controls.Add(Me.BtnExit)
        Me.Font = BoldFont
        Me.ForeColor = System.Drawing.Color.Navy
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FrmLoadDefaultPara"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Consumable Management"
        Me.tcUploadValues.ResumeLayout(False)
        Me.tbpUploadTest.ResumeLayout(False)
        Me.tbpUploadTest.PerformLayout()
        Me.tbpUploadCons.ResumeLayout(False)
        Me.tbpUploadCons.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

        AddHandler Me.BtnTestUpload.Click, AddressOf Me.BtnTestUpload_Click
        AddHandler Me.BtnConsUpload.Click, AddressOf Me.BtnConsUpload_Click
        AddHandler Me.BtnExit.Click, AddressOf Me.BtnExit_Click
        AddHandler Me.lblStatusMessage.TextChanged, AddressOf Me.lblStatusMessage_TextChanged
    End Sub
End Class
