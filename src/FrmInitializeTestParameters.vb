' A dialog that shows a checked list of items and returns the ticked values as a comma-separated
' string in Tag, with DialogResult OK. Each constructor sets a mode string. The folder constructor
' lists *.ENC files by short name. The table constructor binds the caller's own columns. The third
' constructor only stores values. The mode then steers the messages and the confirmation prompt in
' CmdOk_Click. Load fills ObjCntrl from the owner form, and PriSubPassMessage relies on it being
' filled.
Option Strict On
Public Class FrmInitializeTestParameters

    ''' <summary>
    ''' Folder mode. Any setup error is logged rather than thrown, so the caller still gets a form
    ''' to show.
    ''' </summary>
    Public Sub New(ByVal strFolderPath As String)
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Try
            StrPriOperationType = "UploadTest"
            ChkListTests.ColumnWidth = 260
            Me.Text = "Upload Test Parameters"
            SelectFilesFromFolder(strFolderPath)
        Catch ex As Exception
            ErrorLog(ex, "FrmInitializeTestParameters.New", False)
        End Try
    End Sub
    ''' <summary>
    ''' Table mode. The display and value column names must exist in DtTestList, because the list
    ''' binds to them directly.
    ''' </summary>
    Public Sub New(ByVal DtTestList As DataTable, ByVal StrDisplayColName As String, ByVal StrValueColName As String)
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Try
            StrPriOperationType = "UploadCons"
            ChkListTests.ColumnWidth = 100
            Me.Text = "Upload Consumable"
            SelectTestFromXML(DtTestList, StrDisplayColName, StrValueColName)
        Catch ex As Exception
            ErrorLog(ex, "FrmInitializeTestParameters.New", False)
        End Try
    End Sub
    ''' <summary>
    ''' Fills no list. CShort throws OverflowException for an instrument above 32767. That exception
    ''' is caught and logged, and the distributor field then stays 0.
    ''' </summary>
    Public Sub New(ByVal objLocOperationType As String, ByVal Instrument As Integer, ByVal distributor As Short, Optional ByVal TestCodes As String = "")
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Try
            StrPriOperationType = objLocOperationType
            StrPriCopyTestCodes = TestCodes
            IntPriValidInstrument = CShort(Instrument)
            IntPriValidDistributor = distributor
        Catch ex As Exception
            ErrorLog(ex, "FrmInitializeTestParameters.New", False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns test list from given DT
    ''' </summary>
    ''' <param name="dtTestNameForSel"></param>
    ''' <param name="StrDisplayColName"></param>
    ''' <param name="StrValueColName"></param>
    ''' <remarks></remarks>
    Private Sub SelectTestFromXML(ByVal dtTestNameForSel As DataTable, ByVal StrDisplayColName As String, ByVal StrValueColName As String)
        Try
            ' With a Nothing table the list stays empty, so CmdOk_Click later finds zero ticked
            ' items.
            If Not IsNothing(dtTestNameForSel) Then
                ChkListTests.DataSource = dtTestNameForSel
                ChkListTests.DisplayMember = StrDisplayColName
                ChkListTests.ValueMember = StrValueColName
            End If
        Catch ex As Exception
            ErrorLog(ex, "SelectTestFromXML", False)
        End Try
    End Sub

    ''' <summary>
    ''' To show the list of *.ENC files on the CheckListBox which are present in the given folder
    ''' </summary>
    ''' <param name="strFolderPath"></param>
    ''' <remarks></remarks>
    Private Sub SelectFilesFromFolder(ByVal strFolderPath As String)
        ''Try-Catch Block
        Try
            ''Folder Info object for selected folder
            Dim objDirInfo As New IO.DirectoryInfo(strFolderPath)
            If objDirInfo.Exists = False Then
                ' The caller reads ValidationMsg to learn why no list was shown.
                strValidationMsg = "Invalid Directory Selection."
                Me.Close()
                Exit Sub
            End If
            Dim filesInfo() As System.IO.FileInfo
            'Read only *.ENC file from the selected folder
            filesInfo = objDirInfo.GetFiles("*.ENC")
            ' With no files the loop below adds no rows and never binds the list.
            If filesInfo.Length = 0 Then
                strValidationMsg = "ENC File(s) not found."
                Me.Close()
            End If
            Dim dtsTestFiles As DataSet = New DataSet
            ''Defining datatable struture
            Dim dtvTempTblStruc As DataTable = New DataTable
            ' TestShortName is what the user sees. EncFileName is the value that CmdOk_Click
            ' collects into Tag.
            dtvTempTblStruc.Columns.Add("TestShortName", System.Type.GetType("System.String"))
            dtvTempTblStruc.Columns.Add("EncFileName", System.Type.GetType("System.String"))
            dtsTestFiles.Tables.Add(dtvTempTblStruc)
            For Each fiCurrFile As IO.FileInfo In filesInfo
                'Try catch Block
                Try
                    Dim strTestName As String = ""
                    ' Get Test short name from file name
                    strTestName = fiCurrFile.Name.Replace("TestParam_", "")
                    strTestName = Replace(strTestName, ".ENC", "", Compare:=CompareMethod.Text)
                    If strTestName.Trim() <> "" Then
                        Dim drCurrRow As DataRow = dtvTempTblStruc.NewRow()
                        drCurrRow.Item("TestShortName") = strTestName
                        drCurrRow.Item("EncFileName") = fiCurrFile.Name
                        dtvTempTblStruc.Rows.Add(drCurrRow)
                        ' The list is rebound after every added row, so it ends up showing the
                        ' whole table. Because of the inner Try, a failing file is logged and the
                        ' remaining files are still listed.
                        ChkListTests.DataSource = dtvTempTblStruc
                        ChkListTests.DisplayMember = "TestShortName"
                        ChkListTests.ValueMember = "EncFileName"
                    End If
                Catch ex As Exception
                    ErrorLog(ex, "SelectFilesFromFolder", False)
                End Try
            Next
        Catch ex As Exception
            ErrorLog(ex, "SelectFilesFromFolder", False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on both checking and unchecking the option, and ticks every item either way.
    ''' </summary>
    Private Sub OptAllTests_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptAllTests.CheckedChanged
        ''' <summary>
        ''' To Check all items in CheckBox list based on All Select options
        ''' </summary>
        ''' <remarks></remarks>
        Try
            For intTestCount As Integer = 0 To ChkListTests.Items.Count - 1
                ChkListTests.SetItemChecked(intTestCount, True)
            Next
        Catch ex As Exception
            ErrorLog(ex, "OptAllTests_CheckedChanged", False)
        End Try
    End Sub
    ''' <summary>
    ''' Re-enables the list and unticks every item, on either change of the option.
    ''' </summary>
    Private Sub OptSelectiveTests_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptSelectiveTests.CheckedChanged
        Try
            ChkListTests.Enabled = True
            For intTestCount As Integer = 0 To ChkListTests.Items.Count - 1
                ChkListTests.SetItemChecked(intTestCount, False)
            Next
        Catch ex As Exception
            ErrorLog(ex, "OptSelectiveTests_CheckedChanged", False)
        End Try
    End Sub
    Private Sub FrmInitializeTestParameters_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The search is recursive through the owner's child controls and yields an empty array
            ' when no control matches. If Owner is Nothing, the error is logged and ObjCntrl stays
            ' Nothing.
            ObjCntrl = Owner.Controls.Find("lblStatusMessage", True)
        Catch ex As Exception
            ErrorLog(ex, "FrmInitializeTestParameters_Load", False)
        End Try
    End Sub
    Private Sub CmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdOk.Click
        Dim strTestFiles As String = ""
        Try
            ' This also holds when the list has no items, because 0 equals 0. Checking the option
            ' fires its handler, which re-ticks every item, so the selection is unchanged.
            If ChkListTests.CheckedItems.Count = ChkListTests.Items.Count Then
                OptAllTests.Checked = True
            End If
            ' Returns without setting DialogResult, so the dialog stays open for another try.
            If ChkListTests.CheckedItems.Count = 0 Then
                If StrPriOperationType = "UploadTest" Then
                    PriSubPassMessage("No Test(s) selected")
                    Exit Sub
                ElseIf StrPriOperationType = "UploadCons" Then
                    PriSubPassMessage("No Test(s) selected to upload Consumable(s)")
                    Exit Sub
                End If
                Exit Sub
            Else
                ' The list is bound to a DataTable, so each item is a DataRowView. The value is
                ' read through whichever column ValueMember names. For example, ticked rows
                ' "A.ENC" and "B.ENC" build "A.ENC,B.ENC,", and the trailing comma is cut below.
                For Each drCurrItem As DataRowView In ChkListTests.CheckedItems
                    strTestFiles = strTestFiles & drCurrItem.Item(ChkListTests.ValueMember).ToString & ","
                Next
            End If

            If strTestFiles.EndsWith(",") Then
                strTestFiles = strTestFiles.Substring(0, strTestFiles.Length - 1)
            End If
            ' Only the UploadTest mode asks for confirmation, and No is the default button.
            ' Declining still ends with DialogResult OK.
            If StrPriOperationType = "UploadTest" Then
                If MsgBox("Are you sure you want to UPLOAD selected test(s)?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
                    Me.Tag = strTestFiles
                Else
                    Me.Tag = ""
                End If
            Else
                Me.Tag = strTestFiles
            End If
            ' Ending the dialog through DialogResult, not Hide, re-enables the owner under Mono as well.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            ' Ending the dialog leaves the form undisposed so the caller can still read Tag afterwards. Cancel
            ' never sets Tag, while declining the upload prompt sets it to an empty string.
            ErrorLog(ex, "CmdOk_Click", False)
        End Try
    End Sub
    Private Sub CmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdClear.Click
        Try
            ' Setting Checked raises CheckedChanged only when the value actually changes. The
            ' direct call unticks every item even when the option was already selected.
            OptSelectiveTests.Checked = True
            OptSelectiveTests_CheckedChanged(Nothing, Nothing)
        Catch ex As Exception
            ErrorLog(ex, "CmdClear_Click", False)
        End Try
    End Sub
    ''' <summary>
    ''' Writes to the first status control found in Load.
    ''' </summary>
    Private Sub PriSubPassMessage(ByVal strMessage As String)
        Try
            If ObjCntrl.Length > 0 Then
                ObjCntrl(0).Text = strMessage
                ObjCntrl(0).Text = ""
            End If
        Catch ex As Exception
            ErrorLog(ex, "PriSubPassMessage", False)
        End Try
    End Sub
    ''' <summary>
    ''' Closing a modal dialog yields DialogResult Cancel and leaves Tag unchanged.
    ''' </summary>
    Private Sub CmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdCancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            ErrorLog(ex, "CmdCancel_Click", False)
        End Try
    End Sub

    ''' <summary>
    ''' Holds "UploadTest", "UploadCons" or the caller's string. CmdOk_Click compares it
    ''' case-sensitively.
    ''' </summary>
    Private StrPriOperationType As String = ""
    Private StrPriCopyTestCodes As String = ""
    Private IntPriValidInstrument As Short = 0
    Private IntPriValidDistributor As Short = 0
    ''' <summary>
    ''' Controls named lblStatusMessage on the owner form, found in Load.
    ''' </summary>
    Private ObjCntrl() As Control
    ''' <summary>
    ''' Information message
    ''' </summary>
    ''' <remarks></remarks>
    Private strValidationMsg As String = ""
    ''' <summary>
    ''' Holds the message set when the folder is missing or has no ENC files, and stays empty
    ''' otherwise.
    ''' </summary>
    Public Property ValidationMsg() As String
        Get
            Return strValidationMsg
        End Get
        Set(ByVal value As String)
            strValidationMsg = value
        End Set
    End Property
End Class
