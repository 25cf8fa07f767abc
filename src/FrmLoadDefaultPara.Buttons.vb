' Lets the user pick either one consumable XML file or a folder of test files and loads them into
' the database, reporting progress in a numbered message list and the test-parameter log file.
' Both upload handlers follow the same sequence: clear the message list, call FunPriUnblockUSB
' before showing the picker, and in Finally call FunPriblockUSB and restore the buttons, so that
' pair brackets the whole upload. The SQL helpers rewrite parameter arrays and INSERT/UPDATE text
' so that only names present in the current database survive. The first FunPriReturnCurrentParam
' overload and both SQL rewriters read their name lists from DsDBStrcture. They look up tables by
' the same names FunPriRetValidDB assigns, so that dataset must be filled before they run.
Imports System.Xml
Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

    Dim IntPriInsertRecordInInit As Byte = 0
    Dim IntLocTestCode As Integer = 0
    Dim strCurrUpldTest As String = ""

    Friend WithEvents ofdUploadCntrls As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BtnExit As System.Windows.Forms.Button
    Friend WithEvents BtnTestUpload As System.Windows.Forms.Button
    Friend WithEvents fbdUploadTest As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents LvwErrorList As System.Windows.Forms.ListView
    Friend WithEvents tcUploadValues As System.Windows.Forms.TabControl
    Friend WithEvents tbpUploadTest As System.Windows.Forms.TabPage

    Public Sub New()
        Try
            InitializeComponent()
            ' If either check returns True, End terminates the whole application before the
            ' message grid is built.
            If FunPubBlockMultipleInstanses() Then
                End
            End If
            If FunPubCheckMultiXLRunning() Then
                End
            End If
            ' FunPriSetErrorGrid reads tcUploadValues.SelectedTab, so it must run after
            ' InitializeComponent has created the tab control.
            FunPriSetErrorGrid()
            ' Replaces the tab-specific caption with a plain one; Columns(1) exists only when the
            ' selected tab matched one of the two names in FunPriSetErrorGrid, otherwise this
            ' throws and is logged below.
            LvwErrorList.Columns(1).Text = "MESSAGE PANEL"
            tbpUploadTest.BackColor = Me.BackColor
            tbpUploadCons.BackColor = Me.BackColor
        Catch ex As Exception
            ErrorLog(ex, "FrmLoadDefaultPara.New", False)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the chosen file by extension and root element, then hands the loaded document to
    ''' ProcessNewConsXMLWithUnit. Finally runs even on the early Exit Sub paths, so USB is
    ''' re-blocked and Exit re-enabled after a cancel or an invalid file too.
    ''' </summary>
    Private Sub BtnConsUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim xmlDoc As New XmlDataDocument()
        Dim strConsPath As String = ""
        Dim strXmlRootName As String = ""
        Dim tempExt As String = ""
        Try

            LvwErrorList.Clear()
            FunPriSetErrorGrid()
            lblPath.Visible = False
            lblLogPathInfo.Visible = False

            ' The inner Try means a failure to unblock USB is only logged, and the upload still
            ' goes ahead.
            Try
                Me.Cursor = Cursors.WaitCursor
                FunPriUnblockUSB()
                Me.Cursor = Cursors.Default
            Catch ex As Exception
                ErrorLog(ex, "FunPriUnblockUSB", False)
            Finally
                Me.Cursor = Cursors.Default
            End Try

            ' Exit stays disabled until the outer Finally, so the form cannot close mid-upload.
            BtnExit.Enabled = False
            txtConsFilePath.Text = ""
            ofdUploadCntrls.Title = " Select File to Upload Consumable "
            ofdUploadCntrls.InitialDirectory = ""
            ofdUploadCntrls.Multiselect = False
            ofdUploadCntrls.Filter = " xml Files (*.XML)|*.XML"
            ofdUploadCntrls.FileName = ""
            If ofdUploadCntrls.ShowDialog() = DialogResult.OK Then
                txtConsFilePath.Text = ofdUploadCntrls.FileName.Trim
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Consumable File Path:" + txtConsFilePath.Text)
                txtConsFilePath.Visible = True
                lblConsFileHd.Visible = True
            Else
                Exit Sub
            End If

            ' Takes everything from the last dot to the end, e.g. "C:\data\cons.v2.xml" gives
            ' ".xml". A name with no dot makes LastIndexOf return -1, and Substring then throws
            ' into the general Catch.
            tempExt = txtConsFilePath.Text.Substring(txtConsFilePath.Text.Trim.LastIndexOf("."), txtConsFilePath.Text.Trim.Length - txtConsFilePath.Text.Trim.LastIndexOf("."))

            If tempExt.ToUpper <> ".XML" Then
                FunPriDisplayMessage("File Selected is Not Valid XML File.Please Select File With Extension .xml", RMessageIcon.Information)
                Exit Sub
            End If

            strConsPath = ofdUploadCntrls.FileName.Trim()
            txtConsFilePath.Text = strConsPath
            Me.Refresh()

            xmlDoc.Load(strConsPath)

            ' GetElementsByTagName("*") lists elements in document order, so item 0 is the root
            ' element. Only a NewDataSet root, the default DataSet.WriteXml root name, is
            ' accepted.
            strXmlRootName = xmlDoc.GetElementsByTagName("*").Item(0).Name

            If strXmlRootName = "NewDataSet" Then
                ProcessNewConsXMLWithUnit(xmlDoc)
                Me.Cursor = System.Windows.Forms.Cursors.Default
                Me.Refresh()
            Else
                FunPriDisplayMessage("Invalid File Found.", RMessageIcon.Information)
                Exit Sub
            End If

        Catch ex As XmlException
            ' Load raises XmlException for malformed content, so a corrupted file gets its own
            ' message, separate from other failures.
            ErrorLog(ex, "BtnConsUpload_Click-XMLEx", False)
            FunPriDisplayMessage("Selected File Corrupted.Consumable(s) Upload is Terminated.", RMessageIcon.Information)
        Catch ex As Exception
            ErrorLog(ex, "BtnConsUpload_Click-ex", False)
            FunPriDisplayMessage("Error in Uploading Consumable(s).", RMessageIcon.Information)
        Finally
            Try
                Me.Cursor = Cursors.WaitCursor
                FunPriblockUSB()
                Me.Cursor = Cursors.Default
            Catch ex As Exception
                ErrorLog(ex, "FunPriblockUSB", False)
            Finally
                Me.Cursor = Cursors.Default
                Me.Refresh()
            End Try

            'release variable
            xmlDoc = Nothing
            strXmlRootName = Nothing
            BtnExit.Enabled = True
        End Try

    End Sub


    ''' <summary>
    ''' The folder picked here is passed to FrmInitializeTestParameters. The file names the user
    ''' chooses come back through that form's Tag, and each one is then passed to FunPriValidXml in
    ''' turn.
    ''' </summary>
    Private Sub BtnTestUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim FrmInitTestPara As FrmInitializeTestParameters
        Dim StrSelectedFiles As String = ""
        Dim IntPXPt, IntPYPt As Integer
        Dim index As Short
        Dim StrTestDirArr() As String
        Dim StrcurrentProcessFilePath As String
        Dim ObjConfirm As FrmUserConfirmation

        Try
            LvwErrorList.Clear()
            FunPriSetErrorGrid()
            lblPath.Visible = False
            lblLogPathInfo.Visible = False

            Try
                FunPriUnblockUSB()
            Catch ex As Exception
                ErrorLog(ex, "BtnTestUpload_Click-Unblock USB", False)
            End Try

            ' Rooting the browser at MyComputer lets the user reach removable drives as well as
            ' fixed ones.
            fbdUploadTest.RootFolder = Environment.SpecialFolder.MyComputer
            If fbdUploadTest.ShowDialog = Windows.Forms.DialogResult.OK Then
                txtTestFolderPath.Text = fbdUploadTest.SelectedPath
                txtTestFolderPath.Visible = True
                lblTestFolderPathHd.Visible = True
            Else
                txtTestFolderPath.Text = ""
                Exit Sub
            End If
            IntPXPt = Me.Location.X
            IntPYPt = Me.Location.Y

            FrmInitTestPara = New FrmInitializeTestParameters(txtTestFolderPath.Text)
            ' Both child dialogs are placed at a fixed offset of 70 right and 115 down from this
            ' form's top-left corner.
            FrmInitTestPara.Location = New Point(IntPXPt + 70, IntPYPt + 115)
            FrmInitTestPara.BackColor = Me.BackColor
            ' Late-bound access to sender.text copies the clicked button's caption onto the
            ' dialog; this compiles only with Option Strict Off.
            FrmInitTestPara.Text = sender.text
            FrmInitTestPara.Owner = Me
            ' The upload button stays hidden until Finally, which also covers every early Exit Sub
            ' below.
            BtnTestUpload.Visible = False
            ' The constructor can reject the folder before the dialog opens; the message is shown
            ' and the dialog is then disposed in Finally.
            If FrmInitTestPara.ValidationMsg <> "" Then
                FunPriDisplayMessage(FrmInitTestPara.ValidationMsg, RMessageIcon.Information)
                Exit Sub
            End If
            BtnExit.Enabled = False
            FrmInitTestPara.ShowDialog()
            BtnExit.Enabled = True
            ' Convert.ToString turns a Nothing Tag into an empty string, so a dialog closed
            ' without a selection takes the Else branch below.
            StrSelectedFiles = Convert.ToString(FrmInitTestPara.Tag)

            'child obj close
            If StrSelectedFiles <> "" Then
                FrmInitTestPara.Close()
            Else
                txtTestFolderPath.Visible = False
                lblTestFolderPathHd.Visible = False
                BtnTestUpload.Visible = True
                Exit Sub
            End If
            'for each files in testfolder call upload seq

            StrTestDirArr = Nothing
            ' Both commas and pipes separate names, e.g. "a.xml,b.xml|c.xml" gives three entries.
            StrTestDirArr = StrSelectedFiles.Split(","c, "|"c)

            index = 0
            ' Split always returns at least one element, and StrSelectedFiles is non-empty at this
            ' point, so this branch is always taken.
            If StrTestDirArr.Length > 0 Then
                ObjConfirm = New FrmUserConfirmation
                ObjConfirm.Location = New Point(IntPXPt + 70, IntPYPt + 115)
                ObjConfirm.BackColor = Me.BackColor
                ObjConfirm.Text = "UserConfirmation"
                BtnExit.Enabled = False
                ObjConfirm.ShowDialog(Me)
                ObjConfirm = Nothing
                BtnExit.Enabled = True

                ' These two shared values are read after the confirmation dialog closes; when both
                ' equal 2, the upload is abandoned without processing any file.
                If (IntPubOverwriteRefRange = 2 And IntPubOverwriteWeakParam = 2) Then
                    txtTestFolderPath.Text = ""
                    lblTestFolderPathHd.Visible = False
                    txtTestFolderPath.Visible = False
                    Exit Sub
                End If
                FunPriDisplayMessage("Test Parameters Upload Started.", RMessageIcon.Information)
                While (index <= StrTestDirArr.Length - 1)
                    ' Each name is joined to the folder with a backslash, e.g. "D:\Tests" and
                    ' "ALB.xml" give "D:\Tests\ALB.xml". The start and end lines written to the
                    ' log around each file show where a run stopped.
                    StrcurrentProcessFilePath = txtTestFolderPath.Text + "\" + StrTestDirArr(index)


                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Started Processing File:" + StrcurrentProcessFilePath)
                    If FunPriValidXml(StrcurrentProcessFilePath, Nothing) = False Then
                    End If
                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Complete Processing File:" + StrcurrentProcessFilePath)
                    index = index + 1

                End While
                FunPriDisplayMessage("Test Parameters Upload Completed.", RMessageIcon.Information)
            End If

        Catch ex As Exception
            ErrorLog(ex, "BtnTestUpload_Click", False)
        Finally
            FunPriblockUSB()
            ' The check is needed because an early Exit Sub can leave the dialog variable
            ' unassigned.
            If FrmInitTestPara IsNot Nothing Then FrmInitTestPara.Dispose()
            FrmInitTestPara = Nothing
            BtnTestUpload.Visible = True
        End Try

    End Sub

    'set error grid co-ordinate and caption
    Private Sub FunPriSetErrorGrid()
        ' ListView.Clear removes columns as well as items, so both columns are rebuilt on every
        ' call, and the message caption follows whichever tab is selected.
        Try
            LvwErrorList.BackColor = Me.BackColor
            LvwErrorList.Clear()
            LvwErrorList.Columns.Add("S.N.", 40, HorizontalAlignment.Right)
            If tcUploadValues.SelectedTab.Name = "tbpUploadTest" Then
                LvwErrorList.Columns.Add("MESSAGE PANEL(Upload Test)", 800, HorizontalAlignment.Left)
            ElseIf tcUploadValues.SelectedTab.Name = "tbpUploadCons" Then
                LvwErrorList.Columns.Add("MESSAGE PANEL(Upload Control-Calibrators)", 800, HorizontalAlignment.Left)
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPriSetErrorGrid", False)
        End Try
    End Sub
    ''' <summary>
    ''' Each non-empty message is logged to file and inserted at row 0, so the newest message is on
    ''' top. Its serial number is one more than the top row's, e.g. top "007" becomes new "008". An
    ''' empty message is neither logged nor listed, but Finally still refreshes the form and shows
    ''' the path labels.
    ''' </summary>
    Public Sub FunPriDisplayMessage(ByVal StrPriErrorString As String, Optional ByVal IntPriDSPCode As Integer = 0)
        Dim LstPriItem As ListViewItem
        Try
            If (StrPriErrorString <> "") Then

                FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrPriErrorString)

                LstPriItem = New ListViewItem
                If LvwErrorList.Items.Count = 0 Then
                    LstPriItem.Text = "001"
                Else
                    LstPriItem.Text = Format(Val(LvwErrorList.Items.Item(0).Text) + 1, "000")
                End If
                LstPriItem.SubItems.Add(StrPriErrorString)

                '1 for warning,2 for eror,0 for information
                Select Case IntPriDSPCode
                    Case RMessageIcon.Information

                    ' Select Case takes the first matching Case, so if RMessageIcon.Information or
                    ' ERROR_MESSAGE equals 1 or 3, the earlier case supplies the colours.
                    Case 1
                        LstPriItem.ForeColor = Color.Red
                        LstPriItem.BackColor = Color.LightYellow
                    Case ERROR_MESSAGE
                        LstPriItem.ForeColor = Color.White
                        LstPriItem.BackColor = Color.Red
                    Case 3
                        LstPriItem.ForeColor = Color.Red
                        LstPriItem.BackColor = Color.LightGreen
                End Select

                LvwErrorList.Items.Insert(0, LstPriItem)
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriDisplayMessage", False)
        Finally
            Me.Refresh()
            ' The upload handlers hide the log path labels at the start; the first message shown
            ' brings them back.
            If Not (lblLogPathInfo.Visible) Then
                lblPath.Visible = True
                lblLogPathInfo.Visible = True
            End If
        End Try


    End Sub
    'Fun to return Valid tables n stp from db
    Private Function FunPriRetValidDB(ByRef strErrMeaasge As String) As DataSet
        ' Collects ORDINAL_POSITION plus name rows from information_schema for three stored
        ' procedures and two tables, naming each DataTable after its object. Each object whose
        ' query succeeds but returns no rows adds its name to strErrMeaasge. If an exception
        ' occurs, that message is replaced with a generic one and the dataset built so far is
        ' still returned.
        Dim dsRetValues As DataSet = Nothing
        Try
            strErrMeaasge = ""
            dsRetValues = New DataSet
            Dim DtLocOrdVal As New DataTable
            ' When FunPubGetDataTable returns False, neither a table nor an error name is added
            ' for that object.
            If ClsDB_OFFLINE.FunPubGetDataTable(DtLocOrdVal, "select ORDINAL_POSITION,PARAMETER_NAME from information_schema.parameters where specific_name='StpInsertTestDetails'", True) Then
                If DtLocOrdVal.Rows.Count > 0 Then
                    dsRetValues.Tables.Add(DtLocOrdVal)
                    dsRetValues.Tables(0).TableName = "StpInsertTestDetails"
                Else
                    strErrMeaasge = "StpInsertTestDetails"
                End If
            End If
            DtLocOrdVal = Nothing

            DtLocOrdVal = New DataTable
            If ClsDB_OFFLINE.FunPubGetDataTable(DtLocOrdVal, "select ORDINAL_POSITION,COLUMN_NAME from information_schema.columns where table_name='TblTestInit'", True) Then
                If DtLocOrdVal.Rows.Count > 0 Then
                    dsRetValues.Tables.Add(DtLocOrdVal)
                    dsRetValues.Tables(1).TableName = "TblTestInit"
                Else
                    strErrMeaasge += " TblTestInit"
                End If
            End If
            DtLocOrdVal = Nothing

            DtLocOrdVal = New DataTable
            If ClsDB_OFFLINE.FunPubGetDataTable(DtLocOrdVal, "select ORDINAL_POSITION,PARAMETER_NAME from information_schema.parameters where specific_name='StpInsertDefaultParameter'", True) Then
                If DtLocOrdVal.Rows.Count > 0 Then
                    dsRetValues.Tables.Add(DtLocOrdVal)
                    dsRetValues.Tables(2).TableName = "StpInsertDefaultParameter"
                Else
                    strErrMeaasge += " StpInsertDefaultParameter"
                End If
            End If
            DtLocOrdVal = New DataTable
            If ClsDB_OFFLINE.FunPubGetDataTable(DtLocOrdVal, "select ORDINAL_POSITION,PARAMETER_NAME from information_schema.parameters where specific_name='StpInsertTestVolume'", True) Then
                If DtLocOrdVal.Rows.Count > 0 Then
                    dsRetValues.Tables.Add(DtLocOrdVal)
                    dsRetValues.Tables(3).TableName = "StpInsertTestVolume"
                Else
                    strErrMeaasge += " StpInsertTestVolume"
                End If
            End If
            DtLocOrdVal = New DataTable
            If ClsDB_OFFLINE.FunPubGetDataTable(DtLocOrdVal, "select ORDINAL_POSITION,COLUMN_NAME from information_schema.columns where table_name='TblTestVolumesInit'", True) Then
                If DtLocOrdVal.Rows.Count > 0 Then
                    dsRetValues.Tables.Add(DtLocOrdVal)
                    dsRetValues.Tables(4).TableName = "TblTestVolumesInit"
                Else
                    strErrMeaasge += " TblTestVolumesInit"
                End If
            End If
            ' e.g. if both test tables return no rows, the caller receives "Tables orSTPs not
            ' present- TblTestInit TblTestVolumesInit".
            If strErrMeaasge <> "" Then
                strErrMeaasge = "Tables orSTPs not present-" & strErrMeaasge
            End If
        Catch ex As Exception
            strErrMeaasge = "Error occured while validating database strcture."
            ErrorLog(ex, " FunPriRetValidDB", False)
        End Try
        Return dsRetValues
    End Function

    'Fun to return valid table or stp param
    Private Function FunPriReturnCurrentParam(ByVal StrStpName As String, ByVal ObjLocCurr() As SqlClient.SqlParameter) As SqlClient.SqlParameter()
        ' Keeps only the supplied parameters whose names are listed in DsDBStrcture's table for
        ' StrStpName, in the caller's order. The array is sized to the database's parameter count,
        ' so unmatched slots stay Nothing. For example, 5 database parameters and 4 supplied, 3 of
        ' which match, gives 5 slots with the last two empty. An empty list returns Nothing.
        Dim RetParam() As System.Data.SqlClient.SqlParameter = Nothing
        Try

            Dim IntParamCnt, index As Byte
            Dim CurrDBPrm As SqlClient.SqlParameter
            IntParamCnt = 0
            index = 0
            IntParamCnt = DsDBStrcture.Tables(StrStpName).Rows.Count
            'start 0 to count-1
            If IntParamCnt > 0 Then
                ReDim RetParam(IntParamCnt - 1)
                For Each CurrDBPrm In ObjLocCurr
                    ' Names are compared as stored in information_schema, so the caller's
                    ' ParameterName must include the same prefix, such as "@".
                    If (DsDBStrcture.Tables(StrStpName).Select("PARAMETER_NAME='" & CurrDBPrm.ParameterName & "'").Length > 0) Then
                        RetParam(index) = CurrDBPrm
                        index = index + 1
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriReturnCurrentParam", False)
        Finally
            ObjLocCurr = Nothing
        End Try
        Return RetParam
    End Function
    'Fun to return valid table or stp param
    Private Function FunPriReturnCurrentParam(ByVal StrStpName As String, ByVal ObjLocCurr() As SqlClient.SqlParameter, ByRef StrAbsentParams As String) As SqlClient.SqlParameter()
        ' Works like the overload above, but reads the procedure's parameter list live from
        ' information_schema and skips Nothing entries. Names it cannot match are appended to
        ' StrAbsentParams with pipes, e.g. "@A|@B", after any text the caller already put there.
        Dim RetParam() As System.Data.SqlClient.SqlParameter = Nothing
        Dim dsStpParams As New DataSet
        Try

            Dim IntParamCnt, index As Byte
            Dim CurrDBPrm As SqlClient.SqlParameter
            ' Single quotes in the name are doubled for the query text. The result table is named
            ' StrStpName so that the lookup below can find it.
            ClsDB_OFFLINE.FunPubGetDataSet(dsStpParams, "select ORDINAL_POSITION,PARAMETER_NAME from information_schema.parameters where specific_name='" & Replace(StrStpName, "'", "''") & "'", StrStpName)
            ' If the query returned no table, RetParam stays Nothing.
            If dsStpParams.Tables.Count > 0 Then
                IntParamCnt = 0
                index = 0
                IntParamCnt = dsStpParams.Tables(StrStpName).Rows.Count
                'start 0 to count-1
                If IntParamCnt > 0 Then
                    ReDim RetParam(IntParamCnt - 1)
                    For Each CurrDBPrm In ObjLocCurr
                        If Not CurrDBPrm Is Nothing Then
                            If (dsStpParams.Tables(StrStpName).Select("PARAMETER_NAME='" & CurrDBPrm.ParameterName & "'").Length > 0) Then
                                RetParam(index) = CurrDBPrm
                                index = index + 1
                            Else
                                If StrAbsentParams = "" Then
                                    StrAbsentParams = CurrDBPrm.ParameterName
                                Else
                                    StrAbsentParams += "|" & CurrDBPrm.ParameterName
                                End If
                            End If
                        End If

                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriReturnCurrentParam", False)
        Finally
            ObjLocCurr = Nothing
        End Try
        Return RetParam
    End Function
    'Fun to validate current
    Private Function FunPriReturnUpdateSQL(ByVal strCurrentQuerry As String, ByVal StrTableName As String) As String
        ' Drops SET assignments whose column is not in DsDBStrcture's table for StrTableName. For
        ' example, with columns A and ID known, "UPDATE T SET A=1,X=2 WHERE ID=3" becomes "UPDATE
        ' T SET  A=1  WHERE ID=3". The first "SET" and first "WHERE" in the text, compared
        ' case-insensitively, are taken as the clause keywords. A WHERE clause is required;
        ' without one, Substring throws and "" is returned.
        Dim strUpdateStatement As String = ""
        Dim SplitColAndValArry, SplitSetArry As String()
        Dim strCurupper As String = ""
        Dim StrUptoSetStatement1 As String = ""
        Dim StrWhereClause As String = ""
        Dim StrColSetVal As String = ""
        Dim IntLen, IntStPos, IntWhPos As Integer
        Dim strValidColVal As String = ""
        Dim itLocCount As Integer
        Try
            strCurupper = strCurrentQuerry.ToUpper
            IntLen = strCurrentQuerry.Length
            IntStPos = strCurupper.IndexOf("SET")
            IntWhPos = strCurupper.IndexOf("WHERE")
            StrUptoSetStatement1 = strCurrentQuerry.Substring(0, IntStPos + 3)
            StrWhereClause = strCurrentQuerry.Substring(IntWhPos, IntLen - IntWhPos)
            StrColSetVal = strCurrentQuerry.Substring((IntStPos + 3), IntLen - (IntStPos + 3) - StrWhereClause.Length)

            SplitColAndValArry = StrColSetVal.Split(",")
            If SplitColAndValArry.Length > 0 Then
                For itLocCount = 0 To SplitColAndValArry.Length - 1
                    ' A piece with no "=" or with more than one "=" ends the loop; assignments
                    ' kept before it still form the statement.
                    SplitSetArry = SplitColAndValArry(itLocCount).Split("=")
                    If SplitSetArry.Length = 2 Then
                        If DsDBStrcture.Tables(StrTableName).Select("COLUMN_NAME='" & SplitSetArry(0).Trim & "'").Length > 0 Then
                            If strValidColVal = "" Then
                                strValidColVal = SplitColAndValArry(itLocCount)
                            Else
                                strValidColVal = strValidColVal + "," + SplitColAndValArry(itLocCount)
                            End If
                        End If
                    Else
                        strCurrentQuerry = "Error in splitting"
                        Exit For
                    End If
                Next
            End If
            ' When no assignment survives, "" is returned, so callers must treat an empty result
            ' as nothing to run.
            If strValidColVal <> "" Then
                strUpdateStatement = StrUptoSetStatement1 + " " + strValidColVal + " " + StrWhereClause
            End If

        Catch ex As Exception
            ErrorLog(ex, " FunPriReturnUpdateSQL", False)
        Finally
            strCurrentQuerry = Nothing
        End Try
        Return strUpdateStatement
    End Function

    'Fun to validate current
    Private Function FunPriReturnInsertSQL(ByVal strCurrentQuerry As String, ByVal StrTableName As String) As String
        ' Keeps only the column/value pairs whose column exists in DsDBStrcture's table for
        ' StrTableName. For example, "INSERT INTO T (A,X) VALUES (1,2)" with only A known becomes
        ' "INSERT INTO T  (A) VALUES (1)". Columns and values are paired by position after
        ' splitting on commas.
        Dim strInsertStatement As String = ""
        Dim IntLen, IntvaluePos, index As Integer
        Dim SplitColArry, SplitValArry As String()
        Dim StrCurupper, StrUptoColStatement, StrColStatement, StrValuesStatement1, strCol, strVal As String
        Dim StrValidCol, StrValidVal, StrIntoStatement As String

        StrValidCol = ""
        StrIntoStatement = ""
        StrUptoColStatement = ""
        StrCurupper = ""
        StrColStatement = ""
        StrValuesStatement1 = ""
        strCol = ""
        strVal = ""
        StrValidVal = ""
        Try

            StrCurupper = strCurrentQuerry.ToUpper
            IntLen = strCurrentQuerry.Length
            IntvaluePos = StrCurupper.IndexOf("VALUES")
            StrIntoStatement = strCurrentQuerry.Substring(0, strCurrentQuerry.IndexOf("("))
            StrUptoColStatement = strCurrentQuerry.Substring(0, IntvaluePos)
            StrColStatement = StrUptoColStatement.Substring(StrUptoColStatement.IndexOf("("), StrUptoColStatement.Length - StrUptoColStatement.IndexOf("("))
            ' The offset of 7 skips "VALUES" plus exactly one following character, so the text
            ' must have one space between VALUES and "(".
            StrValuesStatement1 = strCurrentQuerry.Substring((IntvaluePos + 7), IntLen - (StrUptoColStatement.Length + 7))
            strCol = StrColStatement.Replace("(", "")
            strCol = strCol.Replace(")", "")
            strVal = StrValuesStatement1.Replace("(", "")
            strVal = strVal.Replace(")", "")

            SplitColArry = strCol.Split(",")
            SplitValArry = strVal.Split(",")

            ' If the column and value counts differ, nothing is kept and the function returns "".
            If SplitColArry.Length > 0 And SplitValArry.Length > 0 And SplitColArry.Length = SplitValArry.Length Then
                For index = 0 To SplitColArry.Length - 1
                    If (DsDBStrcture.Tables(StrTableName).Select("COLUMN_NAME='" & SplitColArry(index).Trim & "'").Length > 0) Then
                        If StrValidCol = "" Then
                            StrValidCol = SplitColArry(index)
                        Else
                            StrValidCol = StrValidCol + "," + SplitColArry(index)
                        End If
                        If StrValidVal = "" Then
                            StrValidVal = SplitValArry(index)
                        Else
                            StrValidVal = StrValidVal + "," + SplitValArry(index)
                        End If
                    End If
                Next

            Else
                'error in splitting
                strCurrentQuerry = "Col and Val Arrays not Equal"
            End If
            If StrValidCol <> "" And StrValidVal <> "" Then
                strInsertStatement = StrIntoStatement + " (" + StrValidCol + ") VALUES (" + StrValidVal + ")"
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriReturnInsertSQL", False)
        Finally
            strCurrentQuerry = Nothing
        End Try
        Return strInsertStatement
    End Function
    'fun to check if db obj exists in db
    Private Function FunPriCheckDBObjectExisits(ByVal strDBObjectName As String, ByVal StrDBObjectType As String) As Boolean
        ' For type "P", looks up a dbo stored procedure (type P or PC) by name and returns True
        ' only when the returned name equals strDBObjectName. Any other type runs no query.
        Dim FlgDBObject As Boolean = False
        Dim strDBOName As String = ""
        Try
            If StrDBObjectType = "P" Then
                strDBOName = ClsDB_OFFLINE.FunPubGetSingleFieldWithTrans("SELECT [name] FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[" & Replace(strDBObjectName, "'", "''") & "]') AND type in (N'P', N'PC')")
            ElseIf StrDBObjectType = "U" Then

            End If
            If strDBOName = strDBObjectName Then
                FlgDBObject = True
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPriCheckDBObjectExisits", False)
        End Try

        Return FlgDBObject
    End Function

    ''' <summary>
    ''' The argument must be the full manifest resource name. If the resource is missing,
    ''' GetManifestResourceStream returns Nothing, the StreamReader constructor throws, and "" is
    ''' returned.
    ''' </summary>
    Private Function ReadEmbeddedScriptFile(ByVal strScriptFileName As String) As String
        Dim StrEmbeddedSQL As String = ""
        Try

            Dim LocAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Using givenStream As System.IO.StreamReader = New System.IO.StreamReader(LocAssembly.GetManifestResourceStream(strScriptFileName))
                StrEmbeddedSQL = givenStream.ReadToEnd()
            End Using

        Catch ex As Exception
            StrEmbeddedSQL = ""
            ErrorLog(ex, "ReadEmbeddedScriptFile", False)
        End Try
        Return StrEmbeddedSQL
    End Function

    ''' <summary>
    ''' Kills every process named EXCEL on the machine before closing, including Excel windows the
    ''' user opened separately. If any Kill throws, Close is skipped and the form stays open.
    ''' </summary>
    Private Sub BtnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim ObjProcess As Process
            For Each ObjProcess In Process.GetProcessesByName("EXCEL")
                ObjProcess.Kill()
            Next
            Close()
        Catch ex As Exception
            ErrorLog(ex, "BtnExit_Click", False)
        End Try
    End Sub
End Class
