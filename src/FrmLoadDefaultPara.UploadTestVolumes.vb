Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Merges the "TV" default rows into TblTestVolumes and TblTestVolumesInit for IntLocTestCode.
    ''' Returns True only when every sample finishes. A stored-procedure failure or an exception
    ''' returns False.
    ''' </summary>
    Private Function FunPriUploadTestVol(ByVal DSLocXMLData As DataSet) As Boolean

        ' Everything below runs inside one Try. A missing "TV" table, a missing column read by
        ' name, a failed narrowing to Short or Byte, or any other exception leaves the loop at
        ' once and ends in the Catch, which returns False.
        Try

            Dim BlnLocReturnVal As Boolean
            ' Set True by any compared field whose XML value differs numerically from the stored
            ' one and is allowed to replace it. When it stays False for a sample in the update
            ' branch, neither the procedure call nor the Init UPDATE runs for that sample.
            Dim BlnLocIsChanged As Boolean
            ' Holds the sample type code as a numeric string. It is filled only by the column loop
            ' in the update branch, and then used by the "M" procedure call, its log line and the
            ' Init UPDATE WHERE clause.
            Dim StrLocSampTypCode As String
            Dim StrLocParaValue As String
            ' True when TblTestVolumes already holds a row for this test and sample type. It is
            ' tested again inside each branch, where it picks the "M" call or the "A" call.
            Dim BlnLocIsRecordPresent As Boolean
            ' True when TblTestVolumesInit holds a row for this test and sample type. It decides
            ' between the Init UPDATE in the update branch and the optional Init INSERT in the
            ' else branch.
            Dim BlnLocIsRecordPresentInInit As Boolean

            Dim StrLocLogFileName As String


            ' Reused for two queries in each sample: first the Count(*) check against
            ' TblSampleTypes, then the TblTestVolumes lookup, whose first row is the baseline for
            ' every comparison in the column loop.
            Dim DSLocTestVolume As DataSet
            ' Holds the TblTestVolumesInit lookup. Only its row count is ever read, never its
            ' values.
            Dim DSLocTestVolumeInit As DataSet
            ' Column index into the "TV" table while the current row is compared field by field.
            Dim IntLocPara As Integer
            ' Row index into the "TV" table. Each row describes one sample type for the test in
            ' IntLocTestCode.
            Dim IntLocSampCount As Integer

            Dim StrLocSampCode As String
            Dim StrLocParaName As String

            ' Holds the Init UPDATE or INSERT text for the current sample, possibly replaced by
            ' the text returned from FunPriReturnUpdateSQL or FunPriReturnInsertSQL.
            Dim StrLocSQLStringInit As String

            ' These carry the merged value of each field for the current sample, taken either from
            ' the XML or from the stored row by the column loop. They feed the "M" procedure call
            ' and the Init UPDATE. The "A" call and the Init INSERT read the XML row directly
            ' instead.
            Dim StrLocSampVolNormal As Double
            Dim StrLocSampVolIncre As Double
            Dim StrLocSampVolDecre As Double
            Dim StrLocStdVol As Double
            Dim StrLocReagent1Vol As Double
            Dim StrLocReagent2Vol As Double
            Dim StrLocReagent3Vol As Double
            Dim StrLocReagent4Vol As Double
            Dim StrLocDilRatioStdVolume As Double
            Dim StrLocDilRatioDecre As Double
            Dim StrLocDilRatioNormal As Double
            Dim StrLocDilRatioIncre As Double
            Dim StrLocR1StirrerSpeed As Short
            Dim StrLocR2StirrerSpeed As Short
            Dim StrLocR3StirrerSpeed As Short
            Dim StrLocR4StirrerSpeed As Short
            Dim ByteLocDilForCalib As Byte

            ' ArrLocSqlParam is rebuilt with ReDim for each of the four statements: the procedure
            ' in "M" mode, the procedure in "A" mode, the Init UPDATE and the Init INSERT.
            ' ArrLocCurrentParam receives the list returned by FunPriReturnCurrentParam.
            Dim ArrLocCurrentParam() As SqlParameter
            Dim ArrLocSqlParam() As SqlParameter

            ' These receive replacement statement text from FunPriReturnUpdateSQL and
            ' FunPriReturnInsertSQL. An empty string means the statement built here is used
            ' unchanged.
            Dim StrLocUpdateSQLString As String
            Dim StrLocInsertSQLString As String

            ' All locals get starting values before the first query, so the first sample begins
            ' from False, zero and empty strings.
            BlnLocIsChanged = False
            StrLocParaValue = ""

            BlnLocIsRecordPresent = False
            BlnLocIsRecordPresentInInit = False
            DSLocTestVolume = Nothing
            DSLocTestVolumeInit = Nothing
            IntLocPara = 0
            StrLocSampTypCode = ""
            StrLocParaName = ""

            StrLocSampCode = ""
            StrLocParaName = ""
            IntLocSampCount = 0

            StrLocSampCode = ""

            ' Assigning Nothing to a Double, Short or Byte sets it to 0.
            StrLocSampVolNormal = Nothing
            StrLocSampVolIncre = Nothing
            StrLocSampVolDecre = Nothing
            StrLocStdVol = Nothing
            StrLocReagent1Vol = Nothing
            StrLocReagent2Vol = Nothing
            StrLocReagent3Vol = Nothing
            StrLocReagent4Vol = Nothing
            StrLocDilRatioStdVolume = Nothing
            StrLocDilRatioNormal = Nothing
            StrLocDilRatioIncre = Nothing
            StrLocDilRatioDecre = Nothing
            StrLocR1StirrerSpeed = Nothing
            StrLocR2StirrerSpeed = Nothing
            StrLocR3StirrerSpeed = Nothing
            StrLocR4StirrerSpeed = Nothing
            ByteLocDilForCalib = Nothing
            StrLocLogFileName = ""

            StrLocSQLStringInit = ""
            IntLocSampCount = 0
            StrLocUpdateSQLString = ""
            StrLocInsertSQLString = ""

            BlnLocIsRecordPresent = False
            BlnLocIsRecordPresentInInit = False

            BlnLocIsChanged = False

            IntLocPara = 0
            IntLocSampCount = 0

            BlnLocReturnVal = False

            ' An empty "TV" table leaves the loop without work and returns True. A missing "TV"
            ' table throws and returns False through the Catch block.
            For IntLocSampCount = 0 To DSLocXMLData.Tables("TV").Rows.Count - 1

                ' Only the flags are reset for each sample. The value variables keep the previous
                ' sample's values until the Select below assigns them again, so a column missing
                ' from the XML carries the earlier value into this sample's write.
                BlnLocIsChanged = False
                BlnLocIsRecordPresent = False
                BlnLocIsRecordPresentInInit = False
                ' A new DataSet on each pass means no table from the previous sample's queries is
                ' left in it when Tables(0) is read.
                DSLocTestVolume = New DataSet()
                ' The code goes through Val and then CStr, so only a number is placed in the query
                ' text. For example, " 3 " becomes 3 and a non-numeric code becomes 0.
                ClsDB_OFFLINE.FunPubGetDataSet(DSLocTestVolume, "Select Count(*) as Cnt from TblSampleTypes " & _
                                               "where SampleTypeCode = " & CStr(Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode").ToString.Trim)), "")

                ' Sample types that are not in TblSampleTypes are skipped without any log entry.
                If DSLocTestVolume.Tables(0).Rows(0).Item(0) = 0 Then
                    ' Cont sits just before Next. The jump therefore skips both lookups and every
                    ' write for this row and moves on to the next XML row.
                    GoTo Cont
                Else
                    ' The count result is dropped by starting a fresh DataSet, so no table from
                    ' the Count(*) query remains when Tables(0) is read for TblTestVolumes.
                    DSLocTestVolume = New DataSet()
                    ' Here the code is passed through CStr first and then Val, so the Double from
                    ' Val is concatenated into the WHERE clause. For example, "4" gives 4 and "04"
                    ' also gives 4.
                    ClsDB_OFFLINE.FunPubGetDataSet(DSLocTestVolume, "Select * from TblTestVolumes where TESTcode =" & IntLocTestCode & _
                        " and SampleTypeCode =" & Val(CStr(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode").ToString.Trim)), "")
                End If

                ' Any returned row counts as present, but the comparisons below read Rows(0) only,
                ' so when several rows match, only the first one is used as the baseline.
                If DSLocTestVolume.Tables(0).Rows.Count > 0 Then
                    BlnLocIsRecordPresent = True
                End If

                ' The Init lookup runs for every sample type that exists, whether or not the main
                ' row was found.
                DSLocTestVolumeInit = New DataSet()
                ' The Init lookup uses the same test code and the same numeric sample type code as
                ' the main lookup, so both results describe the same sample.
                ClsDB_OFFLINE.FunPubGetDataSet(DSLocTestVolumeInit, "Select * from TblTestVolumesInit where TESTcode =" & IntLocTestCode & _
                                               " and SampleTypeCode =" & Val(CStr(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode").ToString.Trim)), "")

                ' Only the count matters here. The Init row's stored values are never compared
                ' with the XML.
                If DSLocTestVolumeInit.Tables(0).Rows.Count > 0 Then
                    BlnLocIsRecordPresentInInit = True
                End If

                ' The update branch is entered only when the main table returned a row. A row that
                ' exists only in TblTestVolumesInit leads to the else branch, where the main
                ' record is inserted from the XML values.
                If DSLocTestVolume.Tables(0).Rows.Count > 0 Or DSLocTestVolume.Tables(0).Rows.Count > 0 Then
                    ' The columns are visited in the XML table's own order. Each Case writes only
                    ' its own variable, so the order does not change the values, but it does set
                    ' the order of the "Parameter --" log lines.
                    For IntLocPara = 0 To DSLocXMLData.Tables("TV").Columns.Count - 1

                        ' Every column of the XML row is visited, and the column name alone
                        ' decides which field it feeds. Names not listed below are ignored.
                        StrLocParaValue = DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item(IntLocPara).ToString.Trim
                        StrLocParaName = DSLocXMLData.Tables("TV").Columns(IntLocPara).ColumnName.Trim
                        Select Case StrLocParaName

                            ' TestCode in the XML is ignored. Every query and write uses
                            ' IntLocTestCode.
                            Case "TestCode"
                                ' Continue For moves straight to the next column, so nothing is
                                ' compared, logged or marked as changed for TestCode.
                                Continue For
                            Case "SampleTypeCode"
                                ' The main row was selected by this same code, so the values
                                ' normally match. Either way StrLocSampTypCode ends up holding the
                                ' code as a numeric string, which is used by the stored procedure
                                ' and the Init WHERE clause.
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleTypeCode").ToString.Trim) Then
                                    StrLocSampTypCode = CStr(Val(StrLocParaValue))
                                    ' Each changed parameter is logged as "Parameter -- name |
                                    ' stored value | XML value". The stored value is the raw
                                    ' column text and the XML value is the trimmed text.
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("SampleTypeCode").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocSampTypCode = CStr(Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleTypeCode").ToString.Trim))
                                End If

                            Case "SampleVolumeIncre"
                                ' Increased and decreased volumes and the three diluent ratios
                                ' count as weak parameters. They are overwritten only when
                                ' IntPubOverwriteWeakParam is 1. Otherwise the stored value is
                                ' kept, nothing is logged and the sample is not marked as changed.
                                If (Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeIncre").ToString.Trim)) And IntPubOverwriteWeakParam = 1 Then
                                    StrLocSampVolIncre = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeIncre").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    ' This Else is reached both when the values match and when a
                                    ' weak value differs but overwriting is off. For example,
                                    ' stored 5 and XML "7" with IntPubOverwriteWeakParam 0 keep 5
                                    ' and write no log line.
                                    StrLocSampVolIncre = Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeIncre").ToString.Trim)
                                End If

                            Case "SampleVolumeNormal"
                                ' The comparison is numeric through Val. For example, "2.50" and
                                ' 2.5 are equal, an empty value reads as 0, and "12ml" reads as
                                ' 12. Only a numeric difference is logged and marks the sample as
                                ' changed.
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeNormal").ToString.Trim) Then
                                    ' Normal volume, standard volume, the four reagent volumes,
                                    ' DiluentRatioStandard and the stirrer speeds are replaced
                                    ' whenever they differ, without any check of
                                    ' IntPubOverwriteWeakParam.
                                    StrLocSampVolNormal = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeNormal").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    ' Copying the stored value matters because the later writes
                                    ' set every field. Without this assignment the variable would
                                    ' still hold the previous sample's value, and that value would
                                    ' be written for this sample.
                                    StrLocSampVolNormal = Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeNormal").ToString.Trim)
                                End If

                            ' Uses the same weak-parameter rule as SampleVolumeIncre.
                            Case "SampleVolumeDecre"
                                If (Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeDecre").ToString.Trim)) And IntPubOverwriteWeakParam = 1 Then
                                    StrLocSampVolDecre = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeDecre").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocSampVolDecre = Val(DSLocTestVolume.Tables(0).Rows(0).Item("SampleVolumeDecre").ToString.Trim)
                                End If

                            Case "StandardVolume"
                                ' For example, stored 10 and XML "12" set StrLocStdVol to 12 and
                                ' mark the sample as changed, whatever IntPubOverwriteWeakParam
                                ' holds.
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("StandardVolume").ToString.Trim) Then
                                    StrLocStdVol = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("StandardVolume").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocStdVol = Val(DSLocTestVolume.Tables(0).Rows(0).Item("StandardVolume").ToString.Trim)
                                End If

                            ' Reagent volumes 1 to 4 follow one pattern. A numeric difference
                            ' takes the XML value, logs it and marks the sample as changed.
                            ' Otherwise the stored value is copied so that it is written back
                            ' unchanged.
                            Case "Reagent1Volume"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent1Volume").ToString.Trim) Then
                                    StrLocReagent1Vol = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("Reagent1Volume").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocReagent1Vol = Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent1Volume").ToString.Trim)
                                End If

                            Case "Reagent2Volume"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent2Volume").ToString.Trim) Then
                                    StrLocReagent2Vol = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("Reagent2Volume").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocReagent2Vol = Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent2Volume").ToString.Trim)
                                End If

                            Case "Reagent3Volume"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent3Volume").ToString.Trim) Then
                                    StrLocReagent3Vol = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("Reagent3Volume").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocReagent3Vol = Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent3Volume").ToString.Trim)
                                End If

                            Case "Reagent4Volume"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent4Volume").ToString.Trim) Then
                                    StrLocReagent4Vol = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("Reagent4Volume").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocReagent4Vol = Val(DSLocTestVolume.Tables(0).Rows(0).Item("Reagent4Volume").ToString.Trim)
                                End If

                            ' DiluentRatioNormal, DiluentRatioIncre and DiluentRatioDecre are the
                            ' weak ratios. Each is replaced only when it differs and
                            ' IntPubOverwriteWeakParam is 1. DiluentRatioStandard is not weak.
                            Case "DiluentRatioNormal"

                                If (Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioNormal").ToString.Trim)) And IntPubOverwriteWeakParam = 1 Then
                                    StrLocDilRatioNormal = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioNormal").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocDilRatioNormal = Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioNormal").ToString.Trim)
                                End If

                            Case "DiluentRatioIncre"

                                If (Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioIncre").ToString.Trim)) And IntPubOverwriteWeakParam = 1 Then
                                    StrLocDilRatioIncre = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioIncre").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocDilRatioIncre = Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioIncre").ToString.Trim)

                                End If

                            Case "DiluentRatioDecre"

                                If (Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioDecre").ToString.Trim)) And IntPubOverwriteWeakParam = 1 Then
                                    StrLocDilRatioDecre = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioDecre").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocDilRatioDecre = Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioDecre").ToString.Trim)
                                End If

                            Case "DiluentRatioStandard"

                                ' The stored value is not trimmed before Val here. Val skips
                                ' blanks anyway, so " 1.5" and "1.5" compare as equal.
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioStandard").ToString()) Then
                                    StrLocDilRatioStdVolume = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioStandard").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocDilRatioStdVolume = Val(DSLocTestVolume.Tables(0).Rows(0).Item("DiluentRatioStandard").ToString.Trim)
                                End If

                            Case "R1StirrerSpeed"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("R1StirrerSpeed").ToString.Trim) Then
                                    ' The Double from Val is narrowed to Short. A value above
                                    ' 32767 throws and is caught below. Fractions round to even,
                                    ' so 2.5 becomes 2.
                                    StrLocR1StirrerSpeed = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("R1StirrerSpeed").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    ' The stored value is narrowed to Short in the same way as the
                                    ' XML value, so the stored row also has to hold a value that
                                    ' fits in a Short.
                                    StrLocR1StirrerSpeed = Val(DSLocTestVolume.Tables(0).Rows(0).Item("R1StirrerSpeed").ToString.Trim)
                                End If

                            ' R2 to R4 follow the R1 rule, including the narrowing to Short with
                            ' round-to-even.
                            Case "R2StirrerSpeed"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("R2StirrerSpeed").ToString.Trim) Then
                                    StrLocR2StirrerSpeed = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("R2StirrerSpeed").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocR2StirrerSpeed = Val(DSLocTestVolume.Tables(0).Rows(0).Item("R2StirrerSpeed").ToString.Trim)
                                End If

                            Case "R3StirrerSpeed"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("R3StirrerSpeed").ToString.Trim) Then
                                    StrLocR3StirrerSpeed = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("R3StirrerSpeed").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocR3StirrerSpeed = Val(DSLocTestVolume.Tables(0).Rows(0).Item("R3StirrerSpeed").ToString.Trim)
                                End If

                            Case "R4StirrerSpeed"
                                If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("R4StirrerSpeed").ToString.Trim) Then
                                    StrLocR4StirrerSpeed = Val(StrLocParaValue)
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("R4StirrerSpeed").ToString() & " | " & StrLocParaValue)
                                    BlnLocIsChanged = True
                                Else
                                    StrLocR4StirrerSpeed = Val(DSLocTestVolume.Tables(0).Rows(0).Item("R4StirrerSpeed").ToString.Trim)
                                End If

                            Case "DilForCalib"
                                ' DilForCalib is read only when the stored table has that column.
                                ' Without it, ByteLocDilForCalib keeps its last value (0 on the
                                ' first sample), and that value is what the Init update writes.
                                If DSLocTestVolume.Tables(0).Columns.Contains(StrLocParaName) Then
                                    If Val(StrLocParaValue) <> Val(DSLocTestVolume.Tables(0).Rows(0).Item("DilForCalib").ToString()) Then
                                        ' Option Strict Off converts the text directly to Byte. A
                                        ' value that is not numeric or is above 255 throws, which
                                        ' ends the import through the Catch block with False.
                                        ByteLocDilForCalib = StrLocParaValue
                                        FunPubOpenFileToWrite(StrLocTestParaLogFileName, "Parameter -- " & StrLocParaName & " | " & DSLocTestVolume.Tables(0).Rows(0).Item("DilForCalib").ToString() & " | " & StrLocParaValue)
                                        BlnLocIsChanged = True
                                    Else
                                        ' The stored value passes through Val and is then narrowed
                                        ' to Byte, so a stored value above 255 would throw here as
                                        ' well.
                                        ByteLocDilForCalib = Val(DSLocTestVolume.Tables(0).Rows(0).Item("DilForCalib").ToString.Trim)
                                    End If
                                End If

                        End Select
                    Next


                    ' When nothing differs, neither table is written. In this branch a missing
                    ' Init row is never inserted; that happens only in the else branch.
                    If (BlnLocIsChanged = True) Then

                        ' Inside this branch the flag is always True, because the branch is
                        ' entered only when the main lookup returned a row. The Init update below
                        ' is reached only if this call succeeds with a zero error code.
                        If BlnLocIsRecordPresent = True Then

                            ' Upper bound 22 gives 23 slots, indexes 0 to 22, and every slot is
                            ' filled below.
                            ReDim ArrLocSqlParam(22)
                            ArrLocSqlParam(0) = New SqlParameter("@IntLocErr", 0)
                            ' The procedure reports its error code through this output parameter,
                            ' which is read after the call.
                            ArrLocSqlParam(0).Direction = ParameterDirection.Output
                            ' Mode "M" is sent for an existing row, and "A" is sent by the insert
                            ' path below. Both call the same procedure with the same 23 parameter
                            ' names in the same order.
                            ArrLocSqlParam(1) = New SqlParameter("@ChrLocMode", "M")
                            ' IntLocTestCode, not the TestCode column of the XML, identifies the
                            ' test.
                            ArrLocSqlParam(2) = New SqlParameter("@IntLocTstCode", IntLocTestCode)
                            ' The sample type is sent as the numeric string built in the column
                            ' loop. The "A" call sends the Double from Val instead.
                            ArrLocSqlParam(3) = New SqlParameter("@StrLocSampCode", StrLocSampTypCode)
                            ' Positions 4 to 20 take the merged values from the column loop. Weak
                            ' fields that were not allowed to change carry the stored values.
                            ArrLocSqlParam(4) = New SqlParameter("@IntLocSampVolNormal", StrLocSampVolNormal)
                            ArrLocSqlParam(5) = New SqlParameter("@IntLocSampVolIncre", StrLocSampVolIncre)
                            ArrLocSqlParam(6) = New SqlParameter("@IntLocSampVolDecre", StrLocSampVolDecre)
                            ArrLocSqlParam(7) = New SqlParameter("@IntLocReagent1Vol", StrLocReagent1Vol)
                            ArrLocSqlParam(8) = New SqlParameter("@IntLocReagent2Vol", StrLocReagent2Vol)
                            ArrLocSqlParam(9) = New SqlParameter("@IntLocReagent3Vol", StrLocReagent3Vol)
                            ArrLocSqlParam(10) = New SqlParameter("@IntLocReagent4Vol", StrLocReagent4Vol)
                            ArrLocSqlParam(11) = New SqlParameter("@IntLocStdVol", StrLocStdVol)
                            ' IntPubPersonCode is recorded as the modifier, here and in both Init
                            ' statements.
                            ArrLocSqlParam(12) = New SqlParameter("@IntLocModifiedBy", IntPubPersonCode)
                            ArrLocSqlParam(13) = New SqlParameter("@NumLocDilRatioNormal", StrLocDilRatioNormal)
                            ArrLocSqlParam(14) = New SqlParameter("@NumLocDilRatioIncreased", StrLocDilRatioIncre)
                            ArrLocSqlParam(15) = New SqlParameter("@NumLocDilRatioDecreased", StrLocDilRatioDecre)
                            ArrLocSqlParam(16) = New SqlParameter("@NumLocDilRatioStdVolume", StrLocDilRatioStdVolume)
                            ArrLocSqlParam(17) = New SqlParameter("@IntLocR1StirrerSpeed", StrLocR1StirrerSpeed)
                            ArrLocSqlParam(18) = New SqlParameter("@IntLocR2StirrerSpeed", StrLocR2StirrerSpeed)
                            ArrLocSqlParam(19) = New SqlParameter("@IntLocR3StirrerSpeed", StrLocR3StirrerSpeed)
                            ArrLocSqlParam(20) = New SqlParameter("@IntLocR4StirrerSpeed", StrLocR4StirrerSpeed)
                            ArrLocSqlParam(21) = New SqlParameter("@BytLocDefaultPara", 0)
                            ' This parameter takes DilForCalib from the XML row, not the compared
                            ' value in ByteLocDilForCalib, so it is sent even when the two are
                            ' equal.
                            ArrLocSqlParam(22) = New SqlParameter("@BitDilForCalib", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DilForCalib")))

                            ArrLocCurrentParam = Nothing
                            ' A non-empty result from FunPriReturnCurrentParam replaces the
                            ' parameter list. An empty result leaves the full list of 23 in place.
                            ArrLocCurrentParam = FunPriReturnCurrentParam("StpInsertTestVolume", ArrLocSqlParam)

                            ' When a replacement list is used, the error code is then read from
                            ' index 0 of that list, so a returned list has to keep the output
                            ' parameter first.
                            If ArrLocCurrentParam.Length > 0 Then
                                ArrLocSqlParam = ArrLocCurrentParam
                            End If
                            ArrLocCurrentParam = Nothing

                            ' A False result from the call ends the import the same way a non-zero
                            ' error code does.
                            If ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertTestVolume", ArrLocSqlParam) Then

                                ' A non-zero error output stops the whole import. The function
                                ' result stays False, because it is set True only after the loop.
                                ' Samples written before this one keep their changes, and later
                                ' samples are not processed.
                                If ArrLocSqlParam(0).Value <> 0 Then
                                    BlnLocReturnVal = False
                                    GoTo Exist

                                Else
                                    ' StrLocLogFileName is never assigned after being cleared, so
                                    ' this log line starts with "| ".
                                    FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocLogFileName & "| Updated In database: TBLTESTVOLUMES " & _
                                                          " For Test Code- " & IntLocTestCode & "   Sample Type Code- " & StrLocSampTypCode)
                                End If
                            Else
                                ' Ending here also skips the Init update for the current sample,
                                ' so the Init row keeps its old values.
                                BlnLocReturnVal = False
                                GoTo Exist
                            End If

                        End If

                        ' The Init copy is overwritten with the merged values: XML values where
                        ' they differ and are allowed, stored values otherwise. CreatedOn is also
                        ' reset to the current time.
                        If (BlnLocIsRecordPresentInInit = True) Then

                            ' The statement text is the same for every sample. Only the parameter
                            ' values change from one sample to the next.
                            StrLocSQLStringInit = ""

                            ' Fields that did not change are written with the values read from
                            ' TblTestVolumes, not from the Init row. After this update, every
                            ' listed column of the Init row holds the merged main value, even
                            ' where the Init row held something different before.
                            StrLocSQLStringInit = "UPDATE TblTestVolumesInit SET " & _
                            " SampleVolumeNormal = @SampleVolumeNormal  " & _
                            ",SampleVolumeIncre = @SampleVolumeIncre " & _
                            ",SampleVolumeDecre = @SampleVolumeDecre  " & _
                            ",StandardVolume = @StandardVolume " & _
                            ",Reagent1Volume = @Reagent1Volume" & _
                            ",Reagent2Volume = @Reagent2Volume " & _
                            ",Reagent3Volume = @Reagent3Volume  " & _
                            ",Reagent4Volume = @Reagent4Volume " & _
                            ",DiluentRatioNormal = @DiluentRatioNormal  " & _
                            ",DiluentRatioIncre= @DiluentRatioIncre " & _
                            ",DiluentRatioDecre = @DiluentRatioDecre " & _
                            ",DiluentRatioStandard = @DiluentRatioStandard " & _
                             ",R1StirrerSpeed = @R1StirrerSpeed " & _
                            ",R2StirrerSpeed = @R2StirrerSpeed " & _
                             ",R3StirrerSpeed = @R3StirrerSpeed  " & _
                              ",R4StirrerSpeed = @R4StirrerSpeed " & _
                              ",DilForCalib = @DilForCalib " & _
                            ",CreatedOn = @Now,ModifiedOn = @Now " & _
                            ",ModifiedBy = @ModifiedBy  WHERE  " & _
                            "TESTcode = @TestCode and " & _
                            "SampleTypeCode = @SampleTypeCode  "
                            ' ReDim without Preserve creates a new 21-slot array, indexes 0 to 20,
                            ' with one slot per distinct placeholder. @Now appears twice in the
                            ' SQL but needs only one parameter.
                            ReDim ArrLocSqlParam(20)
                            ArrLocSqlParam(0) = New SqlParameter("@SampleVolumeNormal", StrLocSampVolNormal)
                            ArrLocSqlParam(1) = New SqlParameter("@SampleVolumeIncre", StrLocSampVolIncre)
                            ArrLocSqlParam(2) = New SqlParameter("@SampleVolumeDecre", StrLocSampVolDecre)
                            ArrLocSqlParam(3) = New SqlParameter("@StandardVolume", StrLocStdVol)
                            ArrLocSqlParam(4) = New SqlParameter("@Reagent1Volume", StrLocReagent1Vol)
                            ArrLocSqlParam(5) = New SqlParameter("@Reagent2Volume", StrLocReagent2Vol)
                            ArrLocSqlParam(6) = New SqlParameter("@Reagent3Volume", StrLocReagent3Vol)
                            ArrLocSqlParam(7) = New SqlParameter("@Reagent4Volume", StrLocReagent4Vol)
                            ArrLocSqlParam(8) = New SqlParameter("@DiluentRatioNormal", StrLocDilRatioNormal)
                            ArrLocSqlParam(9) = New SqlParameter("@DiluentRatioIncre", StrLocDilRatioIncre)
                            ArrLocSqlParam(10) = New SqlParameter("@DiluentRatioDecre", StrLocDilRatioDecre)
                            ArrLocSqlParam(11) = New SqlParameter("@DiluentRatioStandard", StrLocDilRatioStdVolume)
                            ArrLocSqlParam(12) = New SqlParameter("@R1StirrerSpeed", StrLocR1StirrerSpeed)
                            ArrLocSqlParam(13) = New SqlParameter("@R2StirrerSpeed", StrLocR2StirrerSpeed)
                            ArrLocSqlParam(14) = New SqlParameter("@R3StirrerSpeed", StrLocR3StirrerSpeed)
                            ArrLocSqlParam(15) = New SqlParameter("@R4StirrerSpeed", StrLocR4StirrerSpeed)
                            ArrLocSqlParam(16) = New SqlParameter("@DilForCalib", ByteLocDilForCalib)
                            ' One Date.Now value fills both CreatedOn and ModifiedOn, so the two
                            ' columns get the same timestamp.
                            ArrLocSqlParam(17) = New SqlParameter("@Now", Date.Now)
                            ArrLocSqlParam(18) = New SqlParameter("@ModifiedBy", IntPubPersonCode)
                            ArrLocSqlParam(19) = New SqlParameter("@TestCode", IntLocTestCode)
                            ' The WHERE clause matches on the numeric string from the column loop,
                            ' together with IntLocTestCode.
                            ArrLocSqlParam(20) = New SqlParameter("@SampleTypeCode", StrLocSampTypCode)

                            StrLocUpdateSQLString = ""
                            ' A non-empty result replaces the statement built above. An empty
                            ' string keeps the built statement.
                            StrLocUpdateSQLString = FunPriReturnUpdateSQL(StrLocSQLStringInit, "TblTestVolumesInit")
                            If StrLocUpdateSQLString <> "" Then
                                StrLocSQLStringInit = StrLocUpdateSQLString
                            End If

                            ' A failed Init update is neither logged nor treated as a failure. The
                            ' loop goes on to the next sample.
                            If ClsDB_OFFLINE.FunPubInsertUpdateDelete(StrLocSQLStringInit, ArrLocSqlParam) Then
                                FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocLogFileName & "| Updated In database: TBLTESTVOLUMESINIT " & _
                                                      " For Test Code- " & IntLocTestCode & "   Sample Type Code- " & StrLocSampTypCode)
                            End If

                        End If

                    End If

                Else

                    ' The main record is added in mode "A", with every value taken from the XML
                    ' row through Val, so a missing or non-numeric value becomes 0.
                    If BlnLocIsRecordPresent = False Then

                        ' Upper bound 22 gives 23 slots, indexes 0 to 22, and every slot is filled
                        ' below.
                        ReDim ArrLocSqlParam(22)

                        ArrLocSqlParam(0) = New SqlParameter("@IntLocErr", 0)
                        ' The procedure reports its error code through this output parameter,
                        ' which is read after the call.
                        ArrLocSqlParam(0).Direction = ParameterDirection.Output
                        ' Only the mode and the source of the values differ from the "M" call. The
                        ' parameter names and positions are the same.
                        ArrLocSqlParam(1) = New SqlParameter("@ChrLocMode", "A")
                        ArrLocSqlParam(2) = New SqlParameter("@IntLocTstCode", IntLocTestCode)
                        ' The sample code is sent as a Double from Val, not as the string sent by
                        ' the "M" call.
                        ArrLocSqlParam(3) = New SqlParameter("@StrLocSampCode", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode")))
                        ' Every value is read from the XML row by column name, so each listed
                        ' column must exist in the "TV" table. A missing column throws and ends
                        ' the import through the Catch.
                        ArrLocSqlParam(4) = New SqlParameter("@IntLocSampVolNormal", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleVolumeNormal")))
                        ArrLocSqlParam(5) = New SqlParameter("@IntLocSampVolIncre", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleVolumeIncre")))
                        ArrLocSqlParam(6) = New SqlParameter("@IntLocSampVolDecre", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleVolumeDecre")))
                        ArrLocSqlParam(7) = New SqlParameter("@IntLocReagent1Vol", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent1Volume")))
                        ArrLocSqlParam(8) = New SqlParameter("@IntLocReagent2Vol", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent2Volume")))
                        ArrLocSqlParam(9) = New SqlParameter("@IntLocReagent3Vol", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent3Volume")))
                        ArrLocSqlParam(10) = New SqlParameter("@IntLocReagent4Vol", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent4Volume")))
                        ArrLocSqlParam(11) = New SqlParameter("@IntLocStdVol", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("StandardVolume")))
                        ArrLocSqlParam(12) = New SqlParameter("@IntLocModifiedBy", IntPubPersonCode)
                        ArrLocSqlParam(13) = New SqlParameter("@NumLocDilRatioNormal", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioNormal")))
                        ArrLocSqlParam(14) = New SqlParameter("@NumLocDilRatioIncreased", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioIncre")))
                        ArrLocSqlParam(15) = New SqlParameter("@NumLocDilRatioDecreased", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioDecre")))
                        ArrLocSqlParam(16) = New SqlParameter("@NumLocDilRatioStdVolume", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioStandard")))
                        ' The stirrer speeds are sent as the Double from Val. They are not
                        ' narrowed to Short as in the "M" path, so 2.5 is sent as 2.5.
                        ArrLocSqlParam(17) = New SqlParameter("@IntLocR1StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R1StirrerSpeed")))
                        ArrLocSqlParam(18) = New SqlParameter("@IntLocR2StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R2StirrerSpeed")))
                        ArrLocSqlParam(19) = New SqlParameter("@IntLocR3StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R3StirrerSpeed")))
                        ArrLocSqlParam(20) = New SqlParameter("@IntLocR4StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R4StirrerSpeed")))
                        ArrLocSqlParam(21) = New SqlParameter("@BytLocDefaultPara", 0)
                        ArrLocSqlParam(22) = New SqlParameter("@BitDilForCalib", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DilForCalib")))

                        ' The same replacement rule as in the "M" call applies: a non-empty list
                        ' replaces this one, and the error code is still read from its index 0.
                        ArrLocCurrentParam = FunPriReturnCurrentParam("StpInsertTestVolume", ArrLocSqlParam)

                        If ArrLocCurrentParam.Length > 0 Then
                            ArrLocSqlParam = ArrLocCurrentParam
                        End If
                        ArrLocCurrentParam = Nothing

                        ' A False result from the call ends the import the same way a non-zero
                        ' error code does.
                        If ClsDB_OFFLINE.FunPubExecuteStoredProc("StpInsertTestVolume", ArrLocSqlParam) Then

                            ' A non-zero error output stops the whole import with False. Samples
                            ' written before this one stay written.
                            If ArrLocSqlParam(0).Value <> 0 Then
                                BlnLocReturnVal = False
                                GoTo Exist

                            Else
                                ' The log line shows the code as the Double from Val, so an XML
                                ' value of "03" appears as 3.
                                FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocLogFileName & "| Inserted In database: TBLTESTVOLUMES " & _
                                                      " For Test Code- " & IntLocTestCode & "   Sample Type Code- " & Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode")))
                            End If
                        Else
                            BlnLocReturnVal = False
                            GoTo Exist
                        End If

                    End If


                    ' The Init copy is inserted only when IntPriInsertRecordInInit is 1. It is
                    ' inserted whether or not the main record was just added.
                    If BlnLocIsRecordPresentInInit = False Then
                        ' This point is reached only after the main insert returned a zero error
                        ' code, since every failure jumps to Exist. With any value other than 1, a
                        ' missing Init row stays missing.
                        If IntPriInsertRecordInInit = 1 Then
                            ' The INSERT names 22 columns and supplies 22 values. @Now fills both
                            ' CreatedOn and ModifiedOn, which leaves 21 distinct parameters.
                            StrLocSQLStringInit = "INSERT INTO TblTestVolumesInit " & _
                             "(TestCode,SampleTypeCode,SampleVolumeNormal,SampleVolumeIncre " & _
                             ",SampleVolumeDecre " & _
                             ",StandardVolume,Reagent1Volume,Reagent2Volume,Reagent3Volume,Reagent4Volume " & _
                             " ,DiluentRatioNormal,DiluentRatioIncre,DiluentRatioDecre" & _
                             ",DiluentRatioStandard " & _
                             " ,R1StirrerSpeed,R2StirrerSpeed,R3StirrerSpeed,R4StirrerSpeed,DilForCalib,CreatedOn" & _
                             ",ModifiedOn,ModifiedBy)" & _
                             " VALUES( @TestCode ,@SampleTypeCode ,@SampleVolumeNormal , @SampleVolumeIncre , @SampleVolumeDecre ,@StandardVolume , @Reagent1Volume ,@Reagent2Volume ,@Reagent3Volume , " & _
                             " @Reagent4Volume ,@DiluentRatioNormal  ,@DiluentRatioIncre , @DiluentRatioDecre , @DiluentRatioStandard,@R1StirrerSpeed , @R2StirrerSpeed , @R3StirrerSpeed , @R4StirrerSpeed , " & _
                             " @DilForCalib ,@Now ,@Now ,@ModifiedBy  )"
                            ' There are 21 slots, indexes 0 to 20. Unlike the UPDATE, every value
                            ' comes straight from the XML row through Val, so a non-numeric or
                            ' empty value is stored as 0.
                            ReDim ArrLocSqlParam(20)
                            ArrLocSqlParam(0) = New SqlParameter("@TestCode", IntLocTestCode)
                            ' SampleTypeCode is sent as a Double from Val, the same way the "A"
                            ' procedure call sends it.
                            ArrLocSqlParam(1) = New SqlParameter("@SampleTypeCode", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode")))
                            ArrLocSqlParam(2) = New SqlParameter("@SampleVolumeNormal", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleVolumeNormal")))
                            ArrLocSqlParam(3) = New SqlParameter("@SampleVolumeIncre", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleVolumeIncre")))
                            ArrLocSqlParam(4) = New SqlParameter("@SampleVolumeDecre", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleVolumeDecre")))
                            ArrLocSqlParam(5) = New SqlParameter("@StandardVolume", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("StandardVolume")))
                            ArrLocSqlParam(6) = New SqlParameter("@Reagent1Volume", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent1Volume")))
                            ArrLocSqlParam(7) = New SqlParameter("@Reagent2Volume", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent2Volume")))
                            ArrLocSqlParam(8) = New SqlParameter("@Reagent3Volume", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent3Volume")))
                            ArrLocSqlParam(9) = New SqlParameter("@Reagent4Volume", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("Reagent4Volume")))
                            ArrLocSqlParam(10) = New SqlParameter("@DiluentRatioNormal", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioNormal")))
                            ArrLocSqlParam(11) = New SqlParameter("@DiluentRatioIncre", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioIncre")))
                            ArrLocSqlParam(12) = New SqlParameter("@DiluentRatioDecre", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioDecre")))
                            ArrLocSqlParam(13) = New SqlParameter("@DiluentRatioStandard", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DiluentRatioStandard")))
                            ArrLocSqlParam(14) = New SqlParameter("@R1StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R1StirrerSpeed")))
                            ArrLocSqlParam(15) = New SqlParameter("@R2StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R2StirrerSpeed")))
                            ArrLocSqlParam(16) = New SqlParameter("@R3StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R3StirrerSpeed")))
                            ArrLocSqlParam(17) = New SqlParameter("@R4StirrerSpeed", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("R4StirrerSpeed")))
                            ' DilForCalib also comes from the XML here, not from
                            ' ByteLocDilForCalib, because the column loop never runs for a sample
                            ' in this branch.
                            ArrLocSqlParam(18) = New SqlParameter("@DilForCalib", Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("DilForCalib")))
                            ArrLocSqlParam(19) = New SqlParameter("@Now", Date.Now)
                            ArrLocSqlParam(20) = New SqlParameter("@ModifiedBy", IntPubPersonCode)

                            StrLocInsertSQLString = ""
                            ' A non-empty result replaces the statement built above. An empty
                            ' string keeps the built statement.
                            StrLocInsertSQLString = FunPriReturnInsertSQL(StrLocSQLStringInit, "TblTestVolumesInit")
                            If StrLocInsertSQLString <> "" Then
                                StrLocSQLStringInit = StrLocInsertSQLString
                            End If

                            ' A failed Init insert is not logged and does not stop the loop. The
                            ' next XML row is still processed.
                            If ClsDB_OFFLINE.FunPubInsertUpdateDelete(StrLocSQLStringInit, ArrLocSqlParam) Then
                                FunPubOpenFileToWrite(StrLocTestParaLogFileName, StrLocLogFileName & "| Inserted In database: TBLTESTVOLUMESINIT " & _
                                                " For Test Code- " & IntLocTestCode & "   Sample Type Code- " & Val(DSLocXMLData.Tables("TV").Rows(IntLocSampCount).Item("SampleTypeCode")))
                            End If
                        End If
                    End If


                End If

' Skipped sample types continue from here with the next XML row.
Cont:
            Next

            ' The function result is set separately below. BlnLocReturnVal is not returned.
            BlnLocReturnVal = True

            ' This is reached only when every sample has been handled. Both this path and the
            ' early exits to Exist pass through the cleanup below.
            FunPriUploadTestVol = True

Exist:

            ' Both the normal path and the early exits release the datasets and parameter arrays
            ' here.
            DSLocTestVolume = Nothing
            DSLocTestVolumeInit = Nothing
            ArrLocCurrentParam = Nothing
            ArrLocSqlParam = Nothing

        Catch ex As Exception

            ' The log entry is tagged "FunPriUploadData-TestVolumes". Any exception in any sample
            ' ends the whole import with False.
            ErrorLog(ex, "FunPriUploadData-TestVolumes", False)
            ' The cleanup at Exist lies inside the Try, so it is skipped on this path, and the
            ' locals simply go out of scope when the function returns.
            FunPriUploadTestVol = False

        End Try


    End Function

End Class
