' Holds the application's global state and its startup helpers: connection settings, system and
' instrument parameters, consumable type codes and shared enums. FunPubConnectDB reads encrypted
' credentials from the app config and test-opens a connection, first with Windows integrated
' security and then with a SQL login, ending the process if neither works. FunPubSetSytemVariables
' then fills ObjPubStructSysParameter through ClsDB_OFFLINE, so that object must be assigned
' before the call. FunPubDefineConsTypes fills ObjPubStructConsType, whose codes stay zero until
' it runs. Failures are sent to ErrorLog instead of being thrown to the caller.
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports OSDetails

Module CommonMod

    Public Const ISE_YES As Byte = 1
    Public Const ISE_NO As Byte = 0

    Public IntPubPersonCode As Integer

    Public ObjPubCnn As SqlClient.SqlConnection

    ''' <summary>
    ''' Filled only by FunPubSetSytemVariables. BytPubISEONOFF comes from TblSystemParameter, and
    ''' every other field filled there comes from the first valid TblInstruments row.
    ''' </summary>
    Public Structure StructPubSystemParameter
        Dim BytPubISEONOFF As Byte
        Dim IntPubRgtTypes As Integer
        ''' <summary>
        ''' A Double holding ProbeAspirationVolume, or 0 when that column is null.
        ''' </summary>
        Dim StrAspirationVolume As Double
        Dim IntPubR1MinValue As Integer
        Dim IntPubR1MaxValue As Integer
        Dim IntPubR2MinValue As Integer
        Dim IntPubR2MaxValue As Integer
        Dim IntPubR3MinValue As Integer
        Dim IntPubR3MaxValue As Integer
        Dim IntPubReactionVolMin As Integer
        Dim IntPubReactionVolMax As Integer
        Dim IntPubSampleVolMin As Integer
        Dim IntPubSampleVolMax As Integer
        Dim IntPubSampleVolMaxDil As Integer
        Dim IntPubInstrumentId As Integer
        Dim IntPubR2DispensingCycle As Integer
        Dim StrPubInstrumentName As String

    End Structure

    ''' <summary>
    ''' Fields keep their defaults (0 or Nothing) until FunPubSetSytemVariables reads matching rows,
    ''' and they keep their old values when a query returns no rows.
    ''' </summary>
    Public ObjPubStructSysParameter As StructPubSystemParameter

    '#Region "Dispensing Mode For Reagent And ISE Reagent"

    Public Structure StructPubConsType
        Dim IntPubBlank As Integer
        Dim IntPubReagent As Integer
        Dim IntPubStd As Integer
        Dim IntPubCalib As Integer
        Dim IntPubControl As Integer
        Dim IntPubDiluent As Integer
        Dim IntPubWash As Integer
        Dim IntPubSIRgt As Integer
        Dim IntPubUrnDil As Integer
        Dim IntPubSrmDil As Integer
        Dim IntPubUrnISEDil As Integer
        Dim IntPubSrmISEDil As Integer
        Dim IntPubPatient As Integer
        Dim IntPubSpWashSoln As Integer                                                'Positive Detergent
    End Structure

    ''' <summary>
    ''' All codes are zero until FunPubDefineConsTypes assigns them.
    ''' </summary>
    Public ObjPubStructConsType As StructPubConsType

    '#End Region
    Public bytPubOsVersion As Byte = 0
    Public IntPubOverwriteWeakParam As Short = 0
    Public IntPubOverwriteRefRange As Short = 1
    Public Enum EnuInstrumentId
        XL200 = 1
        XL640 = 2
        XL600 = 3
        XL1000 = 4
        R920 = 5
        Cx800 = 6
        XL100 = 7
        XL180 = 8
        XL200P = 9
        XL180VC = 10
        XL240 = 11
    End Enum

    ''' <summary>
    ''' There is no member with value 2. ChkWindowsVER returns one of these four.
    ''' </summary>
    Enum OSVersion
        XP_sp2 = 0
        XP_sp3 = 1
        Win7 = 3
        Win7_Embedded = 4
    End Enum

    Public Enum SEVERITY
        Info = 0
    End Enum

    Public Enum RMessageIcon
        Information = 0
    End Enum

    'FunPriDisplayMessage's code for an error
    Public Const ERROR_MESSAGE As Integer = 2

    ''' <summary>
    ''' Standard ASCII codes. The pairs bound the digit range (48–57), the upper-case range (65–90)
    ''' and the lower-case range (97–122).
    ''' </summary>
    Public Enum ENUM_ASCII
        Chars_BackSpace = 8
        Chars_ENTER = 13
        Chars_space = 32
        Chars_0 = 48
        Chars_9 = 57
        Chars_Cap_A = 65
        Chars_Cap_Z = 90
        Chars_Small_a = 97
        Chars_Small_z = 122
    End Enum

    Public Enum enumGender
        MALE = 0
        FEMALE = 1
        OTHERS = 2
        TRANSGENDER = 3
        ALL = 9
    End Enum

    Public Enum enCurveType
        Linear = 1
        TwoPoint = 2
        KFactor = 3
        CubicSpline = 4
        LineSegment = 5
        LinearMultiPoint = 6
        Poly1 = 7
        Poly2 = 8
        Poly3 = 9
        Poly4 = 10
        LogitLog = 11
        Exponential = 12
        Polynomial = 13
        Interpolation = 14
        LOGIT_LOG_4 = 15
    End Enum

    ''' <summary>
    ''' Not assigned in this module. If it is still Nothing, FunPubSetSytemVariables fails on its
    ''' first query and only logs the error.
    ''' </summary>
    Friend ClsDB_OFFLINE As ClsDatabaseAccess

    ''' <summary>
    ''' End stops the process at once, so the Return False that follows each call to this sub never
    ''' runs.
    ''' </summary>
    Private Sub PriSubCatchException()
        MsgBox("Database Connection Is Not Established." & vbCrLf & vbCrLf & "Terminating " & StrPubApplicationName & ".", MsgBoxStyle.Critical)
        End
    End Sub

    '#Region "Check Only Single Instance Of The Application

    Public Function FunPubBlockMultipleInstanses() As Boolean
        Try
            ' The list returned by GetProcessesByName includes the current process, so a length
            ' above 1 means another copy is running.
            Dim p As Process = Process.GetCurrentProcess()
            Dim pArr() As Process = Process.GetProcessesByName(p.ProcessName)

            If pArr.Length > 1 Then
                MsgBox(StrPubApplicationName & " Software Is Already Running !!", MsgBoxStyle.Information, "Multiple Instance Not Allowed")
                Return True
            Else : Return False
            End If
        Catch ex As Exception
            ' After logging, the function returns the default False, so startup is not blocked
            ' when the check itself fails.
            ErrorLog(ex, "FunPubBlockMultipleInstanses", False)
        End Try
    End Function

    '#End Region

    '#Region "Covers And Checks For MultiXL Application Running"

    Public Function FunPubCheckMultiXLRunning() As Boolean
        Try
            Dim PArrMultiXLProcess As Process()
            Dim StrMultiXL As String = ""
            StrMultiXL = "MultiXL"
            PArrMultiXLProcess = Process.GetProcessesByName(StrMultiXL)

            ' Returns True if any process named MultiXL exists. A failed lookup logs the error and
            ' returns the default False.
            If PArrMultiXLProcess.Length >= 1 Then
                MsgBox("Please Close MultiXL Application And Try Again.", MsgBoxStyle.Information, StrPubApplicationName)

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPubCheckMultiXLRunning", False)
        End Try
    End Function

    '#End Region

    '#Region "Define Consumable Types"

    Public Sub FunPubDefineConsTypes()
        Try
            ObjPubStructConsType.IntPubBlank = 0
            ObjPubStructConsType.IntPubReagent = 1
            ObjPubStructConsType.IntPubStd = 2
            ObjPubStructConsType.IntPubCalib = 3
            ObjPubStructConsType.IntPubControl = 4
            ObjPubStructConsType.IntPubDiluent = 5
            ObjPubStructConsType.IntPubWash = 6
            ObjPubStructConsType.IntPubSIRgt = 7
            ' IntPubSIRgt and IntPubPatient both get 7, so the code alone does not tell them
            ' apart. 12 is not assigned to any field.
            ObjPubStructConsType.IntPubPatient = 7
            ObjPubStructConsType.IntPubUrnDil = 8
            ObjPubStructConsType.IntPubSrmDil = 9
            ObjPubStructConsType.IntPubUrnISEDil = 10
            ObjPubStructConsType.IntPubSrmISEDil = 13
            ObjPubStructConsType.IntPubSpWashSoln = 11                                         'Positive Detergent
        Catch ex As Exception
            ErrorLog(ex, "", False)
        End Try
    End Sub

    '#End Region

    Public StrLocTestParaLogFileName As String = ""

    Public StrPubApplicationName As String = "Consumable Management "

    Public StrPubUserID As String = ""
    Public StrPubUserPWD As String = ""
    Public StrPubUserDatabase As String = ""
    Public StrPubServerName As String = ""
    Public BlnDBConnOK As Boolean = False

    Public Sub FunPubSetSytemVariables()
        Dim objSqlDtr As SqlClient.SqlDataReader = Nothing

        Dim StrQry As String = ""
        Try
            '#Region "Sys Param Table Fields"

            StrQry += " SELECT HostMode, InstrumentPortNo,ConsumablePrompt,PromptDays, SBarcode, RBarcode,  BackupMode,PatientReport,"
            StrQry += " BackupInterval,StartupForm, LaboratoryName,LaboratoryAddress1,LaboratoryAddress2,ConfirmationMessages,"
            StrQry += " ClearScreenUponSave,ISE, DefaultLanguage,OpenChannelTest,CurrentGroupNo,"
            StrQry += " FlexMode,MinusData,MultiRule,CellBlankMin,CellBlankMax,"
            StrQry += " RCTTempFactor,RCTTempRange,RGTTempFactor,RGTTempRange,DefaultPrintingMode,ExtraPolval,ControlOption,ContainerType,LiISE "
            StrQry += " ,ClotYN,ClotOption"
            StrQry += " From TblSystemParameter "


            ' Of the columns selected, only ISE is read. Only the first row is used.
            objSqlDtr = ClsDB_OFFLINE.FunPubGetDataReader(StrQry)
            If objSqlDtr.HasRows = True Then
                objSqlDtr.Read()
                ' CByte throws on a null ISE value. The catch then skips the whole instrument
                ' query, so every instrument field keeps its previous value.
                ObjPubStructSysParameter.BytPubISEONOFF = CByte(objSqlDtr("ISE"))
            End If
            objSqlDtr.Close()

            '#End Region

            '#Region "Instrument Table Fields"
            StrQry = ""
            StrQry += " SELECT SamplePositions,StandardDiskPositions,ReagentPositions,StandardPositions,"
            StrQry += " BlankPositions, ControlPositions,ISECalibPositions ,CycleTime,RGTrays, "
            StrQry += " ReagentTypes,Cuvettes,InstrumentCRUs,InstrumentCRUARMs,R2DispensingCycle,"
            StrQry += " InstrumentDilutionType,InstrumentId,ProbeAspirationVolume,"
            StrQry += " R1MinValue, R1MaxValue,R2MinValue, R2MaxValue,R2StirCycle,R3MinValue,R3MaxValue,"
            StrQry += " PostDilutionVolumeRatio, MinimumAbs, MaximumAbs,InstrumentCRUARMs,"
            StrQry += " ReactionVolMin,ReactionVolMax,SIIndex,SampleVolMin,SampleVolMax,SampleVolMaxDil, AutoStartup,TwinRGT,InstrumentArms, "
            StrQry += " RgtAbsYN,AutoSpan,InstrumentName,ISE "
            StrQry += " From TblInstruments"
            ' With no ORDER BY, the row used when several instruments are valid depends on the
            ' database's order.
            StrQry += " WHERE InstrumentValid = 1 "

            objSqlDtr = ClsDB_OFFLINE.FunPubGetDataReader(StrQry)

            If objSqlDtr.HasRows = True Then
                objSqlDtr.Read()

                ' This line has no null guard. A null ReagentTypes throws, and the fields after it
                ' are not filled.
                ObjPubStructSysParameter.IntPubRgtTypes = CType(objSqlDtr("ReagentTypes"), Short)
                ' IIf evaluates both branches before choosing. The value goes through CStr then
                ' CDbl, so its parsing follows the current culture.
                ObjPubStructSysParameter.StrAspirationVolume = CDbl(CStr(IIf(IsDBNull(objSqlDtr("ProbeAspirationVolume")), 0, objSqlDtr("ProbeAspirationVolume"))))
                ' CShort limits these to -32768..32767. A larger stored value overflows, and the
                ' exception skips the remaining fields.
                ObjPubStructSysParameter.IntPubR1MinValue = CShort(IIf(IsDBNull(objSqlDtr("R1MinValue")), 0, objSqlDtr("R1MinValue")))
                ObjPubStructSysParameter.IntPubR1MaxValue = CShort(IIf(IsDBNull(objSqlDtr("R1MaxValue")), 0, objSqlDtr("R1MaxValue")))
                ObjPubStructSysParameter.IntPubR2MinValue = CShort(IIf(IsDBNull(objSqlDtr("R2MinValue")), 0, objSqlDtr("R2MinValue")))
                ObjPubStructSysParameter.IntPubR2MaxValue = CShort(IIf(IsDBNull(objSqlDtr("R2MaxValue")), 0, objSqlDtr("R2MaxValue")))
                ObjPubStructSysParameter.IntPubR3MinValue = CShort(IIf(IsDBNull(objSqlDtr("R3MinValue")), 0, objSqlDtr("R3MinValue")))
                ObjPubStructSysParameter.IntPubR3MaxValue = CShort(IIf(IsDBNull(objSqlDtr("R3MaxValue")), 0, objSqlDtr("R3MaxValue")))
                ' IIf returns Object, which is converted implicitly to Integer on assignment. A
                ' null InstrumentId gives 0.
                ObjPubStructSysParameter.IntPubInstrumentId = IIf(IsDBNull(objSqlDtr("InstrumentId")), 0, objSqlDtr("InstrumentId"))
                ObjPubStructSysParameter.IntPubR2DispensingCycle = IIf(IsDBNull(objSqlDtr("R2DispensingCycle")), 0, objSqlDtr("R2DispensingCycle"))

                ' Null reaction volumes fall back to 180 and 550 instead of 0. For example, a row
                ' with ReactionVolMin null and ReactionVolMax 500 gives a range of 180 to 500.
                ObjPubStructSysParameter.IntPubReactionVolMin = IIf(IsDBNull(objSqlDtr("ReactionVolMin")), 180, objSqlDtr("ReactionVolMin"))
                ObjPubStructSysParameter.IntPubReactionVolMax = IIf(IsDBNull(objSqlDtr("ReactionVolMax")), 550, objSqlDtr("ReactionVolMax"))
                ObjPubStructSysParameter.IntPubSampleVolMin = IIf(IsDBNull(objSqlDtr("SampleVolMin")), 0, objSqlDtr("SampleVolMin"))
                ObjPubStructSysParameter.IntPubSampleVolMax = IIf(IsDBNull(objSqlDtr("SampleVolMax")), 0, objSqlDtr("SampleVolMax"))
                ObjPubStructSysParameter.IntPubSampleVolMaxDil = IIf(IsDBNull(objSqlDtr("SampleVolMaxDil")), 0, objSqlDtr("SampleVolMaxDil"))
                ' A null instrument name becomes "-" rather than an empty string.
                ObjPubStructSysParameter.StrPubInstrumentName = IIf(IsDBNull(objSqlDtr("InstrumentName")), "-", objSqlDtr("InstrumentName"))

            End If

            objSqlDtr.Close()
            objSqlDtr = Nothing
            '#End Region

        Catch ex As Exception
            ErrorLog(ex, "FunPubSetSytemVariables", False)
            ' Closes a reader left open when the exception came mid-read.
            If objSqlDtr IsNot Nothing Then objSqlDtr.Close()
            objSqlDtr = Nothing

        End Try
    End Sub


    ''' <summary>
    ''' Returns True once a test connection opens with either integrated security or a SQL login.
    ''' The connection is not kept open. Only the server, database and credential strings are left
    ''' in the public fields for later use.
    ''' </summary>
    Public Function FunPubConnectDB() As Boolean
        Dim intDBEngine As Integer = 0

        Dim objCnnGlobal As SqlClient.SqlConnection = Nothing
        Dim StrGblCnnString As String

        Try
            ' Any exception in this block is logged and skips the remaining reads. For example, a
            ' non-numeric DBEngineType leaves the database name empty, and the check below then
            ' ends the application.
            intDBEngine = ConfigurationManager.AppSettings("DBEngineType")
            ' UserId, Password and Database are stored encrypted in the config and are decrypted
            ' through ClsAesCryptography.
            StrPubUserID = ClsAesCryptography.FunAES_Decrypt_Str(ConfigurationManager.AppSettings("UserId"))
            StrPubUserPWD = ClsAesCryptography.FunAES_Decrypt_Str(ConfigurationManager.AppSettings("Password"))
            StrPubUserDatabase = ClsAesCryptography.FunAES_Decrypt_Str(ConfigurationManager.AppSettings("Database"))
        Catch ex As Exception
            ErrorLog(ex, "FunPubConnectDB", False)
        End Try

        ' AppSettings gives Nothing for a missing key, and Nothing = "" is True in Visual Basic,
        ' so a missing Database setting also ends the application here.
        If StrPubUserDatabase = "" Then
            Call PriSubCatchException()
            Return False
        End If

        ' DBEngineType 1 takes the server from ServerExp. Any other value, including 0 after a
        ' failed read, takes it from Server.
        If intDBEngine = 1 Then
            StrPubServerName = ConfigurationManager.AppSettings("ServerExp")

        Else
            StrPubServerName = ConfigurationManager.AppSettings("Server")

        End If

        ' An empty or missing server setting returns False without a message and without ending
        ' the application.
        If StrPubServerName = "" Then
            Return False
        End If
        ' The first attempt uses Windows integrated security and ignores the decrypted user ID and
        ' password.
        StrGblCnnString = "Server=" + StrPubServerName + ";Database=" + StrPubUserDatabase + ";Integrated Security = True;"


        Try

            If Not IsNothing(objCnnGlobal) Then
                objCnnGlobal.Close()
            End If
            objCnnGlobal = New SqlClient.SqlConnection
            objCnnGlobal.ConnectionString = StrGblCnnString

            ' Opening and closing only proves the connection string works. ObjPubCnn is not set
            ' here.
            objCnnGlobal.Open()
            objCnnGlobal.Close()
            objCnnGlobal.Dispose()
            Return True
        Catch ex1 As SqlClient.SqlException
            ' Only a SqlException leads to the SQL-login retry. Any other exception from the first
            ' attempt goes to the outer catch and ends the application.
            objCnnGlobal = Nothing

            ' With engine type 1 the login string also enables MultipleActiveResultSets.
            If intDBEngine = 1 Then
                StrGblCnnString = "Server=" + StrPubServerName + ";Uid=" + StrPubUserID + ";Pwd=" + StrPubUserPWD + ";Database=" + StrPubUserDatabase + ";MultipleActiveResultSets = true;"
            Else
                StrGblCnnString = "Server=" + StrPubServerName + ";Uid=" + StrPubUserID + ";Pwd=" + StrPubUserPWD + ";Database=" + StrPubUserDatabase + ";"

            End If
            Try
                objCnnGlobal = New SqlClient.SqlConnection(StrGblCnnString)
                If Not IsNothing(objCnnGlobal) Then
                    objCnnGlobal.Open()
                    objCnnGlobal.Close()
                    objCnnGlobal.Dispose()


                    Return True
                End If
            Catch ex2 As SqlClient.SqlException
                ' A SqlException on the SQL login as well means neither method works, so the
                ' application is terminated.
                Call PriSubCatchException()
                Return False

            End Try
        Catch ex As Exception
            Call PriSubCatchException()
            Return False
        End Try


    End Function

    Public Enum DisplayType
        Normal
        HighLight
        Halting
        Pause
    End Enum

    ''' <summary>
    ''' Checks the windows version and returns the value accordingly
    ''' </summary>
    ''' <returns>an int value indicating the windows version</returns>
    ''' <remarks></remarks>
    Public Function ChkWindowsVER() As OSVersion
        ' An unrecognised Windows version or an exception is reported as XP_sp2.
        Dim OSType As OSVersion = OSVersion.XP_sp2
        Try

            'Windows XP SP2=0
            'Windows XP SP3=1
            'Windows 7=3
            'Windows 7 Embedded=4

            If OSVersionInfo.Name.Trim = "Windows 7" AndAlso _
                 OSVersionInfo.Edition.Trim = "Embedded" Then
                ' Embedded is tested on Edition, while the XP branches test ServicePack. XP with
                ' any other service pack also falls back to XP_sp2.
                OSType = OSVersion.Win7_Embedded
            ElseIf OSVersionInfo.Name.Trim = "Windows XP" AndAlso _
            OSVersionInfo.ServicePack.Trim = "Service Pack 2" Then
                OSType = OSVersion.XP_sp2
            ElseIf OSVersionInfo.Name.Trim = "Windows XP" AndAlso _
            OSVersionInfo.ServicePack.Trim = "Service Pack 3" Then
                OSType = OSVersion.XP_sp3
            ElseIf OSVersionInfo.Name.Trim = "Windows 7" AndAlso _
                 OSVersionInfo.Edition.Trim <> "Embedded" Then
                OSType = OSVersion.Win7
            End If

        Catch ex As Exception
            ErrorLog(ex, " ChkWindowsVER Error in Getting OS Version", False)
        End Try
        Return OSType
    End Function

End Module
