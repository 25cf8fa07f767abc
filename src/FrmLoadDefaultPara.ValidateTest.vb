' Validates and repairs the single test-parameter row of an uploaded data set, then stores the
' test in three upload stages. FunPriFrmValidateXML reads each column of row 0 of table 0 and
' dispatches on the column name. A few fields reject the whole test with a message and False; most
' others are clamped or forced to defaults in place. After the loop it commits the repairs, then
' checks the measurement point windows against the method code and IntPriR2DispensingCycle, and
' hands the reagent count back through a ByRef argument. FunPriUploadData runs the details, volume
' and reference-range stages in that order, stops at the first failure, and reports progress in
' lblStatus.
Option Strict Off
Option Explicit On

Partial Public Class FrmLoadDefaultPara
    Inherits System.Windows.Forms.Form

#Region "Constants .. "
    ''' <summary>
    ''' Lower bound for TechnicalMin and TechnicalMax; a value below it, or above
    ''' CONST_NORMAL_LIMIT, is reset to 0 instead of rejected.
    ''' </summary>
    Private Const CONST_MIN_TECH_LIMIT As Double = -99999.99
#End Region

#Region "Global Variables... "

    ''' <summary>
    ''' Read after the column loop: when more than one reagent is used, M2Start must be greater than
    ''' this cycle number or the test is rejected. Nothing in this file assigns it.
    ''' </summary>
    Dim IntPriR2DispensingCycle As Integer

    ''' <summary>
    ''' Shows which upload stage finished; FunPriUploadData overwrites it after each successful
    ''' stage.
    ''' </summary>
    Friend WithEvents lblStatus As System.Windows.Forms.Label

#End Region

#Region "Form Sub-Routines & Functions .. "

    '*****************************************************************
    '  Module Name: FrmValidateXML
    '  Inputs     :ByRef dtXMLData As DataSet, ByRef BytLocTestRgtCnt As Byte   
    '  Return     : Boolean
    '*****************************************************************
    Private Function FunPriFrmValidateXML(ByRef dtXMLData As DataSet, ByRef BytLocTestRgtCnt As Byte) As Boolean
        ' Returns True only when every reject check passes and no exception occurs. All repairs
        ' are written back into dtXMLData, so the caller keeps the corrected row even when False
        ' is returned.
        Dim ByteLocColCnt As Byte = 0
        ' Stays 0 throughout, so every row-indexed read and write below targets the same row 0
        ' that the loop reads its values from.
        Dim BytLocTestParaPosn As Byte = 0
        Dim strLocXMLFieldValue As String = ""
        ' Each reject appends the offending field name directly after this text, and the line
        ' below puts the current upload test name from strCurrUpldTest in front of it.
        Dim strLocErrMsg As String = " UPLOAD TEST Invalid data /data missing for field"
        Dim strLocFieldName As String = ""

        ' The four point values are filled only in the "M1Start" case. If the table has no M1Start
        ' column they stay 0, and the calibration check after the loop rejects the test.
        Dim IntMeasureEndPoint As Integer
        Dim IntMeasureStartPoint As Integer
        Dim IntCalibStartPoint As Integer
        Dim IntCalibEndPoint As Integer
        Dim BytLocMethodCode As Byte

        Dim BytLocCurveCode As Byte

        ' Setting the default result first means the Catch path returns False without assigning it
        ' again.
        FunPriFrmValidateXML = False

        strLocErrMsg = strCurrUpldTest & " : " & strLocErrMsg

        Try

            ' Values are read as trimmed text, so numeric checks below use Val and IsNumeric on
            ' strings. Column order matters: cases that read another column (TestHostName,
            ' Wavelength2, TechnicalMax, OnlineCalib) see it repaired only if that column came
            ' earlier in the table.
            For ByteLocColCnt = 0 To dtXMLData.Tables(0).Columns.Count - 1
                strLocXMLFieldValue = dtXMLData.Tables(0).Rows(0).Item(ByteLocColCnt).ToString.Trim
                strLocFieldName = dtXMLData.Tables(0).Columns(ByteLocColCnt).ColumnName.Trim
                Select Case strLocFieldName
                    ' TestCode is accepted as it is, with no check and no write-back.
                    Case "TestCode"
                    Case "TestName"
                        ' TestName is the one name that rejects instead of repairing. It must be
                        ' non-empty, at most 5 characters, not "SI", and must pass FunPriStrValidUpload.
                        If strLocXMLFieldValue = "" Or strLocXMLFieldValue.Length > 5 Or strLocXMLFieldValue = "SI" Or Not FunPriStrValidUpload(strLocXMLFieldValue) Then
                            FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                            Return False
                        End If
                    Case "TestReportName"
                        ' An over-long report name is cut to 50 characters rather than rejected.
                        If strLocXMLFieldValue.Length > 50 Then
                            strLocXMLFieldValue = strLocXMLFieldValue.Substring(0, 50)
                            dtXMLData.Tables(0).Rows(0).Item("TestReportName") = strLocXMLFieldValue
                        End If
                    Case "TestHostName"
                        ' An empty or invalid host name is replaced by TestName. That fallback is
                        ' only used if TestName itself passes FunPriStrValidUpload. The result is cut to
                        ' 5 characters.
                        If (strLocXMLFieldValue = "" Or Not FunPriStrValidUpload(strLocXMLFieldValue)) Then
                            If Not FunPriStrValidUpload(dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TestName")) Then
                                FunPriDisplayMessage(strLocErrMsg & "TestName", RMessageIcon.Information)
                                Return False
                            Else
                                strLocXMLFieldValue = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TestName").ToString()
                            End If
                        End If

                        If strLocXMLFieldValue.Length > 5 Then
                            strLocXMLFieldValue = strLocXMLFieldValue.Substring(0, 5)
                        End If

                        dtXMLData.Tables(0).Rows(0).Item("TestHostName") = strLocXMLFieldValue
                    Case "UnitName"
                        ' UnitName is cut to 20 characters and always written back, so a trimmed
                        ' value replaces the raw one.
                        If strLocXMLFieldValue.Length > 20 Then
                            strLocXMLFieldValue = strLocXMLFieldValue.Substring(0, 20)
                        End If
                        dtXMLData.Tables(0).Rows(0).Item("UnitName") = strLocXMLFieldValue
                    Case "TestType"
                        ' TestType is forced to 0 whatever the upload holds.
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TestType") = 0

                    Case "ReagentsUsed"
                        ' After the numeric check, the raw row value is converted implicitly to
                        ' Byte. For example, "300" passes IsNumeric but overflows the Byte, which
                        ' ends in the Catch path with the generic termination message.
                        If IsNumeric(strLocXMLFieldValue) = False Then
                            FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                            Return False


                        Else
                            BytLocTestRgtCnt = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ReagentsUsed")
                        End If

                        ' The count must lie between 1 and the system's reagent type count. With
                        ' IntPubRgtTypes = 2, an input of "3" is rejected. An accepted count is
                        ' stored back as text.
                        If Not (BytLocTestRgtCnt >= 1 And BytLocTestRgtCnt <= ObjPubStructSysParameter.IntPubRgtTypes) Then
                            FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                            Return False

                        Else
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ReagentsUsed") = CStr(BytLocTestRgtCnt)
                        End If

                    Case "SampleVolumeType"
                        ' SampleVolumeType is forced to "N" regardless of input.
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("SampleVolumeType") = "N"

                    Case "CurveCode"
                        ' The code is kept only if a valid curve with that code exists in
                        ' TblCalibCurves. Val turns non-numeric text into 0, and any lookup result
                        ' that reads as 0 falls back to curve 1. For example, "7" with no valid
                        ' curve 7 becomes "1".
                        BytLocCurveCode = Val(ClsDB_OFFLINE.FunPubGetSingleField(" SELECT ISNull(CurveCode,0) from TblCalibCurves where curvevalid = 1 and curvecode = " & Val(strLocXMLFieldValue)))
                        BytLocCurveCode = IIf(BytLocCurveCode = 0, CByte(1), BytLocCurveCode)
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CurveCode") = CStr(BytLocCurveCode)

                    Case "TestReplicates"
                        ' Val of non-numeric text is 0, so "abc" and "31" both become 1, while
                        ' "15" is kept as it is.
                        If Not (Val(strLocXMLFieldValue) >= 1 AndAlso Val(strLocXMLFieldValue) <= 30) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TestReplicates") = 1
                        End If

                    Case "ControlReplicates"
                        If Not (Val(strLocXMLFieldValue) >= 1 AndAlso Val(strLocXMLFieldValue) <= 30) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ControlReplicates") = 1
                        End If

                    Case "StdReplicates"
                        ' Standard replicates allow only 1 to 3; anything else becomes 1.
                        If Not (Val(strLocXMLFieldValue) >= 1 AndAlso Val(strLocXMLFieldValue) <= 3) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("StdReplicates") = 1
                        End If

                    Case "M1Start"
                        ' All four point columns are read here at once, straight from the row,
                        ' with implicit Integer conversion. A missing column, DBNull or
                        ' non-numeric value throws and ends in the Catch path.
                        IntMeasureStartPoint = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M1Start")
                        IntMeasureEndPoint = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M1End")

                        IntCalibStartPoint = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M2Start")
                        IntCalibEndPoint = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M2End")
                    Case "FlexM2Start", "FlexM2End"

                        ' This block runs once for each of the two Flex columns, so a bad value in
                        ' either clears both. Instrument 4 keeps 0 or 1; every other instrument
                        ' always clears both.
                        Select Case ObjPubStructSysParameter.IntPubInstrumentId
                            Case 4
                                If Not (Val(strLocXMLFieldValue) = 0 Or Val(strLocXMLFieldValue) = 1) Or Not IsNumeric(strLocXMLFieldValue) Then
                                    dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("FlexM2Start") = 0
                                    dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("FlexM2End") = 0
                                End If
                            Case Else

                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("FlexM2Start") = 0
                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("FlexM2End") = 0
                        End Select

                    Case "Wavelength1"
                        ' Wavelength1 is mandatory: "0", non-numeric text, or a value not listed
                        ' in TblWavelengths rejects the test.
                        If strLocXMLFieldValue = "0" Or Not IsNumeric(strLocXMLFieldValue) Then
                            FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                            Return False
                        ElseIf Val(ClsDB_OFFLINE.FunPubGetSingleField(" SELECT ISNULL(Wavelength,0) FROM TblWavelengths WHERE Wavelength = " & Val(strLocXMLFieldValue))) = 0 Then
                            FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                            Return False

                        End If

                    Case "Wavelength2"

                        ' Wavelength2 is optional. Non-numeric text, or text equal to Wavelength1,
                        ' becomes "0". For example, with Wavelength1 "340", an input of "340" is
                        ' stored as "0". Only a non-zero value is looked up.
                        If Not IsNumeric(strLocXMLFieldValue) Then
                            strLocXMLFieldValue = "0"
                        End If
                        If strLocXMLFieldValue <> "0" Then
                            If strLocXMLFieldValue = dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("Wavelength1").ToString.Trim Then
                                strLocXMLFieldValue = "0"
                            End If
                        End If

                        If Val(strLocXMLFieldValue) <> 0 Then
                            If Val(ClsDB_OFFLINE.FunPubGetSingleField(" SELECT ISNULL(Wavelength,0) FROM dbo.TblWavelengths WHERE Wavelength =" & Val(strLocXMLFieldValue))) = 0 Then
                                FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                                Return False

                            End If
                        End If
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("Wavelength2") = strLocXMLFieldValue
                    Case "MethodCode"
                        ' The text must equal its own integer formatting. "2" passes; "2.0" and
                        ' "02" format to "2" and are rejected. "0" formats to an empty string
                        ' under "#" and is rejected too.
                        If strLocXMLFieldValue <> Format(Val(strLocXMLFieldValue), "#") Then
                            FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                            Return False
                        Else
                            BytLocMethodCode = strLocXMLFieldValue
                            ' Only methods 1 to 4 are accepted. The method-specific point checks
                            ' after the loop depend on this value.
                            If BytLocMethodCode < 1 OrElse BytLocMethodCode > 4 Then
                                FunPriDisplayMessage(strLocErrMsg & strLocFieldName, RMessageIcon.Information)
                                Return False
                            Else
                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("MethodCode") = CStr(BytLocMethodCode)
                            End If
                        End If

                    Case "ProzoneValue"
                        ' Prozone values outside 0 to 100, or non-numeric, become 0.
                        If Val(strLocXMLFieldValue) < 0 Or Val(strLocXMLFieldValue) > 100 Or Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ProzoneValue") = 0
                        End If

                    Case "AbsPerMinute"
                        ' AbsPerMinute and ReactionAbsLimit share the symmetric range -2.5 to 2.5;
                        ' a value outside it becomes 0.
                        If Val(strLocXMLFieldValue) < -2.5 OrElse Val(strLocXMLFieldValue) > 2.5 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("AbsPerMinute") = 0
                        End If

                    Case "ReactionAbsLimit"
                        If Val(strLocXMLFieldValue) < -2.5 OrElse Val(strLocXMLFieldValue) > 2.5 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ReactionAbsLimit") = 0
                        End If

                    Case "ControlInterval"

                        ' A control interval outside 0 to 1000 becomes 0.
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 1000 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ControlInterval") = 0
                        End If
                    Case "DecimalPlaces"
                        ' Decimal places outside 0 to 5 become 0.
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 5 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("DecimalPlaces") = 0
                        End If

                    Case "TechnicalMin"
                        ' The bounds come from the two limit constants; a failing value is reset
                        ' to 0 rather than clamped to the nearest bound.
                        If Val(strLocXMLFieldValue) < CONST_MIN_TECH_LIMIT OrElse Val(strLocXMLFieldValue) > CONST_NORMAL_LIMIT OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TechnicalMin") = 0
                        End If
                    Case "TechnicalMax"
                        If Val(strLocXMLFieldValue) < CONST_MIN_TECH_LIMIT OrElse Val(strLocXMLFieldValue) > CONST_NORMAL_LIMIT OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TechnicalMax") = 0

                        End If

                        ' This compares the row values after the range repair. For example, min 50
                        ' and max 10 are both reset to 0, so an inverted pair never survives.
                        If Val(dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TechnicalMax")) < Val(dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TechnicalMin")) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TechnicalMax") = 0
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TechnicalMin") = 0
                        End If

                    Case "CoefficientB"
                        ' CoefficientB is limited to -9999.99 to 9999.99, or else becomes 0.
                        If Val(strLocXMLFieldValue) < -9999.99 OrElse Val(strLocXMLFieldValue) > 9999.99 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CoefficientB") = 0
                        End If
                    Case "LinearityLimit"
                        ' LinearityLimit is limited to 0 to 30, or else becomes 0.
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 30 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("LinearityLimit") = 0
                        End If
                    Case "CoefficientA"
                        ' This range is asymmetric and excludes zero, and the fallback is 1, not
                        ' 0. Non-numeric text reads as 0 through Val and so also becomes 1.
                        If Val(strLocXMLFieldValue) < -999.9 OrElse Val(strLocXMLFieldValue) > 9999.9 OrElse Val(strLocXMLFieldValue) = 0 Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CoefficientA") = 1
                        End If

                    Case "DisplaySequence"
                        ' DisplaySequence, ControlValid, OpenChannelTest and TestValid are all
                        ' forced to 1 whatever the upload holds.
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("DisplaySequence") = 1

                    Case "ControlValid"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ControlValid") = 1

                    Case "OpenChannelTest"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("OpenChannelTest") = 1
                    Case "TestValid"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("TestValid") = 1
                    Case "ReactionAbsDirection"
                        ' Non-numeric text is written back as "0" (implicit string conversion).
                        ' After that, 0 or 1 is copied into ProzoneDirection, and any other value,
                        ' such as "2", resets both direction columns to 0.
                        If Not IsNumeric(strLocXMLFieldValue) Then
                            strLocXMLFieldValue = 0
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ReactionAbsDirection") = strLocXMLFieldValue
                        End If

                        Select Case Val(strLocXMLFieldValue)
                            Case 0
                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ProzoneDirection") = 0
                            Case 1
                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ProzoneDirection") = 1
                            Case Else
                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ReactionAbsDirection") = 0
                                dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ProzoneDirection") = 0
                        End Select

                    Case "AcceptableLimit"
                        ' AcceptableLimit is limited to 0 to 20, or else becomes 0.
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 20 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("AcceptableLimit") = 0
                        End If

                    Case "DuplicateLimit"
                        ' DuplicateLimit, LastCalibCode, ControlIntCount and CalibFlag are always
                        ' reset to 0.
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("DuplicateLimit") = 0

                    Case "CalibExpiryDays"
                        ' Calibration expiry outside 0 to 999 days becomes 0.
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 999 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CalibExpiryDays") = 0
                        End If

                    Case "LastCalibCode"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("LastCalibCode") = 0

                    Case "ControlIntCount"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("ControlIntCount") = 0

                    Case "RgtAbsMin"
                        ' RgtAbsMin and RgtAbsMax are limited to 0 to 2.5, or else become 0.
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 2.5 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("RgtAbsMin") = 0
                        End If

                    Case "RgtAbsMax"
                        If Val(strLocXMLFieldValue) < 0 OrElse Val(strLocXMLFieldValue) > 2.5 OrElse Not IsNumeric(strLocXMLFieldValue) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("RgtAbsMax") = 0
                        End If

                    Case "AutoRerun"
                        ' The flag becomes 1 only for "TRUE" in any letter case. "1" or "yes" give
                        ' 0. OnlineCalib, CuvetteWash and SplDiluent follow the same rule.
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("AutoRerun") = 0
                        If UCase(strLocXMLFieldValue) = "TRUE" Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("AutoRerun") = 1
                        End If

                    Case "CalibFlag"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CalibFlag") = 0

                    Case "OnlineCalib"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("OnlineCalib") = 0
                        If UCase(strLocXMLFieldValue) = "TRUE" Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("OnlineCalib") = 1
                        End If
                        'When the curve code is 3 (constant), the online calib = false
                        If dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CurveCode") = CStr(3) Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("OnlineCalib") = 0

                        End If

                    Case "CuvetteWash"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CuvetteWash") = 0
                        If UCase(strLocXMLFieldValue) = "TRUE" Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("CuvetteWash") = 1
                        End If


                    Case "SplDiluent"
                        dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("SplDiluent") = 0
                        If UCase(strLocXMLFieldValue) = "TRUE" Then
                            dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("SplDiluent") = 1
                        End If


                End Select
            Next ByteLocColCnt
            ' Commits every repair made in the loop. Writes to M1Start and M1End further down
            ' happen after this and leave the row marked modified again.
            dtXMLData.Tables(0).AcceptChanges()

            ' The M2 window must be non-zero and ordered. M2Start 20 with M2End 15 is rejected;
            ' equal points are allowed here.
            If IntCalibStartPoint = 0 Or IntCalibEndPoint = 0 Or IntCalibEndPoint < IntCalibStartPoint Then
                FunPriDisplayMessage(strLocErrMsg & "Measurement Points", RMessageIcon.Information)
                Return False

            End If
            ' For example, with a dispensing cycle of 10 and two reagents, M2Start 10 is rejected
            ' and 11 passes.
            If BytLocTestRgtCnt > 1 Then
                If IntCalibStartPoint <= IntPriR2DispensingCycle Then
                    FunPriDisplayMessage(strLocErrMsg & "ReagentsUsed", RMessageIcon.Information)
                    Return False
                End If
            End If

            ' If no MethodCode column was seen, BytLocMethodCode is 0 and no case applies. Methods
            ' 1 and 3 clear the M1 points; methods 2 and 4 require an M1 window that ends before
            ' M2 starts.
            Select Case BytLocMethodCode
                Case 1

                    dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M1Start") = 0
                    dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M1End") = 0

                Case 2
                    ' Method 2 needs non-zero M1 points with M1End at or after M1Start, and
                    ' M2Start after M1End. For example, M1 5..10 with M2 10..30 is rejected, while
                    ' M2 11..30 passes.
                    If IntMeasureStartPoint = 0 Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If
                    If IntMeasureEndPoint = 0 Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If
                    If IntMeasureEndPoint < IntMeasureStartPoint Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If

                    If IntCalibStartPoint <= IntMeasureEndPoint Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If


                Case 3
                    ' The M2 points must differ by at least 3. For example, 20..22 is rejected and
                    ' 20..23 passes.
                    If IntCalibEndPoint - IntCalibStartPoint < 3 Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If
                    dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M1Start") = 0
                    dtXMLData.Tables(0).Rows(BytLocTestParaPosn)("M1End") = 0

                Case 4
                    ' Method 4 is stricter than method 2: M1End must exceed M1Start, and both
                    ' windows must span a difference of at least 3. For example, M1 5..8 with M2
                    ' 9..12 passes, while M1 5..7 is rejected.
                    If IntMeasureStartPoint = 0 Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If
                    If IntMeasureEndPoint = 0 Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If

                    If IntMeasureEndPoint <= IntMeasureStartPoint Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If
                    If IntCalibStartPoint <= IntMeasureEndPoint Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If

                    If IntCalibEndPoint - IntCalibStartPoint < 3 Or IntMeasureEndPoint - IntMeasureStartPoint < 3 Then
                        FunPriDisplayMessage(strLocErrMsg & "MethodCode", RMessageIcon.Information)
                        Return False

                    End If
            End Select

            ' This is reached only after every reject check, including the method-specific ones,
            ' has passed.
            FunPriFrmValidateXML = True

        Catch ex As Exception
            ' Conversion errors, missing columns and lookup failures all land here with one
            ' generic message; the result stays False.
            ErrorLog(ex, "Upload Test - FunPriFrmvalidateXML", False)
            FunPriDisplayMessage("UPLOAD TEST IS TERMINATED ." & vbCrLf & "Test Parameters data is invalid.", RMessageIcon.Information)
        Finally
            ' Resets the locals; this has no effect on the value returned.
            ByteLocColCnt = Nothing
            BytLocTestParaPosn = Nothing
            strLocXMLFieldValue = Nothing
            strLocErrMsg = Nothing
            strLocFieldName = Nothing
            IntMeasureStartPoint = Nothing
            IntMeasureEndPoint = Nothing
            IntCalibStartPoint = Nothing
            IntCalibEndPoint = Nothing
            BytLocMethodCode = Nothing
            BytLocCurveCode = Nothing

        End Try
    End Function
#End Region

#Region "AM310 Upload Subroutines .. "


    '*****************************************************************
    '  Module Name: frmXmlUploadData
    '  Inputs     :ByVal DSLocXMLData As DataSet   
    '  Return     : Boolean
    '*****************************************************************
    Private Function FunPriUploadData(ByVal DSLocXMLData As DataSet) As Boolean
        ' Runs the three stages strictly in order: details, volumes, then reference ranges. Each
        ' later stage runs only if the previous one returned True, and the method returns True
        ' only when all three succeed.
        Try
            FunPriUploadData = False
            ' IntLocTestCode is cleared before the details stage on every call, so no code from an
            ' earlier upload carries into this one.
            IntLocTestCode = 0
            If FunPriUploadTestDetails(DSLocXMLData) = False Then
                FunPriUploadData = False
                Return False
            Else
                lblStatus.Text = "Completed Processing Test Data."
            End If

            ' Volumes are processed only after the test details succeeded.
            If FunPriUploadTestVol(DSLocXMLData) = False Then
                FunPriUploadData = False
                Return False
            Else
                lblStatus.Text = "Completed Processing Test Volumes."
            End If

            ' Reference ranges are the last stage; a failure here returns False after the earlier
            ' stages have already run.
            If FunPriUploadTestRefRanges(DSLocXMLData) = False Then
                FunPriUploadData = False
                Return False
            Else
                lblStatus.Text = "Completed Processing Test Ref Ranges."
            End If


            FunPriUploadData = True

        Catch ex As Exception
            ' Exceptions are only logged here with no message to the user; the result stays False
            ' from the start of the method.
            ErrorLog(ex, "FunPriUploadData", False)
        Finally

        End Try
    End Function


#End Region

End Class
