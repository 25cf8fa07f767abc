' Merges test reference ranges from the uploaded data set's "TR" table into the local
' TblTestReferenceRanges and TblTestReferenceRangesInit tables for the test whose code is held in
' IntLocTestCode. Each incoming row is first checked against the local sample types, the range
' types and the enumGender values. It is then looked up by test, gender, sample type and range
' code in both tables to choose between overwriting and inserting. The main table is written
' through the stored procedure StpInsertTestReferenceRange with an output error code, and the Init
' table through parameterized UPDATE and INSERT statements. After that pass, rows stored with
' gender code 9 in each table are copied to each gender from MALE to FEMALE that has no matching
' row, and every write is logged to StrLocTestParaLogFileName.
Imports System.Data.SqlClient

Partial Public Class FrmLoadDefaultPara
    Inherits Form

#Region "FunPriUploadTestRefRanges"
    ''' <summary>
    ''' Returns True when there is nothing to upload or when every row was handled; returns False on
    ''' a non-zero error code from the stored procedure or on any exception. Rows written before a
    ''' failure stay written, because this method does no rollback of its own. The method reads
    ''' IntLocTestCode, IntPubOverwriteRefRange, IntPriInsertRecordInInit and IntPubPersonCode from
    ''' outside its body, so they must be set before it is called.
    ''' </summary>
    Private Function FunPriUploadTestRefRanges(ByVal DSLocXMLData As DataSet) As Boolean
        Dim BlnLocUpdateFlag As Boolean
        Dim BlnLocInsertFlagInInit As Boolean
        Dim blnlocUpdateflagParameter As Boolean
        Dim IntLocCounter As Integer
        Dim IntLocCounter2 As Integer
        Dim IntLocCounter3 As Integer
        Dim StrLocXmlValue As String
        Dim StrLocXmlColName As String
        Dim IntLocRangeCodeTemp As Integer
        Dim IntLocGenderTemp As Integer
        Dim IntLocSampleTypeCodeTemp As Integer
        Dim NumLocMinRangeTemp As Double
        Dim NumLocMaxRangeTemp As Double
        Dim NumLocBufferMin As Double
        Dim NumLocBufferMax As Double
        Dim NumLocPanicMin As Double
        Dim NumLocPanicMax As Double
        Dim StrLoclogfileforupdatedvalue As String
        Dim LstrLocUpdate As String
        Dim StrQuery As String

        Dim DSLocWorkingDataSet As DataSet
        Dim DSLocWorkingDataSetInit As DataSet
        Dim SPRParaArray() As SqlParameter
        Dim DSLocWorkingDataSetCheck As DataSet

        ' False is the default result, so any early Exit Function below returns failure unless a
        ' branch sets the result first.
        FunPriUploadTestRefRanges = False

        '*************************************************************
        'This function will upload all details of Test Reference Ranges.
        '*************************************************************

        'No Table is available in DataSet
        If Not DSLocXMLData.Tables.Contains("TR") Then
            ' A missing "TR" table counts as success, so a data set without reference ranges does
            ' not stop the caller.
            Return True
        End If

        'Initializing Flags for Recognizinng if Update or Insert is required for PKey
        blnlocUpdateflagParameter = False
        ' These values are reset again inside the Try block and again for each row, so these first
        ' assignments only ensure the variables are defined before Try.
        StrLocXmlValue = ""
        '-------------------------------------------------
        'Modified on 25th May 2004
        'For increasing speed of program
        'No need to insert record and then update it
        'First check whether to insert or update
        'and accordingly perform inset or update operation
        BlnLocUpdateFlag = False
        ' Each of these two flags records whether the key of the current row was found in one
        ' table. The main-table flag decides between the mode "M" and mode "A" stored procedure
        ' calls. The Init flag decides between updating the Init row and inserting it.
        BlnLocInsertFlagInInit = False
        '-------------------------------------------------
        DSLocWorkingDataSet = Nothing
        DSLocWorkingDataSetInit = Nothing

        'Initializing Counters
        IntLocCounter = 0
        IntLocCounter2 = 0

        ' This prefix is never assigned anything else in this method, so every log line built from
        ' it begins with the "|" text that follows it.
        StrLoclogfileforupdatedvalue = ""
        StrLocXmlColName = ""
        LstrLocUpdate = ""
        DSLocWorkingDataSetCheck = Nothing

        ' ReDim (12) gives the parameter array 13 slots, indexes 0 to 12, which matches the 13
        ' parameters built for each stored procedure call.
        Try
            blnlocUpdateflagParameter = False
            ReDim SPRParaArray(12)
            BlnLocUpdateFlag = False
            BlnLocInsertFlagInInit = False
            IntLocCounter = 0
            IntLocCounter2 = 0

            ' Walks each incoming row in order. Every check below that uses Continue For skips
            ' only the current row, so one bad row never stops the upload of the rest.
            For IntLocCounter = 0 To DSLocXMLData.Tables("TR").Rows.Count - 1
                ' The per-row flags are cleared at the top of each pass so that results from the
                ' previous row cannot pass an overwrite or insert decision on to this one.
                blnlocUpdateflagParameter = False
                BlnLocUpdateFlag = False
                BlnLocInsertFlagInInit = False
                DSLocWorkingDataSet = Nothing
                '' to avoiding the sampletypecode which is not in client side.
                DSLocWorkingDataSet = New DataSet
                ' Val turns the trimmed text into a number before it is put into the SQL, so text
                ' such as "3abc" becomes 3 and empty text becomes 0. The Count(*) result comes
                ' back as a single row with a single column.
                ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSet, "Select Count(*) from TblSampleTypes where SampleTypeCode = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("SampleTypeCode").ToString().Trim()), "")
                ' A zero count means this client has no such sample type, so the row is skipped
                ' and nothing is written for it.
                If DSLocWorkingDataSet.Tables(0).Rows(0).Item(0) = 0 Then
                    Continue For
                End If
                'to avoiding the rangecode which is not in client side.
                DSLocWorkingDataSet = New DataSet
                ' Applies the same existence check to the range code against
                ' TblReferenceRangeTypes. A range type that is unknown on this client also causes
                ' the row to be skipped.
                ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSet, "Select Count(*) from TblReferenceRangeTypes where RangeCode = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode").ToString().Trim()), "")
                If DSLocWorkingDataSet.Tables(0).Rows(0).Item(0) = 0 Then
                    Continue For
                End If
                'to avoiding the gender which is not in enum.
                Select Case DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("gender").ToString().Trim()
                    ' The gender text is compared against the enumGender members. A match with any
                    ' of the five listed values falls through to the lookups below, and any other
                    ' value reaches Case Else and skips the row.
                    Case enumGender.ALL, enumGender.FEMALE, enumGender.MALE, enumGender.OTHERS
                    Case enumGender.TRANSGENDER
                    Case Else
                        Continue For
                End Select

                DSLocWorkingDataSet = New DataSet
                ' Looks the row up in the main table by its full key (this test, gender, sample
                ' type and range code). All key values pass through Val, the same way as in the
                ' existence checks above.
                ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSet, "select * from  TblTestReferenceRanges where Testcode =" & IntLocTestCode & " and Gender = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("gender").ToString().Trim()) & "  and SampleTypeCode = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("sampletypecode").ToString().Trim) & " AND RangeCode = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode").ToString().Trim), "")
                ' A match sets the update flag. The branch below tests the same row count again,
                ' so this flag is always True inside that branch and always False in the Else
                ' branch.
                If DSLocWorkingDataSet.Tables(0).Rows.Count > 0 Then
                    BlnLocUpdateFlag = True
                End If

                DSLocWorkingDataSetInit = New DataSet
                ' Runs the same key lookup against the Init table. Its result is kept separately
                ' because the Init row may exist or be missing independently of the main-table
                ' row.
                ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSetInit, "select * from  TblTestReferenceRangesInit where Testcode =" & IntLocTestCode & " and Gender = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("gender").ToString().Trim()) & "  and SampleTypeCode = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("sampletypecode").ToString().Trim) & " AND RangeCode = " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode").ToString().Trim), "")
                If DSLocWorkingDataSetInit.Tables(0).Rows.Count > 0 Then
                    BlnLocInsertFlagInInit = True
                End If

                ' A key found in TblTestReferenceRanges takes this branch. A key that only the Init
                ' table holds takes the insert path, which adds it to the main table.
                If DSLocWorkingDataSet.Tables(0).Rows.Count > 0 Then
                    'Its used for update operation for both table
                    For IntLocCounter2 = 0 To DSLocXMLData.Tables("TR").Columns.Count - 1
                        ' Reads each incoming column by position and picks out the columns the
                        ' update needs by name. Column names match exactly, so a column spelled
                        ' with different letter case falls through the Select without being used.
                        StrLocXmlValue = DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item(IntLocCounter2).ToString.Trim()
                        StrLocXmlColName = DSLocXMLData.Tables("TR").Columns(IntLocCounter2).ColumnName.Trim
                        If DSLocWorkingDataSet.Tables(0).Rows.Count > 0 Then
                            'Update of TblTestReferenceranges

                            Select Case StrLocXmlColName
                                ' TestCode is ignored because the test code always comes from
                                ' IntLocTestCode and not from the incoming row.
                                Case "TestCode"
                                Case "RangeCode"

                                    ' The row was found using these same key values, so RangeCode,
                                    ' SampleTypeCode and Gender normally equal the stored ones and
                                    ' take the Else path. In practice only MinRange and MaxRange
                                    ' set the change flag.
                                    If Val(StrLocXmlValue) <> Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("RangeCode").ToString().Trim) Then
                                        IntLocRangeCodeTemp = Val(StrLocXmlValue)
                                        ' Each changed column writes one log line with the stored
                                        ' value first and the incoming text second. For example, a
                                        ' stored MinRange of 4 and an incoming "4.5" log as
                                        ' "Parameter -- MinRange | 4 | 4.5".
                                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocXmlColName + " | " + DSLocWorkingDataSet.Tables(0).Rows(0).Item("RangeCode").ToString() + " | " + StrLocXmlValue)
                                        blnlocUpdateflagParameter = True
                                    Else
                                        ' When the value is unchanged, the stored value is copied
                                        ' into the temporary variable so that the later update
                                        ' still has a complete key and range set.
                                        IntLocRangeCodeTemp = Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("RangeCode").ToString().Trim)
                                    End If

                                Case "SampleTypeCode"

                                    If Val(StrLocXmlValue) <> Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("SampleTypeCode").ToString().Trim) Then
                                        IntLocSampleTypeCodeTemp = Val(StrLocXmlValue)
                                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocXmlColName + " | " + DSLocWorkingDataSet.Tables(0).Rows(0).Item("SampleTypeCode").ToString() + " | " + StrLocXmlValue)
                                        blnlocUpdateflagParameter = True
                                    Else
                                        IntLocSampleTypeCodeTemp = Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("SampleTypeCode").ToString().Trim)
                                    End If

                                Case "Gender"

                                    If Val(StrLocXmlValue) <> Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("Gender").ToString().Trim) Then
                                        IntLocGenderTemp = Val(StrLocXmlValue)
                                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocXmlColName + " | " + DSLocWorkingDataSet.Tables(0).Rows(0).Item("Gender").ToString() + " | " + StrLocXmlValue)
                                        blnlocUpdateflagParameter = True
                                    Else
                                        IntLocGenderTemp = Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("Gender").ToString().Trim)
                                    End If

                                Case "MinRange"

                                    ' The Val comparison is numeric. For example, "4.50" and a
                                    ' stored 4.5 count as equal, so neither a log line nor the
                                    ' change flag is produced.
                                    If Val(StrLocXmlValue) <> Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("MINRANGE").ToString().Trim) Then
                                        NumLocMinRangeTemp = Val(StrLocXmlValue)
                                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocXmlColName + " | " + DSLocWorkingDataSet.Tables(0).Rows(0).Item("MINRANGE").ToString() + " | " + StrLocXmlValue)
                                        blnlocUpdateflagParameter = True
                                    Else
                                        NumLocMinRangeTemp = Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("MINRANGE").ToString().Trim)
                                    End If

                                Case "MaxRange"

                                    If Val(StrLocXmlValue) <> Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("MAXRANGE").ToString().Trim) Then
                                        NumLocMaxRangeTemp = Val(StrLocXmlValue)
                                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocXmlColName + " | " + DSLocWorkingDataSet.Tables(0).Rows(0).Item("MAXRANGE").ToString() + " | " + StrLocXmlValue)
                                        blnlocUpdateflagParameter = True
                                    Else
                                        NumLocMaxRangeTemp = Val(DSLocWorkingDataSet.Tables(0).Rows(0).Item("MAXRANGE").ToString().Trim)
                                    End If

                                ' Buffer and panic limits are always taken from the incoming row
                                ' and are never compared. A change in only these four values
                                ' leaves the flag False, so such a row is not rewritten.
                                Case "BufferMin"
                                    NumLocBufferMin = Val(StrLocXmlValue)

                                Case "BufferMax"
                                    NumLocBufferMax = Val(StrLocXmlValue)

                                Case "PanicMin"
                                    NumLocPanicMin = Val(StrLocXmlValue)

                                Case "PanicMax"
                                    NumLocPanicMax = Val(StrLocXmlValue)

                            End Select

                        End If

                    Next
                    ''IntLocTstCode,@IntLocRangeCode,@IntLocGender,@IntLocSampCode,@NumLocMinRange,@NumLocMaxRange,@NumLocBufferMin,@NumLocBufferMax,@NumLocPanicMin,@NumLocPanicMax,@IntLocModifiedBy
                    If blnlocUpdateflagParameter = True Then
                        ' Only when IntPubOverwriteRefRange is 1 are existing rows overwritten.
                        ' With any other value, the column differences are logged above but
                        ' neither table is changed.
                        If IntPubOverwriteRefRange = 1 Then

                            If BlnLocUpdateFlag = True Then
                                ReDim SPRParaArray(12)
                                SPRParaArray(0) = New SqlParameter("@IntLocErr", 0)
                                SPRParaArray(0).Direction = ParameterDirection.Output
                                ' Mode "M" tells the shared procedure to modify the existing row.
                                ' The insert path further down calls the same procedure with mode
                                ' "A" and the same 13 parameters.
                                SPRParaArray(1) = New SqlParameter("@Mode", "M")
                                SPRParaArray(2) = New SqlParameter("@IntLocTstCode", IntLocTestCode)
                                SPRParaArray(3) = New SqlParameter("@IntLocRangeCode", IntLocRangeCodeTemp)
                                SPRParaArray(4) = New SqlParameter("@IntLocGender", IntLocGenderTemp)
                                SPRParaArray(5) = New SqlParameter("@IntLocSampCode", IntLocSampleTypeCodeTemp)
                                SPRParaArray(6) = New SqlParameter("@NumLocMinRange", NumLocMinRangeTemp)
                                SPRParaArray(7) = New SqlParameter("@NumLocMaxRange", NumLocMaxRangeTemp)
                                SPRParaArray(8) = New SqlParameter("@NumLocBufferMin", NumLocBufferMin)
                                SPRParaArray(9) = New SqlParameter("@NumLocBufferMax", NumLocBufferMax)
                                SPRParaArray(10) = New SqlParameter("@NumLocPanicMin", NumLocPanicMin)
                                SPRParaArray(11) = New SqlParameter("@NumLocPanicMax", NumLocPanicMax)
                                SPRParaArray(12) = New SqlParameter("@IntLocModifiedBy", IntPubPersonCode)
                                ' The new values go in as the temporary variables built by the
                                ' column loop. If the incoming row lacks a column, the matching
                                ' variable still holds its value from an earlier row or from the
                                ' stored row.
                                ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertTestReferenceRange", SPRParaArray)
                                ' A non-zero output error code aborts the whole upload with False.
                                ' Later rows are not processed, and the Init table is not updated
                                ' for this row.
                                If SPRParaArray(0).Value <> 0 Then
                                    FunPriUploadTestRefRanges = False
                                    Exit Function
                                Else
                                    ' Two log lines are written for each main-table overwrite: one
                                    ' marking the overwrite and one naming the table that was
                                    ' updated.
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Overwritten Reference Ranges For Test Code- " & IntLocTestCode & "   Sample Type Code- " & IntLocSampleTypeCodeTemp & " Range Code- " & IntLocRangeCodeTemp & " Gender- " & IntLocGenderTemp)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Updated In database: TBLTESTREFERENCERANGES  For Test Code- " & IntLocTestCode & "   Sample Type Code- " & IntLocSampleTypeCodeTemp & " Range Code- " & IntLocRangeCodeTemp & " Gender- " & IntLocGenderTemp)

                                End If
                            End If
                            ' The Init row is updated only when it already exists. Its key uses
                            ' the same temporary values as the main-table call, so both tables end
                            ' up with the same limits for this key.
                            If BlnLocInsertFlagInInit = True Then

                                StrQuery = "Update TblTestReferenceRangesInit  Set MinRange = @MinRange" & _
                                                ",MaxRange = @MaxRange" & _
                                                ",BufferMin = @BufferMin" & _
                                                ",BufferMax=@BufferMax" & _
                                                ",PanicMin=@PanicMin" & _
                                                ",PanicMax=@PanicMax" & _
                                                " Where TestCode = @TestCode" & _
                                                " and SampleTypeCode = @SampleTypeCode" & _
                                                " and RangeCode = @RangeCode" & _
                                                " and Gender = @Gender"
                                ' ReDim (9) gives 10 slots, one for each named parameter in the
                                ' UPDATE statement, matched by name rather than by position.
                                ReDim SPRParaArray(9)
                                SPRParaArray(0) = New SqlParameter("@MinRange", NumLocMinRangeTemp)
                                SPRParaArray(1) = New SqlParameter("@MaxRange", NumLocMaxRangeTemp)
                                SPRParaArray(2) = New SqlParameter("@BufferMin", NumLocBufferMin)
                                SPRParaArray(3) = New SqlParameter("@BufferMax", NumLocBufferMax)
                                SPRParaArray(4) = New SqlParameter("@PanicMin", NumLocPanicMin)
                                SPRParaArray(5) = New SqlParameter("@PanicMax", NumLocPanicMax)
                                SPRParaArray(6) = New SqlParameter("@TestCode", IntLocTestCode)
                                SPRParaArray(7) = New SqlParameter("@SampleTypeCode", IntLocSampleTypeCodeTemp)
                                SPRParaArray(8) = New SqlParameter("@RangeCode", IntLocRangeCodeTemp)
                                SPRParaArray(9) = New SqlParameter("@Gender", IntLocGenderTemp)

                                LstrLocUpdate = StrQuery

                                ' A False result from the update only skips the log lines. Unlike
                                ' the stored-procedure path, a failed Init update does not end the
                                ' upload.
                                If ClsDB_OFFLINE.FunPubInsertUpdateDelete(LstrLocUpdate, SPRParaArray) Then
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "|Overwritten Reference Ranges For Test Code- " & IntLocTestCode & "   Sample Type Code- " & IntLocSampleTypeCodeTemp & " Range Code- " & IntLocRangeCodeTemp & " Gender- " & IntLocGenderTemp)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Updated In database: TBLTESTREFERENCERANGESINIT  For Test Code- " & IntLocTestCode & "   Sample Type Code- " & IntLocSampleTypeCodeTemp & " Range Code- " & IntLocRangeCodeTemp & " Gender- " & IntLocGenderTemp)

                                End If
                            End If
                        End If
                    End If
                Else
                    ' The key is not in the main table, so the row is inserted with mode "A" using
                    ' the incoming values directly rather than the temporary variables.
                    If BlnLocUpdateFlag = False Then

                        'Reinitializing SQL Command Parameters Array
                        'Setting Parameter Direction to Output for Error Code
                        ReDim SPRParaArray(12)
                        SPRParaArray(0) = New SqlParameter("@IntLocErr", 0)
                        SPRParaArray(0).Direction = ParameterDirection.Output
                        SPRParaArray(1) = New SqlParameter("@Mode", "A")
                        SPRParaArray(2) = New SqlParameter("@IntLocTstCode", IntLocTestCode)
                        ' Val is applied to the raw field here without ToString or Trim. This
                        ' differs from the lookups above, which trimmed the text first.
                        SPRParaArray(3) = New SqlParameter("@IntLocRangeCode", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode")))
                        SPRParaArray(4) = New SqlParameter("@IntLocGender", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("Gender")))
                        SPRParaArray(5) = New SqlParameter("@IntLocSampCode", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("SampleTypeCode")))
                        SPRParaArray(6) = New SqlParameter("@NumLocMinRange", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("MinRange")))
                        SPRParaArray(7) = New SqlParameter("@NumLocMaxRange", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("MaxRange")))
                        SPRParaArray(8) = New SqlParameter("@NumLocBufferMin", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("BufferMin")))
                        SPRParaArray(9) = New SqlParameter("@NumLocBufferMax", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("BufferMax")))
                        SPRParaArray(10) = New SqlParameter("@NumLocPanicMin", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("PanicMin")))
                        SPRParaArray(11) = New SqlParameter("@NumLocPanicMax", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("PanicMax")))
                        SPRParaArray(12) = New SqlParameter("@IntLocModifiedBy", IntPubPersonCode)
                        ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertTestReferenceRange", SPRParaArray)

                        ' As on the overwrite path, a non-zero error code stops the whole upload
                        ' and returns False before the Init insert for this row runs.
                        If SPRParaArray(0).Value <> 0 Then
                            FunPriUploadTestRefRanges = False
                            Exit Function
                        Else
                            FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Inserted In database: TBLTESTREFERENCERANGES  For Test Code- " & IntLocTestCode & "   Sample Type Code- " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("SampleTypeCode")) & " Range Code- " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode")) & " Gender- " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("Gender")))

                        End If
                    End If

                    ' The Init insert runs only when the key is missing from Init and
                    ' IntPriInsertRecordInInit is 1. A key that already exists in Init is left
                    ' unchanged on this path.
                    If BlnLocInsertFlagInInit = False And IntPriInsertRecordInInit = 1 Then

                        LstrLocUpdate = "INSERT INTO TblTestReferenceRangesInit " & _
                        "(TestCode,RangeCode,Gender,SampleTypeCode,MinRange,MaxRange,BufferMin, BufferMax, PanicMin, PanicMax, ModifiedBy) " & _
                        "VALUES(@TestCode, @RangeCode, @Gender, @SampleTypeCode, @MinRange, @MaxRange, @BufferMin, @BufferMax, @PanicMin, @PanicMax, @ModifiedBy)"
                        ' ReDim (10) gives 11 slots for the 11 columns of the INSERT, including
                        ' ModifiedBy, which is taken from IntPubPersonCode.
                        ReDim SPRParaArray(10)
                        SPRParaArray(0) = New SqlParameter("@TestCode", IntLocTestCode)
                        SPRParaArray(1) = New SqlParameter("@RangeCode", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode")))
                        SPRParaArray(2) = New SqlParameter("@Gender", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("Gender")))
                        SPRParaArray(3) = New SqlParameter("@SampleTypeCode", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("SampleTypeCode")))
                        SPRParaArray(4) = New SqlParameter("@MinRange", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("MINRANGE")))
                        SPRParaArray(5) = New SqlParameter("@MaxRange", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("MAXRANGE")))
                        SPRParaArray(6) = New SqlParameter("@BufferMin", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("BufferMin")))
                        SPRParaArray(7) = New SqlParameter("@BufferMax", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("BufferMax")))
                        SPRParaArray(8) = New SqlParameter("@PanicMin", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("PanicMin")))
                        SPRParaArray(9) = New SqlParameter("@PanicMax", Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("PanicMax")))
                        SPRParaArray(10) = New SqlParameter("@ModifiedBy", IntPubPersonCode)

                        ' As with the Init update, a failed insert only skips the log line and
                        ' does not change the function result.
                        If ClsDB_OFFLINE.FunPubInsertUpdateDelete(LstrLocUpdate, SPRParaArray) Then
                            FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Inserted In database: TBLTESTREFERENCERANGESINIT  For Test Code- " & IntLocTestCode & "   Sample Type Code- " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("SampleTypeCode")) & " Range Code- " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("RangeCode")) & " Gender- " & Val(DSLocXMLData.Tables("TR").Rows(IntLocCounter).Item("Gender")))
                        End If

                    End If
                End If

            Next

            ' Again for inserting remaning record of TblTestReferenceRanges  for gender = 9
            DSLocWorkingDataSet = New DataSet
            ' This query runs after the per-row loop, so gender 9 rows inserted by that loop are
            ' included and copied in the same run.
            ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSet, "Select * from  TblTestReferenceRanges where Testcode =" & IntLocTestCode & " and Gender = 9", "")
            IntLocCounter3 = 0
            ' For each gender 9 row, every gender from MALE to FEMALE is checked. The range code
            ' and sample type code are reused from the gender 9 row.
            For IntLocCounter3 = 0 To DSLocWorkingDataSet.Tables(0).Rows.Count - 1
                ' first cheking 0 and then 1 in gender.
                For IntLocGenderTemp = enumGender.MALE To enumGender.FEMALE
                    ' A new data set is made for each check, and only the last one is disposed in
                    ' Finally.
                    DSLocWorkingDataSetCheck = New DataSet
                    ' The check covers the main table only. A gender that already has a row for
                    ' this range and sample type is left unchanged, so existing gender-specific
                    ' limits are never overwritten by the gender 9 copy.
                    ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSetCheck, "Select Count(*) from TblTestReferenceRanges Where TestCode = " & IntLocTestCode & " and Gender = " & IntLocGenderTemp & " and RangeCode = " & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("RangeCode").ToString()) & " and SampleTypeCode = " & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("SampleTypeCode").ToString()), "")
                    ' A zero count means the gender has no row, so the gender 9 limits are copied
                    ' into a new row with the loop's gender value.
                    If DSLocWorkingDataSetCheck.Tables(0).Rows(0).Item(0) = 0 Then

                        ReDim SPRParaArray(12)
                        SPRParaArray(0) = New SqlParameter("@IntLocErr", 0)
                        SPRParaArray(0).Direction = ParameterDirection.Output
                        ' The copy uses the same mode "A" insert as the per-row path. Only the
                        ' gender parameter is changed, to the current loop value.
                        SPRParaArray(1) = New SqlParameter("@Mode", "A")
                        SPRParaArray(2) = New SqlParameter("@IntLocTstCode", IntLocTestCode)
                        SPRParaArray(3) = New SqlParameter("@IntLocRangeCode", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("RangeCode")))
                        SPRParaArray(4) = New SqlParameter("@IntLocGender", IntLocGenderTemp)
                        SPRParaArray(5) = New SqlParameter("@IntLocSampCode", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("SampleTypeCode")))
                        SPRParaArray(6) = New SqlParameter("@NumLocMinRange", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("MinRange")))
                        SPRParaArray(7) = New SqlParameter("@NumLocMaxRange", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("MaxRange")))
                        SPRParaArray(8) = New SqlParameter("@NumLocBufferMin", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("BufferMin")))
                        SPRParaArray(9) = New SqlParameter("@NumLocBufferMax", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("BufferMax")))
                        SPRParaArray(10) = New SqlParameter("@NumLocPanicMin", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("PanicMin")))
                        SPRParaArray(11) = New SqlParameter("@NumLocPanicMax", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("PanicMax")))
                        SPRParaArray(12) = New SqlParameter("@IntLocModifiedBy", IntPubPersonCode)
                        ' The stored procedure is called once for each missing gender. For
                        ' example, two gender 9 rows with both genders missing lead to four calls.
                        ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertTestReferenceRange", SPRParaArray)

                        ' A failure here also returns False at once. Gender rows copied earlier in
                        ' this pass remain in the table.
                        If SPRParaArray(0).Value <> 0 Then
                            FunPriUploadTestRefRanges = False
                            Exit Function
                        Else
                            FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Inserted In database: TBLTESTREFERENCERANGES  For Test Code- " & IntLocTestCode & "   Sample Type Code- " & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("SampleTypeCode").ToString()) & " Range Code-" & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("RangeCode").ToString()) & " Gender- " & IntLocGenderTemp)

                        End If
                    End If
                Next
            Next

            '' in tbltestreferencerangesinit for gender = 9 if 0, 1 not exist then insert into tbltestreferencerangesinit
            DSLocWorkingDataSet = New DataSet
            ' Repeats the gender 9 expansion for the Init table. It reads Init's own gender 9
            ' rows, so it does not depend on what the main-table pass inserted.
            ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSet, "Select * from  TblTestReferenceRangesInit where Testcode = " & IntLocTestCode & " and Gender = 9", "")
            For IntLocCounter3 = 0 To DSLocWorkingDataSet.Tables(0).Rows.Count - 1
                ' first cheking 0 and then 1 in gender.
                For IntLocGenderTemp = enumGender.MALE To enumGender.FEMALE
                    DSLocWorkingDataSetCheck = New DataSet
                    ' The existence check runs against TblTestReferenceRangesInit, so each table
                    ' fills in missing genders from its own gender 9 rows only.
                    ClsDB_OFFLINE.FunPubGetDataSet(DSLocWorkingDataSetCheck, "Select Count(*) from TblTestReferenceRangesInit Where TestCode = " & IntLocTestCode & " and Gender = " & IntLocGenderTemp & " and RangeCode = " & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("RangeCode").ToString()) & " and SampleTypeCode = " & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("SampleTypeCode").ToString()), "")
                    If DSLocWorkingDataSetCheck.Tables(0).Rows(0).Item(0) = 0 Then

                        LstrLocUpdate = "INSERT INTO TblTestReferenceRangesInit " & _
                        "(TestCode,RangeCode,Gender,SampleTypeCode,MinRange,MaxRange,BufferMin, BufferMax, PanicMin, PanicMax, ModifiedBy) " & _
                        "VALUES(@TestCode, @RangeCode, @Gender, @SampleTypeCode, @MinRange, @MaxRange, @BufferMin, @BufferMax, @PanicMin, @PanicMax, @ModifiedBy)"
                        ' Same 11-parameter layout as the per-row Init insert. Only the source of
                        ' the values differs.
                        ReDim SPRParaArray(10)
                        SPRParaArray(0) = New SqlParameter("@TestCode", IntLocTestCode)
                        SPRParaArray(1) = New SqlParameter("@RangeCode", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("RangeCode")))
                        SPRParaArray(2) = New SqlParameter("@Gender", IntLocGenderTemp)
                        SPRParaArray(3) = New SqlParameter("@SampleTypeCode", Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("SampleTypeCode")))
                        ' The limit values are passed as the stored column objects without Val, so
                        ' they keep the type they were read with from the Init table.
                        SPRParaArray(4) = New SqlParameter("@MinRange", DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("MINRANGE"))
                        SPRParaArray(5) = New SqlParameter("@MaxRange", DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("MAXRANGE"))
                        SPRParaArray(6) = New SqlParameter("@BufferMin", DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("BufferMin"))
                        SPRParaArray(7) = New SqlParameter("@BufferMax", DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("BufferMax"))
                        SPRParaArray(8) = New SqlParameter("@PanicMin", DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("PanicMin"))
                        SPRParaArray(9) = New SqlParameter("@PanicMax", DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("PanicMax"))
                        SPRParaArray(10) = New SqlParameter("@ModifiedBy", IntPubPersonCode)

                        ' A failed insert here is not treated as an error. The loop goes on to the
                        ' next gender and row.
                        If ClsDB_OFFLINE.FunPubInsertUpdateDelete(LstrLocUpdate, SPRParaArray) Then
                            FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLoclogfileforupdatedvalue & "| Inserted In database: TBLTESTREFERENCERANGESINIT  For Test Code- " & IntLocTestCode & "   Sample Type Code- " & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("SampleTypeCode").ToString()) & " Range Code-" & Val(DSLocWorkingDataSet.Tables(0).Rows(IntLocCounter3).Item("RangeCode").ToString()) & " Gender- " & IntLocGenderTemp)

                        End If
                    End If
                Next
            Next

            'Setting Return Value to be True if function is successful
            FunPriUploadTestRefRanges = True
        Catch ex As Exception
            'Setting Return Value to be False as Error occurred
            'Printing Error Log
            ErrorLog(ex, "FunPriUploadData-TestReferenceRanges", False)
            ' Any exception, such as a failed query or a missing column in the "TR" table, ends
            ' the upload with False after the error is logged.
            FunPriUploadTestRefRanges = False
        Finally
            ' The check data set is created only inside the gender 9 loops, so it can still be
            ' Nothing here when those loops never ran.
            If Not IsNothing(DSLocWorkingDataSetCheck) Then
                DSLocWorkingDataSetCheck.Dispose()
            End If
            DSLocWorkingDataSetCheck = Nothing
        End Try
    End Function
#End Region

End Class
