Imports System.IO
Imports System.Data.SqlClient
Imports ConsumableManagement.ClsAesCryptography
Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This funtion is used to upload the Test Details
    ''' </summary>
    ''' <revised on>09 Oct 07: To validate the Reagent code while Uploading the Test to set IntPriInsertRecordInInit parameter</revised>
    ''' -----------------------------------------------------------------------------
    ''' 
    Private Sub TestParaUpLoad(ByVal TestEncFileName As String)

        ' Returns without any message when the file is missing or when FunPriValidXml returns
        ' False; FunPriValidXml both validates and writes the data, so the information message
        ' below only appears after its database transaction has been committed.
        Dim strErrMsg As String = ""

        Try

            If File.Exists(TestEncFileName) = False Then Exit Sub
            If FunPriValidXml(TestEncFileName) = False Then Exit Sub

            strErrMsg = "Click to Upload Test Details and Test Volumes data."
            MsgBox(strErrMsg, MsgBoxStyle.Information)

        Catch ex As Exception
            ' The error is only logged with the False flag and not rethrown, so the caller gets no
            ' sign that the upload failed.
            ErrorLog(ex, "", False)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function to Perform Validation before Uploading the Test to Consumable Management
    ''' </summary>
    ''' <param name="strPathToData"></param>
    ''' <returns>True if the Xml File is Valid For Updating</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    ''' 

    Private Function FunPriValidXml(ByVal strPathToData As String, Optional ByRef DSLocDn As DataSet = Nothing) As Boolean

        Dim ObjLocDataSet As DataSet = Nothing
        ' Passed to both FunPriFrmValidateXML and FunPriFrmValidateXMLVol, and reset in the
        ' Finally block.
        Dim IntFinRetStr As Byte

        Dim blnIsENCFile As Boolean = False

        'Variable Decarations for this function

        Dim blnIsTestCodeSpecified As Boolean
        Dim shtLocTestCodeSpecified As Short
        Dim strErrMsg As String = ""
        Dim intReagentCode As Short
        Dim IntPriProdCodeINIT As Short
        Dim strTestExistss As String
        Dim strTestNameInup As String = ""

        Dim strConsCodeExists As String

        intReagentCode = 0
        blnIsTestCodeSpecified = False
        shtLocTestCodeSpecified = 0

        Dim strTestNameUploaded As String
        Dim strTestCodeSpecified As String

        Dim strValidXml As String = ""
        Dim BlnLocReturnVal As Boolean
        Dim ExistReagentCode As String
        Dim strFileNameENC As String = ""

        Try

            ObjLocDataSet = New DataSet

            ' Keeps only the part after the last backslash for use in messages. For example,
            ' "C:\T\a.ENC" has its last backslash at index 4, so Substring(5, 10 - 4 - 1) gives
            ' "a.ENC". With no backslash, LastIndexOf is -1 and the whole path is kept.
            Try
                'Get the File Name Only from the Complete Path of the File
                strFileNameENC = strPathToData.Substring(strPathToData.LastIndexOf("\") + 1, strPathToData.Length - strPathToData.LastIndexOf("\") - 1)
            Catch ex As Exception
                ' If the path cannot be split, the full path is used in messages instead.
                strFileNameENC = strPathToData
            End Try

            'Read the file in a String
            Dim myTestParaFileExt As String = strPathToData.ToUpper().Substring((strPathToData.Length - 3), 3)

            ' The extension check uses the last three characters in upper case, so "a.enc" is
            ' accepted. A path shorter than three characters makes Substring throw, and the outer
            ' Catch then returns False.
            If myTestParaFileExt = "ENC" Then

                '---------------- Read the Xml from Encrypted file  into Xml Buffer
                Try

                    ' An empty decryption result is treated the same as a read failure: the user
                    ' is told and the function stops before touching the database.
                    strValidXml = FunAES_Decrypt(strPathToData, True)

                    If strValidXml = "" Then
                        FunPriDisplayMessage(strFileNameENC & " : File is Not Readable.Please Upload Test from Valid .ENC File." _
                                               , RMessageIcon.Information)
                        Return False
                    End If

                    ' The decrypted text is parsed straight from memory. The DataSet name and
                    ' table names come from the XML element names and are checked next.
                    Dim objStringReader As New StringReader(strValidXml)

                    'Fill the DataSet with Xml 
                    ObjLocDataSet.ReadXml(objStringReader)
                    If Not IsNothing(objStringReader) Then
                        objStringReader.Close()
                        objStringReader = Nothing
                    End If

                    ' Set only after a successful read. A non-ENC file has already returned, so
                    ' this flag controls whether the reagent-code checks below run.
                    blnIsENCFile = True

                Catch ex As Exception

                    'The Xml cannot be read or in wrong format or corrupted
                    ErrorLog(ex, "Upload Test - FunPriValidXml(Error in XML generated from ENC)", False)

                    FunPriDisplayMessage(strFileNameENC & " : File is Not Readable.Please Upload Test from Valid .ENC File." _
                                        , RMessageIcon.Information)

                    Return False

                End Try

            Else

                FunPriDisplayMessage("Please Select .ENC File.", RMessageIcon.Information)
                Return False

            End If

            ' The XML root must match the current user database name; otherwise the file is
            ' rejected as corrupted.
            If ObjLocDataSet.DataSetName <> StrPubUserDatabase Then

                FunPriDisplayMessage(strFileNameENC & " : File Corrupted." & vbCrLf & _
                                 "Please Select Valid .ENC File.", RMessageIcon.Information)
                Return False

            End If

            ' At least two tables are needed, and their order matters: index 0 must be "T" and
            ' index 1 must be "TV".
            If ObjLocDataSet.Tables.Count < 2 Then

                FunPriDisplayMessage(strFileNameENC & " : Test Parameters Data is Invalid.File Format Not Proper.", RMessageIcon.Information)
                Return False

            End If

            If Not ObjLocDataSet.Tables(0).TableName = "T" OrElse _
                Not ObjLocDataSet.Tables(1).TableName = "TV" Then

                FunPriDisplayMessage(strFileNameENC & " : Test Parameters Data is Invalid.File Format Not Proper.", RMessageIcon.Information)
                Return False

            End If
            ' Reused below as the start of every rejection message.
            strErrMsg = "Upload Test is Terminated."

            ' Only the first row of "T" is read. Apostrophes become backticks, and the trimmed
            ' name is written back into the row so that the later checks and FunPriUploadData all
            ' see the same name.
            strTestNameUploaded = ObjLocDataSet.Tables("T").Rows(0).Item("TestName").ToString.Replace("'", "`")

            ObjLocDataSet.Tables("T").Rows(0).Item("TestName") = strTestNameUploaded.Trim

            ' The file's InstrumentID must equal the current instrument id, compared as text;
            ' files from another instrument are rejected.
            If ObjLocDataSet.Tables("T").Rows(0).Item("InstrumentID") <> CStr(ObjPubStructSysParameter.IntPubInstrumentId) Then

                FunPriDisplayMessage(strFileNameENC & " : " & _
                                      strErrMsg & " Invalid Test Parameter for  " & ObjPubStructSysParameter.StrPubInstrumentName, RMessageIcon.Information)

                Return False

            End If

            ' Reused as a message prefix, giving "Upload Test is Terminated.Invalid Data - Reagent
            ' Code.".
            strTestNameUploaded = strErrMsg & "Invalid Data - "

            strTestCodeSpecified = ""

            ' The reagent code must be numeric, above zero and equal to its integer value. "12"
            ' passes; "12.5" fails because it compares 12.5 with 12; "0" and "-3" fail the > 0
            ' test.
            strTestCodeSpecified = ObjLocDataSet.Tables("T").Rows(0).Item("ReagentCode").ToString.Trim

            '''''''''''''''''''''''''''''' added on 09 oct 07
            ' to check whether the Inputed data is Numeric and a positive whole number
            If Not IsNumeric(strTestCodeSpecified) OrElse Not (Val(strTestCodeSpecified) > 0 AndAlso strTestCodeSpecified = CType(Val(strTestCodeSpecified), Integer)) Then
                FunPriDisplayMessage(strFileNameENC & " : " & _
                                     strTestNameUploaded & "Reagent Code.", RMessageIcon.Information)
                Return False
            End If
            ' intReagentCode is a Short, so a code above 32767 overflows here and is caught by the
            ' outer Catch, which returns False.
            intReagentCode = CInt(strTestCodeSpecified)

            '-----------------------------------
            strTestNameInup = ObjLocDataSet.Tables("T").Rows(0).Item("TestName").Trim

            ' An empty result is taken to mean the name is not yet in TblTestInit.
            strTestExistss = ClsDB_OFFLINE.FunPubGetSingleField("SELECT IsNull(TestName,'') FROM TblTestInit WHERE TestName= '" & strTestNameInup & "' ")

            ' Val turns a missing or empty reagent code into 0.
            IntPriProdCodeINIT = Val(ClsDB_OFFLINE.FunPubGetSingleField("Select ReagentCode from TblTestInit where TestName= '" & strTestNameInup & "' "))

            ' Shared with the rest of the form while the upload runs, and always cleared in the
            ' Finally block.
            strCurrUpldTest = strTestNameInup
            '-------------------------------------

            strErrMsg = strCurrUpldTest & " : " & strErrMsg

            If blnIsENCFile = True Then
                ' Codes below 90 set IntPriInsertRecordInInit to 1 and may match an existing
                ' TblTestInit entry. Codes of 90 and above set it to 0 and must be new everywhere.
                Select Case intReagentCode
                    Case Is < 90
                        IntPriInsertRecordInInit = 1
                        ' When the name is already in TblTestInit, the file's reagent code must
                        ' equal the stored one. The TblTest name check further down is then
                        ' skipped.
                        If strTestExistss <> "" Then
                            If intReagentCode <> IntPriProdCodeINIT Then
                                FunPriDisplayMessage(strErrMsg & "Reagent Code does Not Match.", RMessageIcon.Information)
                                Return False
                            End If
                            blnIsTestCodeSpecified = False
                        Else
                            Dim strConsName As String = ""
                            strConsName = ClsDB_OFFLINE.FunPubGetSingleField("SELECT ConsumableName FROM TblConsumable WHERE ConsumableValid = 1 AND ReagentCode = " & intReagentCode & " ")

                            ExistReagentCode = ""

                            ExistReagentCode = ClsDB_OFFLINE.FunPubGetSingleField("Select ISNULL(TestName,'') from TblTestInit where TestValid= 1 AND ReagentCode = " & intReagentCode & " ")

                            strConsCodeExists = ""

                            Dim StrQuery As String

                            ' Finds a valid test that already uses a valid consumable with this
                            ' reagent code, through the reagent-used and consumable reagent-type
                            ' links.
                            StrQuery = "SELECT T.TestName FROM TblTestRgtUsedMst A " & _
                                                " INNER JOIN TblConsumableRgtTypeMst B ON A.Rid = B.Rid " & _
                                                " INNER JOIN TblConsumable C ON B.ConsumableCode = C.ConsumableCode " & _
                                                " INNER JOIN TblTest T ON  T.TestCode = A.TestCode " & _
                                                " WHERE C.ConsumableValid = 1 AND B.ISValid = 1 AND T.TestValid = 1 AND " & _
                                                " C.ReagentCode = " & intReagentCode

                            strConsCodeExists = ClsDB_OFFLINE.FunPubGetSingleField(StrQuery)


                            ' The code is rejected only when a valid consumable has it and no
                            ' valid TblTestInit test owns it. For example, code 12 with consumable
                            ' "X" and no owning test is rejected. The message names the linked
                            ' test if one exists, and the consumable otherwise.
                            If strConsName.Trim <> "" Then

                                If ExistReagentCode.Trim = "" Then

                                    If strConsCodeExists.Trim <> "" Then

                                        FunPriDisplayMessage(strErrMsg & "Test-" & strConsCodeExists & " Already Exists with Reagnt Code-" & Format(intReagentCode, "00"), RMessageIcon.Information)
                                        Return False

                                    Else

                                        FunPriDisplayMessage(strErrMsg & "Reagent Code Already Exists in Consumable - Reagent List. " & Format(intReagentCode, "00") & " : " & strConsName, _
                                                              RMessageIcon.Information)
                                        Return False
                                    End If
                                End If

                            End If
                            blnIsTestCodeSpecified = True
                        End If


                        ' Applies only to names not found in TblTestInit: a valid TblTest row with
                        ' the same name blocks the upload.
                        If blnIsTestCodeSpecified = True Then
                            shtLocTestCodeSpecified = Val(ClsDB_OFFLINE.FunPubGetSingleField("SELECT IsNull(TestCode,0) FROM TblTest WHERE TestName= '" & strTestNameInup & "' AND TestValid = 1"))


                            If shtLocTestCodeSpecified > 0 Then

                                FunPriDisplayMessage(strErrMsg & "Test Already Exists.", RMessageIcon.Information)
                                Return False
                            End If
                        End If
                    ' Here the name must not be in TblTestInit. The code must not be in
                    ' TblTestInit under any validity, must not be used by a valid TblTest with the
                    ' same name, and must not belong to a valid consumable. Each failure stops the
                    ' upload with its own message.
                    Case Else
                        IntPriInsertRecordInInit = 0
                        If strTestExistss <> "" Then
                            FunPriDisplayMessage(strErrMsg & "Test Already Exists.", RMessageIcon.Information)
                            Return False
                        Else

                            Dim ExistReagentCode1 As String

                            ExistReagentCode1 = ClsDB_OFFLINE.FunPubGetSingleField("Select ISNULL(TestName,'') from TblTestInit where ReagentCode = " & intReagentCode & " ")

                            If ExistReagentCode1 <> "" Then
                                FunPriDisplayMessage(strErrMsg & "Reagent Code Already Exists in Default Parameters. " & Format(intReagentCode, "00") & " : " & ExistReagentCode1, RMessageIcon.Information)
                                Return False
                            End If

                            shtLocTestCodeSpecified = Val(ClsDB_OFFLINE.FunPubGetSingleField("SELECT IsNull(TestCode,0) FROM TblTest WHERE TestName= '" & strTestNameInup & "' AND TestValid = 1"))


                            If shtLocTestCodeSpecified > 0 Then

                                FunPriDisplayMessage(strErrMsg & "Test Already Exists.", RMessageIcon.Information)
                                Return False
                            End If


                            Dim strConsName As String
                            strConsName = ClsDB_OFFLINE.FunPubGetSingleField("SELECT ConsumableName FROM TblConsumable WHERE ConsumableValid = 1 AND ReagentCode = " & intReagentCode & " ")

                            If strConsName <> "" Then
                                ' Unlike the branch above, this message shows the code without the
                                ' "00" format.
                                FunPriDisplayMessage(strErrMsg & "Reagent Code Already Exists in Consumable - Reagent List. " & intReagentCode & " : " & strConsName, _
                                                      RMessageIcon.Information)
                                Return False
                            End If

                            blnIsTestCodeSpecified = True

                        End If
                End Select
            End If

            ' The table contents are validated only after the database checks pass: "T" first,
            ' then "TV", both sharing IntFinRetStr.
            If Not FunPriFrmValidateXML(ObjLocDataSet, IntFinRetStr) Then Return False

            If Not FunPriFrmValidateXMLVol(ObjLocDataSet, IntFinRetStr) Then Return False

            'Optional Reference Range parameter
            If ObjLocDataSet.Tables.Count > 2 Then
                ' A third table is optional and is validated only when it is named "TR"; any other
                ' third table is ignored here.
                If ObjLocDataSet.Tables(2).TableName = "TR" Then
                    If Not FunPriFrmValidateXMLRefRanges(ObjLocDataSet) Then Return False
                End If
            End If

            ' The transaction starts only after every check has passed, so rejected files never
            ' open one. FunPriUploadData runs inside it, and the result is committed or rolled
            ' back, with a log line either way.
            ClsDB_OFFLINE.BeginTransaction()

            If FunPriUploadData(ObjLocDataSet) = True Then
                ClsDB_OFFLINE.CommitTransaction()

                'write into log file
                Dim strLogMsg As String = "Test Parameter Uploaded" & " -- " & strTestNameInup
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, strLogMsg)
                BlnLocReturnVal = True
            Else
                'DataBase Error.
                ClsDB_OFFLINE.RollbackTransaction()
                BlnLocReturnVal = False
                Dim strLogMsg As String = "Upload Test operation ROLLED BACK for TEST" & " -- " & strTestNameInup
                FunPubOpenFileToWrite(StrLocTestParaLogFileName, strLogMsg)

                ' Exit Function returns the function's own return value, which is never assigned
                ' and so is False. The Finally block still runs first.
                Exit Function
            End If


        Catch ex As Exception
            BlnLocReturnVal = False
            ErrorLog(ex, "Upload Test - FunPriValidXml", False)
        Finally
            ' Runs on every path, including early returns and exceptions, so the shared
            ' current-test name never outlives this call.
            strCurrUpldTest = ""
            ObjLocDataSet = Nothing
            IntFinRetStr = Nothing

        End Try

        Return BlnLocReturnVal

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' function to block the USB devices
    ''' </summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    ''' 
    Private Function FunPriblockUSB() As Boolean

        ' Blocks USB devices only on Win7 Embedded; on any other OS the function returns True
        ' without doing anything.
        Dim objUSBSettings As ClsUSBSettings
        Dim blnIsAdministrator As Boolean
        Dim blnBlocked As Boolean

        Try
            If bytPubOsVersion = OSVersion.Win7_Embedded Then
                objUSBSettings = New ClsUSBSettings(Application.StartupPath)
                objUSBSettings.GetCurrentDeviceStatus()
                Try
                    ' If USB is already blocked, nothing is changed and the function ends with
                    ' True at the bottom.
                    If Not objUSBSettings.USB_BLOCKED_STATUS Then
                        blnIsAdministrator = objUSBSettings.isAdministrator()
                        Try
                            blnBlocked = False
                            ' Non-administrators get a message and False; blocking is never tried
                            ' for them.
                            If Not blnIsAdministrator Then
                                MessageBox.Show("This utility can be accessed only by Administrator ")
                                Return False
                            End If
                            Me.Cursor = Cursors.WaitCursor
                            ' The result of the block call becomes the return value, after it has
                            ' been written to the log when the log directory is available.
                            blnBlocked = objUSBSettings.FunblockDevice(False, True)
                            If objUSBSettings.SubCreateLogDirectory() Then
                                objUSBSettings.FunPubWriteToComLogFile(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss tt") & " Administrator Blocked ->  USB: " & blnBlocked.ToString())
                            End If
                            Return blnBlocked
                        Catch ex As Exception
                            ErrorLog(ex, "FunPriblockUSB-ex", False)
                            Return False
                        Finally
                            ' Restores the cursor and reloads the device status, whether blocking
                            ' succeeded or threw.
                            Me.Cursor = Cursors.Default
                            objUSBSettings.GetCurrentDeviceStatus()
                        End Try
                    End If
                Catch ex1 As Exception
                    ErrorLog(ex1, "FunPriblockUSB-ex1", False)
                    Return False
                Finally
                    ' The settings object is released on every path through the inner block,
                    ' including the early returns.
                    objUSBSettings = Nothing
                End Try
            End If
        Catch ex2 As Exception
            ErrorLog(ex2, "FunPriblockUSB", False)
            Return False
        End Try

        ' Reached when the OS is not Win7 Embedded or USB was already blocked.
        Return True

    End Function
End Class
