''' <summary>The SQL builders, the parameter matching, the name check and the message panel.</summary>
Public Class ProgramRuleTests
    <Fact>
    Public Sub ReturnUpdateAndInsertSQL_KeepOnlyTheTablesColumns()
        Ui.WithMainWindow(Sub(f)
                              ' Nope is not a TblTestInit column, so its assignment goes and the
                              ' two kept ones stay, with the doubled spaces the builder leaves
                              ' around the SET list.
                              Assert.Equal("UPDATE TblTestInit SET  TestName = 'A', M2End = 22  WHERE TestCode = 1", Ui.CallPrivate(f, "FunPriReturnUpdateSQL", "UPDATE TblTestInit SET TestName = 'A', Nope = 1, M2End = 22 WHERE TestCode = 1", "TblTestInit"))
                              ' With no WHERE clause at all, the expected result is an empty
                              ' string instead of a statement.
                              Assert.Equal("", Ui.CallPrivate(f, "FunPriReturnUpdateSQL", "UPDATE TblTestInit SET TestName = 'A'", "TblTestInit"))
                              ' When no assigned column belongs to the table, nothing is left to
                              ' set and the result is empty too.
                              Assert.Equal("", Ui.CallPrivate(f, "FunPriReturnUpdateSQL", "UPDATE TblTestInit SET Nope = 1 WHERE TestCode = 1", "TblTestInit"))
                              ' Columns and values are paired by position: dropping Nope, the
                              ' second column, also drops 2, the second value, which leaves (1,3).
                              Assert.Equal("INSERT INTO TblTestVolumesInit  (TestCode,SampleTypeCode ) VALUES (1,3)", Ui.CallPrivate(f, "FunPriReturnInsertSQL", "INSERT INTO TblTestVolumesInit (TestCode,Nope,SampleTypeCode) VALUES (1,2,3)", "TblTestVolumesInit"))
                              ' Two columns against three values cannot be paired, so the expected
                              ' result is empty.
                              Assert.Equal("", Ui.CallPrivate(f, "FunPriReturnInsertSQL", "INSERT INTO TblTestVolumesInit (TestCode,SampleTypeCode) VALUES (1,2,3)", "TblTestVolumesInit"))
                          End Sub)
    End Sub

    <Fact>
    Public Sub ReturnCurrentParam_KeepsTheDeclaredParametersInOrderAndNamesTheAbsent()
        ' One name here is unknown to both procedures and the last slot is Nothing, so the
        ' matching has to skip both.
        Dim Given As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@IntLocErr", 0), New SqlClient.SqlParameter("@Nope", 1), New SqlClient.SqlParameter("@ChrLocMode", "A"), Nothing}
        Ui.WithMainWindow(Sub(f)
                              ' The result's length is the procedure's parameter count, 23 here.
                              ' The matched parameters are packed at the front in the order Given
                              ' holds them, and Nothing fills every other slot.
                              Dim Kept As SqlClient.SqlParameter() = CType(Ui.CallPrivate(f, "FunPriReturnCurrentParam", "StpInsertTestVolume", Given), SqlClient.SqlParameter())
                              Assert.Equal(23, Kept.Length)
                              Assert.Equal({"@IntLocErr", "@ChrLocMode"}, Kept.Take(2).Select(Function(p) p.ParameterName))
                              Assert.All(Kept.Skip(2), Sub(p) Assert.Null(p))
                              Dim Args As Object() = {"StpInsertTestReferenceRange", Given, ""}
                              ' CallPrivate passes its ParamArray straight to Invoke, so a value
                              ' written back to the third, by-reference argument would be lost;
                              ' invoking directly with Args lets the test read it afterwards.
                              Dim Live As SqlClient.SqlParameter() = CType(GetType(FrmLoadDefaultPara).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).First(Function(m) m.Name = "FunPriReturnCurrentParam" AndAlso m.GetParameters().Length = 3).Invoke(f, Args), SqlClient.SqlParameter())
                              Assert.Equal(13, Live.Length)
                              ' The given names the procedure does not declare are joined with '|'
                              ' into the third argument; @IntLocErr is not among them.
                              Assert.Equal("@Nope|@ChrLocMode", Args(2))
                          End Sub)
    End Sub

    <Fact>
    Public Sub DatabaseAccess_DisposedInstancesFreeTheirPlace_ParametersAndTransactionsCanBeUsedAgain()
        Dim Created As New List(Of Boolean)
        Dim Results As New List(Of Boolean)
        Ui.Drive(Sub(Driver)
                     Driver.OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                                               For Attempt As Integer = 1 To 3
                                                                   ' Using disposes each instance before the next is
                                                                   ' made, so all three creations are expected to
                                                                   ' succeed; the limit message, if it appears, is
                                                                   ' answered by the step queued after this one.
                                                                   Using Other As ClsDatabaseAccess = ClsDatabaseAccess.FunPubCreateDatabaseClass()
                                                                       Created.Add(Other IsNot Nothing)
                                                                   End Using
                                                               Next
                                                               Dim Check As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@TestCode", 0), New SqlClient.SqlParameter("@CurveCodeNew", 1),
                                                                   New SqlClient.SqlParameter("@RetCode", 0) With {.Direction = ParameterDirection.Output}}
                                                               ' The same parameter array goes through four calls,
                                                               ' twice to each overload, so every call must leave
                                                               ' it usable for the next; with the query below that
                                                               ' makes five True results.
                                                               For Round As Integer = 1 To 2
                                                                   Results.Add(ClsDB_OFFLINE.FunPubExecuteStoredProc("StpCheckCalibCurveData", Check))
                                                                   Results.Add(ClsDB_OFFLINE.FunPubExecuteStoredProc(New DataSet(), "StpCheckCalibCurveData", "", Check))
                                                               Next
                                                               ' The read runs inside a transaction that is then
                                                               ' rolled back, and it must still return True.
                                                               ClsDB_OFFLINE.BeginTransaction()
                                                               Results.Add(ClsDB_OFFLINE.FunPubGetDataTable(New DataTable(), "SELECT COUNT(*) FROM TblTest"))
                                                               ClsDB_OFFLINE.RollbackTransaction()
                                                               f.BtnExit.PerformClick()
                                                           End Sub)
                     Driver.OnMessage("More Instances Are Not Allowed", "OK")
                 End Sub)
        Assert.Equal({True, True, True}, Created)
        Assert.Equal({True, True, True, True, True}, Results)
    End Sub

    ''' <summary>
    ''' Letters, digits and spaces pass; a hyphen or a plus sign makes the name invalid.
    ''' </summary>
    <Theory>
    <InlineData("Glu 12", True)>
    <InlineData("ALT-2", False)>
    <InlineData("Na+", False)>
    Public Sub StrValidUpload_AcceptsLettersDigitsAndSpaces(ByVal Name As String, ByVal Valid As Boolean)
        Ui.WithMainWindow(Sub(f) Assert.Equal(Valid, CBool(Ui.CallPrivate(f, "FunPriStrValidUpload", Name))))
    End Sub

    <Fact>
    Public Sub DisplayMessage_NumbersEachMessageNewestFirstAndLogsIt()
        Ui.WithMainWindow(Sub(f)
                              ' The empty message adds no item, so the other three are numbered
                              ' 001 to 003 and the newest sits at index 0.
                              For Each Message As String In {"first", "", "second", "third"}
                                  f.FunPriDisplayMessage(Message, ERROR_MESSAGE)
                              Next
                              Assert.Equal({"003", "002", "001"}, f.LvwErrorList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                              Assert.Equal("third", f.LvwErrorList.Items(0).SubItems(1).Text)
                              ' An ERROR_MESSAGE row is coloured red, and showing a message also
                              ' makes the log path label visible.
                              Assert.Equal(Color.Red, f.LvwErrorList.Items(0).BackColor)
                              Assert.True(f.lblLogPathInfo.Visible)
                          End Sub)
        ' Each shown message is also appended to the test-parameter log, so its last line ends
        ' with the newest text.
        Assert.EndsWith(" third", File.ReadAllLines(strLogDirectory & "\" & StrLocTestParaLogFileName).Last())
    End Sub
End Class
