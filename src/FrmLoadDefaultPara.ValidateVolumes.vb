' Validates and normalises the volume settings of an uploaded test held in a DataSet before the
' test is accepted. Each row of table 1 goes through two phases: a column pass that checks,
' rewrites or skips each known column, then cross-checks on sample volumes, diluent ratios and
' total reaction volume. Limits come from ObjPubStructSysParameter, header values from row 0 of
' table 0, and the instrument from table "T". The first failed check shows a message through
' FunPriDisplayMessage and returns False at once; if every row passes, the edits are committed and
' True is returned. FunPriValidVol is the shared numeric, non-negative test that every sample and
' reagent volume column runs first.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

#Region "Global Variables"
#End Region

#Region "Function To Validate Test related Parameter In XML"
    'Objective:(1)Validate The Volume Related Paramters      
    'Parameters:   
    '              dtXMLData   -> Dataset
    'Return Value:
    '              Boolean  - True Or False
    Private Function FunPriFrmValidateXMLVol(ByRef dtXMLData As DataSet, ByRef BytLocTestRgtCnt As Byte) As Boolean
        Dim BlnLocFlgReturn As Boolean = False  'Varaible For Checking weather all the parameter of TEST SETTING are proper
        ' ProperData holds False, so assigning it records a failure, and Not ProperData records
        ' success.
        Const ProperData As Boolean = False
        Try
            Dim intLocRowCounter As Byte = 0
            Dim intLocColCounter As Byte = 0
            Dim strLocDataValue As String = ""
            Dim strLocColName As String = ""
            ' These accumulators are declared outside the row loop and are not reset per row, so a
            ' column absent from a later row keeps the previous row's value in the cross-checks.
            Dim DouLocSmplVolNormal As Double = 0.0
            Dim DouLocSmplVolIncre As Double = 0.0
            Dim DouLocSmplVolDecre As Double = 0.0
            Dim DouLocDiluRatioNormal As Double = 0.0
            Dim DouLocDiluRatioIncre As Double = 0.0
            Dim DouLocDiluRatioDecre As Double = 0.0
            Dim DouLocSmplVolStandard As Double = 0.0
            ' Collects every SampleTypeCode seen across all rows as quoted text, for example
            ' "'1''3'", so a repeat in any later row is rejected.
            Dim StrLocSampleTypeCode As String = ""
            Dim BlnLocAutorerunVlue As Boolean = False

            ' Reassigned before each sample volume range test, because the allowed maximum depends
            ' on that volume's own diluent ratio.
            Dim SampleVolumeMax As Byte

            Dim strMessage As String   'Declaring a variable (strMessage) of type string
            strMessage = "Upload Test is Terminated."
            Dim strValidityMsgTop As String   'Declaring a variable (strValidityMessage) of type string
            strValidityMsgTop = strMessage & "Invalid Data - "
            ' Every error message is this prefix plus a column or check name, e.g. "<test> :
            ' Upload Test is Terminated.Invalid Data - SampleVolumeNormal".
            strValidityMsgTop = Me.strCurrUpldTest & " : " & strValidityMsgTop

            'Loop For Validating From Starting Row ie. From 0
            For intLocRowCounter = 0 To dtXMLData.Tables(1).Rows.Count - 1
                ' Column pass: only the column names in the Select are acted on, and any other
                ' column is ignored.
                For intLocColCounter = 0 To dtXMLData.Tables(1).Columns.Count - 1
                    ' A DBNull cell becomes an empty string here. Val of that gives 0, and
                    ' IsNumeric gives False, which is how the checks below treat blank cells.
                    strLocDataValue = dtXMLData.Tables(1).Rows(intLocRowCounter).Item(intLocColCounter).ToString.Trim
                    strLocColName = dtXMLData.Tables(1).Columns(intLocColCounter).ColumnName.Trim
                    Select Case strLocColName
                        Case "TestCode"
                            ' Rejects zero, negative or non-numeric codes (Val gives 0 for text),
                            ' and any code whose text differs from the header row's TestCode.
                            If (Val(strLocDataValue) <= 0 Or strLocDataValue.Trim <> dtXMLData.Tables(0).Rows(0).Item("TestCode")) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If
                        Case "SampleTypeCode"
                            'Validating SAMPLE TYPE
                            If (Val(strLocDataValue) < 0 Or Val(strLocDataValue) > 6 Or Not IsNumeric(strLocDataValue)) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            ElseIf StrLocSampleTypeCode <> "" Then
                                ' The quotes stop partial matches: with "'11'" already stored, the
                                ' value 1 searches for "'1'" and is not taken as a duplicate.
                                If StrLocSampleTypeCode.Contains("'" & strLocDataValue & "'") Then
                                    FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                    BlnLocFlgReturn = ProperData
                                    Exit Function
                                End If
                            End If
                            ' Appended only after both checks pass, including for the first row,
                            ' when the list is still empty.
                            StrLocSampleTypeCode += "'" & strLocDataValue & "'"

                        Case "SampleVolumeIncre"
                            'Validating SampleVolumeIncre 
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If
                            ' A nonzero increase volume must be written exactly as Format gives it
                            ' with one decimal in the current culture: "2.5" passes, while "2"
                            ' (formats to "2.0") and "2.50" fail. Zero is allowed, so this volume
                            ' is optional.
                            If (Val(strLocDataValue) <> 0) AndAlso strLocDataValue <> Format(Val(strLocDataValue), ".0") Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If
                            DouLocSmplVolIncre = Val(strLocDataValue)

                        Case "SampleVolumeNormal"
                            'Validating SampleVolumeNormal
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            ElseIf (Val(strLocDataValue) = 0) Or (strLocDataValue <> Format(Val(strLocDataValue), ".0")) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If
                            DouLocSmplVolNormal = Val(strLocDataValue)

                        Case "SampleVolumeDecre"
                            'Validating SampleVolumeDecre
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            ElseIf (Val(strLocDataValue) <> 0) AndAlso (strLocDataValue <> Format(Val(strLocDataValue), ".0")) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If
                            DouLocSmplVolDecre = Val(strLocDataValue)

                        Case "StandardVolume"
                            'Validating StandardVolume
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function

                            ElseIf (((Val(strLocDataValue) = 0) Or (strLocDataValue <> Format(Val(strLocDataValue), ".0")))) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If
                            DouLocSmplVolStandard = Val(strLocDataValue)

                        Case "Reagent1Volume"
                            'Validating Reagent1Volume
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                                ''Checking For Proper Test Setting of Reagent 1 volume
                            ElseIf (dtXMLData.Tables("T").Rows(0).Item("InstrumentID") = EnuInstrumentId.XL1000) Then
                                ' The condition is negated, so the value passes when it is not
                                ' zero and lies inside IntPubR1MinValue to IntPubR1MaxValue.
                                If Not (Val(strLocDataValue) = 0 Or _
                                    (Val(strLocDataValue) < ObjPubStructSysParameter.IntPubR1MinValue Or Val(strLocDataValue) > ObjPubStructSysParameter.IntPubR1MaxValue)) Then
                                    Continue For
                                Else
                                    FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                    BlnLocFlgReturn = ProperData
                                    Exit Function
                                End If

                            ElseIf (Val(strLocDataValue) = 0 Or _
                                  (Val(strLocDataValue) < ObjPubStructSysParameter.IntPubR1MinValue Or _
                                  (Val(strLocDataValue) > ObjPubStructSysParameter.IntPubR1MaxValue Or strLocDataValue <> Format(Val(strLocDataValue), "0")))) Then
                                ' Other instruments also need a whole number written without
                                ' padding: "150" passes, while "150.5" and "0150" fail the
                                ' Format(...,"0") comparison.
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            End If

                        Case "Reagent2Volume"
                            'Validating Reagent2Volume
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                                ''Checking For Proper Test Setting of Reagent 2 volume
                            ElseIf (dtXMLData.Tables("T").Rows(0).Item("InstrumentID") = EnuInstrumentId.XL1000) Then
                                ' With fewer than two reagents, R2 is not range-checked at all,
                                ' and any numeric, non-negative value is kept.
                                If BytLocTestRgtCnt >= 2 Then
                                    If Not (Val(strLocDataValue) = 0 Or _
                                       (Val(strLocDataValue) < ObjPubStructSysParameter.IntPubR2MinValue Or _
                                       (Val(strLocDataValue) > ObjPubStructSysParameter.IntPubR2MaxValue))) Then
                                        Continue For
                                    Else
                                        FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                        BlnLocFlgReturn = ProperData
                                        Exit Function
                                    End If
                                End If

                            ElseIf (BytLocTestRgtCnt >= 2) Then
                                ' Same whole-number and R2 range rule as for R1 on other
                                ' instruments, applied only when the test uses two or more
                                ' reagents.
                                If (Val(strLocDataValue) = 0 Or _
                                      (Val(strLocDataValue) < ObjPubStructSysParameter.IntPubR2MinValue Or _
                                      (Val(strLocDataValue) > ObjPubStructSysParameter.IntPubR2MaxValue Or strLocDataValue <> Format(Val(strLocDataValue), "0")))) Then
                                    FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                    BlnLocFlgReturn = ProperData
                                    Exit Function
                                End If
                            End If

                        Case "Reagent3Volume"
                            'Validating Reagent3Volume
                            If Not FunPriValidVol(strLocDataValue) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function

                                ''Checking For Proper Test Setting of Reagent 3 volume
                            ElseIf (dtXMLData.Tables("T").Rows(0).Item("InstrumentID") = EnuInstrumentId.XL1000) Then

                                ' R3 is checked only when the reagent count is exactly 3. A count
                                ' of 2 or 4 skips it.
                                If BytLocTestRgtCnt <> 3 Then
                                    Continue For
                                Else
                                    If Not (Val(strLocDataValue) = 0 Or _
                                       (Val(strLocDataValue) < ObjPubStructSysParameter.IntPubR3MinValue Or _
                                       (Val(strLocDataValue) > ObjPubStructSysParameter.IntPubR3MaxValue))) Then
                                        Continue For
                                    Else
                                        FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                        BlnLocFlgReturn = ProperData
                                        Exit Function
                                    End If
                                End If

                                ''Checking For Proper Test Setting
                            ElseIf (BytLocTestRgtCnt = 3) Then
                                ' For other instruments, a three-reagent test needs a whole-number
                                ' R3 within the R3 limits.
                                If (Val(strLocDataValue) = 0 Or _
                                      (Val(strLocDataValue) < ObjPubStructSysParameter.IntPubR3MinValue Or _
                                      (Val(strLocDataValue) > ObjPubStructSysParameter.IntPubR3MaxValue Or strLocDataValue <> Format(Val(strLocDataValue), "0")))) Then
                                    FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                    BlnLocFlgReturn = ProperData
                                    Exit Function
                                End If
                            End If

                        Case "Reagent4Volume"
                            ''Reagent4 will be always null because it is  used only for Calibration Webpage purpose
                            dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent4Volume") = 0

                        ' Any of the three ratio columns must be numeric and between 0 and 150.
                        Case "DiluentRatioNormal", "DiluentRatioIncre", "DiluentRatioDecre"
                            'Validating Validating Diluent Ratio
                            'Checking for the Upper Limit of Diluent Radio Volume
                            If (Val(strLocDataValue) < 0 Or Val(strLocDataValue) > 150 Or Not IsNumeric(strLocDataValue)) Then
                                FunPriDisplayMessage(strValidityMsgTop & strLocColName, ERROR_MESSAGE)
                                BlnLocFlgReturn = ProperData
                                Exit Function
                            Else
                                ' On success, all three ratios are read straight from the row
                                ' items, including the ones not yet validated. The last visit
                                ' therefore leaves the accumulators holding the row's raw values.
                                DouLocDiluRatioNormal = dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioNormal")
                                DouLocDiluRatioIncre = dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioIncre")
                                DouLocDiluRatioDecre = dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioDecre")
                            End If
                            Continue For
                        Case "DiluentRatioStandard"
                            dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioStandard") = 0

                        ' The pre-sampling and pre-diluent columns pass through without any check
                        ' or change.
                        Case "PreSamplingNormal"
                            Continue For

                        Case "PreSamplingIncre"
                            Continue For

                        Case "PreSamplingDecre"
                            Continue For

                        Case "PreStandardNormal"
                            Continue For

                        Case "PreDiluentVolumeNormal"
                            Continue For

                        Case "PreDiluentVolumeIncre"
                            Continue For

                        Case "PreDiluentVolumeDecre"
                            Continue For

                        Case "PreDiluentVolumeStandard"
                            Continue For


                        ' An invalid stirrer speed does not fail the upload; it is replaced with
                        ' 1. For example, "5" and a blank cell both become 1.
                        Case "R1StirrerSpeed"
                            If (Val(strLocDataValue) < 1 Or Val(strLocDataValue) > 3 Or Not IsNumeric(strLocDataValue)) Then
                                dtXMLData.Tables(1).Rows(intLocRowCounter).Item("R1StirrerSpeed") = 1
                            End If
                            Continue For
                        Case "R2StirrerSpeed"
                            If (Val(strLocDataValue) < 1 Or Val(strLocDataValue) > 3 Or Not IsNumeric(strLocDataValue)) Then
                                dtXMLData.Tables(1).Rows(intLocRowCounter).Item("R2StirrerSpeed") = 1
                            End If
                            Continue For
                        Case "R3StirrerSpeed"
                            If (Val(strLocDataValue) < 1 Or Val(strLocDataValue) > 3 Or Not IsNumeric(strLocDataValue)) Then
                                dtXMLData.Tables(1).Rows(intLocRowCounter).Item("R3StirrerSpeed") = 1
                            End If
                            Continue For
                        Case "R4StirrerSpeed"
                            If (Val(strLocDataValue) < 1 Or Val(strLocDataValue) > 3 Or Not IsNumeric(strLocDataValue)) Then
                                dtXMLData.Tables(1).Rows(intLocRowCounter).Item("R4StirrerSpeed") = 1
                            End If
                            Continue For

                        ' Only the text "true", in any letter case, stores 1; every other value,
                        ' including "1", stores 0.
                        Case "DilForCalib"
                            dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DilForCalib") = 0
                            If UCase(strLocDataValue) = "TRUE" Then
                                dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DilForCalib") = 1
                            End If
                            Continue For

                    End Select
                Next

                ' When AutoRerun is on, the increase and decrease volumes below are range-checked
                ' even if they are zero.
                BlnLocAutorerunVlue = dtXMLData.Tables(0).Rows(0).Item("AutoRerun")

                ' Reached with a zero normal volume only if this row set no SampleVolumeNormal,
                ' because that column's own check rejects zero.
                If DouLocSmplVolNormal = 0 And DouLocDiluRatioNormal <= 1 Then
                    FunPriDisplayMessage(strValidityMsgTop & "SampleVolumeNormal", ERROR_MESSAGE)
                    BlnLocFlgReturn = ProperData
                    Exit Function
                End If

                'Validating Normal Sample Volume vs Diluent Ratio                
                If ((DouLocSmplVolNormal <> 0) And (DouLocSmplVolIncre <> 0)) Then
                    If ((DouLocDiluRatioNormal = DouLocDiluRatioIncre)) Then

                        If (DouLocSmplVolNormal > DouLocSmplVolIncre) Then
                            FunPriDisplayMessage(strValidityMsgTop & "SampleVolumeIncrease", ERROR_MESSAGE)
                            BlnLocFlgReturn = ProperData
                            Exit Function
                        End If
                    End If
                End If

                'Validating Normal Sample Volume vs Diluent Ratio                
                If ((DouLocSmplVolNormal <> 0) And (DouLocSmplVolDecre <> 0)) Then
                    If ((DouLocDiluRatioNormal = DouLocDiluRatioDecre)) Then

                        If (DouLocSmplVolNormal < DouLocSmplVolDecre) Then
                            FunPriDisplayMessage(strValidityMsgTop & "SampleVolumeDecrease", ERROR_MESSAGE)
                            BlnLocFlgReturn = ProperData
                            Exit Function
                        End If
                    End If
                End If

                'Validating SampleVolumeMin 

                SampleVolumeMax = CommonMod.ObjPubStructSysParameter.IntPubSampleVolMax

                ' A ratio above 1 switches the ceiling to IntPubSampleVolMaxDil. A ratio of 0 or 1
                ' keeps IntPubSampleVolMax.
                If DouLocDiluRatioNormal > 1 Then
                    SampleVolumeMax = CommonMod.ObjPubStructSysParameter.IntPubSampleVolMaxDil
                End If

                ' Fails on any of three tests: below the minimum, above the ceiling, or a tenths
                ' digit that is not a multiple of Val of StrAspirationVolume from its third
                ' character on. For 2.5, Format "00.0" gives "02.5", and the digit taken after the
                ' point is 5.
                If (Val(DouLocSmplVolNormal) < CommonMod.ObjPubStructSysParameter.IntPubSampleVolMin) Or (Val(DouLocSmplVolNormal) > SampleVolumeMax) Or (Val(Mid(Format(Val(DouLocSmplVolNormal), "00.0"), InStr(Format(Val(DouLocSmplVolNormal), "00.0"), ".") + 1)) Mod Val(Mid(CommonMod.ObjPubStructSysParameter.StrAspirationVolume, 3)) <> 0) Then
                    FunPriDisplayMessage(strValidityMsgTop & "DilRatioNormal", ERROR_MESSAGE)
                    BlnLocFlgReturn = ProperData
                    Exit Function
                End If

                'Validate SampleVolumeIncrease
                If DouLocSmplVolIncre > 0 Or BlnLocAutorerunVlue Then

                    SampleVolumeMax = CommonMod.ObjPubStructSysParameter.IntPubSampleVolMax

                    If DouLocDiluRatioIncre > 1 Then
                        SampleVolumeMax = CommonMod.ObjPubStructSysParameter.IntPubSampleVolMaxDil
                    End If

                    If (Val(DouLocSmplVolIncre) < CommonMod.ObjPubStructSysParameter.IntPubSampleVolMin) Or (Val(DouLocSmplVolIncre) > SampleVolumeMax) Or (Val(Mid(Format(Val(DouLocSmplVolIncre), "00.0"), InStr(Format(Val(DouLocSmplVolIncre), "00.0"), ".") + 1)) Mod Val(Mid(CommonMod.ObjPubStructSysParameter.StrAspirationVolume, 3)) <> 0) Then
                        FunPriDisplayMessage(strValidityMsgTop & "DilRatioIncrease", ERROR_MESSAGE)
                        BlnLocFlgReturn = ProperData
                        Exit Function
                    End If
                End If

                'Validate SampleVolumeDecrease
                If DouLocSmplVolDecre > 0 Or BlnLocAutorerunVlue Then

                    ' The ceiling is reset here, because the value left from the normal check may
                    ' be the diluted one.
                    SampleVolumeMax = CommonMod.ObjPubStructSysParameter.IntPubSampleVolMax

                    If DouLocDiluRatioDecre > 1 Then
                        SampleVolumeMax = CommonMod.ObjPubStructSysParameter.IntPubSampleVolMaxDil
                    End If

                    ' Same three tests as the normal volume, using the decrease ratio to choose
                    ' the ceiling.
                    If (Val(DouLocSmplVolDecre) < CommonMod.ObjPubStructSysParameter.IntPubSampleVolMin) Or (Val(DouLocSmplVolDecre) > SampleVolumeMax) Or (Val(Mid(Format(Val(DouLocSmplVolDecre), "00.0"), InStr(Format(Val(DouLocSmplVolDecre), "00.0"), ".") + 1)) Mod Val(Mid(CommonMod.ObjPubStructSysParameter.StrAspirationVolume, 3)) <> 0) Then
                        FunPriDisplayMessage(strValidityMsgTop & "DilRatioDecrease", ERROR_MESSAGE)
                        BlnLocFlgReturn = ProperData
                        Exit Function
                    End If
                End If

                'Validate SampleVolumeStandard
                If DouLocSmplVolStandard > 0 Then
                    ' Runs only for a positive standard volume, and always uses the undiluted
                    ' ceiling.
                    If (Val(DouLocSmplVolStandard) < CommonMod.ObjPubStructSysParameter.IntPubSampleVolMin) Or (Val(DouLocSmplVolStandard) > CommonMod.ObjPubStructSysParameter.IntPubSampleVolMax) Or (Val(Mid(Format(Val(DouLocSmplVolStandard), "00.0"), InStr(Format(Val(DouLocSmplVolStandard), "00.0"), ".") + 1)) Mod Val(Mid(CommonMod.ObjPubStructSysParameter.StrAspirationVolume, 3)) <> 0) Then
                        FunPriDisplayMessage(strValidityMsgTop & "DilRatioStandard", ERROR_MESSAGE)
                        BlnLocFlgReturn = ProperData
                        Exit Function
                    End If
                End If

                'Validating Total Reaction Volume                
                Dim locIntDispensingCycle As Byte
                locIntDispensingCycle = IIf(ObjPubStructSysParameter.IntPubInstrumentId = EnuInstrumentId.XL1000, 19, ObjPubStructSysParameter.IntPubR2DispensingCycle)
                Dim locDouReacVolme As Double = 0.0
                ' The total is the normal sample volume plus the reagent volumes for the reagent
                ' count. A count outside 1 to 4 leaves it at 0, which then fails the minimum test
                ' unless that minimum is 0 or below.
                Select Case BytLocTestRgtCnt
                    Case 1
                        locDouReacVolme = DouLocSmplVolNormal + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent1Volume")
                    Case 2
                        ' Unlike the column checks, the instrument here comes from the system
                        ' parameters, not from table "T".
                        If ObjPubStructSysParameter.IntPubInstrumentId = EnuInstrumentId.XL640 Then
                            locDouReacVolme = DouLocSmplVolNormal + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent1Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent2Volume")
                        Else
                            ' For two-reagent tests with MethodCode 2 or 4 and M1End before the
                            ' cycle, R2 is left out. On XL1000, M1End 15 is below 19, so only
                            ' sample plus R1 counts.
                            If ((dtXMLData.Tables(0).Rows(0).Item("MethodCode") = 2 Or dtXMLData.Tables(0).Rows(0).Item("MethodCode") = 4) And dtXMLData.Tables(0).Rows(0).Item("M1End") < locIntDispensingCycle) Then
                                locDouReacVolme = DouLocSmplVolNormal + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent1Volume")
                            Else
                                locDouReacVolme = DouLocSmplVolNormal + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent1Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent2Volume")
                            End If
                        End If
                    Case 3
                        locDouReacVolme = DouLocSmplVolNormal + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent1Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent2Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent3Volume")
                    Case 4
                        locDouReacVolme = DouLocSmplVolNormal + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent1Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent2Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent3Volume") + dtXMLData.Tables(1).Rows(intLocRowCounter).Item("Reagent4Volume")
                End Select

                ' The total must lie within the reaction volume limits inclusive, or the upload is
                ' rejected.
                If locDouReacVolme < ObjPubStructSysParameter.IntPubReactionVolMin Or locDouReacVolme > ObjPubStructSysParameter.IntPubReactionVolMax Then
                    FunPriDisplayMessage(strValidityMsgTop & "Total Reaction Volume", ERROR_MESSAGE)
                    BlnLocFlgReturn = ProperData
                    Exit Function
                End If

                'Updating Dataset Diluent_Ratio When Sample is not 0
                If DouLocSmplVolNormal > 0 And DouLocDiluRatioNormal = 0 Then
                    dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioNormal") = 1
                End If

                If DouLocSmplVolIncre > 0 And DouLocDiluRatioIncre = 0 Then
                    dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioIncre") = 1
                End If

                If DouLocSmplVolDecre > 0 And DouLocDiluRatioDecre = 0 Then
                    dtXMLData.Tables(1).Rows(intLocRowCounter).Item("DiluentRatioDecre") = 1
                End If

            Next

            ' Commits every in-place edit (stirrer defaults, forced zeros, default ratios), so the
            ' DataSet no longer reports them as pending changes.
            dtXMLData.Tables(1).AcceptChanges()
            dtXMLData.AcceptChanges()
            ' Reached only when every row has passed every check.
            BlnLocFlgReturn = Not ProperData

            DouLocSmplVolNormal = 0
            DouLocSmplVolIncre = 0
            DouLocSmplVolDecre = 0
            DouLocDiluRatioNormal = 0
            DouLocDiluRatioIncre = 0
            DouLocDiluRatioDecre = 0
            DouLocSmplVolStandard = 0
            StrLocSampleTypeCode = Nothing
            BlnLocAutorerunVlue = Nothing ' Boolean variable for the Autorerun Datavalue 

            strLocColName = Nothing
            strValidityMsgTop = Nothing
            strLocDataValue = Nothing
        Catch ex As Exception
            ' Any exception, such as a failed conversion of a row item, is logged and turns into a
            ' False return, without the validation message shown by the other failures.
            Call ErrorLog(ex, "FunPriFrmValidateXMLVol", False)
            BlnLocFlgReturn = ProperData
        End Try

        Return BlnLocFlgReturn
    End Function

    'A volume is numeric and not negative
    Private Function FunPriValidVol(ByVal StrLocVolume As String) As Boolean
        ' AndAlso runs Val only on numeric text. For example, "-1", "" and "abc" return False,
        ' while "0" and "2.5" return True.
        Return IsNumeric(StrLocVolume) AndAlso Val(StrLocVolume) >= 0
    End Function
#End Region

End Class
