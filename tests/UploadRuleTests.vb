Imports System.Text

''' <summary>The checks an upload rests on, called on the shown main window as its buttons call them.</summary>
Public Class UploadRuleTests
    ''' <summary>
    ''' Each case changes one value in an otherwise valid test: InstrumentID 2 against analyser 1, a
    ''' negative ReagentCode, Wavelength1 333, SampleVolumeNormal 2.3 and Gender 5.
    ''' </summary>
    <Theory>
    <InlineData("T", "InstrumentID", "2", "Invalid Test Parameter for  Analyser 1")>
    <InlineData("T", "ReagentCode", "-3", "Invalid Data - Reagent Code.")>
    <InlineData("T", "Wavelength1", "333", "UPLOAD TEST Invalid data /data missing for fieldWavelength1")>
    <InlineData("TV", "SampleVolumeNormal", "2.3", "Invalid Data - DilRatioNormal")>
    <InlineData("TR", "Gender", "5", "Gender is Invalid")>
    Public Sub ValidXml_RejectsInvalidDataWithItsMessageAndWritesNothing(ByVal Table As String, ByVal Column As String, ByVal Value As String, ByVal Message As String)
        Dim Parameters As DataSet = NewTest("BADA", 21)
        Parameters.Tables(Table).Rows(0)(Column) = Value
        Dim FilePath As String = WriteEnc(NewFolder(), Parameters)
        Ui.WithMainWindow(Sub(f)
                              ' Nothing fills the second argument; the check must fail before
                              ' anything is written, which the TblTest count confirms.
                              Assert.False(CBool(Ui.CallPrivate(f, "FunPriValidXml", FilePath, Nothing)))
                              ' Single requires the failed check to leave exactly one panel line.
                              Assert.Contains(Message, Ui.Panel(f).Single())
                              Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TblTest WHERE TestName = 'BADA'"))
                          End Sub)
    End Sub

    <Fact>
    Public Sub ValidXml_RejectsFilesThatAreNotReadableTestParameters()
        Dim Folder As String = NewFolder()
        Dim Unreadable As String = Folder & "\TestParam_JUNK.ENC"
        File.WriteAllBytes(Path.Combine(Folder, "TestParam_JUNK.ENC"), Encoding.ASCII.GetBytes("not encrypted"))
        ' Merge copies the three tables into a DataSet named OtherDB, so the file decrypts to
        ' well-formed XML but under a different DataSet name than NewTest gives.
        Dim Other As New DataSet("OtherDB")
        Other.Merge(NewTest("BADB", 22))
        WriteEnc(Folder, Other)
        Ui.WithMainWindow(Sub(f)
                              ' test.txt is never created: its extension alone is enough for
                              ' rejection.
                              Assert.False(CBool(Ui.CallPrivate(f, "FunPriValidXml", Folder & "\test.txt", Nothing)))
                              Assert.False(CBool(Ui.CallPrivate(f, "FunPriValidXml", Unreadable, Nothing)))
                              Assert.False(CBool(Ui.CallPrivate(f, "FunPriValidXml", Folder & "\TestParam_BADB.ENC", Nothing)))
                              ' The panel is read oldest first, so the lines follow the order of
                              ' the three calls.
                              Assert.Equal({"Please Select .ENC File.", "TestParam_JUNK.ENC : File is Not Readable.Please Upload Test from Valid .ENC File.",
                                            "TestParam_BADB.ENC : File Corrupted." & vbCrLf & "Please Select Valid .ENC File."}, Ui.Panel(f))
                          End Sub)
        ' Only the corrupted file's case is expected to write an ErrorLog_ file; Single requires
        ' exactly one in the log directory.
        Assert.Contains("FunPriValidXml(Error in XML generated from ENC)", File.ReadAllText(Directory.GetFiles(strLogDirectory, "ErrorLog_*").Single()))
    End Sub

    <Fact>
    Public Sub SelectionAndConfirmationDialogs_NothingTickedIsReported_NoCancelsTheUpload()
        Dim Folder As String = NewFolder()
        WriteEnc(Folder, NewTest("CANA", 23))
        Dim Lines As List(Of String) = Ui.Drive(Sub(Driver)
                                                    Driver.ChooseTestFolder(Folder)
                                                    Driver.OnWindow(Of FrmInitializeTestParameters)(Sub(w)
                                                                                                       w.OptAllTests.Checked = True
                                                                                                       ' Clear unticks what All ticked, so OK reports that
                                                                                                       ' nothing is selected and the dialog stays open; the
                                                                                                       ' first item is then ticked and OK pressed again.
                                                                                                       w.CmdClear.PerformClick()
                                                                                                       Assert.Equal(0, w.ChkListTests.CheckedItems.Count)
                                                                                                       w.CmdOk.PerformClick()
                                                                                                       w.ChkListTests.SetItemChecked(0, True)
                                                                                                       w.CmdOk.PerformClick()
                                                                                                   End Sub)
                                                    ' Yes to the question, then No in the confirmation
                                                    ' window cancels the upload: the panel keeps only
                                                    ' the earlier line and CANA never reaches TblTest.
                                                    Driver.OnMessage("Are you sure", "Yes")
                                                    Driver.OnWindow(Of FrmUserConfirmation)(Sub(w) w.BtnNo.PerformClick())
                                                    ' Exit waits until the upload button is visible
                                                    ' again.
                                                    Driver.ExitWhen(Function(f) f.BtnTestUpload.Visible)
                                                End Sub).FinalPanel
        Assert.Equal({"No Test(s) selected"}, Lines)
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TblTest WHERE TestName = 'CANA'"))
    End Sub
End Class
