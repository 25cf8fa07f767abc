Public Class UploadTestTests
    ''' <summary>Folder dialog, selection dialog (All, OK), "Are you sure" and the confirmation dialog, then the panel.</summary>
    Private Shared Function UploadFolder(ByVal Folder As String, ByVal Confirm As Action(Of FrmUserConfirmation), ParamArray Questions As String()) As List(Of String)
        Dim Lines As List(Of String) = Nothing
        Ui.Drive(Sub(Driver)
            Driver.OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                                      f.fbdUploadTest.SelectedPath = Folder
                                                      f.BtnTestUpload.PerformClick()
                                                  End Sub)
            Driver.OnWindow(Function(w) w.Text = "Browse For Folder", Sub(w) Ui.Click(w, "OK"))
            Driver.OnWindow(Of FrmInitializeTestParameters)(Sub(w)
                                                               w.OptAllTests.Checked = True
                                                               w.CmdOk.PerformClick()
                                                           End Sub)
            Driver.OnMessage("Are you sure", "Yes")
            Driver.OnWindow(Of FrmUserConfirmation)(Confirm)
            For Each Question As String In Questions
                Driver.OnMessage(Question, "Yes")
            Next
            Driver.OnWindow(Function(w) TypeOf w Is FrmLoadDefaultPara AndAlso Ui.Panel(CType(w, FrmLoadDefaultPara)).Contains("Test Parameters Upload Completed."),
                            Sub(w)
                                Lines = Ui.Panel(CType(w, FrmLoadDefaultPara))
                                CType(w, FrmLoadDefaultPara).BtnExit.PerformClick()
                            End Sub)
                 End Sub)
        Return Lines
    End Function

    <Fact>
    Public Sub UploadTest_NewTests_AreWrittenWithVolumesRangesAndReagentConsumables()
        Dim Folder As String = NewFolder()
        WriteEnc(Folder, NewTest("NEWA", 11))
        WriteEnc(Folder, NewTest("NEWB", 95))
        Dim Lines As List(Of String) = UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick())
        Assert.Equal({"Test Parameters Upload Started.", "Test Parameters Upload Completed."}, Lines)
        Dim Code As String = Scalar("SELECT TestCode FROM TblTest WHERE TestName = 'NEWA' AND TestValid = 1")
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTestInit WHERE TestName = 'NEWA'"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TblTestInit WHERE TestName = 'NEWB'"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTest WHERE TestName = 'NEWB' AND ReagentCode = 95"))
        Assert.Equal("200", Scalar("SELECT Reagent1Volume FROM TblTestVolumes WHERE TestCode = " & Code))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTestVolumesInit WHERE TestCode = " & Code))
        Assert.Equal("3", Scalar("SELECT COUNT(*) FROM TblTestReferenceRanges WHERE TestCode = " & Code))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM TblTestRgtUsedMst A INNER JOIN TblConsumableRgtTypeMst B ON A.RID = B.RID INNER JOIN TblConsumable C ON B.ConsumableCode = C.ConsumableCode WHERE C.ReagentCode = 11 AND B.ISValid = 1 AND A.TestCode = " & Code))
    End Sub
End Class
