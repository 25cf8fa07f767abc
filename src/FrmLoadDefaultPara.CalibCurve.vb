Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class FrmLoadDefaultPara
    Inherits Form

#Region "Validate Previously Calibration Curve is changed"
    ''' <summary>
    ''' Returns "Y" if the user confirms saving after a curve change, "N" if they decline or the
    ''' check fails, and Chr(0) when the procedure reports anything but 1.
    ''' </summary>
    Private Function FunPriValidateCalibCurve(ByVal ProposeCalibCurvevalue As Integer, ByVal LocintTestCode As Integer) As Char
        Dim LocintReturn As Integer = -1
        Dim RsTmpSQl(2) As SqlParameter
        Dim LocchrTrue As Char = Chr(0)
        Try
            RsTmpSQl(0) = New SqlParameter("@TestCode", LocintTestCode)
            RsTmpSQl(1) = New SqlParameter("@CurveCodeNew", ProposeCalibCurvevalue)
            RsTmpSQl(2) = New SqlParameter("@RetCode", -1)
            RsTmpSQl(2).Direction = ParameterDirection.Output
            ClsDB_OFFLINE.FunPubExecuteStoredProc("StpCheckCalibCurveData", RsTmpSQl)
            LocintReturn = CInt(RsTmpSQl(2).Value)
            If LocintReturn = 1 Then
                ' No is the default button, so Enter declines.
                If MsgBox("Curve Type has changed " & ControlChars.NewLine & "Recalibration is required " & ControlChars.NewLine & "Parameters not applicable to Curve will be disabled and saved as 0." & ControlChars.NewLine + ControlChars.NewLine + "Do you want to proceed with SAVE? ", vbQuestion + vbYesNo + vbDefaultButton2) = vbYes Then
                    LocchrTrue = "Y"
                Else
                    LocchrTrue = "N"
                End If
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPriValidateCalibCurve - Test Details", False)
            ' A failed check, including a return code CInt cannot convert, counts as declining.
            LocchrTrue = "N"
        Finally
            Erase RsTmpSQl
        End Try
        FunPriValidateCalibCurve = LocchrTrue
    End Function


#End Region

End Class
