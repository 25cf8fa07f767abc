Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Test-parameter files made as the README says: a DataSet's XML, encrypted with the program's key.</summary>
Friend Module TestFiles
    ''' <summary>
    ''' Each row is Name=Value pairs split on ';' and then on '=', so every pair needs an '='; an
    ''' empty value after '=' stays an empty string, since the columns are added untyped as strings.
    ''' </summary>
    Private ReadOnly TestRow As String = "TestCode=1;TestName=;TestReportName=Test report;TestHostName=;UnitName=mg/dL;TestType=0;ReagentsUsed=2;" &
        "SampleVolumeType=N;CurveCode=1;TestReplicates=1;StdReplicates=1;ControlReplicates=1;M1Start=5;M1End=8;M2Start=15;M2End=20;" &
        "FlexM2Start=0;FlexM2End=0;Wavelength1=340;Wavelength2=405;MethodCode=2;ProzoneValue=0;ProzoneDirection=0;AbsPerMinute=0;" &
        "ControlInterval=0;DecimalPlaces=2;TechnicalMin=10;TechnicalMax=500;LinearityLimit=0;CoefficientA=1;CoefficientB=0;" &
        "DisplaySequence=1;ProcessSequence=1;ControlValid=1;OpenChannelTest=1;TestValid=1;ReactionAbsDirection=0;ReactionAbsLimit=0;" &
        "AcceptableLimit=0;DuplicateLimit=0;CalibExpiryDays=30;LastCalibCode=0;ControlIntCount=0;RgtAbsMin=0;RgtAbsMax=2;AutoRerun=True;" &
        "RID1=0;RID2=0;RID3=0;RID4=0;ReagentCode=;CalibFlag=0;OnlineCalib=False;CuvetteWash=False;NoOfTestsLowVol=20;SplDiluent=False;" &
        "TestParaVerNo=1.0;InstrumentID=1"
    Private ReadOnly VolumeRow As String = "TestCode=1;SampleTypeCode=1;SampleVolumeNormal=3.0;SampleVolumeIncre=5.0;SampleVolumeDecre=2.0;" &
        "StandardVolume=3.0;Reagent1Volume=200;Reagent2Volume=50;Reagent3Volume=0;Reagent4Volume=0;DiluentRatioNormal=1;DiluentRatioIncre=1;" &
        "DiluentRatioDecre=1;DiluentRatioStandard=0;R1StirrerSpeed=2;R2StirrerSpeed=2;R3StirrerSpeed=1;R4StirrerSpeed=1;DilForCalib=False"
    Private ReadOnly RangeRow As String = "RangeCode=1;SampleTypeCode=1;TestCode=1;Gender=9;MinAge=0;MaxAge=99;MinRange=70;MaxRange=110;" &
        "BufferMin=0;BufferMax=0;PanicMin=40;PanicMax=400"

    ''' <summary>A valid test for the stand-in's instrument, in tables T, TV and TR of a DataSet named like the database.</summary>
    Public Function NewTest(ByVal Name As String, ByVal ReagentCode As Integer) As DataSet
        ' The DataSet is named after the decrypted Database app setting, and that name goes into
        ' the root of the XML written later.
        Dim Result As New DataSet(ClsAesCryptography.FunAES_Decrypt_Str(Configuration.ConfigurationManager.AppSettings("Database")))
        For Each Table As String() In {New String() {"T", TestRow}, New String() {"TV", VolumeRow}, New String() {"TR", RangeRow}}
            Dim Values As DataTable = Result.Tables.Add(Table(0))
            Dim Row As DataRow = Values.NewRow()
            For Each Pair As String In Table(1).Split(";"c)
                Values.Columns.Add(Pair.Split("="c)(0))
                ' The column just added is the last one, so Count - 1 indexes it and the row's
                ' values line up with the pair order.
                Row(Values.Columns.Count - 1) = Pair.Split("="c)(1)
            Next
            Values.Rows.Add(Row)
        Next
        ' TestName, TestHostName and ReagentCode are left empty in TestRow and filled here; for
        ' example NewTest("CANA", 23) gives ReagentCode "23".
        Result.Tables("T").Rows(0)("TestName") = Name
        Result.Tables("T").Rows(0)("TestHostName") = Name
        Result.Tables("T").Rows(0)("ReagentCode") = ReagentCode.ToString()
        Return Result
    End Function

    ''' <summary>Writes the DataSet's XML, AES-256-CBC encrypted, as Folder\TestParam_Name.ENC; returns the path.</summary>
    Public Function WriteEnc(ByVal Folder As String, ByVal Parameters As DataSet) As String
        ' The file name comes from TestName, so a test named BADA is written as
        ' TestParam_BADA.ENC; the DataSet needs a table T with at least one row.
        Dim Target As String = Path.Combine(Folder, "TestParam_" & Parameters.Tables("T").Rows(0)("TestName").ToString() & ".ENC")
        ' GetXml gives the DataSet's XML without a schema; it is UTF-8 encoded before encryption.
        File.WriteAllBytes(Target, Encrypt(Encoding.UTF8.GetBytes(Parameters.GetXml())))
        Return Target
    End Function

    ''' <summary>
    ''' Aes.Create defaults to CBC with PKCS7 padding, so the output is the input padded to a
    ''' multiple of 16 bytes, with a full extra block when the input already is one.
    ''' </summary>
    Public Function Encrypt(ByVal Plain As Byte()) As Byte()
        Using Cipher As Aes = Aes.Create()
            ' Key and IV are read from ClsAesCryptography's own private constants, so these files
            ' use the same key and IV as the program.
            Cipher.Key = FromHex("StrPriKeyHex")
            Cipher.IV = FromHex("StrPriIVHex")
            Using Encryptor As ICryptoTransform = Cipher.CreateEncryptor()
                Return Encryptor.TransformFinalBlock(Plain, 0, Plain.Length)
            End Using
        End Using
    End Function

    Private Function FromHex(ByVal ConstantName As String) As Byte()
        ' Reads a private static field by name; every two hex characters become one byte, so a
        ' 64-character string yields a 32-byte key.
        Dim Hex As String = CStr(GetType(ClsAesCryptography).GetField(ConstantName, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        Return Enumerable.Range(0, Hex.Length \ 2).Select(Function(i) Convert.ToByte(Hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Public Function NewFolder() As String
        ' A GUID name gives each call its own folder under the temp path; nothing here deletes it.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "cm-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>One value through the program's own database class.</summary>
    Public Function Scalar(ByVal Query As String) As String
        ' Goes through ClsDB_OFFLINE, so it needs an earlier run of the program to have set that
        ' object up.
        Return ClsDB_OFFLINE.FunPubGetSingleField(Query)
    End Function
End Module
