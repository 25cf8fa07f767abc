''' <summary>
''' Drives the test-parameter upload end to end and checks what it leaves in the database and the
''' log folder. Each test builds a parameter DataSet with NewTest, writes it with WriteEnc into a
''' fresh folder, and runs UploadFolder, which answers the upload's dialogs in order. It then reads
''' the outcome back through Scalar queries or log files. Several tests upload the same test twice:
''' the first run creates it, and the second, with edited values, takes the update path. On that
''' path the overwrite check boxes in the confirmation window decide what is replaced.
''' </summary>
Public Class UploadTestTests
    ''' <summary>Folder dialog, selection dialog (All, OK), "Are you sure" and the confirmation dialog, then the panel.</summary>
    Friend Shared Function UploadFolder(ByVal Folder As String, ByVal Confirm As Action(Of FrmUserConfirmation), ParamArray Questions As String()) As List(Of String)
        ' The returned list is the panel's lines once the driver stops, so callers can compare the
        ' whole upload transcript.
        Return Ui.Drive(Sub(Driver)
                            Driver.ChooseTestFolder(Folder)
                            Driver.OnWindow(Of FrmInitializeTestParameters)(Sub(w)
                                                                               w.OptAllTests.Checked = True
                                                                               w.CmdOk.PerformClick()
                                                                           End Sub)
                            Driver.OnMessage("Are you sure", "Yes")
                            Driver.OnWindow(Of FrmUserConfirmation)(Confirm)
                            ' Extra prompts are answered Yes in the order given, after the
                            ' confirmation window, and they must match the text the upload shows.
                            For Each Question As String In Questions
                                Driver.OnMessage(Question, "Yes")
                            Next
                            ' Driving ends only when the panel reports completion, so the returned
                            ' lines include that final line.
                            Driver.ExitWhen(Function(f) Ui.Panel(f).Contains("Test Parameters Upload Completed."))
                        End Sub).FinalPanel
    End Function

    <Fact>
    Public Sub UploadTest_NewTests_AreWrittenWithVolumesRangesAndReagentConsumables()
        Dim Folder As String = NewFolder()
        WriteEnc(Folder, NewTest("NEWA", 11))
        WriteEnc(Folder, NewTest("NEWB", 95))
        Dim Lines As List(Of String) = UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick())
        Assert.Equal({"Test Parameters Upload Started.", "Test Parameters Upload Completed."}, Lines)
        ' TestCode is read back as text and concatenated into the later queries, so NEWA must be
        ' valid and unique for them to hit one test.
        Dim Code As String = Scalar("SELECT TestCode FROM TblTest WHERE TestName = 'NEWA' AND TestValid = 1")
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTestInit WHERE TestName = 'NEWA'"))
        ' NEWB is in TblTest but has no TblTestInit row, so the init table is written for reagent
        ' code 11 and not for 95.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TblTestInit WHERE TestName = 'NEWB'"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTest WHERE TestName = 'NEWB' AND ReagentCode = 95"))
        Assert.Equal("200", Scalar("SELECT Reagent1Volume FROM TblTestVolumes WHERE TestCode = " & Code))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTestVolumesInit WHERE TestCode = " & Code))
        ' Three reference range rows are expected for the one test NEWA uploaded.
        Assert.Equal("3", Scalar("SELECT COUNT(*) FROM TblTestReferenceRanges WHERE TestCode = " & Code))
        Assert.Empty(Directory.GetFiles(strLogDirectory, "ConsumableManagementBlockDVD_USB_Log_*"))
        ' Counts reagent-usage rows reached through valid consumable reagent types of reagent code
        ' 11; two are expected for NEWA.
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM TblTestRgtUsedMst A INNER JOIN TblConsumableRgtTypeMst B ON A.RID = B.RID INNER JOIN TblConsumable C ON B.ConsumableCode = C.ConsumableCode WHERE C.ReagentCode = 11 AND B.ISValid = 1 AND A.TestCode = " & Code))
    End Sub

    <Fact>
    Public Sub UploadTest_ChangedTestWithOverwrite_UpdatesTestInitVolumesAndRangesAndLogsEachChange()
        Dim Folder As String = NewFolder()
        Dim Parameters As DataSet = NewTest("MODA", 12)
        WriteEnc(Folder, Parameters)
        ' The first upload creates MODA, so the edited rewrite below goes through the changed-test
        ' path.
        UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick())
        Parameters.Tables("T").Rows(0)("TestReplicates") = "2"
        Parameters.Tables("T").Rows(0)("M2End") = "22"
        Parameters.Tables("TV").Rows(0)("SampleVolumeNormal") = "4.0"
        Parameters.Tables("TR").Rows(0)("MinRange") = "75"
        ' The apostrophe checks that the report name reaches TblTestInit intact.
        Parameters.Tables("T").Rows(0)("TestReportName") = "Patient's glucose"
        Parameters.Tables("T").Rows(0)("SplDiluent") = "True"
        WriteEnc(Folder, Parameters)
        Dim Lines As List(Of String) = UploadFolder(Folder, Sub(w)
                                                                ' Both overwrite boxes are ticked, so the reference
                                                                ' range and the other parameter changes are replaced
                                                                ' instead of kept.
                                                                w.ChkOverRef.Checked = True
                                                                w.ChkOverWeakParam.Checked = True
                                                                w.BtnYes.PerformClick()
                                                            End Sub)
        Assert.Equal({"Test Parameters Upload Started.", "Test Parameters Upload Completed."}, Lines)
        Dim Code As String = Scalar("SELECT TestCode FROM TblTest WHERE TestName = 'MODA'")
        Assert.Equal("2", Scalar("SELECT TestReplicates FROM TblTest WHERE TestCode = " & Code))
        Assert.Equal("22", Scalar("SELECT M2End FROM TblTestInit WHERE TestCode = " & Code))
        ' SplDiluent given as "True" is read back as "True", and NoOfTestsLowVol is expected as 20
        ' even though this test never sets it.
        Assert.Equal({"Patient's glucose", "True", "20"}, {Scalar("SELECT TestReportName FROM TblTestInit WHERE TestCode = " & Code),
                      Scalar("SELECT SplDiluent FROM TblTestInit WHERE TestCode = " & Code), Scalar("SELECT NoOfTestsLowVol FROM TblTestInit WHERE TestCode = " & Code)})
        ' The file value "4.0" reads back as "4" in both volume tables.
        Assert.Equal("4", Scalar("SELECT SampleVolumeNormal FROM TblTestVolumes WHERE TestCode = " & Code))
        Assert.Equal("4", Scalar("SELECT SampleVolumeNormal FROM TblTestVolumesInit WHERE TestCode = " & Code))
        Assert.Equal("75", Scalar("SELECT MinRange FROM TblTestReferenceRanges WHERE Gender = 9 AND TestCode = " & Code))
        ' Only MinRange was edited on the Gender 9 row; PanicMax staying 400 shows the rest of the
        ' row survives the overwrite.
        Assert.Equal("400", Scalar("SELECT PanicMax FROM TblTestReferenceRanges WHERE Gender = 9 AND TestCode = " & Code))
        Dim Log As String = File.ReadAllText(strLogDirectory & "\" & StrLocTestParaLogFileName)
        ' Log entries take the form name | old | new, with the old value from the stored test and
        ' the new one as written in the file, e.g. SampleVolumeNormal 3 then "4.0".
        Assert.Contains("Parameter -- TestReplicates | 1 | 2", Log)
        Assert.Contains("Parameter -- SampleVolumeNormal | 3 | 4.0", Log)
        Assert.Contains("Parameter -- MinRange | 70 | 75", Log)
    End Sub

    <Fact>
    Public Sub UploadTest_FileWithTwoTests_UpdatesEach()
        ' Each test is first created by its own upload, so the two-row file later only updates
        ' existing tests.
        For Each Name As String In {"MULA", "MULB"}
            Dim Folder As String = NewFolder()
            WriteEnc(Folder, NewTest(Name, If(Name = "MULA", 15, 16)))
            UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick())
        Next
        Dim Both As DataSet = NewTest("MULA", 15)
        ' Only table T gets the second row; the TV and TR tables still hold MULA's rows alone.
        Both.Tables("T").ImportRow(NewTest("MULB", 16).Tables("T").Rows(0))
        Both.Tables("T").Rows(1)("TestReplicates") = "2"
        ' Only the first row is validated, which writes the flags as 1 or 0; the second carries them so.
        Both.Tables("T").Rows(1)("AutoRerun") = "1"
        Both.Tables("T").Rows(1)("SplDiluent") = "0"
        Dim BothFolder As String = NewFolder()
        WriteEnc(BothFolder, Both)
        Assert.Equal({"Test Parameters Upload Started.", "Test Parameters Upload Completed."}, UploadFolder(BothFolder, Sub(w)
                                                                                                                            ' Only the weak-parameter overwrite is ticked, which
                                                                                                                            ' is enough for TestReplicates to change.
                                                                                                                            w.ChkOverWeakParam.Checked = True
                                                                                                                            w.BtnYes.PerformClick()
                                                                                                                        End Sub))
        ' MULA keeps 1 while MULB becomes 2 in both TblTest and TblTestInit, so the second row is
        ' applied and not ignored.
        Assert.Equal({"1", "2", "2"}, {Scalar("SELECT TestReplicates FROM TblTest WHERE TestName = 'MULA'"), Scalar("SELECT TestReplicates FROM TblTest WHERE TestName = 'MULB'"),
                                       Scalar("SELECT TestReplicates FROM TblTestInit WHERE TestName = 'MULB'")})
    End Sub

    <Fact>
    Public Sub UploadTest_UnderADecimalCommaCulture_WritesFractionsIntoTheInitTables()
        Dim Folder As String = NewFolder()
        Dim Parameters As DataSet = NewTest("CULA", 17)
        ' Three volumes use a decimal comma, DiluentRatioNormal uses a dot and one volume is zero,
        ' so parsing is exercised under both separators.
        For Each Value As String() In {New String() {"SampleVolumeNormal", "5,0"}, New String() {"SampleVolumeIncre", "10,0"}, New String() {"SampleVolumeDecre", "0"},
                                        New String() {"StandardVolume", "5,0"}, New String() {"DiluentRatioNormal", "1.5"}}
            Parameters.Tables("TV").Rows(0)(Value(0)) = Value(1)
        Next
        Parameters.Tables("T").Rows(0)("AutoRerun") = "False"
        Parameters.Tables("TR").Rows(0)("MinRange") = "70.5"
        WriteEnc(Folder, Parameters)
        ' Culture is per thread, and the upload runs on the UI thread, so it is switched there and
        ' the old value is kept for the Finally block.
        Dim Culture As Globalization.CultureInfo = Nothing
        Ui.OnUiThread(Sub()
                          Culture = Threading.Thread.CurrentThread.CurrentCulture
                          Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                      End Sub)
        Try
            UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick())
            Dim Code As String = Scalar("SELECT TestCode FROM TblTest WHERE TestName = 'CULA'")
            ' Fractions must reach the init tables with their fraction kept under de-DE: 1.5 for
            ' the ratio, and 70.5 on both the Gender 9 and Gender 0 rows.
            Assert.Equal({"1.5", "70.5", "70.5"}, {Scalar("SELECT DiluentRatioNormal FROM TblTestVolumesInit WHERE TestCode = " & Code),
                                                   Scalar("SELECT MinRange FROM TblTestReferenceRangesInit WHERE Gender = 9 AND TestCode = " & Code),
                                                   Scalar("SELECT MinRange FROM TblTestReferenceRangesInit WHERE Gender = 0 AND TestCode = " & Code)})
            ' A second upload with overwrite checks that updates of existing init rows also keep
            ' the fraction, 2.5 and 75.5.
            Parameters.Tables("TV").Rows(0)("DiluentRatioNormal") = "2.5"
            Parameters.Tables("TR").Rows(0)("MinRange") = "75.5"
            WriteEnc(Folder, Parameters)
            UploadFolder(Folder, Sub(w)
                                     w.ChkOverRef.Checked = True
                                     w.ChkOverWeakParam.Checked = True
                                     w.BtnYes.PerformClick()
                                 End Sub)
            Assert.Equal({"2.5", "75.5"}, {Scalar("SELECT DiluentRatioNormal FROM TblTestVolumesInit WHERE TestCode = " & Code),
                                           Scalar("SELECT MinRange FROM TblTestReferenceRangesInit WHERE Gender = 9 AND TestCode = " & Code)})
        Finally
            ' Restoring on the UI thread keeps the German culture from leaking into later tests
            ' that share that thread.
            Ui.OnUiThread(Sub() Threading.Thread.CurrentThread.CurrentCulture = Culture)
        End Try
    End Sub

    <Fact>
    Public Sub UploadTest_TestDeletedFromTblTest_IsActivatedAgainOnYes()
        Dim Folder As String = NewFolder()
        WriteEnc(Folder, NewTest("DELA", 13))
        UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick())
        ' The test is marked deleted directly in the database, so the next upload finds it
        ' inactive.
        ClsDB_OFFLINE.FunPubInsertUpdateDelete("UPDATE TblTest SET TestValid = 0 WHERE TestName = 'DELA'")
        ' The re-upload raises an activation question for the deleted test, and answering Yes must
        ' make it valid again.
        UploadFolder(Folder, Sub(w) w.BtnYes.PerformClick(), "DELA Test is Deleted. Do you want to activate and Upload?")
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblTest WHERE TestName = 'DELA' AND TestValid = 1"))
    End Sub
End Class
