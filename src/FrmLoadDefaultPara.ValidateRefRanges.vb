' Checks the reference-range rows of an imported XML data set before they are used. The function
' walks every cell of the "TR" table and tests only a few columns by their names: sample type,
' gender, and the minimum and maximum range. It stops at the first bad value, shows a message
' naming the current test, and returns False. It returns True only when no check fails.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient

Partial Public Class FrmLoadDefaultPara
	Inherits System.Windows.Forms.Form
	
	'------------------------------------------------------------------------------
	' PURPOSE       :   To Validate XML IMP file
	
	' RETURNS       :   True if the reference ranges are valid
	'-------------------------------------------------------------------------------
	Private Function FunPriFrmValidateXMLRefRanges(ByRef dtXMLData As DataSet) As Boolean
        Dim intRowCnt As Integer
        Dim intColCnt As Integer
        Dim strVal As String
        Dim strColName As String
        Try
            intRowCnt = 0
            strColName = ""
            intColCnt = 0
            FunPriFrmValidateXMLRefRanges = False

            ' Any exception, such as a missing "TR" table or fewer than three tables, is logged in
            ' the Catch and returns False.
            If dtXMLData.Tables(2).Rows.Count > 0 Then
                For intRowCnt = 0 To dtXMLData.Tables("TR").Rows.Count - 1
                    For intColCnt = 0 To dtXMLData.Tables("TR").Columns.Count - 1
                        ''TR Table Columns
                        'RangeCode,	SampleTypeCode,	TestCode,	Gender,	MinAge,	MaxAge,	MINRANGE,	MAXRANGE,	Buffer_MINRANGE,	Buffer_MAXRANGE,	PANIC_MINRANGE,	PANIC_MAXRANGE

                        strVal = dtXMLData.Tables("TR").Rows(intRowCnt).Item(intColCnt).ToString.Trim
                        strColName = dtXMLData.Tables("TR").Columns(intColCnt).ColumnName.Trim
                        ' Columns are matched by their trimmed name, not by position. The empty
                        ' cases, and any column not listed, accept any value.
                        Select Case strColName
                            Case "TestCode"

                            Case "RangeCode"

                            Case "SampleTypeCode"
                                ' Val reads the leading number of the text and gives 0 for blank
                                ' or non-numeric text. Only 1 to 6 pass: "7" fails, "abc" reads as
                                ' 0 and fails, and "3.5" passes.
                                If Val(strVal) < 1 Or Val(strVal) > 6 Then
                                    FunPriDisplayMessage(strCurrUpldTest & " : SampleTypeCode is Invalid", RMessageIcon.Information)
                                    FunPriFrmValidateXMLRefRanges = False
                                    Exit Function
                                End If
                            Case "Gender"
                                ' And binds tighter than Or, so blank is rejected and only MALE to
                                ' TRANSGENDER (0 to 3) or ALL (9) are accepted. Non-numeric text reads
                                ' as 0 and passes.
                                If strVal = "" Or (Val(strVal) < enumGender.MALE Or Val(strVal) > enumGender.TRANSGENDER) And Val(strVal) <> enumGender.ALL Then
                                    FunPriDisplayMessage(strCurrUpldTest & " : Gender is Invalid", RMessageIcon.Information)
                                    FunPriFrmValidateXMLRefRanges = False
                                    Exit Function
                                End If

                            Case "MINRANGE"
                                ' Only an upper bound is checked here. For example, 100000 is
                                ' rejected, while a negative or blank minimum passes.
                                If Val(strVal) > 99999.99999 Then
                                    FunPriDisplayMessage(strCurrUpldTest & " : Min Range is more than Normal Limit", RMessageIcon.Information)
                                    FunPriFrmValidateXMLRefRanges = False
                                    Exit Function
                                End If
                            Case "MAXRANGE"
                                ' A blank or non-numeric maximum reads as 0 and fails here. This
                                ' message uses MsgBox, not FunPriDisplayMessage, so it does not
                                ' name the test.
                                If Val(strVal) = 0 Then
                                    MsgBox("MAXRANGE is 0")
                                    FunPriFrmValidateXMLRefRanges = False
                                    Exit Function

                                ElseIf Val(strVal) > 99999.99999 Then
                                    FunPriDisplayMessage(strCurrUpldTest & " : Max Range is more than Normal Limit", RMessageIcon.Information)
                                    FunPriFrmValidateXMLRefRanges = False
                                    Exit Function
                                End If

                            Case "Buffer_MINRANGE"

                            Case "Buffer_MAXRANGE"

                            Case "PANIC_MINRANGE"

                            Case "PANIC_MAXRANGE"


                        End Select
                    Next


                Next
                ' Commits pending row changes on the third table. It runs only after every cell
                ' has passed.
                dtXMLData.Tables(2).AcceptChanges()
            End If

            ' Also reached when the third table has no rows, so an empty import counts as valid.
            FunPriFrmValidateXMLRefRanges = True
        Catch ex As Exception
            ErrorLog(ex, "FunPriFrmValidateXMLRefRanges", False)
            FunPriFrmValidateXMLRefRanges = False
        End Try
    End Function
	
End Class
