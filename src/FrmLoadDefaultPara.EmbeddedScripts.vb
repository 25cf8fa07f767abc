' Installs a helper stored procedure by choosing one of several embedded SQL scripts to match the
' current database schema, then running it through SQL-DMO. Each FunPriCheckUtilSTP overload picks
' a script file name: one from a parameter-count difference, the other by probing TblTest for two
' columns. It hands that name to FunPriExecuteUtilSTP, which reads the embedded resource and
' passes its text to ExecuteEmbeddedScript for execution on the server. Progress is written to the
' file named by StrLocTestParaLogFileName, and exceptions go to ErrorLog, so callers get False
' instead of an exception. A separate routine cleans up valid reagent consumables whose names
' contain "--".
Imports System.IO
Imports Microsoft.VisualBasic
Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblStatusMessage As System.Windows.Forms.Label

#Region " Private Methods "

#Region " Utility function/procedures "
    ''' <summary>
    ''' Returns True only when the script was actually run. It returns False for a blank or
    ''' whitespace-only script, when no server process is using the user database, or on any
    ''' exception such as a failed connection or a SQL error. The no-process case is not logged.
    ''' </summary>
    Private Function ExecuteEmbeddedScript(ByVal strScript As String) As Boolean
        Dim blnReturn As Boolean = False
        Dim intProcessCount As Integer
        Dim result As SQLDMO.QueryResults
        Dim SQLServerObj As SQLDMO.SQLServer
        Dim i As Integer
        Try
            SQLServerObj = New SQLDMO.SQLServer
            Try
                ' Tries a Windows integrated login first. If that Connect throws, the Catch builds
                ' a fresh object with LoginSecure left at its default and connects again with the
                ' stored user ID and password. An exception from that second attempt falls to the
                ' outer Catch.
                SQLServerObj.LoginSecure = True
                SQLServerObj.Connect(StrPubServerName, StrPubUserID, StrPubUserPWD)
            Catch ex As Exception
                SQLServerObj = New SQLDMO.SQLServer
                SQLServerObj.Connect(StrPubServerName, StrPubUserID, StrPubUserPWD)
            End Try
            ' QueryResults rows are 1-based, so the loop runs from 1 to Rows. Column 7 of each row
            ' is compared with the user database name, ignoring case. For example, with five
            ' processes of which two match, intProcessCount becomes 2 and the script runs; with
            ' none matching it stays 0 and nothing is executed.
            result = SQLServerObj.EnumProcesses()
            intProcessCount = 0
            For i = 1 To result.Rows
                If (result.GetColumnString(i, 7).ToString.ToUpper = StrPubUserDatabase.ToUpper) Then
                    intProcessCount += 1
                End If
            Next
            If (intProcessCount > 0 AndAlso strScript.Trim.Length > 0) Then
                ' The database is looked up by its upper-cased name, and the whole script text is
                ' sent in a single ExecuteImmediate call.
                SQLServerObj.Databases.Item(StrPubUserDatabase.ToUpper).ExecuteImmediate(strScript)
                blnReturn = True
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "ExecuteEmbeddedScript-stp script executed in database.")
            End If
        Catch ex As Exception
            blnReturn = False
            ErrorLog(ex, "ExecuteEmbeddedScript", False)
        Finally
            ' Runs on success and failure alike, so the server connection is released whichever
            ' branch was taken.
            If SQLServerObj IsNot Nothing Then SQLServerObj.DisConnect()
            SQLServerObj = Nothing
            intProcessCount = 0
        End Try
        Return blnReturn
    End Function
#End Region
#End Region

#Region " Control Events "
    Private Sub lblStatusMessage_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Empty text is ignored, so clearing the label does not show a blank message.
            If (lblStatusMessage.Text <> "") Then
                FunPriDisplayMessage(lblStatusMessage.Text, RMessageIcon.Information)
            End If
        Catch ex As Exception
            ErrorLog(ex, "lblStatusMessage_TextChanged", False)
        End Try
    End Sub
#End Region

#Region "StpInsertDefaultParameterUtil Resource Execution "
    ''' <summary>
    ''' The expected parameter total is 53 for the XL180 instrument and 54 otherwise, and the
    ''' shortfall selects the script variant. For example, a non-XL180 system with 51 parameters
    ''' gives 54 - 51 = 3, so StpInsertDefaultParameterUtil_3.sql is used. Any difference not
    ''' listed, including a negative one, falls back to the _0 script. StrAbsentParams is only
    ''' written to the log.
    ''' </summary>
    Private Function FunPriCheckUtilSTP(ByVal intNoOfParametersInSTP As Integer, ByVal StrAbsentParams As String) As Boolean
        Dim blnReturn As Boolean = False
        Dim strResult As String = ""
        Dim intParamDifference As Integer = 0
        Dim StpScriptTobeExecuted As String = ""
        Try
            If (ObjPubStructSysParameter.IntPubInstrumentId = EnuInstrumentId.XL180) Then
                intParamDifference = 53 - intNoOfParametersInSTP
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Param Difference -" + intParamDifference.ToString + ". Absent Params are -" + StrAbsentParams)
                Select Case intParamDifference
                    Case 0
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_0_180.sql"
                    Case 1
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_1_180.sql"
                    Case 2
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_2_180.sql"
                    Case 3
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_3_180.sql"
                    Case Else
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_0_180.sql"
                End Select
            Else
                intParamDifference = 54 - intNoOfParametersInSTP
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Param Difference -" + intParamDifference.ToString + ". Absent Params are -" + StrAbsentParams)
                Select Case intParamDifference
                    Case 0
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_0.sql"
                    Case 1
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_1.sql"
                    Case 2
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_2.sql"
                    Case 3
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_3.sql"
                    Case 4
                        Dim strPrintSequence As String = ""
                        ' A difference of 4 needs one more check: an empty result means
                        ' TblTestInit has no PrintSequence column, so the NoPS variant of the
                        ' script is used instead.
                        strPrintSequence = ClsDB_OFFLINE.FunPubGetSingleFieldWithTrans("SELECT [name]  FROM sys.columns WHERE Name = N'PrintSequence' AND OBJECT_ID = OBJECT_ID(N'TBLTESTINIT')")
                        If (strPrintSequence = "") Then
                            StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_4_NoPS.sql"
                            FunPubOpenFileToWrite(StrLocTestParaLogFileName, "FunPriCheckUtilSTP:Column PrintSequence not present in TblTestInit")
                        Else
                            StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_4.sql"
                        End If
                    Case Else
                        StpScriptTobeExecuted = "StpInsertDefaultParameterUtil_0.sql"
                End Select
            End If

            ' On failure, Exit Function leaves blnReturn False, so the caller sees False.
            If (FunPriExecuteUtilSTP(StpScriptTobeExecuted) = False) Then
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "FunPriCheckUtilSTP:stp-StpInsertDefaultParameterUtil Failed to create in the database.")
                Exit Function
            Else
                blnReturn = True
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "FunPriCheckUtilSTP:stp-StpInsertDefaultParameterUtil successfully created in the database.")
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriCheckUtilSTP", False)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Chooses the script from whether TblTest has the TestParaVerNo and SplDiluent columns. Both
    ''' present gives _0, only TestParaVerNo gives _1, only SplDiluent gives _2, and neither gives
    ''' _3.
    ''' </summary>
    Private Function FunPriCheckUtilSTP() As Boolean
        Dim blnReturn As Boolean = False
        Dim stpScript As String = ""
        Try
            Dim ISPresentSplDiluent As Boolean = False
            ' The query returns 1 or 0, which CBool turns into True or False.
            ISPresentSplDiluent = CBool(ClsDB_OFFLINE.FunPubGetSingleFieldWithTrans("IF EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE COLUMN_NAME = 'SplDiluent' AND TABLE_NAME = 'TblTest') select 1 ELSE select 0"))
            Dim ISPresentTestParaVerNo As Boolean = False
            ISPresentTestParaVerNo = CBool(ClsDB_OFFLINE.FunPubGetSingleFieldWithTrans("IF EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE COLUMN_NAME = 'TestParaVerNo' AND TABLE_NAME = 'TblTest') select 1 ELSE select 0"))
            If (ISPresentTestParaVerNo And ISPresentSplDiluent) Then
                stpScript = "StpInsertDefaultParameterUtil_0.sql"
            ElseIf (ISPresentTestParaVerNo And Not ISPresentSplDiluent) Then
                stpScript = "StpInsertDefaultParameterUtil_1.sql"
            ElseIf (Not ISPresentTestParaVerNo And ISPresentSplDiluent) Then
                stpScript = "StpInsertDefaultParameterUtil_2.sql"
            ElseIf (Not ISPresentTestParaVerNo And Not ISPresentSplDiluent) Then
                stpScript = "StpInsertDefaultParameterUtil_3.sql"
            Else
                stpScript = "StpInsertDefaultParameterUtil_0.sql"
            End If
            ' The instrument ID is logged for reference only; in this overload the choice of
            ' script does not depend on it.
            FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Instrument Id-" + ObjPubStructSysParameter.IntPubInstrumentId.ToString + ". Script File to execute -" + stpScript)
            If (FunPriExecuteUtilSTP(stpScript) = False) Then
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "FunPriCheckUtilSTP:stp-StpInsertDefaultParameterUtil Failed to create in the database.")
                Exit Function
            Else
                blnReturn = True
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "FunPriCheckUtilSTP:stp-StpInsertDefaultParameterUtil successfully created in the database.")
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriCheckUtilSTP", False)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Resource names carry the "ConsumableManagement." prefix. An empty read is treated as failure
    ''' and logged separately from an execution failure, so the log shows which stage went wrong.
    ''' </summary>
    Private Function FunPriExecuteUtilSTP(ByVal strSTPName As String) As Boolean
        Dim blnReturn As Boolean = False
        Dim strscript As String = ""
        Try
            strscript = ReadEmbeddedScriptFile("ConsumableManagement." & strSTPName)
            If strscript <> "" Then
                If ExecuteEmbeddedScript(strscript) Then
                    blnReturn = True
                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Script Execution successful for stp-StpInsertDefaultParameterUtil.File-" + strSTPName)
                Else
                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Script Execution Failed for stp-StpInsertDefaultParameterUtil.File-" + strSTPName)
                End If
            Else
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Reading fromembeded Resource file failed for stp-StpInsertDefaultParameterUtil.File-" + strSTPName)
            End If
        Catch ex As Exception
            ErrorLog(ex, " FunPriExecuteUtilSTP", False)
        End Try
        Return blnReturn
    End Function
#End Region

#Region "Utility Sec Lic "
    ''' <summary>
    ''' For each valid consumable of type 1 whose name contains "--", removes its valid reagent-type
    ''' mappings and the usage rows that refer to them. The consumable itself is then deleted when
    ''' it has no lot, or marked invalid when it does. Each consumable gets one log entry.
    ''' </summary>
    Private Sub SubPriConsCleanUpActivity()
        Dim dtTblConsumable As New DataTable
        Dim itmConsNo As Integer
        Dim ReagentCode As Integer
        Dim strConsName As String = ""
        Dim strentry As String = ""
        Dim strResult As String = ""
        Try
            ' ISNULL makes a null ConsumableCode arrive as 0, so the CInt below does not fail on
            ' DBNull.
            ClsDB_OFFLINE.FunPubGetDataTable(dtTblConsumable, "SELECT ISNULL(ConsumableCode,0)as ConsumableCode,ConsumableName,ReagentCode from TblConsumable where ConsumableName like '%--%' and ConsumableTypeCode = 1 and ConsumableValid=1", True)
            If (dtTblConsumable.Rows.Count > 0) Then
                For i As Integer = 0 To dtTblConsumable.Rows.Count - 1
                    ' The per-row variables are reset before each row is read. strentry is rebuilt
                    ' in full from the current row a few lines below.
                    itmConsNo = 0
                    strConsName = ""
                    ReagentCode = 0
                    strResult = ""
                    itmConsNo = CInt(dtTblConsumable.Rows(i)("ConsumableCode"))
                    strConsName = Convert.ToString(dtTblConsumable.Rows(i)("ConsumableName"))
                    ReagentCode = CInt(dtTblConsumable.Rows(i)("ReagentCode"))
                    strentry = "ConsumableName:" & strConsName & ",ConsumableCode:" & itmConsNo & ",ReagentCode:" & ReagentCode
                    ' TblTestRgtUsedMst rows are deleted first because their subquery finds RIDs
                    ' through TblConsumableRgtTypeMst. Deleting the mapping rows first would leave
                    ' those usage rows unmatched.
                    ClsDB_OFFLINE.FunPubInsertUpdateDelete("Delete TblTestRgtUsedMst where RID in(select Rid from TblConsumableRgtTypeMst where ConsumableCode = " & itmConsNo & " and IsValid=1)")
                    ClsDB_OFFLINE.FunPubInsertUpdateDelete("Delete from TblConsumableRgtTypeMst where ConsumableCode = " & itmConsNo & " and IsValid=1")
                    ' Any LotCode returned means lots still reference this consumable. In that
                    ' case the row is kept and ConsumableValid is set to 0 rather than the row
                    ' being deleted.
                    strResult = ClsDB_OFFLINE.FunPubGetSingleField("SELECT LotCode FROM dbo.TblConsumableLot where ConsumableCode = " & itmConsNo)
                    If strResult = "" Then
                        ClsDB_OFFLINE.FunPubInsertUpdateDelete("Delete from TblConsumable  where ConsumableCode = " & itmConsNo & " And ConsumableTypeCode = 1 and ConsumableValid = 1")
                        strentry &= " not present in ConsumableLot. Consumable(Reagent) deleted."
                    Else
                        ClsDB_OFFLINE.FunPubInsertUpdateDelete("Update  TblConsumable set ConsumableValid = 0 where ConsumableCode = " & itmConsNo & " And ConsumableTypeCode = 1 and ConsumableValid = 1")
                        strentry = strentry & " present in ConsumableLot. LotCode(s):" & strResult & ". Consumable(Reagent) will not be deleted."
                    End If
                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, strentry)
                Next
            End If
        Catch ex As Exception
            ' An exception ends the whole loop, so the remaining consumables are not processed in
            ' this call.
            ErrorLog(ex, "SubPriConsCleanUpActivity", False)
        End Try
    End Sub
#End Region

End Class
