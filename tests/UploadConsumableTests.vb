''' <summary>
''' Drives the Upload Consumable tab end to end with consumable files built in memory and written as
''' DataSet XML. Row fills the fixed columns so each test varies only the test, name, type, level
''' and value; WriteConsumables lays the rows into Table1 in the order of Columns. UploadFile opens
''' the file, ticks All in the selection dialog, clicks OK and returns the message panel once it
''' reports completion. Each test first adds its test to TblTest through a shown main window, then
''' checks the database with Scalar. The file-level rejections skip the selection dialog and stop at
''' the first panel line.
''' </summary>
Public Class UploadConsumableTests
    ''' <summary>
    ''' Rows.Add fills columns by position, so Row's array must follow this order: index 5 is
    ''' ExpiryDate, and 7 and 8 are the two units.
    ''' </summary>
    Private Shared ReadOnly Columns As String() = {"TestShortName", "ConsumableName", "ConsumableType", "ManufacturerName", "LotNO", "ExpiryDate", "ControlLevel",
                                                  "ConvUnit", "SIUnit", "ConvValue", "SIValue", "ConvSDValue", "SISDValue", "CVValue"}

    ''' <summary>A consumables file as the program reads it: root NewDataSet, one row per consumable and test.</summary>
    Friend Shared Function WriteConsumables(ByVal FilePath As String, ParamArray Rows As String()()) As String
        Dim Data As New DataSet()
        Dim Table As DataTable = Data.Tables.Add("Table1")
        For Each Column As String In Columns
            Table.Columns.Add(Column)
        Next
        For Each Row As String() In Rows
            Table.Rows.Add(Row)
        Next
        ' A DataSet with no name writes the root NewDataSet, with one Table1 element per row.
        Data.WriteXml(FilePath)
        Return FilePath
    End Function

    Friend Shared Function Row(ByVal Test As String, ByVal Name As String, ByVal Type As String, ByVal Level As String, ByVal Value As String) As String()
        ' Only the five arguments vary; the maker, lot, expiry, units and the SD and CV values are
        ' the same in every row, so ConvSDValue is always 2.5.
        Return {Test, Name, Type, "Maker", "LOT1", "2027-06-30", Level, "mg/dL", "mmol/L", Value, "5.5", "2.5", "0.1", "0"}
    End Function

    ''' <summary>The Upload Consumable tab: open dialog, selection dialog (All, OK), then the panel.</summary>
    Friend Shared Function UploadFile(ByVal FilePath As String) As List(Of String)
        Return Ui.Drive(Sub(Driver)
                            Driver.ChooseConsumableFile(FilePath)
                            Driver.OnWindow(Of FrmInitializeTestParameters)(Sub(w)
                                                                               w.OptAllTests.Checked = True
                                                                               w.CmdOk.PerformClick()
                                                                           End Sub)
                            ' Exit waits for the completion line, so the returned panel covers the
                            ' whole upload.
                            Driver.ExitWhen(Function(f) Ui.Panel(f).Contains("Consumable(s) Upload Completed."))
                        End Sub).FinalPanel
    End Function

    <Fact>
    Public Sub UploadConsumable_ControlCalibratorAndBlank_AreLoadedOnce()
        ' A test named CONA is added first so the upload can match the file's rows to it.
        Ui.WithMainWindow(Sub(f) ClsDB_OFFLINE.FunPubInsertUpdateDelete("INSERT INTO TblTest (TestName, UnitCode, TestType, TestValid) VALUES ('CONA', 1, '0', 1)"))
        Dim FilePath As String = WriteConsumables(Path.Combine(NewFolder(), "cons.xml"), Row("CONA", "CtrlOne", "Controls", "1", "100"),
                                                  Row("CONA", "CalOne", "Calibrator", "0", "150"), Row("CONA", "BlankOne", "Blank", "0", "0"))
        Assert.Equal({"Consumable(s) Upload Started.", "Consumable(s) Upload Completed."}, UploadFile(FilePath))
        Dim Code As String = Scalar("SELECT TestCode FROM TblTest WHERE TestName = 'CONA'")
        ' There is one expiry row per consumable, so the control, calibrator and blank give 3.
        Assert.Equal("3", Scalar("SELECT COUNT(*) FROM TblConsumableTestExpiry WHERE TestCode = " & Code))
        ' The row found for CtrlOne with type code 4 carries 2.5, which is Row's ConvSDValue.
        Assert.Equal("2.5", Scalar("SELECT E.SD FROM TblConsumableTestExpiry E INNER JOIN TblConsumableLot L ON L.LotCode = E.LotCode INNER JOIN TblConsumable C ON C.ConsumableCode = L.ConsumableCode WHERE C.ConsumableName = 'CtrlOne' AND C.ConsumableTypeCode = 4"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TblConsumableLot L INNER JOIN TblConsumable C ON C.ConsumableCode = L.ConsumableCode WHERE C.ConsumableName = 'CalOne' AND L.LotNo = 'LOT1'"))
        ' A second upload of the same file loads nothing: each of the three rows reports the value
        ' as already present, and the count below stays 3.
        Assert.Equal(3, UploadFile(FilePath).Where(Function(l) l = "CONA : Value not loaded. Value already present.").Count())
        Assert.Equal("3", Scalar("SELECT COUNT(*) FROM TblConsumableTestExpiry WHERE TestCode = " & Code))
    End Sub

    <Fact>
    Public Sub UploadConsumable_RejectsEachInvalidRowWithItsMessage()
        Ui.WithMainWindow(Sub(f) ClsDB_OFFLINE.FunPubInsertUpdateDelete("INSERT INTO TblTest (TestName, UnitCode, TestType, TestValid) VALUES ('CONB', 1, '0', 1)"))
        Dim OtherUnit As String() = Row("CONB", "CtrlU", "Controls", "1", "100")
        OtherUnit(7) = "g/L"
        OtherUnit(8) = "mol/L"
        Dim BadDate As String() = Row("CONB", "CtrlD", "Controls", "1", "100")
        BadDate(5) = "31-31-2027"
        ' Each row breaks one rule: an unknown test NOTE, type Gizmo, month 31, level 4, other
        ' units, a value of 0.0001 below 0.001, and a '-' in the name.
        Dim Lines As List(Of String) = UploadFile(WriteConsumables(Path.Combine(NewFolder(), "bad.xml"), Row("NOTE", "CtrlN", "Controls", "1", "100"),
            Row("CONB", "CtrlT", "Gizmo", "1", "100"), BadDate, Row("CONB", "CtrlL", "Controls", "4", "100"), OtherUnit, Row("CONB", "CtrlV", "Controls", "1", "0.0001"),
            Row("CONB", "Ctrl-1", "Controls", "1", "100")))
        ' One message per bad row, in file order, compared character for character, including the
        ' program's own spacing such as no space after "loaded." for the type and name errors.
        Assert.Equal({"Consumable(s) Upload Started.", "NOTE : Value not loaded. Test Not Found.", "CONB : Value not loaded.Consumable TypeGizmo is Not Valid ",
                      "CONB : Value not loaded. ExpiryDate 31-31-2027 is Not Valid.", "CONB : Value not loaded. Control Level 4 is Not Valid.",
                      "CONB : Value not loaded. Unit is different.", "CONB : Value not loaded. Target Value should be between 0.001 to 99999.990.",
                      "CONB : Value not loaded.Consumable Name Ctrl-1 is Not Valid.", "Consumable(s) Upload Completed."}, Lines)
        ' No CONB row got through, so no expiry row exists for that test.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TblConsumableTestExpiry E INNER JOIN TblTest T ON T.TestCode = E.TestCode WHERE T.TestName = 'CONB'"))
    End Sub

    ''' <summary>
    ''' A .txt name is rejected whatever it holds; a root other than NewDataSet is an invalid file;
    ''' unclosed XML is corrupted; a well-formed NewDataSet that lacks most columns has an invalid
    ''' format.
    ''' </summary>
    <Theory>
    <InlineData("cons.txt", "<NewDataSet><Table1><TestShortName>X</TestShortName></Table1></NewDataSet>", "File Selected is Not Valid XML File.Please Select File With Extension .xml")>
    <InlineData("cons.xml", "<Consumables><Table1><TestShortName>X</TestShortName></Table1></Consumables>", "Invalid File Found.")>
    <InlineData("cons.xml", "<NewDataSet><Table1>", "Selected File Corrupted.Consumable(s) Upload is Terminated.")>
    <InlineData("cons.xml", "<NewDataSet><Table1><TestShortName>X</TestShortName></Table1></NewDataSet>", "XML File Format is Invalid.")>
    Public Sub UploadConsumable_RejectsFilesThatAreNotConsumableLists(ByVal Name As String, ByVal Content As String, ByVal Message As String)
        Dim FilePath As String = Path.Combine(NewFolder(), Name)
        File.WriteAllText(FilePath, Content)
        Dim Lines As List(Of String) = Ui.Drive(Sub(Driver)
                                                    Driver.ChooseConsumableFile(FilePath)
                                                    ' Exit comes at the first panel line, so exactly one
                                                    ' message is expected.
                                                    Driver.ExitWhen(Function(f) f.LvwErrorList.Items.Count > 0)
                                                End Sub).FinalPanel
        Assert.Equal({Message}, Lines)
    End Sub
End Class
