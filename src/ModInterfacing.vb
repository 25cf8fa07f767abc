Module ModInterfacing

    ''' <summary>
    ''' Folder of the test-parameter log and the error log, set by Main.
    ''' </summary>
    Public strLogDirectory As String = ""

    Public Sub Main()
        strLogDirectory = Application.StartupPath & "\Log"
        StrLocTestParaLogFileName = "TestParaLog_" & Format(Now, "yyyyMMdd") & ".txt"
        bytPubOsVersion = ChkWindowsVER()
        BlnDBConnOK = FunPubConnectDB()
        If BlnDBConnOK Then ClsDB_OFFLINE = ClsDatabaseAccess.FunPubCreateDatabaseClass()
        Application.EnableVisualStyles()
        Application.Run(New FrmLoadDefaultPara)
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to the named file under strLogDirectory, creating the folder.
    ''' </summary>
    Public Sub FunPubOpenFileToWrite(ByVal StrFileName As String, ByVal StrText As String)
        Try
            System.IO.Directory.CreateDirectory(strLogDirectory)
            System.IO.File.AppendAllText(strLogDirectory & "\" & StrFileName, Format(Now, "dd-MM-yyyy HH:mm:ss") & " " & StrText & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the exception and where it happened to the error log; BlnShowMessage also shows it.
    ''' </summary>
    Public Sub ErrorLog(ByVal ex As Exception, ByVal StrText As String, ByVal BlnShowMessage As Boolean)
        FunPubOpenFileToWrite("ErrorLog_" & Format(Now, "yyyyMMdd") & ".txt", StrText & " : " & ex.ToString())
        If BlnShowMessage Then MsgBox(ex.Message, MsgBoxStyle.Critical, StrPubApplicationName)
    End Sub

End Module
