Public Class StartTests
    <Fact>
    Public Sub Start_ShowsMainWindowAndLogsTheStart_ExitClosesIt()
        Dim Tabs As String = ""
        Using Driver As New Ui()
            Driver.OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                                      Tabs = String.Join(",", f.tcUploadValues.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
                                                      f.BtnExit.PerformClick()
                                                  End Sub)
            ModInterfacing.Main()
        End Using
        Assert.Equal("Upload Test,Upload Consumable", Tabs)
        Assert.Contains("Application Started", File.ReadAllText(strLogDirectory & "\" & StrLocTestParaLogFileName))
    End Sub
End Class
