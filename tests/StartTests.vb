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
End Class
