' Asks the database, through a stored procedure, whether the proposed calibration curve differs
' from the test's current curve, and if so asks the user to confirm the save, since recalibration
' will be needed.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class FrmLoadDefaultPara
    Inherits Form

#Region "Validate Previously Calibration Curve is changed"
    ''' <summary>
    ''' Returns "Y" or "N" only when the procedure reports 1 or an exception occurs; any other
    ''' return code leaves the answer as Chr(0).
    ''' </summary>
    Private Function FunPriValidateCalibCurve(ByVal ProposeCalibCurvevalue As Integer, ByVal LocintTestCode As Integer) As Char
        Dim LocintReturn As Integer = -1
        Dim LOC_STP_PARA(2) As SqlParameter
        Dim LocchrAnswer As Char = Chr(0)
        Try
            LOC_STP_PARA(0) = New SqlParameter("@TestCode", LocintTestCode)
            LOC_STP_PARA(1) = New SqlParameter("@CurveCodeNew", ProposeCalibCurvevalue)
            LOC_STP_PARA(2) = New SqlParameter("@RetCode", -1)
            LOC_STP_PARA(2).Direction = ParameterDirection.Output
            ClsDB_OFFLINE.FunPubExecuteStoredProc("StpCheckCalibCurveData", LOC_STP_PARA)
            ' A null output value would make this conversion throw, landing in the Catch and
            ' giving "N".
            LocintReturn = CInt(LOC_STP_PARA(2).Value)
            If LocintReturn = 1 Then
                ' No is the default button, so pressing Enter declines the save.
                If MsgBox("Curve Type has changed " & ControlChars.NewLine & "Recalibration is required " & ControlChars.NewLine & "Parameters not applicable to Curve will be disabled and saved as 0." & ControlChars.NewLine + ControlChars.NewLine + "Do you want to proceed with SAVE? ", vbQuestion + vbYesNo + vbDefaultButton2) = vbYes Then
                    LocchrAnswer = "Y"
                Else
                    LocchrAnswer = "N"
                End If
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPriValidateCalibCurve - Test Details", False)
            ' Any failure is treated as a refusal to save.
            LocchrAnswer = "N"
        Finally
            Erase LOC_STP_PARA
        End Try
        FunPriValidateCalibCurve = LocchrAnswer
    End Function


#End Region

End Class
