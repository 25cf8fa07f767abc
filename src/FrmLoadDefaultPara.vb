Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

    Private Const CONST_NORMAL_LIMIT As Double = 99999.99
    Public DsDBStrcture As DataSet

    Friend WithEvents lblLogPathInfo As System.Windows.Forms.Label
    Friend WithEvents lblPath As System.Windows.Forms.Label
    Friend WithEvents BtnConsUpload As System.Windows.Forms.Button
    Friend WithEvents lblVersionNo As System.Windows.Forms.Label
    Friend WithEvents lblTestFolderPathHd As System.Windows.Forms.Label
    Friend WithEvents txtConsFilePath As System.Windows.Forms.TextBox
    Friend WithEvents tbpUploadCons As System.Windows.Forms.TabPage
    Friend WithEvents lblConsFileHd As System.Windows.Forms.Label
    Friend WithEvents txtTestFolderPath As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Procedure to Execute the Test Inial Sp
    ''' </summary>
    Private Function FunPubInitTests(ByVal BolLocFirstTime As Boolean, ByVal StrLocTestCodes As String) As Boolean

        ' Eight parameters at indices 0 to 7; index 7 is the only output slot, and its value
        ' becomes the function's result once the procedure has run.
        Dim LOC_STP_PARA(7) As SqlClient.SqlParameter
        Dim BLNValue As Boolean = False

        Try

            'Assing parameter values
            LOC_STP_PARA(0) = New SqlClient.SqlParameter("@FirstTime", BolLocFirstTime)
            LOC_STP_PARA(1) = New SqlClient.SqlParameter("@InstrumentID", 0)
            LOC_STP_PARA(2) = New SqlClient.SqlParameter("@DistributorID", 0)
            ' The ISE setting chooses the @ISEYesNo code: ISE_YES sends "I" and ISE_NO sends "XX".
            If ObjPubStructSysParameter.BytPubISEONOFF = ISE_YES Then
                LOC_STP_PARA(3) = New SqlClient.SqlParameter("@ISEYesNo", "I")
            ElseIf ObjPubStructSysParameter.BytPubISEONOFF = ISE_NO Then
                LOC_STP_PARA(3) = New SqlClient.SqlParameter("@ISEYesNo", "XX")
            End If
            LOC_STP_PARA(4) = New SqlClient.SqlParameter("@IntLocUsrId", IntPubPersonCode)
            LOC_STP_PARA(5) = New SqlClient.SqlParameter("@StrLocTestCodes", StrLocTestCodes)
            LOC_STP_PARA(6) = New SqlClient.SqlParameter("@Market", " ")
            LOC_STP_PARA(7) = New SqlClient.SqlParameter("@ReturnCodeInitializeTest", 0)
            ' The output direction lets StpInitializeTest write its return code into this
            ' parameter, which is read back once FunPubExecuteStoredProc returns.
            LOC_STP_PARA(7).Direction = ParameterDirection.Output
            'Execute the Procedure
            Call ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInitializeTest", LOC_STP_PARA)
            ' CType to Boolean maps a returned 0 to False and any nonzero code to True.
            BLNValue = CType(LOC_STP_PARA(7).Value, Boolean)
            Return BLNValue
        Catch ex As Exception
            MsgBox(ex.Message)
            ' Any exception is shown in a message box and reported as True, the same result a
            ' nonzero return code gives.
            Return True
        Finally
            LOC_STP_PARA = Nothing
        End Try
    End Function

    ''' <summary>
    ''' To Give the Necessarty Paths while form load.
    ''' </summary>
    Private Sub FrmLoadDefaultPara_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Filled by FunPriRetValidDB; after that call, any nonempty text in it is treated as a
        ' database validation failure.
        Dim StrDBStatus As String

        Try
            ' BlnDBConnOK is set before this form loads; when it is False the application exits
            ' before any control or system variable is touched.
            If BlnDBConnOK = False Then
                MessageBox.Show("Failed to connect Database")
                Application.Exit()
                Exit Sub
            End If
            lblVersionNo.Text = "Ver : " & Application.ProductVersion
            ' FunPubSetSytemVariables runs before the next line, which reads
            ' IntPubR2DispensingCycle from ObjPubStructSysParameter.
            Call FunPubSetSytemVariables()
            IntPriR2DispensingCycle = ObjPubStructSysParameter.IntPubR2DispensingCycle
            ' FunPubDefineConsTypes runs during load, before ProcessNewConsXMLWithUnit compares
            ' consumable type codes against the ObjPubStructConsType fields.
            Call FunPubDefineConsTypes()

            'Initialisation the BackColor properties to handle both 3.5 and 6.1 application
            tbpUploadTest.BackColor = MyBase.BackColor
            tbpUploadCons.BackColor = MyBase.BackColor

            ' The label holds the full log file path, built from the log directory and file name,
            ' but it is hidden a few lines below along with the other path controls.
            lblLogPathInfo.Text = strLogDirectory & "\" & StrLocTestParaLogFileName

            txtConsFilePath.Text = ""
            txtTestFolderPath.Text = ""

            ' The path boxes and their headings start hidden; ProcessNewConsXMLWithUnit hides the
            ' consumable path again when the user selects no tests.
            txtConsFilePath.Visible = False
            txtTestFolderPath.Visible = False
            lblTestFolderPathHd.Visible = False
            lblConsFileHd.Visible = False
            lblPath.Visible = False
            lblLogPathInfo.Visible = False

            'Valid Database
            StrDBStatus = ""
            ' The new DataSet is replaced at once by the one FunPriRetValidDB returns; only the
            ' status text decides whether loading continues.
            DsDBStrcture = New DataSet
            DsDBStrcture = FunPriRetValidDB(StrDBStatus)
            ' Validation text means the database does not fit, so the message is shown and the
            ' application exits; nothing is logged because the log's start line is written only
            ' after this check.
            If StrDBStatus <> "" Then
                MessageBox.Show(StrDBStatus)
                Application.Exit()
                Exit Sub
            End If

            ' The start marker is written only after the connection and structure checks pass, so
            ' every log session begins with it.
            Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "@@@ " & StrPubApplicationName & " Application Started. @@@")

            ' "P" asks about a stored procedure object. When StpModifyConsumableDetails is
            ' missing, its creation script is read from an embedded resource and run against the
            ' database.
            If FunPriCheckDBObjectExisits("StpModifyConsumableDetails", "P") = False Then
                Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "stp-StpModifyConsumableDetails dose not exist in database")
                Dim StrScript As String = ""
                StrScript = ReadEmbeddedScriptFile("ConsumableManagement.StpModifyConsumableDetails.sql")

                ' An empty string from ReadEmbeddedScriptFile is treated as a read failure. A read
                ' or execution failure is only shown and logged; loading still goes on to the
                ' cleanup step.
                If StrScript <> "" Then
                    If ExecuteEmbeddedScript(StrScript) = False Then
                        MessageBox.Show("Script Execution Failed for stp-StpModifyConsumableDetails")
                        Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Script Execution Failed for stp-StpModifyConsumableDetails")
                    Else
                        Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Script Execution Successful for stp-StpModifyConsumableDetails")
                    End If
                Else
                    MessageBox.Show("Script Read Failed for stp-StpModifyConsumableDetails")
                    Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Script Read Failed for stp-StpModifyConsumableDetails")
                End If
            Else
                Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "stp-StpModifyConsumableDetails exists in database")
            End If

            ' Cleanup runs only after the database checks and the procedure check, and only when
            ' neither of the earlier exits was taken.
            Call SubPriConsCleanUpActivity()
        Catch ex As Exception
            ' Errors during load are logged without closing the form, so the user may see a partly
            ' initialised screen.
            ErrorLog(ex, "FrmLoadDefaultPara_Load", False)
        End Try

    End Sub

    ''' <summary>
    ''' To Process the Consumables xml file and upload the content
    ''' </summary>
    Private Function ProcessNewConsXMLWithUnit(ByVal xmldoc As System.Xml.XmlDataDocument) As Boolean
        ' Twelve parameters for StpConsumablesUpload; index 11 is the output error code, and 0
        ' there means the row was stored.
        Dim LOC_STP_PARA(11) As SqlClient.SqlParameter
        Dim BolLocFlagUnitColumn As Boolean = False
        Dim LocdblSDVal As Double
        Dim LocdbCVal As Double

        Dim ShtLocCtrlLevel As Short
        ' The node reader walks the whole XML document so that ReadXml can infer tables from it;
        ' only the first inferred table is used afterwards.
        Dim LocnodeRead As System.Xml.XmlNodeReader = New System.Xml.XmlNodeReader(xmldoc)
        Dim StrLocLotNo As String
        Dim StrLocConsName As String
        Dim StrLocExpDt As String

        Dim StrLocConvUnit As String
        Dim StrLocSIUnit As String
        Dim StrLocConsType As String
        Dim StrLocTestName As String
        Dim StrLocMFG As String
        Dim StrLocTestCodes As String
        Dim StrLocConvValue As String
        Dim StrLocFinUnit As String
        Dim IntLocConsTypeCode As Integer
        Dim IntLocTestCode As Integer

        Dim DsLocal As New DataSet
        Dim FrmInitTestPara As FrmInitializeTestParameters

        Dim StrLocQuery, StrLocCheck, StrLocConsTypeCode As String

        Try
            StrLocLotNo = ""
            StrLocTestName = ""
            StrLocConsType = ""
            StrLocMFG = ""
            StrLocConsName = ""
            StrLocExpDt = ""
            StrLocFinUnit = ""
            StrLocConvUnit = ""
            StrLocSIUnit = ""

            StrLocConvValue = ""

            StrLocTestCodes = ""

            ShtLocCtrlLevel = 0
            LocdblSDVal = 0
            LocdbCVal = 0

            IntLocConsTypeCode = 0
            IntLocTestCode = 0

            StrLocConsTypeCode = ""

            DsLocal.ReadXml(LocnodeRead)
            ' The file is accepted only if its first table has exactly 14 columns and one of them,
            ' after trimming, is named ConvUnit or SIUnit. Otherwise the "XML File Format is
            ' Invalid" message is shown and the function returns its default False.
            If DsLocal.Tables(0).Columns.Count = 14 Then
                For Each Column As DataColumn In DsLocal.Tables(0).Columns
                    If (Column.ColumnName.Trim = "ConvUnit" Or Column.ColumnName.Trim = "SIUnit") Then
                        BolLocFlagUnitColumn = True
                        Exit For
                    End If
                Next
            End If

            If BolLocFlagUnitColumn = True Then
                If DsLocal.Tables(0).Rows.Count > 0 Then
                    ' The test picker receives the whole table, with TestShortName used for both
                    ' display and value. The selection comes back through the dialog's Tag as one
                    ' delimited string. The upload button stays hidden while the modal dialog is
                    ' open.
                    FrmInitTestPara = New FrmInitializeTestParameters(DsLocal.Tables(0), "TestShortName", "TestShortName")
                    FrmInitTestPara.Owner = Me
                    FrmInitTestPara.Location = New Drawing.Point(Me.Location.X + 70, Me.Location.Y + 120)
                    FrmInitTestPara.BackColor = Me.BackColor
                    BtnConsUpload.Visible = False
                    FrmInitTestPara.ShowDialog()
                    StrLocTestCodes = Convert.ToString(FrmInitTestPara.Tag)
                    Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, "ProcessNewConsXMLWithUnit-Consumables selected to upload for the test: " & StrLocTestCodes)
                    FrmInitTestPara.Close()
                    BtnConsUpload.Visible = True
                End If

                ' An empty selection clears and hides the path controls and returns False, and no
                ' rows are processed.
                If StrLocTestCodes.Trim = "" Then
                    txtConsFilePath.Text = ""
                    txtConsFilePath.Visible = False
                    lblConsFileHd.Visible = False
                    Exit Function
                End If

                Dim i As Short = 0
                Dim StrArrTestCode() As String = Nothing
                ' Split uses both commas and pipes, so a Tag of "A,B|C" yields the three codes A,
                ' B and C.
                StrArrTestCode = StrLocTestCodes.Split(New Char() {","c, "|"c})
                If StrArrTestCode.Length <= 0 Then
                    FunPriDisplayMessage("No Test(s) selected to upload Consumable(s)", SEVERITY.Info)
                    Exit Function
                Else
                    FunPriDisplayMessage("Consumable(s) Upload Started.", SEVERITY.Info)
                End If

                ' Each row runs inside its own Try. Every GoTo loopNext lands at the end of that
                ' Try, so the Finally block still resets the row's values and advances i. A
                ' failure in one row does not stop the rows after it.
                While i <= DsLocal.Tables(0).Rows.Count - 1
                    Try
                        StrLocTestName = DsLocal.Tables(0).Rows(i)("TestShortName").ToString.Trim
                        Dim StrValue As String = ""
                        ' Array.Find returns Nothing when the row's full test name exactly matches
                        ' none of the selected codes, so rows for tests the user did not pick are
                        ' skipped without a message.
                        StrValue = Array.Find(Of String)(StrArrTestCode, Function(StrTestCode As String) StrTestCode = StrLocTestName)
                        If Not IsNothing(StrValue) Then
                            If StrValue.Trim = "" Then
                                GoTo loopNext
                            End If

                            ' Truncation to five characters happens after matching, so the
                            ' selection is matched against the full name, while the validity check
                            ' and database lookup use the shortened one.
                            If StrLocTestName.Length > 5 Then
                                StrLocTestName = StrLocTestName.Substring(0, 5)
                            End If

                            'Validate Test Name
                            If FunPriStrValidUpload(StrLocTestName) = False Then
                                'Load Failed Message.
                                FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Test Name is Not Valid.", SEVERITY.Info)
                                Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocTestName & " : Value not loaded.Test Name is Not Valid.")
                                GoTo loopNext
                            Else
                                Dim dt As New DataTable
                                Try
                                    ' The query looks only for valid tests of type 0 or 2. If
                                    ' several rows come back, the loop keeps the last one's code
                                    ' and unit. Both no rows and a query exception leave the code
                                    ' at 0, which the next check reports as "Test Not Found".
                                    Call ClsDB_OFFLINE.FunPubGetDataTable(dt, "SELECT TestCode,TU.UnitName FROM TblTest T Inner Join TblUnits TU On TU.UnitCode = T.UnitCode " & _
                                                                          " WHERE T.TestName = '" & StrLocTestName & "' AND TestType IN(0,2) AND TestValid =1", True)
                                    If dt.Rows.Count > 0 Then
                                        For Each Rw As DataRow In dt.Rows
                                            IntLocTestCode = Val(Rw("TestCode").ToString.Trim)
                                            StrLocFinUnit = Rw("UnitName").ToString.Trim
                                        Next
                                    Else
                                        IntLocTestCode = 0
                                    End If
                                Catch ex As Exception
                                    ErrorLog(ex, "ProcessNewConsXMLWithUnit-Test Not Found.", False)
                                    IntLocTestCode = 0
                                Finally
                                    dt.Dispose()
                                    dt = Nothing
                                End Try
                                If IntLocTestCode = 0 Then
                                    'Load Failed Message.
                                    FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Test Not Found.", SEVERITY.Info)
                                    Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocTestName & " : Value not loaded. Test Not Found.")
                                    GoTo loopNext
                                End If

                                StrLocConsName = DsLocal.Tables(0).Rows(i)("ConsumableName").ToString.Trim
                                Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocTestName & " : Uploading Consumable for Test Started.")

                                ' The name is cut to 30 characters before it is validated, so only
                                ' the kept part is checked and stored.
                                If StrLocConsName.Length > 30 Then
                                    StrLocConsName = StrLocConsName.Substring(0, 30)
                                End If
                                'Validate Consumbale Name
                                If FunPriStrValidUpload(StrLocConsName) = False Then
                                    'Load Failed Message.
                                    FunPriDisplayMessage(StrLocTestName & " : Value not loaded.Consumable Name " & StrLocConsName & " is Not Valid.", SEVERITY.Info)
                                    Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocTestName & " : Value not loaded.Consumable Name " & StrLocConsName & " is Not Valid.")
                                    GoTo loopNext
                                End If

                                'Validate Consumble Type
                                StrLocConsType = DsLocal.Tables(0).Rows(i)("ConsumableType").ToString.Trim

                                ' An empty type, or a type name with no valid TblConsumableType
                                ' row, skips the row. These two messages are shown on screen but
                                ' not written to the log file.
                                If Not StrLocConsType = "" Then
                                    StrLocConsTypeCode = ClsDB_OFFLINE.FunPubGetSingleField("SELECT ConsumableTypeCode FROM TblConsumableType" & _
                                                                                                " WHERE ConsumableTypeName = '" & StrLocConsType.Replace("'", "''") & "'" & _
                                                                                                " AND  ConsumableTypeValid =1")

                                    ' IsNot Nothing is tested alongside the empty-string check, so
                                    ' a missing type and an empty field value both count as not
                                    ' found.
                                    If (StrLocConsTypeCode IsNot Nothing) = True And StrLocConsTypeCode <> "" Then
                                        IntLocConsTypeCode = Val(StrLocConsTypeCode)
                                    Else
                                        'Load Failed Message.
                                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded.Consumable Type" & StrLocConsType & " is Not Valid ", SEVERITY.Info)
                                        GoTo loopNext
                                    End If
                                Else
                                    FunPriDisplayMessage(StrLocTestName & " : Value not loaded.Consumable Type" & StrLocConsType & " is Not Valid ", SEVERITY.Info)
                                    GoTo loopNext
                                End If

                                StrLocMFG = DsLocal.Tables(0).Rows(i)("ManufacturerName").ToString.Trim
                                If StrLocMFG.Length > 50 Then
                                    StrLocMFG = StrLocMFG.Substring(0, 50)
                                End If
                                ' The lot number is cut to 20 characters and has its apostrophes
                                ' removed, because it is placed directly inside quotes in the
                                ' duplicate-check query below.
                                StrLocLotNo = DsLocal.Tables(0).Rows(i)("LotNO").ToString.Trim
                                If StrLocLotNo.Length > 20 Then
                                    StrLocLotNo = StrLocLotNo.Substring(0, 20)
                                End If
                                StrLocLotNo = StrLocLotNo.Replace("'", "")
                                ' An empty lot number displays a message. All further processing
                                ' sits in the Else branch, so the row then falls through to the
                                ' Finally reset without being uploaded.
                                If String.IsNullOrEmpty(StrLocLotNo) Then
                                    FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Lot No. is Not Valid.", SEVERITY.Info)
                                Else
                                    StrLocExpDt = DsLocal.Tables(0).Rows(i)("ExpiryDate").ToString.Trim

                                    'Validate Expiry Date
                                    If IsDate(StrLocExpDt) = False Then
                                        'Load Failed Message.
                                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded. ExpiryDate " & StrLocExpDt & " is Not Valid.", SEVERITY.Info)
                                        GoTo loopNext
                                    End If

                                    'Validate Control Level
                                    ShtLocCtrlLevel = CType(Val(DsLocal.Tables(0).Rows(i)("ControlLevel").Trim), Short)
                                    ' Val turns non-numeric text into 0, so a blank or text
                                    ' ControlLevel passes as level 0, while a level of 4 or 6 is
                                    ' rejected.
                                    If Not (ShtLocCtrlLevel = 0 Or _
                                            ShtLocCtrlLevel = 1 Or _
                                            ShtLocCtrlLevel = 2 Or _
                                            ShtLocCtrlLevel = 3 Or _
                                            ShtLocCtrlLevel = 5) Then

                                        'Control Level has only these values 0,1,2,3,5
                                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Control Level " & Convert.ToString(ShtLocCtrlLevel) & " is Not Valid.", SEVERITY.Info)
                                        GoTo loopNext
                                    End If

                                    StrLocConvUnit = DsLocal.Tables(0).Rows(i)("ConvUnit").ToString.Trim
                                    StrLocSIUnit = DsLocal.Tables(0).Rows(i)("SIUnit").ToString.Trim

                                    ' The test's database unit is compared, ignoring case, first
                                    ' with ConvUnit and then with SIUnit, and the matching pair of
                                    ' value columns is used. For example, a database unit "mg/dL"
                                    ' against a ConvUnit of "mg/dl" takes ConvValue, and
                                    ' ConvSDValue for controls. A unit matching neither skips the
                                    ' row.
                                    If StrLocFinUnit.Trim.ToUpper = StrLocConvUnit.Trim.ToUpper Then
                                        StrLocConvValue = DsLocal.Tables(0).Rows(i)("ConvValue").ToString.Trim

                                        ' The SD column is read only when the type name is
                                        ' "CONTROLS" (in any case); for other types the SD keeps
                                        ' its reset value of 0 until the Select Case below sets
                                        ' it.
                                        If StrLocConsType.ToUpper = "CONTROLS" Then
                                            LocdblSDVal = Val(DsLocal.Tables(0).Rows(i)("ConvSDValue").trim)
                                        End If

                                    ElseIf StrLocFinUnit.Trim.ToUpper = StrLocSIUnit.Trim.ToUpper Then
                                        StrLocConvValue = DsLocal.Tables(0).Rows(i)("SIValue").ToString.Trim

                                        If StrLocConsType.ToUpper = "CONTROLS" Then
                                            LocdblSDVal = Val(DsLocal.Tables(0).Rows(i)("SISDValue").Trim)
                                        End If
                                    Else
                                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Unit is different.", SEVERITY.Info)
                                        GoTo loopNext
                                    End If


                                    'Validate Target Value

                                    Select Case IntLocConsTypeCode
                                        ' For a blank type, the expiry is replaced by a fixed date
                                        ' literal whatever the file gave. The target may be from 0
                                        ' up to CONST_NORMAL_LIMIT, and SD and CV are forced to 0.
                                        Case ObjPubStructConsType.IntPubBlank
                                            StrLocExpDt = CStr(#12/31/9990#)
                                            'consumble type is blank then fill the default values for SD%CV
                                            If Val(StrLocConvValue) < 0 Or Val(StrLocConvValue) > CONST_NORMAL_LIMIT Then
                                                FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Target Value should be between 0 to 99999.990.", SEVERITY.Info)
                                                GoTo loopNext
                                            Else
                                                LocdblSDVal = 0.0
                                                LocdbCVal = 0.0
                                            End If
                                        ' Standards and calibrators need a target of at least
                                        ' 0.001. For example, a value of "0.0005" is rejected here
                                        ' but would be accepted for a blank. The expiry is
                                        ' normalised to dd-MMM-yyyy before CDate reads it again at
                                        ' upload.
                                        Case ObjPubStructConsType.IntPubStd, ObjPubStructConsType.IntPubCalib
                                            StrLocExpDt = Format(CDate(StrLocExpDt), "dd-MMM-yyyy")
                                            If Val(StrLocConvValue) < 0.001 Or Val(StrLocConvValue) > CONST_NORMAL_LIMIT Then
                                                FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Target Value should be between 0.001 to 99999.990.", SEVERITY.Info)
                                                GoTo loopNext
                                            Else
                                                LocdblSDVal = 0.0
                                                LocdbCVal = 0.0
                                            End If

                                        ' Controls use the same target range as standards. SD must
                                        ' lie from 0 to 999999. CV is never read from the file, so
                                        ' it is always 0 when checked here.
                                        Case ObjPubStructConsType.IntPubControl
                                            StrLocExpDt = Format(CDate(StrLocExpDt), "dd-MMM-yyyy")
                                            If Val(StrLocConvValue) < 0.001 Or Val(StrLocConvValue) > CONST_NORMAL_LIMIT Then
                                                FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Target Value should be between 0.001 to 99999.990.", SEVERITY.Info)
                                                GoTo loopNext
                                            End If
                                            If LocdblSDVal < 0 Or LocdblSDVal > 999999 Then
                                                FunPriDisplayMessage(StrLocTestName & " : Value not loaded. SD Value should be between 0 to 999999.", SEVERITY.Info)
                                                GoTo loopNext
                                            End If
                                            If LocdbCVal < 0 Or LocdbCVal > 999999 Then
                                                FunPriDisplayMessage(StrLocTestName & " : Value not loaded. CV Value should be between 0 to 999999.", SEVERITY.Info)
                                                GoTo loopNext
                                            End If

                                    End Select
                                    ' Any existing TargetValues row for the same lot number,
                                    ' consumable name and type, and test marks the row as a
                                    ' duplicate. Only new lot and test combinations are uploaded.
                                    StrLocQuery = "SELECT TargetValues FROM TblConsumableTestExpiry where lotcode= " & _
                                        "(Select lotcode from TblConsumableLot where LotNo='" & StrLocLotNo & "' " & _
                                        "and Consumablecode=( SELECT ConsumableCode FROM dbo.TblConsumable WHERE ConsumableValid = " & _
                                        "1 AND ConsumableTypeCode =" + StrLocConsTypeCode + "AND ConsumableName = '" & StrLocConsName & "')) " & _
                                        "and testcode= " & IntLocTestCode & ""

                                    StrLocCheck = ClsDB_OFFLINE.FunPubGetSingleField(StrLocQuery)
                                    ' A nonempty result from FunPubGetSingleField means a value is
                                    ' already stored, so the row is skipped.
                                    If (StrLocCheck <> "") Then
                                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded. Value already present.", SEVERITY.Info)
                                        GoTo loopNext
                                    End If
                                    'consumables upload


                                    Try
                                        LOC_STP_PARA(0) = New SqlClient.SqlParameter("@IntLocConsTypeCode", IntLocConsTypeCode)
                                        LOC_STP_PARA(1) = New SqlClient.SqlParameter("@IntLocTestCode", IntLocTestCode)
                                        LOC_STP_PARA(2) = New SqlClient.SqlParameter("@StrLocConsName", StrLocConsName)
                                        LOC_STP_PARA(3) = New SqlClient.SqlParameter("@StrLocMfgName", StrLocMFG)
                                        LOC_STP_PARA(4) = New SqlClient.SqlParameter("@StrLocLotNumber", StrLocLotNo)
                                        LOC_STP_PARA(5) = New SqlClient.SqlParameter("@StrLocExpDate", CDate(StrLocExpDt))
                                        ' The target is sent as text with three decimals, so a
                                        ' value of 12.34567 is stored as "12.346".
                                        LOC_STP_PARA(6) = New SqlClient.SqlParameter("@StrLocTargetValue", Format(Val(StrLocConvValue), "0.000"))
                                        LOC_STP_PARA(7) = New SqlClient.SqlParameter("@StrLocSD", LocdblSDVal)
                                        LOC_STP_PARA(8) = New SqlClient.SqlParameter("@StrLocCV", LocdbCVal)
                                        LOC_STP_PARA(9) = New SqlClient.SqlParameter("@IntLocCtrLvl", Val(ShtLocCtrlLevel))
                                        LOC_STP_PARA(10) = New SqlClient.SqlParameter("@IntLocPersonTypeCode", IntPubPersonCode)
                                        ' The error code is an Int output parameter; the
                                        ' procedure's value is read back once it returns.
                                        LOC_STP_PARA(11) = New SqlClient.SqlParameter("@IntLocErr", SqlDbType.Int, -1)
                                        LOC_STP_PARA(11).Direction = ParameterDirection.Output

                                        Call ClsDB_OFFLINE.FunPubExecuteStoredProc("StpConsumablesUpload", LOC_STP_PARA)
                                        ' Zero from the procedure means success and is only
                                        ' logged. Any other code is shown on screen and logged as
                                        ' a database error.
                                        If LOC_STP_PARA(11).Value = 0 Then
                                            Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocTestName & " : Upload Successful for Test.")
                                        Else
                                            FunPriDisplayMessage(StrLocTestName & " : Value not loaded.", SEVERITY.Info)
                                            Call FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocTestName & " : Value not loaded.Database Error occured")
                                        End If

                                    Catch ex As Exception
                                        ErrorLog(ex, "ProcessNewConsXMLWithUnit :- Error in STP Calling StpConsumablesUpload.", False)
                                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded.", SEVERITY.Info)
                                    End Try

                                End If
                            End If
                        End If
' The label sits inside the row's Try, so jumping to it ends the row normally and lets the Finally
' block run.
loopNext:
                    Catch ex As Exception
                        ErrorLog(ex, "ProcessNewConsXMLWithUnit-exWhileLoop", False)
                        FunPriDisplayMessage(StrLocTestName & " : Value not loaded.", SEVERITY.Info)
                    Finally
                        ' Every per-row value is reset here so nothing carries into the next row.
                        ' For example, a control's SD must not reach a later standard, and the
                        ' test's unit must not reach a row whose test lookup fails.
                        StrLocTestName = ""
                        IntLocTestCode = 0
                        StrLocFinUnit = ""
                        StrLocConsName = ""
                        StrLocConsType = ""
                        StrLocConsTypeCode = ""
                        StrLocMFG = ""
                        StrLocLotNo = ""
                        StrLocExpDt = ""
                        ShtLocCtrlLevel = 0
                        StrLocConvUnit = ""
                        StrLocSIUnit = ""
                        StrLocConvValue = ""
                        LocdblSDVal = 0
                        LocdbCVal = 0
                        i = i + 1
                    End Try
                End While
                FunPriDisplayMessage("Consumable(s) Upload Completed.", SEVERITY.Info)
                ' True is returned once the loop has finished, even if every row was skipped or
                ' rejected; individual row results are only displayed and logged.
                ProcessNewConsXMLWithUnit = True
            Else
                FunPriDisplayMessage("XML File Format is Invalid.", SEVERITY.Info)
            End If
        Catch ex As System.Xml.XmlException
            ErrorLog(ex, "ProcessNewConsXMLWithUnit-XMLEx", False)
            FunPriDisplayMessage("XML Data Corrupted.Upload Consumable(s) is Terminated.", SEVERITY.Info)

        Catch ex As Exception
            ErrorLog(ex, "ProcessNewConsXMLWithUnit-ex", False)
            FunPriDisplayMessage("Error Occured.Upload Consumable(s) is Terminated.", SEVERITY.Info)

        Finally
            xmldoc = Nothing
            LOC_STP_PARA = Nothing
            ShtLocCtrlLevel = 0

            IntLocTestCode = 0
            IntLocConsTypeCode = 0
            StrLocConsName = Nothing
            StrLocTestName = Nothing
            StrLocLotNo = Nothing
            StrLocMFG = Nothing
            StrLocExpDt = Nothing

            StrLocConvValue = Nothing

            LocdbCVal = 0
            LocdblSDVal = 0
            DsLocal = Nothing

        End Try
    End Function

    ''' <summary>
    ''' To Validate Consumables Name, Consumables Type, Type Name.
    ''' </summary>
    Private Function FunPriStrValidUpload(ByVal StrLocField As String) As Boolean
        ' Each character's Asc value is compared with the ENUM_ASCII codes and ranges listed in
        ' the Case. The first character outside them returns False at once. An empty string skips
        ' the loop and stays True.
        Dim I As Integer = 0

        FunPriStrValidUpload = True
        Try
            For I = 0 To StrLocField.Length - 1
                Select Case Asc(StrLocField.Chars(I))
                    Case ENUM_ASCII.Chars_Cap_A To ENUM_ASCII.Chars_Cap_Z, _
                    ENUM_ASCII.Chars_BackSpace, ENUM_ASCII.Chars_0 To ENUM_ASCII.Chars_9, _
                    ENUM_ASCII.Chars_Small_a To ENUM_ASCII.Chars_Small_z, ENUM_ASCII.Chars_ENTER, ENUM_ASCII.Chars_space
                    Case Else
                        FunPriStrValidUpload = False
                        Exit Function
                End Select
            Next
        Catch ex As Exception
            ErrorLog(ex, "FunPriStrValidUpload", False)
            FunPriStrValidUpload = False
        Finally
            I = Nothing
            StrLocField = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Procedure to Unblock USB if
    ''' the property is set
    ''' </summary>
    Private Function FunPriUnblockUSB() As Boolean
        Dim ObjLocUSB As ClsUSBSettings
        Dim BlnLocIsAdmin As Boolean
        Try
            ' Only the Win7_Embedded OS version checks USB blocking; on any other version, or when
            ' USB is not blocked, the function falls through and returns True.
            If bytPubOsVersion = OSVersion.Win7_Embedded Then
                ObjLocUSB = New ClsUSBSettings(Application.StartupPath)
                Call ObjLocUSB.GetCurrentDeviceStatus()
                If ObjLocUSB.USB_BLOCKED_STATUS = True Then
                    BlnLocIsAdmin = ObjLocUSB.isAdministrator()
                    Try
                        Dim BlnUSb As Boolean = False
                        ' A user who is not an administrator gets a message pointing to a fixed
                        ' drive, and False is returned without any unblock attempt.
                        If BlnLocIsAdmin = False Then
                            MessageBox.Show("USB Drive can be accessed only by Administrator." & vbNewLine & "Select location from the fixed drive i.e. Hard Disk e.g C:")
                            Return False
                        End If
                        'UnBlock USB
                        Me.Cursor = Cursors.WaitCursor
                        ' The unblock result is both written to the USB log, with a timestamp, and
                        ' returned. The log line is written only when SubCreateLogDirectory
                        ' reports True.
                        BlnUSb = ObjLocUSB.FunUnblockDevice(False, True)
                        If ObjLocUSB.SubCreateLogDirectory = True Then
                            ObjLocUSB.FunPubWriteToComLogFile(Date.Now.ToString("dd-MM-yyyy hh:mm:ss tt") & " Administrator Unblocked ->  USB: " & BlnUSb.ToString)
                        End If
                        Return BlnUSb

                    Catch ex As Exception
                        ErrorLog(ex, "FunPriUnblockUSB-ex1", False)
                        Return False
                    Finally
                        ' The Finally block restores the cursor even on the early Return paths
                        ' inside this Try.
                        Me.Cursor = Cursors.Default
                        ObjLocUSB = Nothing
                    End Try
                End If
            End If


        Catch ex As Exception
            ErrorLog(ex, "FunPriUnblockUSB", False)
            Return False
        End Try

        Return True

    End Function

End Class
