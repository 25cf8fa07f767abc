''' <summary>
''' Runs the program's start twice. The first run reads the main window's tab captions, clicks Exit,
''' then finds the start line in the log. The second run first drops one stored procedure, so the
''' start must stop at a database error message. Its Finally block recreates the procedure whatever
''' the outcome, so later tests still find it.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub Start_ShowsMainWindowAndLogsTheStart_ExitClosesIt()
        Dim Tabs As String = ""
        Ui.Drive(Sub(Driver) Driver.OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                                                       Tabs = String.Join(",", f.tcUploadValues.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
                                                                       f.BtnExit.PerformClick()
                                                                   End Sub))
        Assert.Equal("Upload Test,Upload Consumable", Tabs)
        Assert.Contains("Application Started", File.ReadAllText(strLogDirectory & "\" & StrLocTestParaLogFileName))
    End Sub

    <Fact>
    Public Sub Start_WithAProcedureMissing_ShowsTheDatabaseErrorAndGoesNoFurther()
        Dim Script As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "SqlServer", "Database.sql"))
        ' Singleline lets .*? cross lines and Multiline anchors ^ at line starts, so the match
        ' runs from the CREATE PROCEDURE line up to, but not including, the next line starting
        ' with GO.
        Dim Procedure As String = Text.RegularExpressions.Regex.Match(Script, "^CREATE PROCEDURE StpInsertTestVolume\b.*?(?=^GO)", Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.Multiline).Value
        Ui.WithMainWindow(Sub(f) Assert.True(ClsDB_OFFLINE.FunPubInsertUpdateDelete("DROP PROCEDURE StpInsertTestVolume")))
        Dim LogFile As String = strLogDirectory & "\" & StrLocTestParaLogFileName
        ' Counted before the run, so that the assert after it can show the failed start added no
        ' start line.
        Dim Starts As Integer = Text.RegularExpressions.Regex.Matches(File.ReadAllText(LogFile), "Application Started").Count
        Try
            Dim Driver As Ui = Ui.Drive(Sub(d)
                                            d.OnWindow(Function(w) Ui.MessageText(w) <> "", Sub(w) Ui.Click(w, "OK"))
                                            d.ExitWhen(Function(f) True)
                                        End Sub)
            Assert.Equal({"Error occured while validating database strcture."}, Driver.Messages)
            Assert.Equal(Starts, Text.RegularExpressions.Regex.Matches(File.ReadAllText(LogFile), "Application Started").Count)
        Finally
            ClsDB_OFFLINE.FunPubInsertUpdateDelete(Procedure)
        End Try
    End Sub
End Class
