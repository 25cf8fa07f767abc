Imports System.Data.SqlClient

Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form


#Region "FUNCTION TO UPLOAD TEST DETAILS"

    '**********************************************************************************
    'Module       	:     CONSUMABLE MANAGEMENT
    'Name       	:     FunPriUploadTestDetails
    'Parameters 	:     DSLocXMLData as DataSet
    'Return     	:     Boolean
    'Purpose    	:     To load Test details
    'Date       	:     20-MAY-05 
    '**********************************************************************************

    Private Function FunPriUploadTestDetails(ByVal DSLocXMLData As DataSet) As Boolean
        ' Uploads test parameter rows from table "T" of an imported DataSet into the offline
        ' database, one test per row. Each row's test is looked up by name in TblTest, and by name
        ' plus reagent code in TblTestInit. If either lookup finds it, the XML values are merged
        ' column by column against the stored ones. When anything is taken from the XML, the
        ' result goes through StpInsertTestDetails, an optional TblTestInit update and
        ' StpModifyConsumableDetails; when neither lookup finds it, the row is inserted through
        ' StpInsertDefaultParameterUtil. The class field IntLocTestCode carries the current test
        ' code from the lookup into the calibration check and the stored procedures, and any
        ' refusal, error or exception returns False at once, leaving the remaining rows
        ' unprocessed.
        Try
            Dim StrLocSQLQuery As String
            Dim StrLocTestdts As String = ""
            Dim StrLocTestParaCheck As String
            Dim StrLocRgtQuery As String
            Dim StrLocTstRptName As String
            Dim StrLocTstHstName As String
            Dim BlnLocTest As Boolean = False
            Dim BlnLocTestInit As Boolean = False
            Dim DsLocTestData As DataSet = Nothing
            Dim DsLocTestInitData As DataSet = Nothing
            Dim RowIndex As Integer = 0
            Dim ColmnIndex As Integer = 0
            Dim IntLocReagentCode As Integer = 0
            Dim IntLocReagentsUsed As Integer
            Dim IntLocRID1 As Integer
            Dim IntLocRID2 As Integer
            Dim IntLocRID3 As Integer
            Dim IntLocRID4 As Integer
            Dim ChrLocTestType As Char
            Dim ChrLocLastCalibFlag As Char
            Dim ChrLocCalibCurveFlag As Char
            Dim IntLocTestReplicates As Integer
            Dim IntLocStdReplicates As Integer
            Dim IntLocCntrlReplicates As Integer
            Dim IntLocM1Start As Integer
            Dim IntLocM1End As Integer
            Dim IntLocM2Start As Integer
            Dim IntLocM2End As Integer
            Dim IntLocFlexM2Start As Integer
            Dim IntLocFlexM2End As Integer
            Dim IntLocWavelength1 As Integer
            Dim IntLocWavelength2 As Integer
            Dim IntLocMethodCode As Integer
            Dim IntLocProzoneDirection As Integer
            Dim IntLocProzoneValue As Integer
            Dim IntLocControInterval As Integer
            Dim IntLocDecimalPlaces As Integer
            Dim IntLocLinearityLimit As Integer
            Dim IntLocCurveCode As Integer
            Dim IntLocReactionAbsDirection As Integer
            ' Coefficients, technical limits and the change in absorbance per minute are held as
            ' Double. Val results land here without rounding, so fractional differences between
            ' the XML and the stored value count as changes.
            Dim DblLocCoeffA, DblLocCoeffB, DblLocTechMin, DblLocTechMax, DblLocDeltaAbsPerMin As Double
            Dim DecLocReactionAbsLimit As Decimal
            Dim DecLocRgtAbsMin As Decimal
            Dim DecLocRgtAbsMax As Decimal
            Dim BlnLocAutoRerun As Boolean
            Dim BlnLocOnlineCalib As Boolean
            Dim BlnLocCuvetteWash As Boolean
            ' Assigning Nothing to an Int16 gives 0. The value only changes when the stored
            ' TblTest row has a NoOfTestsLowVol column and the XML row has that column too.
            Dim IntLocNoOfTestsLowVol As Int16 = Nothing
            Dim BlnLocSplDiluent As Boolean
            ' SqlParam is reused for two purposes: a five-slot argument list for StpInsertUnit in
            ' the UnitName case, and the 54-slot argument list for the insert path further down.
            Dim SqlParam() As SqlClient.SqlParameter
            Dim StrLocUnitCodes As String
            Dim StrLocUnitNames As String
            Dim IntLocUnitCode As Integer
            Dim DsLoctblUnit As DataSet
            ' Set True by any case below that takes its value from the XML instead of the stored
            ' row. Only when it is True does the update path write to TblTest, TblTestInit and the
            ' consumable tables. It is cleared here, once, before the row loop.
            Dim BlnLocOverwrite As Boolean
            Dim SqlParamTblTest() As SqlClient.SqlParameter
            Dim StrLocInsertValues As String
            Dim AbsMsg, CheckMsg As String
            Dim BlnCheck As Boolean
            ' Holds the adjusted parameter array returned by FunPriReturnCurrentParam. It replaces
            ' the built array only when it is non-empty, and is then set to Nothing.
            Dim SqlParamCheck As SqlClient.SqlParameter()
            Dim StrLocTestParaVerNo As String = ""

            ' These resets happen once, before the row loop. Inside the loop only the two lookup
            ' flags and the name and reagent code are set again for each row. A parameter variable
            ' filled for one row therefore keeps that value when a later row has no column for it.
            BlnLocOverwrite = False
            BlnLocTest = False
            BlnLocTestInit = False
            DsLocTestData = Nothing
            DsLocTestInitData = Nothing
            RowIndex = 0
            ColmnIndex = 0
            IntLocReagentCode = 0
            StrLocTestdts = ""
            StrLocTestParaCheck = ""
            StrLocInsertValues = ""
            StrLocSQLQuery = ""
            StrLocTstRptName = ""
            StrLocTstHstName = ""
            StrLocUnitCodes = ""
            StrLocUnitNames = ""
            BlnLocOnlineCalib = False
            BlnLocCuvetteWash = False
            IntLocNoOfTestsLowVol = Nothing
            BlnLocSplDiluent = False
            StrLocTestParaVerNo = ""
            ' Assigning to the function name sets the result returned when control reaches End
            ' Function. That happens only when table T has no rows, so an empty upload reports
            ' False.
            FunPriUploadTestDetails = False

            ' Only table T of the imported DataSet drives the loop. If the table is missing, the
            ' lookup throws and the Catch block returns False.
            If DSLocXMLData.Tables("T").Rows.Count > 0 Then

                'to check for all the rows
                For RowIndex = 0 To DSLocXMLData.Tables("T").Rows.Count - 1
                    ' Both flags are recomputed for every row. They record whether this row's test
                    ' was found as valid in TblTest and in TblTestInit.
                    BlnLocTest = False
                    BlnLocTestInit = False
                    ' The test name is the lookup key for both tables. Single quotes are doubled
                    ' wherever it is embedded in SQL text, so a name such as O'Brien's test still
                    ' matches.
                    StrLocTestdts = DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestName")
                    ' Val reads the leading number of the text. For example "12" gives 12, "7A"
                    ' gives 7 and an empty cell gives 0, so a missing reagent code looks up
                    ' reagent 0.
                    IntLocReagentCode = Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ReagentCode"))

                    ' A new DataSet is created for each row so that Tables(0) holds only this
                    ' test's lookup. Rows(0) is then the single stored record that the merge
                    ' compares against.
                    DsLocTestData = New DataSet
                    'getting the test details
                    ClsDB_OFFLINE.FunPubGetDataSet(DsLocTestData, "Select A.*, B.UnitName from TblTest A Left outer Join TblUnits B On A.UnitCode = B.UnitCode WHERE A.TestValid = 1 And A.TestName = '" & StrLocTestdts.Replace("'", "''") & "'", "")

                    ' The TblTest match is restricted to TestValid = 1, so an invalidated test
                    ' counts as not found here.
                    If DsLocTestData.Tables(0).Rows.Count > 0 Then
                        BlnLocTest = True
                    End If
                    'getting the test initialization details 
                    DsLocTestInitData = New DataSet
                    ' The TblTestInit match also needs the row's reagent code. The same test name
                    ' stored under a different reagent code does not count as found.
                    ClsDB_OFFLINE.FunPubGetDataSet(DsLocTestInitData, "Select A.*, B.UnitName from TblTestInit A Left outer Join TblUnits B on A.UnitCode = B.UnitCode WHERE A.TestValid = 1 And A.TestName= '" & StrLocTestdts.Replace("'", "''") & "' And ReagentCode=" & IntLocReagentCode & "", "")

                    If DsLocTestInitData.Tables(0).Rows.Count > 0 Then
                        BlnLocTestInit = True
                    End If
                    ' A test that is valid in TblTestInit but has no valid TblTest row is reported
                    ' as deleted, and the user must agree before it is brought back.
                    If BlnLocTestInit = True And BlnLocTest = False Then
                        ' DefaultButton2 makes No the default answer. Answering No returns False
                        ' for the whole upload, so no later row of T is processed.
                        If MsgBox(StrLocTestdts & " Test is Deleted. Do you want to activate and Upload?", MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Return False
                        End If
                        ' The test code is taken from the first TblTestInit match, trimmed and
                        ' converted with Val. It is stored in the class field IntLocTestCode
                        ' before FunPubInitTests is called with it.
                        IntLocTestCode = Val(DsLocTestInitData.Tables(0).Rows(0).Item("TestCode").ToString().Trim())
                        ' FunPubInitTests is called with False and this test code. TblTest is then
                        ' read again so that the merge below works on the table as it stands after
                        ' that call.
                        FunPubInitTests(False, IntLocTestCode)
                        DsLocTestData = New DataSet
                        ClsDB_OFFLINE.FunPubGetDataSet(DsLocTestData, "Select A.*, B.UnitName from TblTest A Left outer Join TblUnits B On A.UnitCode = B.UnitCode WHERE A.TestValid = 1 And A.TestName = '" & StrLocTestdts.Replace("'", "''") & "'", "")
                    End If

                    'if the record is present in TblTest
                    If DsLocTestData.Tables(0).Rows.Count > 0 Or DsLocTestInitData.Tables(0).Rows.Count > 0 Then

                        'to verify all the parameters and check if they are checked

                        For ColmnIndex = 0 To DSLocXMLData.Tables("T").Columns.Count - 1  'column index is the column numbers in which datas are present 
                            ' Reached when TblTest or TblTestInit matched the row.
                            ' StrLocInsertValues holds the trimmed XML cell for the current
                            ' column. Column names that no case lists are skipped, and a parameter
                            ' whose column is absent from the XML keeps whatever its variable
                            ' already holds.
                            StrLocInsertValues = DSLocXMLData.Tables("T").Rows(RowIndex).Item(ColmnIndex).ToString.Trim
                            ' The Select below is driven by the XML column name, not by position.
                            ' Columns may therefore appear in any order, and each known name is
                            ' handled once per row.
                            StrLocTestParaCheck = DSLocXMLData.Tables("T").Columns(ColmnIndex).ColumnName.Trim

                            'to verify all the parameters and check if they are checked                        
                            Select Case StrLocTestParaCheck
                                ' The XML test code is ignored. The stored TblTest code becomes
                                ' IntLocTestCode, which the calibration check,
                                ' StpInsertTestDetails, the TblTestInit update and
                                ' StpModifyConsumableDetails all receive.
                                Case "TestCode"

                                    IntLocTestCode = Val(DsLocTestData.Tables(0).Rows(0).Item("TestCode").ToString.Trim)

                                ' Nothing to merge here, because the name is already in
                                ' StrLocTestdts and served as the lookup key.
                                Case "TestName"

                                ' TestReportName counts as a weak parameter. With
                                ' IntPubOverwriteWeakParam = 1 the XML name is taken and the
                                ' update is forced even when both names are equal. Otherwise the
                                ' stored name is kept and nothing is logged.
                                Case "TestReportName"

                                    If IntPubOverwriteWeakParam = 1 Then
                                        StrLocTstRptName = DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestReportName").ToString.Trim
                                        BlnLocOverwrite = True
                                    Else
                                        StrLocTstRptName = DsLocTestData.Tables(0).Rows(0).Item("TestReportName").ToString.Trim
                                    End If

                                ' The host name always comes from the stored row, whatever the XML
                                ' holds.
                                Case "TestHostName"

                                    StrLocTstHstName = DsLocTestData.Tables(0).Rows(0).Item("TestHostName").ToString.Trim

                                ' The XML unit code is not used. The unit code sent to the
                                ' database is resolved from UnitName in its own case further down.
                                Case "UnitCode"

                                Case "TestType"

                                    ' The test type sent on the update path is always "0". The
                                    ' insert path passes the XML TestType instead.
                                    ChrLocTestType = "0"

                                Case "ReagentsUsed"

                                    ' Strong-parameter pattern, which the later numeric cases
                                    ' repeat. The values are compared numerically through Val, so
                                    ' "2" and "2.0" are equal and an empty cell equals a stored 0.
                                    ' Example: XML "3" against stored 2 differs, so 3 is kept,
                                    ' "Parameter -- ReagentsUsed | 2 | 3" is logged and the update
                                    ' is enabled. XML "2" keeps the stored 2 silently.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("ReagentsUsed").ToString.Trim) Then
                                        IntLocReagentsUsed = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("ReagentsUsed").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocReagentsUsed = Val(DsLocTestData.Tables(0).Rows(0).Item("ReagentsUsed").ToString.Trim)
                                    End If


                                Case "SampleVolumeType"
                                    ' The current row of the input DataSet's first table is forced
                                    ' to "N" in place. The TblTestInit update also writes
                                    ' SampleVolumeType as the literal 'N'.
                                    DSLocXMLData.Tables(0).Rows(RowIndex).Item("SampleVolumeType") = "N"

                                Case "CurveCode"
                                    ' Same strong pattern. The curve code chosen here is the one
                                    ' FunPriValidateCalibCurve checks after the loop, so a changed
                                    ' curve code from the XML is validated before anything is
                                    ' written.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("CurveCode").ToString.Trim) Then
                                        IntLocCurveCode = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("CurveCode").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocCurveCode = Val(DsLocTestData.Tables(0).Rows(0).Item("CurveCode").ToString.Trim)
                                    End If

                                Case "TestReplicates"

                                    ' Weak-parameter pattern: the XML value wins only when it
                                    ' differs and IntPubOverwriteWeakParam = 1. Example: XML 3
                                    ' against stored 2 with the flag at 0 keeps 2, logs nothing
                                    ' and does not enable the update through this column.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("TestReplicates").ToString.Trim) AndAlso IntPubOverwriteWeakParam = 1 Then
                                        IntLocTestReplicates = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("TestReplicates").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocTestReplicates = Val(DsLocTestData.Tables(0).Rows(0).Item("TestReplicates").ToString.Trim)
                                    End If

                                Case "StdReplicates"

                                    ' Standard replicates follow the same weak rule: a different
                                    ' XML count is used only when the weak-overwrite flag is 1.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("StdReplicates").ToString.Trim) AndAlso IntPubOverwriteWeakParam = 1 Then
                                        IntLocStdReplicates = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("StdReplicates").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocStdReplicates = Val(DsLocTestData.Tables(0).Rows(0).Item("StdReplicates").ToString.Trim)
                                    End If

                                Case "ControlReplicates"

                                    ' Control replicates follow the same weak rule as test and
                                    ' standard replicates.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("ControlReplicates").ToString.Trim) AndAlso IntPubOverwriteWeakParam = 1 Then
                                        IntLocCntrlReplicates = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("ControlReplicates").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocCntrlReplicates = Val(DsLocTestData.Tables(0).Rows(0).Item("ControlReplicates").ToString.Trim)
                                    End If

                                Case "M1Start"
                                    ' The measuring window limits M1, M2 and FlexM2, both
                                    ' wavelengths, the method and the prozone settings are strong
                                    ' parameters. Any numeric difference takes the XML value
                                    ' whatever IntPubOverwriteWeakParam holds.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("M1Start").ToString.Trim) Then
                                        IntLocM1Start = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("M1Start").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocM1Start = Val(DsLocTestData.Tables(0).Rows(0).Item("M1Start").ToString.Trim)
                                    End If

                                Case "M1End"

                                    ' M1End is checked on its own, so the code does not require
                                    ' the window's start and end to change together. For example,
                                    ' only the end may be replaced while the stored start is kept.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("M1End").ToString.Trim) Then
                                        IntLocM1End = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("M1End").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocM1End = Val(DsLocTestData.Tables(0).Rows(0).Item("M1End").ToString.Trim)
                                    End If

                                Case "M2Start"

                                    ' The second window's start follows the strong pattern, with
                                    ' the stored value kept when Val of both sides is equal.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("M2Start").ToString.Trim) Then
                                        IntLocM2Start = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("M2Start").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocM2Start = Val(DsLocTestData.Tables(0).Rows(0).Item("M2Start").ToString.Trim)
                                    End If

                                Case "M2End"

                                    ' The second window's end follows the strong pattern.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("M2End").ToString.Trim) Then
                                        IntLocM2End = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("M2End").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocM2End = Val(DsLocTestData.Tables(0).Rows(0).Item("M2End").ToString.Trim)
                                    End If

                                Case "FlexM2Start"

                                    ' FlexM2Start reaches the update as @IntLocFlexM2Start, and
                                    ' the TblTestInit update as @FlexM2Start.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("FlexM2Start").ToString.Trim) Then
                                        IntLocFlexM2Start = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("FlexM2Start").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocFlexM2Start = Val(DsLocTestData.Tables(0).Rows(0).Item("FlexM2Start").ToString.Trim)
                                    End If
                                Case "FlexM2End"

                                    ' FlexM2End follows the same strong pattern as the other
                                    ' window limits.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("FlexM2End").ToString.Trim) Then
                                        IntLocFlexM2End = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("FlexM2End").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocFlexM2End = Val(DsLocTestData.Tables(0).Rows(0).Item("FlexM2End").ToString.Trim)
                                    End If

                                Case "Wavelength1"

                                    ' Wavelengths are compared as numbers. XML "340" against
                                    ' stored 340 is equal, so the stored value is kept and no log
                                    ' line is written.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("Wavelength1").ToString.Trim) Then
                                        IntLocWavelength1 = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("Wavelength1").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocWavelength1 = Val(DsLocTestData.Tables(0).Rows(0).Item("Wavelength1").ToString.Trim)
                                    End If

                                Case "Wavelength2"
                                    ' The second wavelength is compared independently of the
                                    ' first.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("Wavelength2").ToString.Trim) Then
                                        IntLocWavelength2 = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("Wavelength2").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocWavelength2 = Val(DsLocTestData.Tables(0).Rows(0).Item("Wavelength2").ToString.Trim)
                                    End If

                                Case "MethodCode"
                                    ' The method code follows the strong pattern, so any different
                                    ' XML method replaces the stored one.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("MethodCode").ToString.Trim) Then
                                        IntLocMethodCode = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("MethodCode").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocMethodCode = Val(DsLocTestData.Tables(0).Rows(0).Item("MethodCode").ToString.Trim)
                                    End If

                                Case "ProzoneValue"
                                    ' The prozone value merged here is sent to
                                    ' StpInsertTestDetails as @IntLocProzoneLimit, and to
                                    ' TblTestInit as ProzoneValue.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("ProzoneValue").ToString.Trim) Then
                                        IntLocProzoneValue = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("ProzoneValue").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocProzoneValue = Val(DsLocTestData.Tables(0).Rows(0).Item("ProzoneValue").ToString.Trim)
                                    End If

                                Case "ProzoneDirection"
                                    ' The prozone direction follows the strong pattern.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("ProzoneDirection").ToString.Trim) Then
                                        IntLocProzoneDirection = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("ProzoneDirection").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocProzoneDirection = Val(DsLocTestData.Tables(0).Rows(0).Item("ProzoneDirection").ToString.Trim)
                                    End If


                                Case "AbsPerMinute"

                                    ' The change in absorbance per minute is always taken from the
                                    ' XML, with no comparison or log line. On its own it never
                                    ' enables the update, so a changed value is written only when
                                    ' another parameter triggers the update.
                                    DblLocDeltaAbsPerMin = Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("AbsPerMinute").ToString.Trim)

                                Case "ControlInterval"

                                    ' With the weak flag at 1 the XML interval is taken without
                                    ' comparing, logging or setting BlnLocOverwrite. It therefore
                                    ' reaches the database only if some other column triggers the
                                    ' update.
                                    If IntPubOverwriteWeakParam = 1 Then
                                        IntLocControInterval = Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ControlInterval").ToString.Trim)
                                    Else
                                        IntLocControInterval = Val(DsLocTestData.Tables(0).Rows(0).Item("ControlInterval").ToString.Trim)
                                    End If

                                Case "DecimalPlaces"
                                    ' This parses as ((Val(xml) = Val(stored)) = False) And (flag
                                    ' = 1), so it means the values differ and the weak flag is 1.
                                    ' Example: XML "3" against stored 2 with the flag at 1 takes
                                    ' 3. With the flag at 0 the stored 2 stays.
                                    If Val(StrLocInsertValues) = Val(DsLocTestData.Tables(0).Rows(0).Item("DecimalPlaces").ToString.Trim) = False And IntPubOverwriteWeakParam = 1 Then
                                        IntLocDecimalPlaces = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("DecimalPlaces").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocDecimalPlaces = Val(DsLocTestData.Tables(0).Rows(0).Item("DecimalPlaces").ToString.Trim)
                                    End If

                                Case "TechnicalMin"
                                    ' TechnicalMin is a Double, so "0.5" and a stored 0.50 are
                                    ' equal, while "0.55" against 0.5 counts as a change.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("TechnicalMin").ToString.Trim) Then
                                        DblLocTechMin = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("TechnicalMin").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DblLocTechMin = Val(DsLocTestData.Tables(0).Rows(0).Item("TechnicalMin").ToString.Trim)
                                    End If

                                Case "TechnicalMax"
                                    ' TechnicalMax follows the same strong comparison as
                                    ' TechnicalMin. The code does not check it against the
                                    ' minimum.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("TechnicalMax").ToString.Trim) Then
                                        DblLocTechMax = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("TechnicalMax").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DblLocTechMax = Val(DsLocTestData.Tables(0).Rows(0).Item("TechnicalMax").ToString.Trim)
                                    End If

                                Case "LinearityLimit"
                                    ' The comparison uses the full Val result before it is stored
                                    ' in an Integer. Example: XML "12.6" against stored 13
                                    ' differs, and storing 12.6 in the Integer rounds it to 13, so
                                    ' 13 is written back but a log line is still produced.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("LinearityLimit").ToString.Trim) Then
                                        IntLocLinearityLimit = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("LinearityLimit").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocLinearityLimit = Val(DsLocTestData.Tables(0).Rows(0).Item("LinearityLimit").ToString.Trim)
                                    End If

                                Case "CoefficientA"
                                    ' CoefficientA is a weak parameter. And evaluates both sides
                                    ' here, but the outcome is the same as AndAlso: the XML value
                                    ' needs a difference and the flag at 1.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("CoefficientA").ToString.Trim) And IntPubOverwriteWeakParam = 1 Then
                                        DblLocCoeffA = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("CoefficientA").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DblLocCoeffA = Val(DsLocTestData.Tables(0).Rows(0).Item("CoefficientA").ToString.Trim)
                                    End If
                                Case "CoefficientB"
                                    ' CoefficientB follows the same weak rule as CoefficientA.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("CoefficientB").ToString.Trim) And IntPubOverwriteWeakParam = 1 Then
                                        DblLocCoeffB = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("CoefficientB").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DblLocCoeffB = Val(DsLocTestData.Tables(0).Rows(0).Item("CoefficientB").ToString.Trim)
                                    End If

                                Case "DisplaySequence"

                                    ' These flags are written into the input row as fixed values.
                                    ' The update path does not read them from the XML: it takes
                                    ' DisplaySequence and ProcessSequence from the stored TblTest
                                    ' row and writes ControlValid, OpenChannelTest and TestValid
                                    ' as literal 1.
                                    DSLocXMLData.Tables("T").Rows(RowIndex).Item("DisplaySequence") = 1

                                Case "ProcessSequence"

                                    DSLocXMLData.Tables("T").Rows(RowIndex).Item("ProcessSequence") = 1

                                Case "ControlValid"

                                    DSLocXMLData.Tables("T").Rows(RowIndex).Item("ControlValid") = 1

                                Case "OpenChannelTest"

                                    DSLocXMLData.Tables("T").Rows(RowIndex).Item("OpenChannelTest") = 1

                                Case "TestValid"

                                    DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestValid") = 1

                                Case "ReactionAbsDirection"
                                    ' The reaction absorbance direction follows the strong
                                    ' pattern.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("ReactionAbsDirection").ToString.Trim) Then
                                        IntLocReactionAbsDirection = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("ReactionAbsDirection").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        IntLocReactionAbsDirection = Val(DsLocTestData.Tables(0).Rows(0).Item("ReactionAbsDirection").ToString.Trim)
                                    End If
                                Case "ReactionAbsLimit"

                                    ' The limit is compared as a Double and stored as a Decimal.
                                    ' The Decimal is what reaches both StpInsertTestDetails and
                                    ' the TblTestInit update.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("ReactionAbsLimit").ToString.Trim) Then
                                        DecLocReactionAbsLimit = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("ReactionAbsLimit").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DecLocReactionAbsLimit = Val(DsLocTestData.Tables(0).Rows(0).Item("ReactionAbsLimit").ToString.Trim)
                                    End If

                                Case "AcceptableLimit"

                                    ' Only numeric text between 0 and 20 is kept in the input row,
                                    ' and anything else is replaced by 0. Example: "15" stays,
                                    ' "25" becomes 0, and "5x" becomes 0 because IsNumeric fails
                                    ' even though Val gives 5.
                                    If Not (Val(StrLocInsertValues) >= 0 AndAlso Val(StrLocInsertValues) <= 20 AndAlso IsNumeric(StrLocInsertValues)) Then
                                        DSLocXMLData.Tables(0).Rows(RowIndex).Item("AcceptableLimit") = 0
                                    End If

                                Case "DuplicateLimit"

                                    ' The duplicate limit in the input row is always reset to 0.
                                    ' The update path sends the stored TblTest value instead.
                                    DSLocXMLData.Tables(0).Rows(RowIndex).Item("DuplicateLimit") = 0

                                Case "CalibExpiryDays"

                                    ' Same range guard with an upper bound of 999. Example: "30"
                                    ' stays, while "1000" or text becomes 0.
                                    If Not (Val(StrLocInsertValues) >= 0 AndAlso Val(StrLocInsertValues) <= 999 AndAlso IsNumeric(StrLocInsertValues)) Then
                                        DSLocXMLData.Tables(0).Rows(RowIndex).Item("CalibExpiryDays") = 0
                                    End If

                                Case "LastCalibCode"
                                    ' LastCalibCode and ControlIntCount are zeroed in the input
                                    ' row. TblTestInit also receives ControlIntCount = 0 as a
                                    ' literal.
                                    DSLocXMLData.Tables(0).Rows(RowIndex).Item("LastCalibCode") = 0

                                Case "ControlIntCount"

                                    DSLocXMLData.Tables("T").Rows(RowIndex).Item("ControlIntCount") = 0

                                Case "RgtAbsMin"
                                    ' RgtAbsMin follows the strong pattern and is stored as a
                                    ' Decimal.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("RgtAbsMin").ToString.Trim) Then
                                        DecLocRgtAbsMin = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("RgtAbsMin").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DecLocRgtAbsMin = Val(DsLocTestData.Tables(0).Rows(0).Item("RgtAbsMin").ToString.Trim)
                                    End If

                                Case "RgtAbsMax"
                                    ' RgtAbsMax follows the same strong pattern as RgtAbsMin. No
                                    ' comparison between the two bounds is made.
                                    If Val(StrLocInsertValues) <> Val(DsLocTestData.Tables(0).Rows(0).Item("RgtAbsMax").ToString.Trim) Then
                                        DecLocRgtAbsMax = Val(StrLocInsertValues)
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("RgtAbsMax").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        DecLocRgtAbsMax = Val(DsLocTestData.Tables(0).Rows(0).Item("RgtAbsMax").ToString.Trim)
                                    End If

                                Case "AutoRerun"
                                    BlnLocAutoRerun = False
                                    ' The cell text is compared with 1 through late-bound
                                    ' conversion, so "1" gives True and "0" gives False.
                                    If StrLocInsertValues = 1 Then
                                        BlnLocAutoRerun = True
                                    End If
                                    ' Boolean.ToString gives "True" or "False", and a bit column
                                    ' read through ToString gives the same words, so upper-casing
                                    ' both compares them. Example: XML "1" against a stored False
                                    ' differs, and with the weak flag at 1 the XML value is taken.
                                    If BlnLocAutoRerun.ToString.ToUpper <> DsLocTestData.Tables(0).Rows(0).Item("AutoRerun").ToString.Trim.ToUpper And IntPubOverwriteWeakParam = 1 Then
                                        ' Assigning the text converts it to Boolean, so "1"
                                        ' becomes True and "0" becomes False.
                                        BlnLocAutoRerun = StrLocInsertValues
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("AutoRerun").ToString & " | " & StrLocInsertValues)
                                        BlnLocOverwrite = True
                                    Else
                                        ' The stored text, such as "True", is converted back to a
                                        ' Boolean when the stored value wins.
                                        BlnLocAutoRerun = DsLocTestData.Tables(0).Rows(0).Item("AutoRerun").ToString.Trim
                                    End If
                                Case "RID1"

                                    ' All four RID variables are zeroed, and both stored procedure
                                    ' calls also pass literal 0 for the RID parameters.
                                    IntLocRID1 = 0

                                Case "RID2"

                                    IntLocRID2 = 0

                                Case "RID3"

                                    IntLocRID3 = 0

                                Case "RID4"

                                    IntLocRID4 = 0

                                Case "CalibFlag"

                                    ' The "0" calibration flag is used only by the TblTestInit
                                    ' update. StpInsertTestDetails receives the result of
                                    ' FunPriValidateCalibCurve instead.
                                    ChrLocLastCalibFlag = "0"

                                Case "OnlineCalib"

                                    ' Online calibration always keeps the stored value, whatever
                                    ' the XML holds.
                                    BlnLocOnlineCalib = DsLocTestData.Tables(0).Rows(0).Item("OnlineCalib").ToString.Trim

                                Case "CuvetteWash"

                                    ' The guard lets the stored table lack this column. In that
                                    ' case BlnLocCuvetteWash keeps its earlier value, which is
                                    ' False unless an earlier row set it.
                                    If DsLocTestData.Tables(0).Columns.Contains(StrLocTestParaCheck) = True Then
                                        BlnLocCuvetteWash = DsLocTestData.Tables(0).Rows(0).Item("CuvetteWash").ToString.Trim
                                    End If

                                Case "UnitName"
                                    ' Unit resolution starts from code 0. A fresh DataSet is used
                                    ' so that Tables(0) holds only this unit lookup.
                                    IntLocUnitCode = 0
                                    DsLoctblUnit = New DataSet
                                    ' Slots 0 to 4 hold the StpInsertUnit arguments. SqlParam is
                                    ' resized again before the insert path uses it.
                                    ReDim SqlParam(4)

                                    ' The trimmed XML name is compared with the stored name as
                                    ' read. A different name is acted on only when the weak flag
                                    ' is 1.
                                    If StrLocInsertValues <> DsLocTestData.Tables(0).Rows(0).Item("UnitName").ToString And IntPubOverwriteWeakParam = 1 Then
                                        'getting the UnitCode
                                        ClsDB_OFFLINE.FunPubGetDataSet(DsLoctblUnit, "SELECT UNITCODE FROM TBLUNITS WHERE UNITNAME='" & StrLocInsertValues.Replace("'", "''") & "' AND UnitValid = 1", "")
                                        ' Only a valid unit counts. The first matching row
                                        ' supplies the code.
                                        If DsLoctblUnit.Tables(0).Rows.Count > 0 Then
                                            IntLocUnitCode = Val(DsLoctblUnit.Tables(0).Rows(0).Item("UNITCODE"))
                                        End If
                                        ' Code 0 means no valid unit with that name exists. The
                                        ' unit is added through StpInsertUnit in mode "A" and then
                                        ' looked up again to obtain its new code. If that second
                                        ' lookup also finds nothing, code 0 is carried forward.
                                        If IntLocUnitCode = 0 Then
                                            SqlParam(0) = New SqlClient.SqlParameter("@StrLocUnitName", StrLocInsertValues)
                                            SqlParam(1) = New SqlClient.SqlParameter("@IntLocUnitCode", 0)
                                            SqlParam(2) = New SqlClient.SqlParameter("@ChrLocMode", "A")
                                            SqlParam(3) = New SqlClient.SqlParameter("@IntLocErr", 0)
                                            ' The error output of StpInsertUnit is declared but
                                            ' not read. Success is judged only by the lookup that
                                            ' follows.
                                            SqlParam(3).Direction = ParameterDirection.Output
                                            SqlParam(4) = New SqlClient.SqlParameter("@IntLocModifiedBy", IntPubPersonCode)
                                            ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertUnit", SqlParam)
                                            DsLoctblUnit = New DataSet
                                            ClsDB_OFFLINE.FunPubGetDataSet(DsLoctblUnit, "SELECT UNITCODE FROM TBLUNITS WHERE UNITNAME='" & StrLocInsertValues.Replace("'", "''") & "' AND UnitValid = 1", "")
                                            If DsLoctblUnit.Tables(0).Rows.Count > 0 Then
                                                IntLocUnitCode = Val(DsLoctblUnit.Tables(0).Rows(0).Item("UNITCODE"))
                                            End If
                                        End If
                                        ' The code is kept as text because it is passed as a
                                        ' string parameter to both StpInsertTestDetails and the
                                        ' TblTestInit update.
                                        StrLocUnitCodes = IntLocUnitCode
                                        StrLocUnitNames = StrLocInsertValues
                                        ' The log line adds the resolved code after the old and
                                        ' new names, for example "Parameter -- UnitName | mg/dL |
                                        ' mmol/L | UnitCode : 7".
                                        ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("UnitName").ToString & " | " & StrLocInsertValues & " | UnitCode : " & StrLocUnitCodes)
                                    Else
                                        ' When the name is the same or the weak flag is off, the
                                        ' stored name and code from the joined TblUnits lookup are
                                        ' kept.
                                        StrLocUnitNames = DsLocTestData.Tables(0).Rows(0).Item("UnitName").ToString.Trim
                                        StrLocUnitCodes = DsLocTestData.Tables(0).Rows(0).Item("UnitCode").ToString.Trim
                                    End If
                                Case "NoOfTestsLowVol"
                                    If DsLocTestData.Tables(0).Columns.Contains(StrLocTestParaCheck) = True Then
                                        ' The stored text is converted to Int16. When the column
                                        ' is missing from the stored table the value stays at its
                                        ' earlier setting.
                                        IntLocNoOfTestsLowVol = DsLocTestData.Tables(0).Rows(0).Item("NoOfTestsLowVol").ToString.Trim
                                    End If
                                Case "SplDiluent"
                                    BlnLocSplDiluent = False
                                    ' This first test treats only a value equal to 1 as True. It
                                    ' is used just to detect a difference from the stored value.
                                    If StrLocInsertValues = 1 Then
                                        BlnLocSplDiluent = True
                                    End If
                                    If DsLocTestData.Tables(0).Columns.Contains(StrLocTestParaCheck) = True Then
                                        If BlnLocSplDiluent.ToString.ToUpper <> DsLocTestData.Tables(0).Rows(0).Item("SplDiluent").ToString.Trim.ToUpper And IntPubOverwriteWeakParam = 1 Then
                                            ' When the XML wins, any non-zero number becomes True.
                                            ' Example: "2" first gives False in the "= 1" test,
                                            ' which differs from a stored True, but with the weak
                                            ' flag at 1 the value finally written is True.
                                            BlnLocSplDiluent = Not (Val(StrLocInsertValues) = 0)
                                            ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("SplDiluent").ToString & " | " & StrLocInsertValues)
                                            BlnLocOverwrite = True
                                        Else
                                            BlnLocSplDiluent = DsLocTestData.Tables(0).Rows(0).Item("SplDiluent").ToString.Trim
                                        End If
                                    End If
                                Case "TestParaVerNo"
                                    If DsLocTestData.Tables(0).Columns.Contains(StrLocTestParaCheck) = True Then
                                        ' The version text is a strong parameter compared without
                                        ' regard to case or surrounding spaces. "v2 " and "V2" are
                                        ' equal, while "V3" against "V2" is taken and logged.
                                        If StrLocInsertValues.Trim.ToUpper <> DsLocTestData.Tables(0).Rows(0).Item("TestParaVerNo").ToString.Trim.ToUpper Then
                                            StrLocTestParaVerNo = StrLocInsertValues
                                            ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocTestParaCheck & " | " & DsLocTestData.Tables(0).Rows(0).Item("TestParaVerNo").ToString & " | " & StrLocInsertValues)
                                            BlnLocOverwrite = True
                                        Else
                                            StrLocTestParaVerNo = DsLocTestData.Tables(0).Rows(0).Item("TestParaVerNo").ToString.Trim
                                        End If
                                    End If
                            End Select

                        Next
                        '*** Changes by Single Calibration Password Lock Starts Here ***
                        ChrLocCalibCurveFlag = FunPriValidateCalibCurve(IntLocCurveCode, IntLocTestCode)
                        ' FunPriValidateCalibCurve receives the merged curve code and the current
                        ' test code. A result of "N" ends the whole upload with False before
                        ' anything is written for this row. Any other value is passed on as
                        ' @ChrLastCalibFlag.
                        If ChrLocCalibCurveFlag = "N" Then
                            FunPriUploadTestDetails = False
                            Return False
                        End If
                        '*** Changes by Single Calibration Password Lock Ends Here ***

                        If BlnLocOverwrite = True Then

                            ' Fifty-one slots, 0 to 50. Slots 38 and 40 are outputs, and slot 38
                            ' is read after execution.
                            ReDim SqlParamTblTest(50)

                            ' Mode "M" together with the existing test code makes
                            ' StpInsertTestDetails act on the stored test rather than add one.
                            SqlParamTblTest(0) = New SqlClient.SqlParameter("@ChrLocMode", "M")
                            SqlParamTblTest(1) = New SqlClient.SqlParameter("@IntLocTestCode", IntLocTestCode)
                            SqlParamTblTest(2) = New SqlClient.SqlParameter("@StrLocTstName", StrLocTestdts)
                            SqlParamTblTest(3) = New SqlClient.SqlParameter("@StrLocTstRptName", StrLocTstRptName)
                            SqlParamTblTest(4) = New SqlClient.SqlParameter("@StrLocTstHstName", StrLocTstHstName)
                            ' The unit is passed as the resolved code text, whereas the insert
                            ' path passes the XML unit name for the same parameter.
                            SqlParamTblTest(5) = New SqlClient.SqlParameter("@StrLocTstUnit", StrLocUnitCodes)
                            SqlParamTblTest(6) = New SqlClient.SqlParameter("@ChrLocTstType", ChrLocTestType)
                            SqlParamTblTest(7) = New SqlClient.SqlParameter("@IntLocCurveCode", IntLocCurveCode)
                            SqlParamTblTest(8) = New SqlClient.SqlParameter("@IntLocTstReplicates", IntLocTestReplicates)
                            SqlParamTblTest(9) = New SqlClient.SqlParameter("@IntLocStdReplicates", IntLocStdReplicates)
                            SqlParamTblTest(10) = New SqlClient.SqlParameter("@IntLocCntrlReplicates", IntLocCntrlReplicates)
                            SqlParamTblTest(11) = New SqlClient.SqlParameter("@IntLocM1Start", IntLocM1Start)
                            SqlParamTblTest(12) = New SqlClient.SqlParameter("@IntLocM1End", IntLocM1End)
                            SqlParamTblTest(13) = New SqlClient.SqlParameter("@IntLocM2Start", IntLocM2Start)
                            SqlParamTblTest(14) = New SqlClient.SqlParameter("@IntLocM2End", IntLocM2End)
                            SqlParamTblTest(15) = New SqlClient.SqlParameter("@IntLocFlexM2Start", IntLocFlexM2Start)
                            SqlParamTblTest(16) = New SqlClient.SqlParameter("@IntLocFlexM2End", IntLocFlexM2End)
                            SqlParamTblTest(17) = New SqlClient.SqlParameter("@IntLocWavelength1", IntLocWavelength1)
                            SqlParamTblTest(18) = New SqlClient.SqlParameter("@IntLocWavelength2", IntLocWavelength2)
                            SqlParamTblTest(19) = New SqlClient.SqlParameter("@IntLocMethodCode", IntLocMethodCode)
                            SqlParamTblTest(20) = New SqlClient.SqlParameter("@IntLocProzoneDirection", IntLocProzoneDirection)
                            SqlParamTblTest(21) = New SqlClient.SqlParameter("@IntLocProzoneLimit", IntLocProzoneValue)
                            SqlParamTblTest(22) = New SqlClient.SqlParameter("@IntLocControlInterval", IntLocControInterval)
                            SqlParamTblTest(23) = New SqlClient.SqlParameter("@IntLocDecPlaces", IntLocDecimalPlaces)
                            SqlParamTblTest(24) = New SqlClient.SqlParameter("@DblLocTechMin", DblLocTechMin)
                            SqlParamTblTest(25) = New SqlClient.SqlParameter("@DblLocTechMax", DblLocTechMax)
                            ' The person code identifies the user for the stored procedure on both
                            ' the update and the insert path.
                            SqlParamTblTest(26) = New SqlClient.SqlParameter("@IntLocUsrId", IntPubPersonCode)
                            SqlParamTblTest(27) = New SqlClient.SqlParameter("@IntLocRgtUsd", IntLocReagentsUsed)
                            SqlParamTblTest(28) = New SqlClient.SqlParameter("@IntLocLinearityLimit", IntLocLinearityLimit)
                            SqlParamTblTest(29) = New SqlClient.SqlParameter("@DblLocDeltaAbsPerMin", DblLocDeltaAbsPerMin)
                            SqlParamTblTest(30) = New SqlClient.SqlParameter("@FltLocA", DblLocCoeffA)
                            SqlParamTblTest(31) = New SqlClient.SqlParameter("@FltLocB", DblLocCoeffB)
                            SqlParamTblTest(32) = New SqlClient.SqlParameter("@IntLocReactionAbsDirection", IntLocReactionAbsDirection)
                            SqlParamTblTest(33) = New SqlClient.SqlParameter("@DblLocReactionAbsLimit", DecLocReactionAbsLimit)
                            ' The RID parameters are literal zeros, matching the zeros set in the
                            ' RID cases above.
                            SqlParamTblTest(34) = New SqlClient.SqlParameter("@IntLocRID1", 0)
                            SqlParamTblTest(35) = New SqlClient.SqlParameter("@IntLocRID2", 0)
                            SqlParamTblTest(36) = New SqlClient.SqlParameter("@IntLocRID3", 0)
                            SqlParamTblTest(37) = New SqlClient.SqlParameter("@IntLocRID4", 0)
                            SqlParamTblTest(38) = New SqlClient.SqlParameter("@IntLocErr", 0)
                            SqlParamTblTest(38).Direction = ParameterDirection.Output
                            SqlParamTblTest(39) = New SqlClient.SqlParameter("@IntLocCopyFlag", 0)
                            SqlParamTblTest(40) = New SqlClient.SqlParameter("@IntLocTstId", 0)
                            SqlParamTblTest(40).Direction = ParameterDirection.Output
                            SqlParamTblTest(41) = New SqlClient.SqlParameter("@IntLocRgtFlag", 0)
                            SqlParamTblTest(42) = New SqlClient.SqlParameter("@DecLocRgtAbsMin", DecLocRgtAbsMin)
                            SqlParamTblTest(43) = New SqlClient.SqlParameter("@DecLocRgtAbsMax", DecLocRgtAbsMax)
                            ' AutoRerun is sent as a Boolean here, while the insert path sends Val
                            ' of the XML cell.
                            SqlParamTblTest(44) = New SqlClient.SqlParameter("@IntLocAutoRerun", BlnLocAutoRerun)
                            ' The flag from FunPriValidateCalibCurve goes into @ChrLastCalibFlag.
                            ' It is not the "0" held in ChrLocLastCalibFlag.
                            SqlParamTblTest(45) = New SqlClient.SqlParameter("@ChrLastCalibFlag", ChrLocCalibCurveFlag)
                            SqlParamTblTest(46) = New SqlClient.SqlParameter("@BitOnlineCalib", BlnLocOnlineCalib)
                            SqlParamTblTest(47) = New SqlClient.SqlParameter("@BitCuvWashReq", BlnLocCuvetteWash)
                            SqlParamTblTest(48) = New SqlClient.SqlParameter("@IntLocNoOfTests", IntLocNoOfTestsLowVol)
                            SqlParamTblTest(49) = New SqlClient.SqlParameter("@BitSplDiluent", BlnLocSplDiluent)
                            SqlParamTblTest(50) = New SqlClient.SqlParameter("@TestParaVerNo", StrLocTestParaVerNo)
                            'updating the test details in all the tests present in the database
                            SqlParamCheck = FunPriReturnCurrentParam("StpInsertTestDetails", SqlParamTblTest)
                            ' FunPriReturnCurrentParam receives the procedure name and the full
                            ' list. A non-empty result replaces the list and an empty one keeps
                            ' it. The error check after execution reads position 38 of whichever
                            ' array is in use.
                            If SqlParamCheck.Length > 0 Then
                                SqlParamTblTest = SqlParamCheck
                            End If
                            SqlParamCheck = Nothing

                            ' The row counts as updated only when execution succeeds and the error
                            ' output is 0. Either failure returns False for the whole upload.
                            If ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertTestDetails", SqlParamTblTest) = True Then
                                If SqlParamTblTest(38).Value <> 0 Then
                                    Return False
                                End If
                                ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Updated In database: TBLTEST " & " Test Name- " & StrLocTestdts & "  ")
                            Else
                                Return False
                            End If

                            'Updating TblTestInit
                            If IntPriInsertRecordInInit = 1 Then

                                ' TblTestInit is rewritten only when IntPriInsertRecordInInit is
                                ' 1. SampleVolumeType, ControlValid, OpenChannelTest, TestValid
                                ' and ControlIntCount are fixed literals in the SQL and need no
                                ' parameters.
                                StrLocSQLQuery = "Update TblTestInit set TestCode = @TestCode,TestName= @TestName,TestReportName= @TestReportName,TestHostName= @TestHostName,UnitCode= @UnitCode" & _
                                    ",TestType= @TestType,ReagentsUsed= @ReagentsUsed,SampleVolumeType= 'N' ,CurveCode= @CurveCode,TestReplicates= @TestReplicates , StdReplicates= @StdReplicates,ControlReplicates= @ControlReplicates" & _
                                    ",M1Start= @M1Start , M1End= @M1End , M2Start= @M2Start , M2End= @M2End,FlexM2Start= @FlexM2Start ,FlexM2End= @FlexM2End,Wavelength1= @Wavelength1 ,Wavelength2= @Wavelength2" & _
                                    ",MethodCode= @MethodCode,ProzoneValue= @ProzoneValue,ProzoneDirection= @ProzoneDirection , AbsPerMinute= @AbsPerMinute,ControlInterval= @ControlInterval,DecimalPlaces= @DecimalPlaces" & _
                                    ",TechnicalMin= @TechnicalMin ,TechnicalMax= @TechnicalMax,LinearityLimit= @LinearityLimit,CoefficientA= @CoefficientA ,CoefficientB= @CoefficientB" & _
                                    ",DisplaySequence= @DisplaySequence,ProcessSequence= @ProcessSequence,ControlValid= 1 ,OpenChannelTest= 1,TestValid= 1 ,ReactionAbsDirection= @ReactionAbsDirection,ReactionAbsLimit= @ReactionAbsLimit" & _
                                    ",AcceptableLimit= @AcceptableLimit,DuplicateLimit= @DuplicateLimit,ControlIntCount= 0,RgtAbsMin= @RgtAbsMin,RgtAbsMax= @RgtAbsMax,AutoRerun= @AutoRerun,CalibFlag= @CalibFlag" & _
                                    ",OnlineCalib= @OnlineCalib ,CuvetteWash = @CuvetteWash,TestParaVerNo= @TestParaVerNo,NoOfTestsLowVol = @NoOfTestsLowVol , SplDiluent = @SplDiluent" & _
                                    " where testname= @WhereTestName and reagentcode= @WhereReagentCode "
                                ' Forty-seven parameters, 0 to 46, match the named placeholders in
                                ' the update text, including the two WHERE values.
                                ReDim SqlParamTblTest(46)
                                SqlParamTblTest(0) = New SqlClient.SqlParameter("@TestCode", IntLocTestCode)
                                SqlParamTblTest(1) = New SqlClient.SqlParameter("@TestName", StrLocTestdts)
                                SqlParamTblTest(2) = New SqlClient.SqlParameter("@TestReportName", StrLocTstRptName)
                                SqlParamTblTest(3) = New SqlClient.SqlParameter("@TestHostName", StrLocTstHstName)
                                SqlParamTblTest(4) = New SqlClient.SqlParameter("@UnitCode", StrLocUnitCodes)
                                SqlParamTblTest(5) = New SqlClient.SqlParameter("@TestType", ChrLocTestType)
                                SqlParamTblTest(6) = New SqlClient.SqlParameter("@ReagentsUsed", IntLocReagentsUsed)
                                SqlParamTblTest(7) = New SqlClient.SqlParameter("@CurveCode", IntLocCurveCode)
                                SqlParamTblTest(8) = New SqlClient.SqlParameter("@TestReplicates", IntLocTestReplicates)
                                SqlParamTblTest(9) = New SqlClient.SqlParameter("@StdReplicates", IntLocStdReplicates)
                                SqlParamTblTest(10) = New SqlClient.SqlParameter("@ControlReplicates", IntLocCntrlReplicates)
                                SqlParamTblTest(11) = New SqlClient.SqlParameter("@M1Start", IntLocM1Start)
                                SqlParamTblTest(12) = New SqlClient.SqlParameter("@M1End", IntLocM1End)
                                SqlParamTblTest(13) = New SqlClient.SqlParameter("@M2Start", IntLocM2Start)
                                SqlParamTblTest(14) = New SqlClient.SqlParameter("@M2End", IntLocM2End)
                                SqlParamTblTest(15) = New SqlClient.SqlParameter("@FlexM2Start", IntLocFlexM2Start)
                                SqlParamTblTest(16) = New SqlClient.SqlParameter("@FlexM2End", IntLocFlexM2End)
                                SqlParamTblTest(17) = New SqlClient.SqlParameter("@Wavelength1", IntLocWavelength1)
                                SqlParamTblTest(18) = New SqlClient.SqlParameter("@Wavelength2", IntLocWavelength2)
                                SqlParamTblTest(19) = New SqlClient.SqlParameter("@MethodCode", IntLocMethodCode)
                                SqlParamTblTest(20) = New SqlClient.SqlParameter("@ProzoneValue", IntLocProzoneValue)
                                SqlParamTblTest(21) = New SqlClient.SqlParameter("@ProzoneDirection", IntLocProzoneDirection)
                                SqlParamTblTest(22) = New SqlClient.SqlParameter("@AbsPerMinute", DblLocDeltaAbsPerMin)
                                SqlParamTblTest(23) = New SqlClient.SqlParameter("@ControlInterval", IntLocControInterval)
                                SqlParamTblTest(24) = New SqlClient.SqlParameter("@DecimalPlaces", IntLocDecimalPlaces)
                                SqlParamTblTest(25) = New SqlClient.SqlParameter("@TechnicalMin", DblLocTechMin)
                                SqlParamTblTest(26) = New SqlClient.SqlParameter("@TechnicalMax", DblLocTechMax)
                                SqlParamTblTest(27) = New SqlClient.SqlParameter("@LinearityLimit", IntLocLinearityLimit)
                                SqlParamTblTest(28) = New SqlClient.SqlParameter("@CoefficientA", DblLocCoeffA)
                                SqlParamTblTest(29) = New SqlClient.SqlParameter("@CoefficientB", DblLocCoeffB)
                                ' DisplaySequence and ProcessSequence come from the stored TblTest
                                ' row, not from the 1s written into the input row.
                                SqlParamTblTest(30) = New SqlClient.SqlParameter("@DisplaySequence", DsLocTestData.Tables(0).Rows(0).Item("DisplaySequence").ToString)
                                SqlParamTblTest(31) = New SqlClient.SqlParameter("@ProcessSequence", DsLocTestData.Tables(0).Rows(0).Item("ProcessSequence").ToString)
                                SqlParamTblTest(32) = New SqlClient.SqlParameter("@ReactionAbsDirection", IntLocReactionAbsDirection)
                                SqlParamTblTest(33) = New SqlClient.SqlParameter("@ReactionAbsLimit", DecLocReactionAbsLimit)
                                ' IIf evaluates both branches, and then sends 0 when the stored
                                ' text is empty and the text itself otherwise. Example: an empty
                                ' AcceptableLimit sends 0, and "5" sends "5".
                                SqlParamTblTest(34) = New SqlClient.SqlParameter("@AcceptableLimit", IIf(DsLocTestData.Tables(0).Rows(0).Item("AcceptableLimit").ToString = "", 0, DsLocTestData.Tables(0).Rows(0).Item("AcceptableLimit").ToString))
                                SqlParamTblTest(35) = New SqlClient.SqlParameter("@DuplicateLimit", IIf(DsLocTestData.Tables(0).Rows(0).Item("DuplicateLimit").ToString = "", 0, DsLocTestData.Tables(0).Rows(0).Item("DuplicateLimit").ToString))
                                SqlParamTblTest(36) = New SqlClient.SqlParameter("@RgtAbsMin", DecLocRgtAbsMin)
                                SqlParamTblTest(37) = New SqlClient.SqlParameter("@RgtAbsMax", DecLocRgtAbsMax)
                                SqlParamTblTest(38) = New SqlClient.SqlParameter("@AutoRerun", BlnLocAutoRerun)
                                SqlParamTblTest(39) = New SqlClient.SqlParameter("@CalibFlag", ChrLocLastCalibFlag)
                                SqlParamTblTest(40) = New SqlClient.SqlParameter("@OnlineCalib", BlnLocOnlineCalib)
                                SqlParamTblTest(41) = New SqlClient.SqlParameter("@CuvetteWash", BlnLocCuvetteWash)
                                SqlParamTblTest(42) = New SqlClient.SqlParameter("@TestParaVerNo", StrLocTestParaVerNo)
                                SqlParamTblTest(43) = New SqlClient.SqlParameter("@NoOfTestsLowVol", IntLocNoOfTestsLowVol)
                                SqlParamTblTest(44) = New SqlClient.SqlParameter("@SplDiluent", BlnLocSplDiluent)
                                ' The WHERE clause uses the stored test name and this row's XML
                                ' reagent code, so only the TblTestInit record for that reagent is
                                ' changed.
                                SqlParamTblTest(45) = New SqlClient.SqlParameter("@WhereTestName", DsLocTestData.Tables(0).Rows(0).Item("TestName").ToString)
                                SqlParamTblTest(46) = New SqlClient.SqlParameter("@WhereReagentCode", DSLocXMLData.Tables(0).Rows(RowIndex).Item("ReagentCode").ToString)
                                ' FunPriReturnUpdateSQL may return replacement SQL for
                                ' TblTestInit. An empty result keeps the statement built above.
                                CheckMsg = FunPriReturnUpdateSQL(StrLocSQLQuery, "TblTestInit")
                                If CheckMsg <> "" Then
                                    StrLocSQLQuery = CheckMsg
                                End If

                                ' A failed update returns False, and the consumable step below is
                                ' skipped for this row.
                                If ClsDB_OFFLINE.FunPubInsertUpdateDelete(StrLocSQLQuery, SqlParamTblTest) = True Then
                                    ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Updated In database: TBLTESTINIT " & " Test Name- " & StrLocTestdts & "  ")
                                Else
                                    Return False
                                End If
                            End If


                            'Updating Consumable Data
                            ReDim SqlParamTblTest(2)
                            ' The consumable details are refreshed for the current test code after
                            ' TblTest, and TblTestInit if enabled, have been updated.
                            SqlParamTblTest(0) = New SqlClient.SqlParameter("@TestCode", IntLocTestCode)
                            SqlParamTblTest(1) = New SqlClient.SqlParameter("@IntLocUsrId", IntPubPersonCode)
                            SqlParamTblTest(2) = New SqlClient.SqlParameter("@IntLocErr", 0)
                            SqlParamTblTest(2).Direction = ParameterDirection.Output

                            If ClsDB_OFFLINE.FunPubExecuteStoredProc("StpModifyConsumableDetails", SqlParamTblTest) = True Then
                                ' A non-zero error output from StpModifyConsumableDetails ends the
                                ' upload with False.
                                If SqlParamTblTest(2).Value <> 0 Then
                                    Return False
                                End If
                                ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Updated In database: --For Updating " & vbTab & "TblConsumable, TblConsumableRgtTypeMst, TblTestRgtUsedMst " & " Test Name- " & StrLocTestdts & "  ")
                            Else
                                Return False
                            End If

                        End If

                    Else
                        'and inserting those details that are not present in the database
                        ReDim SqlParam(53)
                        ' Insert path, reached when neither TblTest nor TblTestInit matched. Every
                        ' value comes straight from the XML row through Val, and neither the weak
                        ' flag nor the merge applies. Mode "A" with test code 0 asks the procedure
                        ' to create the test.
                        SqlParam(0) = New SqlClient.SqlParameter("@ChrLocMode", "A")
                        SqlParam(1) = New SqlClient.SqlParameter("@IntLocTestCode", 0)
                        SqlParam(2) = New SqlClient.SqlParameter("@StrLocTstName", DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestName"))
                        SqlParam(3) = New SqlClient.SqlParameter("@StrLocTstRptName", DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestReportName"))
                        SqlParam(4) = New SqlClient.SqlParameter("@StrLocTstHstName", DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestHostName"))
                        ' The unit is passed by name here. Resolving it to a code is left to the
                        ' stored procedure.
                        SqlParam(5) = New SqlClient.SqlParameter("@StrLocTstUnit", DSLocXMLData.Tables("T").Rows(RowIndex).Item("UnitName"))
                        SqlParam(6) = New SqlClient.SqlParameter("@ChrLocTstType", DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestType"))
                        ' Val turns each XML cell into a number. Example: "2" gives 2, while an
                        ' empty or non-numeric cell gives 0.
                        SqlParam(7) = New SqlClient.SqlParameter("@IntLocCurveCode", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("CurveCode")))
                        SqlParam(8) = New SqlClient.SqlParameter("@IntLocTstReplicates", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestReplicates")))
                        SqlParam(9) = New SqlClient.SqlParameter("@IntLocStdReplicates", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("StdReplicates")))
                        SqlParam(10) = New SqlClient.SqlParameter("@IntLocCntrlReplicates", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ControlReplicates")))
                        SqlParam(11) = New SqlClient.SqlParameter("@IntLocM1Start", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("M1Start")))
                        SqlParam(12) = New SqlClient.SqlParameter("@IntLocM1End", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("M1End")))
                        SqlParam(13) = New SqlClient.SqlParameter("@IntLocM2Start", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("M2Start")))
                        SqlParam(14) = New SqlClient.SqlParameter("@IntLocM2End", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("M2End")))
                        SqlParam(15) = New SqlClient.SqlParameter("@IntLocFlexM2Start", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("FlexM2Start")))
                        SqlParam(16) = New SqlClient.SqlParameter("@IntLocFlexM2End", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("FlexM2End")))
                        SqlParam(17) = New SqlClient.SqlParameter("@IntLocWavelength1", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("Wavelength1")))
                        SqlParam(18) = New SqlClient.SqlParameter("@IntLocWavelength2", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("Wavelength2")))
                        SqlParam(19) = New SqlClient.SqlParameter("@IntLocMethodCode", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("MethodCode")))
                        SqlParam(20) = New SqlClient.SqlParameter("@IntLocProzoneDirection", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ProzoneDirection")))
                        SqlParam(21) = New SqlClient.SqlParameter("@IntLocProzoneLimit", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ProzoneValue")))
                        SqlParam(22) = New SqlClient.SqlParameter("@IntLocControlInterval", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ControlInterval")))
                        SqlParam(23) = New SqlClient.SqlParameter("@IntLocDecPlaces", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("DecimalPlaces")))
                        SqlParam(24) = New SqlClient.SqlParameter("@DblLocTechMin", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("TechnicalMin")))
                        SqlParam(25) = New SqlClient.SqlParameter("@DblLocTechMax", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("TechnicalMax")))
                        SqlParam(26) = New SqlClient.SqlParameter("@IntLocUsrId", IntPubPersonCode)
                        SqlParam(27) = New SqlClient.SqlParameter("@IntLocRgtUsd", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ReagentsUsed")))
                        SqlParam(28) = New SqlClient.SqlParameter("@IntLocLinearityLimit", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("LinearityLimit")))
                        SqlParam(29) = New SqlClient.SqlParameter("@DblLocDeltaAbsPerMin", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("AbsPerMinute")))
                        SqlParam(30) = New SqlClient.SqlParameter("@FltLocA", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("CoefficientA")))
                        SqlParam(31) = New SqlClient.SqlParameter("@FltLocB", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("CoefficientB")))
                        SqlParam(32) = New SqlClient.SqlParameter("@IntLocReactionAbsDirection", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ReactionAbsDirection")))
                        SqlParam(33) = New SqlClient.SqlParameter("@DblLocReactionAbsLimit", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("ReactionAbsLimit")))
                        SqlParam(34) = New SqlClient.SqlParameter("@IntLocRID1", 0)
                        SqlParam(35) = New SqlClient.SqlParameter("@IntLocRID2", 0)
                        SqlParam(36) = New SqlClient.SqlParameter("@IntLocRID3", 0)
                        SqlParam(37) = New SqlClient.SqlParameter("@IntLocRID4", 0)
                        SqlParam(38) = New SqlClient.SqlParameter("@IntLocErr", 0)
                        SqlParam(38).Direction = ParameterDirection.Output
                        SqlParam(39) = New SqlClient.SqlParameter("@IntLocCopyFlag", 0)
                        SqlParam(40) = New SqlClient.SqlParameter("@IntLocTstId", 0)
                        SqlParam(40).Direction = ParameterDirection.Output
                        SqlParam(41) = New SqlClient.SqlParameter("@IntLocRgtFlag", 0)
                        SqlParam(42) = New SqlClient.SqlParameter("@DecLocRgtAbsMin", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("RgtAbsMin")))
                        SqlParam(43) = New SqlClient.SqlParameter("@DecLocRgtAbsMax", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("RgtAbsMax")))
                        ' AutoRerun is passed as Val of the cell, so "1" sends 1 and "0" or empty
                        ' sends 0.
                        SqlParam(44) = New SqlClient.SqlParameter("@IntLocAutoRerun", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("AutoRerun")))
                        ' Only the insert path passes the reagent code to the procedure, together
                        ' with option 1 in @BytLocOption.
                        SqlParam(45) = New SqlClient.SqlParameter("@IntLocRgtCode", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("REAGENTCODE")))
                        SqlParam(46) = New SqlClient.SqlParameter("@ChrLastCalibFlag", DSLocXMLData.Tables("T").Rows(RowIndex).Item("CalibFlag"))
                        SqlParam(47) = New SqlClient.SqlParameter("@BytLocOption", 1)
                        SqlParam(48) = New SqlClient.SqlParameter("@BitOnlineCalib", DSLocXMLData.Tables("T").Rows(RowIndex).Item("OnlineCalib"))
                        SqlParam(49) = New SqlClient.SqlParameter("@BitCuvWashReq", DSLocXMLData.Tables("T").Rows(RowIndex).Item("CuvetteWash"))
                        If DSLocXMLData.Tables("T").Columns.Contains("NoOfTestsLowVol") Then
                            ' XML without this column falls back to 20 tests.
                            SqlParam(50) = New SqlClient.SqlParameter("@IntLocNoOfTestsLowVol", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("NoOfTestsLowVol")))
                        Else
                            SqlParam(50) = New SqlClient.SqlParameter("@IntLocNoOfTestsLowVol", 20)
                        End If
                        If DSLocXMLData.Tables("T").Columns.Contains("SplDiluent") Then
                            SqlParam(51) = New SqlClient.SqlParameter("@BitSplDiluent", Val(DSLocXMLData.Tables("T").Rows(RowIndex).Item("SplDiluent")))
                        Else
                            ' DsDBStrcture lists the parameters of StpInsertDefaultParameter. If
                            ' that procedure expects @BitSplDiluent but the XML lacks the column,
                            ' the upload is terminated with a message and a log line. Otherwise
                            ' slot 51 stays Nothing.
                            If DsDBStrcture.Tables("StpInsertDefaultParameter").Select("PARAMETER_NAME='@BitSplDiluent'").Length > 0 Then
                                AbsMsg = Convert.ToString(DSLocXMLData.Tables("T").Rows(RowIndex)("TestName")) & ": Upload Test is Terminated." & "ENC File Not Compliant with Current MultiXL Version."
                                FunPriDisplayMessage(AbsMsg, RMessageIcon.Information)
                                FunPubOpenFileToWrite(StrLocTestParaLogFileName, AbsMsg)
                                Return False
                            End If
                        End If

                        ' IntPriInsertRecordInInit is forwarded so the procedure knows whether to
                        ' create the TblTestInit row as well. The log lines below follow the same
                        ' flag.
                        SqlParam(52) = New SqlClient.SqlParameter("@IntPriInsertRecordInInit", IntPriInsertRecordInInit)
                        If DSLocXMLData.Tables("T").Columns.Contains("TestParaVerNo") Then
                            SqlParam(53) = New SqlClient.SqlParameter("@TestParaVerNo", DSLocXMLData.Tables("T").Rows(RowIndex).Item("TestParaVerNo"))
                        Else
                            ' Same compatibility rule for the version number: a required
                            ' @TestParaVerNo with no XML column stops the upload, and otherwise
                            ' slot 53 stays Nothing.
                            If DsDBStrcture.Tables("StpInsertDefaultParameter").Select("PARAMETER_NAME='@TestParaVerNo'").Length > 0 Then
                                AbsMsg = Convert.ToString(DSLocXMLData.Tables("T").Rows(RowIndex)("TestName")) & ": Upload Test is Terminated." & "ENC File Not Compliant with Current MultiXL Version."
                                FunPriDisplayMessage(AbsMsg, RMessageIcon.Information)
                                FunPubOpenFileToWrite(StrLocTestParaLogFileName, AbsMsg)
                                Return False
                            End If
                        End If


                        StrLocRgtQuery = ""
                        ' FunPriCheckUtilSTP must return True before the insert procedure is used.
                        ' False stops the upload with a message and a log line.
                        BlnCheck = FunPriCheckUtilSTP()
                        If BlnCheck = False Then
                            AbsMsg = Convert.ToString(DSLocXMLData.Tables("T").Rows(RowIndex)("TestName")) & ": Upload Test is Terminated." & "ENC File Not Compliant."
                            FunPriDisplayMessage(AbsMsg, RMessageIcon.Information)
                            FunPubOpenFileToWrite(StrLocTestParaLogFileName, AbsMsg)
                            Return False
                        End If

                        ' StrLocRgtQuery starts empty and receives text from
                        ' FunPriReturnCurrentParam, which is logged as the parameters absent from
                        ' StpInsertDefaultParameterUtil. A non-empty returned array replaces
                        ' SqlParam.
                        SqlParamCheck = FunPriReturnCurrentParam("StpInsertDefaultParameterUtil", SqlParam, StrLocRgtQuery)
                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Absent Parmas in StpInsertDefaultParameterUtil- " & StrLocRgtQuery)
                        If SqlParamCheck.Length > 0 Then
                            SqlParam = SqlParamCheck
                        End If
                        SqlParamCheck = Nothing
                        ' Success needs both a True return and error output 0 at position 38.
                        ' Otherwise the upload ends with False.
                        If ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertDefaultParameterUtil", SqlParam) = True Then
                            If SqlParam(38).Value <> 0 Then
                                Return False
                            End If
                            ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Inserted In database: TBLTEST " & " Test Name- " & StrLocTestdts & "  ")
                            If IntPriInsertRecordInInit = 1 Then
                                ModInterfacing.FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Inserted In database: TBLTESTINIT " & " Test Name- " & StrLocTestdts & "  ")
                            End If
                            ' The new test's code comes from output position 40 and replaces the
                            ' class-wide IntLocTestCode.
                            IntLocTestCode = SqlParam(40).Value
                        Else
                            Return False
                        End If

                    End If

                Next
                ' Reached only after every row of T was merged or inserted without a failure.
                Return True
            End If

        Catch ex As Exception
            ' Any exception, such as a missing column or table, is logged under
            ' "FunPriUploadData-Test Details" and reported as False rather than rethrown.
            ErrorLog(ex, "FunPriUploadData-Test Details", False)
            Return False
        End Try
    End Function

#End Region

End Class
