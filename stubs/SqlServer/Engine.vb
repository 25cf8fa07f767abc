' Part of the SQL Server stand-in: T-SQL run on SQLite.
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>
''' The database file and the stored procedures, which are kept as their CREATE PROCEDURE text in
''' the data folder, apart from the tables, so that a second connection can create one while the
''' first holds a transaction open.
''' </summary>
Public Class Store
    Public Shared DatabasePath As String
    Private Shared StrPriProcedureFolder As String
    Private Shared ReadOnly DicPriProcedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly DicPriParsed As New Dictionary(Of String, CreateProcedureStatement)

    ''' <summary>Opens the data folder; a new database is made from Database.sql.</summary>
    Public Shared Sub Open(ByVal StrFolder As String)
        StrPriProcedureFolder = Path.Combine(StrFolder, "procedures")
        Directory.CreateDirectory(StrPriProcedureFolder)
        DatabasePath = Path.Combine(StrFolder, "database.db")
        For Each StrFile As String In Directory.GetFiles(StrPriProcedureFolder, "*.sql")
            DicPriProcedures(Path.GetFileNameWithoutExtension(StrFile)) = File.ReadAllText(StrFile)
        Next
        If File.Exists(DatabasePath) Then Return
        Dim ObjSetup As New Session()
        Try
            ObjSetup.OpenDatabase()
            ObjSetup.RunScript(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Database.sql")), New Session.Frame())
            ObjSetup.CloseDatabase()
        Catch
            ObjSetup.CloseDatabase()
            SqliteConnection.ClearAllPools()
            Directory.Delete(StrFolder, True)
            Throw
        End Try
    End Sub

    Public Shared Function ProcedureNames() As List(Of String)
        SyncLock DicPriProcedures
            Return DicPriProcedures.Keys.ToList()
        End SyncLock
    End Function

    ''' <summary>The parsed procedure, or Nothing when there is none of that name.</summary>
    Public Shared Function GetProcedure(ByVal StrName As String) As CreateProcedureStatement
        SyncLock DicPriProcedures
            Dim StrText As String = Nothing
            If Not DicPriProcedures.TryGetValue(StrName, StrText) Then Return Nothing
            If Not DicPriParsed.ContainsKey(StrText) Then DicPriParsed(StrText) = CType(Session.Parse(StrText).Batches(0).Statements(0), CreateProcedureStatement)
            Return DicPriParsed(StrText)
        End SyncLock
    End Function

    Public Shared Sub SaveProcedure(ByVal StrName As String, ByVal StrText As String)
        SyncLock DicPriProcedures
            If DicPriProcedures.ContainsKey(StrName) Then Throw New SqlError(2714, "There is already an object named '" & StrName & "' in the database.")
            Session.Parse(StrText)
            ' The text goes straight to its file and stays if the open transaction is rolled back,
            ' as does a drop in DropProcedure, unlike SQL Server, where CREATE and DROP PROCEDURE
            ' are undone with the transaction.
            DicPriProcedures(StrName) = StrText
            File.WriteAllText(Path.Combine(StrPriProcedureFolder, StrName & ".sql"), StrText)
        End SyncLock
    End Sub

    Public Shared Sub DropProcedure(ByVal StrName As String, ByVal BlnIfExists As Boolean)
        SyncLock DicPriProcedures
            Dim StrStored As String = DicPriProcedures.Keys.FirstOrDefault(Function(StrKey) StrKey.Equals(StrName, StringComparison.OrdinalIgnoreCase))
            If StrStored Is Nothing Then
                If BlnIfExists Then Return
                Throw New SqlError(3701, "Cannot drop the procedure '" & StrName & "', because it does not exist or you do not have permission.")
            End If
            DicPriProcedures.Remove(StrStored)
            File.Delete(Path.Combine(StrPriProcedureFolder, StrStored & ".sql"))
        End SyncLock
    End Sub

    ''' <summary>A stable object id for a name such as N'[dbo].[X]', as OBJECT_ID and sys.objects give it.</summary>
    Public Shared Function ObjectId(ByVal StrName As String) As Long
        ' Every name gets an id, even one no table or procedure has, unlike SQL Server's
        ' OBJECT_ID, which gives NULL for an unknown object; here OBJECT_ID(name) IS NULL is never
        ' true for a given name.
        Dim StrKey As String = StrName.Replace("[", "").Replace("]", "").ToLowerInvariant()
        If StrKey.StartsWith("dbo.") Then StrKey = StrKey.Substring(4)
        Dim IntHash As UInteger = 2166136261UI
        For Each ChrKey As Char In StrKey
            IntHash = CUInt(((IntHash Xor AscW(ChrKey)) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return IntHash And &H7FFFFFFF
    End Function
End Class

''' <summary>
''' T-SQL on SQLite: statements are parsed with ScriptDom; control flow, variables and procedures run
''' here, and each query goes to SQLite as its own tokens with the T-SQL-only parts rewritten.
''' </summary>
Partial Public Class Session
    Private ObjPriDb As SqliteConnection
    Private BlnPriInTransaction As Boolean
    Private ObjPriScopeIdentity As Object
    Private ReadOnly HstPriViews As New HashSet(Of String)
    Private StrPriLastSql As String = ""
    Private ReadOnly DicPriBitColumns As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The variables of one batch or procedure call.</summary>
    Public Class Frame
        Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Types As New Dictionary(Of String, DataTypeReference)(StringComparer.OrdinalIgnoreCase)
        Public InProcedure As Boolean
        Public ReturnValue As Integer
    End Class

    Public Sub OpenDatabase()
        ObjPriDb = New SqliteConnection("Data Source=" & Store.DatabasePath & ";Pooling=False")
        ObjPriDb.Open()
        Execute("PRAGMA journal_mode=WAL; PRAGMA busy_timeout=20000;")
        ' GETDATE gives local time as text where SQL Server gives a datetime, so an expression
        ' such as GETDATE() + 1 does not add a day here.
        ObjPriDb.CreateFunction(Of String)("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        ObjPriDb.CreateFunction(Of Object)("SCOPE_IDENTITY", Function() ObjPriScopeIdentity)
        ObjPriDb.CreateFunction(Of String, Long)("OBJECT_ID", Function(StrName) Store.ObjectId(StrName))
    End Sub

    Public Sub CloseDatabase()
        If ObjPriDb IsNot Nothing Then ObjPriDb.Dispose()
        ObjPriDb = Nothing
    End Sub

    ''' <summary>A pooled connection taken up again: its open transaction is rolled back.</summary>
    Private Sub ResetSession()
        If BlnPriInTransaction AndAlso ObjPriDb IsNot Nothing Then RollbackTransaction()
    End Sub

    Private Sub BeginTransaction()
        ' SQLite cannot nest BEGIN, so a second BEGIN fails, unlike SQL Server, which counts
        ' nested transactions in @@TRANCOUNT and commits only at the outermost COMMIT.
        Execute("BEGIN IMMEDIATE")
        BlnPriInTransaction = True
    End Sub

    Private Sub CommitTransaction()
        If Not BlnPriInTransaction Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Execute("COMMIT")
        BlnPriInTransaction = False
    End Sub

    Private Sub RollbackTransaction()
        If Not BlnPriInTransaction Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Execute("ROLLBACK")
        BlnPriInTransaction = False
    End Sub

    Private Sub Execute(ByVal StrSql As String)
        Using ObjCmd As SqliteCommand = ObjPriDb.CreateCommand()
            ObjCmd.CommandText = StrSql
            ObjCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Parse(ByVal StrSql As String) As TSqlScript
        Dim LstErrors As IList(Of ParseError) = Nothing
        Dim ObjScript As TSqlScript = CType(New TSql160Parser(True).Parse(New StringReader(StrSql), LstErrors), TSqlScript)
        If LstErrors.Count > 0 Then Throw New SqlError(102, LstErrors(0).Message & " (line " & LstErrors(0).Line & ")")
        Return ObjScript
    End Function

    ''' <summary>A SQL batch from the client: an error ends it with an ERROR token.</summary>
    Private Sub RunBatch(ByVal StrSql As String)
        Try
            RunScript(StrSql, New Frame())
            WriteDone(0, 0)
        Catch ex As Exception
            WriteError(If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000), 16, ErrorText(ex))
            ' Any error ends the whole batch here, unlike SQL Server, where many statement errors,
            ' such as a key violation, end only that statement and the batch goes on; an error
            ' that is not a SqlError goes out as 50000, not the server's own number.
            WriteDone(2, 0)
        End Try
    End Sub

    ''' <summary>The error's message; a SQLite error also names the statement it ran.</summary>
    Private Function ErrorText(ByVal ex As Exception) As String
        Return If(TypeOf ex Is SqliteException, ex.Message & " [" & StrPriLastSql.Trim() & "]", ex.Message)
    End Function

    Public Sub RunScript(ByVal StrSql As String, ByVal ObjFrame As Frame)
        For Each ObjBatch As TSqlBatch In Parse(StrSql).Batches
            RunStatements(ObjBatch.Statements, ObjFrame)
        Next
    End Sub

    ''' <summary>Runs the statements in order; False once a RETURN has been run.</summary>
    Private Function RunStatements(ByVal LstStatements As IList(Of TSqlStatement), ByVal ObjFrame As Frame) As Boolean
        For Each ObjStatement As TSqlStatement In LstStatements
            If Not RunStatement(ObjStatement, ObjFrame) Then Return False
        Next
        Return True
    End Function

    Private Function RunStatement(ByVal ObjStatement As TSqlStatement, ByVal ObjFrame As Frame) As Boolean
        Dim BytDone As Byte = If(ObjFrame.InProcedure, CByte(&HFF), CByte(&HFD))
        Select Case True
            Case TypeOf ObjStatement Is SelectStatement
                RunSelect(CType(ObjStatement, SelectStatement), ObjFrame, BytDone)
            Case TypeOf ObjStatement Is InsertStatement, TypeOf ObjStatement Is UpdateStatement, TypeOf ObjStatement Is DeleteStatement
                Dim LstVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim IntCount As Integer
                Using ObjCmd As SqliteCommand = NewCommand(Translate(ObjStatement, LstVars), LstVars, ObjFrame)
                    IntCount = ObjCmd.ExecuteNonQuery()
                End Using
                Dim ObjTarget As TableReference = Nothing
                If TypeOf ObjStatement Is InsertStatement Then
                    ObjTarget = CType(ObjStatement, InsertStatement).InsertSpecification.Target
                    Using ObjCmd As SqliteCommand = NewCommand("SELECT last_insert_rowid()", LstVars, ObjFrame)
                        ' The value is replaced after every INSERT into any table and is shared by
                        ' the whole session, unlike SQL Server, where SCOPE_IDENTITY changes only
                        ' on an identity insert and one inside a called procedure leaves the
                        ' caller's value alone.
                        ObjPriScopeIdentity = ObjCmd.ExecuteScalar()
                    End Using
                ElseIf TypeOf ObjStatement Is UpdateStatement Then
                    ObjTarget = CType(ObjStatement, UpdateStatement).UpdateSpecification.Target
                End If
                If TypeOf ObjTarget Is NamedTableReference Then NormaliseBits(CType(ObjTarget, NamedTableReference).SchemaObject.BaseIdentifier.Value)
                WriteDone(&H11, IntCount, BytDone)
            Case TypeOf ObjStatement Is IfStatement
                Dim ObjIf As IfStatement = CType(ObjStatement, IfStatement)
                If IsTrue(ObjIf.Predicate, ObjFrame) Then Return RunStatement(ObjIf.ThenStatement, ObjFrame)
                If ObjIf.ElseStatement IsNot Nothing Then Return RunStatement(ObjIf.ElseStatement, ObjFrame)
            Case TypeOf ObjStatement Is WhileStatement
                Dim ObjWhile As WhileStatement = CType(ObjStatement, WhileStatement)
                While IsTrue(ObjWhile.Predicate, ObjFrame)
                    If Not RunStatement(ObjWhile.Statement, ObjFrame) Then Return False
                End While
            Case TypeOf ObjStatement Is BeginEndBlockStatement
                Return RunStatements(CType(ObjStatement, BeginEndBlockStatement).StatementList.Statements, ObjFrame)
            Case TypeOf ObjStatement Is DeclareVariableStatement
                For Each ObjDeclare As DeclareVariableElement In CType(ObjStatement, DeclareVariableStatement).Declarations
                    ObjFrame.Types(ObjDeclare.VariableName.Value) = ObjDeclare.DataType
                    ObjFrame.Values(ObjDeclare.VariableName.Value) = If(ObjDeclare.Value Is Nothing, Nothing, ConvertTo(Evaluate(ObjDeclare.Value, ObjFrame), ObjDeclare.DataType))
                Next
            Case TypeOf ObjStatement Is SetVariableStatement
                Dim ObjSet As SetVariableStatement = CType(ObjStatement, SetVariableStatement)
                SetVariable(ObjFrame, ObjSet.Variable.Name, Evaluate(ObjSet.Expression, ObjFrame))
            ' SET statements such as SET NOCOUNT ON are accepted and ignored, so the DONE tokens
            ' still carry row counts, unlike SQL Server, which leaves the counts out under
            ' NOCOUNT.
            Case TypeOf ObjStatement Is PredicateSetStatement
            Case TypeOf ObjStatement Is ReturnStatement
                Dim ObjReturn As ReturnStatement = CType(ObjStatement, ReturnStatement)
                If ObjReturn.Expression IsNot Nothing Then ObjFrame.ReturnValue = CInt(Evaluate(ObjReturn.Expression, ObjFrame))
                Return False
            Case TypeOf ObjStatement Is ExecuteStatement
                RunExecute(CType(ObjStatement, ExecuteStatement).ExecuteSpecification, ObjFrame)
            Case TypeOf ObjStatement Is CreateProcedureStatement
                Dim ObjCreate As CreateProcedureStatement = CType(ObjStatement, CreateProcedureStatement)
                Store.SaveProcedure(ObjCreate.ProcedureReference.Name.BaseIdentifier.Value, TextOf(ObjCreate))
            Case TypeOf ObjStatement Is DropProcedureStatement
                Dim ObjDrop As DropProcedureStatement = CType(ObjStatement, DropProcedureStatement)
                For Each ObjName As SchemaObjectName In ObjDrop.Objects
                    Store.DropProcedure(ObjName.BaseIdentifier.Value, ObjDrop.IsIfExists)
                Next
            Case TypeOf ObjStatement Is CreateTableStatement
                CreateTable(CType(ObjStatement, CreateTableStatement))
            ' Other statements, such as TRY...CATCH, PRINT or RAISERROR, fail here with error
            ' 40000, though SQL Server runs them.
            Case Else
                Throw New SqlError(40000, "The SQL Server stand-in does not run " & ObjStatement.GetType().Name & ".")
        End Select
        Return True
    End Function

    ''' <summary>A SELECT either assigns variables (SELECT @v = ..., last row wins) or sends its rows.</summary>
    Private Sub RunSelect(ByVal ObjSelect As SelectStatement, ByVal ObjFrame As Frame, ByVal BytDone As Byte)
        Dim LstVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim ObjSpec As QuerySpecification = TryCast(ObjSelect.QueryExpression, QuerySpecification)
        Dim LstAssign As List(Of SelectSetVariable) = If(ObjSpec Is Nothing, New List(Of SelectSetVariable), ObjSpec.SelectElements.OfType(Of SelectSetVariable).ToList())
        Dim DicSubst As New Dictionary(Of Integer, KeyValuePair(Of Integer, String))
        For Each ObjAssign As SelectSetVariable In LstAssign
            DicSubst(ObjAssign.FirstTokenIndex) = New KeyValuePair(Of Integer, String)(ObjAssign.LastTokenIndex, Translate(ObjAssign.Expression, LstVars))
        Next
        Using ObjCmd As SqliteCommand = NewCommand(Translate(ObjSelect, LstVars, DicSubst), LstVars, ObjFrame)
            Using ObjReader As SqliteDataReader = ObjCmd.ExecuteReader()
                If LstAssign.Count > 0 Then
                    While ObjReader.Read()
                        For IntCol As Integer = 0 To LstAssign.Count - 1
                            SetVariable(ObjFrame, LstAssign(IntCol).Variable.Name, ObjReader.GetValue(IntCol))
                        Next
                    End While
                    Return
                End If
                Dim LstRows As New List(Of Object())
                Dim ArrDeclared(ObjReader.FieldCount - 1) As String
                While ObjReader.Read()
                    If LstRows.Count = 0 Then ReadDeclaredTypes(ObjReader, ArrDeclared)
                    Dim ArrRow(ObjReader.FieldCount - 1) As Object
                    For IntCol As Integer = 0 To ArrRow.Length - 1
                        ArrRow(IntCol) = If(ObjReader.IsDBNull(IntCol), Nothing, ObjReader.GetValue(IntCol))
                    Next
                    LstRows.Add(ArrRow)
                End While
                If LstRows.Count = 0 Then ReadDeclaredTypes(ObjReader, ArrDeclared)
                Dim ArrTypes(ArrDeclared.Length - 1) As TdsType
                Dim LstNames As New List(Of String)
                For IntCol As Integer = 0 To ArrTypes.Length - 1
                    Dim IntIndex As Integer = IntCol
                    ArrTypes(IntCol) = WireTypeOf(ArrDeclared(IntCol), LstRows.Select(Function(ArrRow) ArrRow(IntIndex)))
                    For Each ArrRow As Object() In LstRows
                        ArrRow(IntCol) = WireValue(ArrTypes(IntCol), ArrRow(IntCol))
                    Next
                    LstNames.Add(ObjReader.GetName(IntCol))
                Next
                WriteResultSet(LstNames, ArrTypes, LstRows, BytDone)
            End Using
        End Using
    End Sub

    Private Shared Sub ReadDeclaredTypes(ByVal ObjReader As SqliteDataReader, ByVal ArrDeclared() As String)
        For IntCol As Integer = 0 To ArrDeclared.Length - 1
            Try
                ArrDeclared(IntCol) = ObjReader.GetDataTypeName(IntCol)
            Catch
                ArrDeclared(IntCol) = ""
            End Try
        Next
    End Sub

    ''' <summary>The TDS type of a column from its declared T-SQL type, else from its values.</summary>
    Private Shared Function WireTypeOf(ByVal StrDeclared As String, ByVal ObjValues As IEnumerable(Of Object)) As TdsType
        Dim StrType As String = If(StrDeclared, "").ToUpperInvariant().Split("("c)(0).Trim()
        Select Case StrType
            Case "BIGINT" : Return TdsType.Int8
            Case "SMALLINT" : Return TdsType.Int2
            Case "TINYINT" : Return TdsType.Int1
            Case "BIT" : Return TdsType.Bit
            ' DECIMAL, NUMERIC and MONEY go to the client as float and DATE as datetime, unlike
            ' SQL Server, which sends exact decimal or money values and a date type; digits past
            ' double precision are lost.
            Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY" : Return TdsType.Float
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : Return TdsType.DateTime
        End Select
        If StrType.Contains("CHAR") OrElse StrType = "TEXT" Then Return TdsType.NVarChar
        Dim LstSet As List(Of Object) = ObjValues.Where(Function(ObjValue) ObjValue IsNot Nothing).ToList()
        If LstSet.Any(Function(ObjValue) TypeOf ObjValue Is String OrElse TypeOf ObjValue Is Byte()) Then Return TdsType.NVarChar
        If LstSet.Any(Function(ObjValue) TypeOf ObjValue Is Double) Then Return TdsType.Float
        If LstSet.Any(Function(ObjValue) CLng(ObjValue) > Integer.MaxValue OrElse CLng(ObjValue) < Integer.MinValue) Then Return TdsType.Int8
        Return TdsType.Int4
    End Function

    ''' <summary>A stored value as the wire type needs it; one that does not convert goes as NULL.</summary>
    Private Shared Function WireValue(ByVal EnuType As TdsType, ByVal ObjValue As Object) As Object
        If ObjValue Is Nothing Then Return Nothing
        Dim ObjCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Try
            Select Case EnuType
                Case TdsType.NVarChar : Return Convert.ToString(ObjValue, ObjCulture)
                Case TdsType.Bit : Return ConvertTo(ObjValue, "BIT") <> 0
                Case TdsType.Float : Return Convert.ToDouble(ObjValue, ObjCulture)
                Case TdsType.DateTime
                    Dim DtmValue As DateTime
                    If DateTime.TryParse(Convert.ToString(ObjValue, ObjCulture).Trim(), ObjCulture, Globalization.DateTimeStyles.None, DtmValue) Then Return DtmValue
                    Return Nothing
                Case Else : Return CLng(Math.Truncate(Convert.ToDouble(ObjValue, ObjCulture)))
            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>EXEC proc @a = x, @b = @v OUTPUT (named or by position), with EXEC @rc = ... too.</summary>
    Private Sub RunExecute(ByVal ObjSpec As ExecuteSpecification, ByVal ObjFrame As Frame)
        Dim ObjEntity As ExecutableProcedureReference = CType(ObjSpec.ExecutableEntity, ExecutableProcedureReference)
        Dim LstArgs As New List(Of ProcArgument)
        For Each ObjParam As ExecuteParameter In ObjEntity.Parameters
            Dim ObjArg As New ProcArgument With {.Value = Evaluate(ObjParam.ParameterValue, ObjFrame), .IsOutput = ObjParam.IsOutput}
            If ObjParam.Variable IsNot Nothing Then ObjArg.Name = ObjParam.Variable.Name
            If ObjParam.IsOutput Then ObjArg.TargetVariable = CType(ObjParam.ParameterValue, VariableReference).Name
            LstArgs.Add(ObjArg)
        Next
        Dim IntStatus As Integer = ExecuteProcedure(ObjEntity.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value, LstArgs, False)
        ' An argument marked OUTPUT gets a value back (its own input) even when the procedure's
        ' parameter is not OUTPUT, unlike SQL Server, which raises error 8162 for that.
        For Each ObjArg As ProcArgument In LstArgs.Where(Function(ObjItem) ObjItem.IsOutput)
            SetVariable(ObjFrame, ObjArg.TargetVariable, ObjArg.Value)
        Next
        If ObjSpec.Variable IsNot Nothing Then SetVariable(ObjFrame, ObjSpec.Variable.Name, IntStatus)
    End Sub

    ''' <summary>Runs a stored procedure; OUTPUT values are left in the arguments and the return status is returned.</summary>
    Private Function ExecuteProcedure(ByVal StrName As String, ByVal LstArgs As List(Of ProcArgument), ByVal BlnFromClient As Boolean) As Integer
        If StrName.Equals("sp_who", StringComparison.OrdinalIgnoreCase) Then
            ' Every session gets the same fixed status, blocking, database and command values,
            ' where SQL Server reports each session's real state; only spid and loginame vary from
            ' row to row.
            Dim LstRows As List(Of Object()) = Sessions.Values.Select(Function(ObjSession) New Object() {CLng(ObjSession.Spid), 0L, "runnable", ObjSession.LoginName, "", "0", Settings("Database"), "AWAITING COMMAND", 0L}).ToList()
            WriteResultSet(New String() {"spid", "ecid", "status", "loginame", "hostname", "blk", "dbname", "cmd", "request_id"}, {TdsType.Int2, TdsType.Int2, TdsType.NVarChar, TdsType.NVarChar, TdsType.NVarChar, TdsType.NVarChar, TdsType.NVarChar, TdsType.NVarChar, TdsType.Int4}, LstRows, CByte(&HFF))
            Return 0
        End If
        ' sp_executesql (procedure id 10 on the wire): the statement, its parameters' declarations, then their values.
        If StrName = "#10" OrElse StrName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim ObjStatementFrame As New Frame With {.InProcedure = True}
            If LstArgs.Count > 1 Then RunScript("DECLARE " & CStr(LstArgs(1).Value), ObjStatementFrame)
            For Each ObjArg As ProcArgument In LstArgs.Skip(2)
                SetVariable(ObjStatementFrame, ObjArg.Name, ObjArg.Value)
            Next
            RunScript(CStr(LstArgs(0).Value), ObjStatementFrame)
            Return 0
        End If
        Dim ObjProc As CreateProcedureStatement = Store.GetProcedure(StrName)
        If ObjProc Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & StrName & "'.")
        Dim ObjFrame As New Frame With {.InProcedure = True}
        Dim DicBound As New Dictionary(Of ProcedureParameter, ProcArgument)
        For IntArg As Integer = 0 To LstArgs.Count - 1
            Dim StrArgName As String = LstArgs(IntArg).Name
            Dim ObjParam As ProcedureParameter = If(StrArgName = "", ObjProc.Parameters.ElementAtOrDefault(IntArg), ObjProc.Parameters.FirstOrDefault(Function(ObjItem) ObjItem.VariableName.Value.Equals(StrArgName, StringComparison.OrdinalIgnoreCase)))
            If ObjParam Is Nothing Then Throw New SqlError(8145, StrArgName & " is not a parameter for procedure " & StrName & ".")
            DicBound(ObjParam) = LstArgs(IntArg)
        Next
        For Each ObjParam As ProcedureParameter In ObjProc.Parameters
            Dim StrParam As String = ObjParam.VariableName.Value
            ObjFrame.Types(StrParam) = ObjParam.DataType
            If DicBound.ContainsKey(ObjParam) Then
                ObjFrame.Values(StrParam) = ConvertTo(DicBound(ObjParam).Value, ObjParam.DataType)
            ElseIf ObjParam.Value IsNot Nothing Then
                ObjFrame.Values(StrParam) = ConvertTo(Evaluate(ObjParam.Value, ObjFrame), ObjParam.DataType)
            Else
                Throw New SqlError(201, "Procedure or function '" & StrName & "' expects parameter '" & StrParam & "', which was not supplied.")
            End If
        Next
        RunStatements(ObjProc.StatementList.Statements, ObjFrame)
        For Each ObjPair As KeyValuePair(Of ProcedureParameter, ProcArgument) In DicBound
            If ObjPair.Key.Modifier = ParameterModifier.Output Then ObjPair.Value.Value = ObjFrame.Values(ObjPair.Key.VariableName.Value)
        Next
        Return ObjFrame.ReturnValue
    End Function

    Private Sub SetVariable(ByVal ObjFrame As Frame, ByVal StrName As String, ByVal ObjValue As Object)
        If Not ObjFrame.Types.ContainsKey(StrName) Then Throw New SqlError(137, "Must declare the scalar variable """ & StrName & """.")
        ObjFrame.Values(StrName) = ConvertTo(ObjValue, ObjFrame.Types(StrName))
    End Sub

    Private Function IsTrue(ByVal ObjPredicate As BooleanExpression, ByVal ObjFrame As Frame) As Boolean
        Dim LstVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim StrPredicate As String = Translate(ObjPredicate, LstVars)
        ' An IF's EXISTS predicate begins at its parenthesis, without the keyword.
        If TypeOf ObjPredicate Is ExistsPredicate AndAlso ObjPredicate.ScriptTokenStream(ObjPredicate.FirstTokenIndex).TokenType <> TSqlTokenType.Exists Then StrPredicate = " EXISTS" & StrPredicate
        Using ObjCmd As SqliteCommand = NewCommand("SELECT CASE WHEN " & StrPredicate & " THEN 1 ELSE 0 END", LstVars, ObjFrame)
            Return CLng(ObjCmd.ExecuteScalar()) = 1
        End Using
    End Function

    Private Function Evaluate(ByVal ObjExpression As ScalarExpression, ByVal ObjFrame As Frame) As Object
        Dim LstVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using ObjCmd As SqliteCommand = NewCommand("SELECT " & Translate(ObjExpression, LstVars), LstVars, ObjFrame)
            Dim ObjValue As Object = ObjCmd.ExecuteScalar()
            Return If(TypeOf ObjValue Is DBNull, Nothing, ObjValue)
        End Using
    End Function

    ''' <summary>A SQLite command with the T-SQL variables it names bound as parameters @v_name.</summary>
    Private Function NewCommand(ByVal StrSql As String, ByVal LstVars As HashSet(Of String), ByVal ObjFrame As Frame) As SqliteCommand
        PrepareViews()
        Dim ObjCmd As SqliteCommand = ObjPriDb.CreateCommand()
        ObjCmd.CommandText = StrSql
        StrPriLastSql = StrSql
        For Each StrVar As String In LstVars
            If Not ObjFrame.Types.ContainsKey(StrVar) Then Throw New SqlError(137, "Must declare the scalar variable """ & StrVar & """.")
            Dim ObjValue As Object = ObjFrame.Values(StrVar)
            If TypeOf ObjValue Is DateTime Then ObjValue = CDate(ObjValue).ToString("yyyy-MM-dd HH:mm:ss.fff")
            ObjCmd.Parameters.AddWithValue("@v_" & StrVar.Substring(1).ToLowerInvariant(), If(ObjValue, DBNull.Value))
        Next
        Return ObjCmd
    End Function

    ''' <summary>
    ''' The fragment's tokens as SQLite text: dbo. dropped, N'..' made plain, ISNULL made IFNULL, variables made parameters,
    ''' sys.X and INFORMATION_SCHEMA.X made temporary tables, DELETE given its FROM; keywords stay apart.
    ''' </summary>
    Private Function Translate(ByVal ObjFragment As TSqlFragment, ByVal LstVars As HashSet(Of String), Optional ByVal DicSubst As Dictionary(Of Integer, KeyValuePair(Of Integer, String)) = Nothing) As String
        Dim LstTokens As IList(Of TSqlParserToken) = ObjFragment.ScriptTokenStream
        Dim ObjText As New StringBuilder()
        Dim FunNext = Function(IntFrom As Integer) As Integer
                          Dim IntIndex As Integer = IntFrom + 1
                          While IntIndex < ObjFragment.LastTokenIndex AndAlso IsTrivia(LstTokens(IntIndex))
                              IntIndex += 1
                          End While
                          Return IntIndex
                      End Function
        Dim IntToken As Integer = ObjFragment.FirstTokenIndex
        While IntToken <= ObjFragment.LastTokenIndex
            If DicSubst IsNot Nothing AndAlso DicSubst.ContainsKey(IntToken) Then
                ObjText.Append(" ").Append(DicSubst(IntToken).Value)
                IntToken = DicSubst(IntToken).Key + 1
                Continue While
            End If
            Dim ObjToken As TSqlParserToken = LstTokens(IntToken)
            Dim IntNext As Integer = FunNext(IntToken)
            Dim BlnDotNext As Boolean = IntNext <= ObjFragment.LastTokenIndex AndAlso LstTokens(IntNext).TokenType = TSqlTokenType.Dot
            Dim StrName As String = ObjToken.Text.Trim("["c, "]"c)
            Select Case ObjToken.TokenType
                Case TSqlTokenType.WhiteSpace, TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment
                Case TSqlTokenType.Identifier, TSqlTokenType.QuotedIdentifier
                    If BlnDotNext AndAlso StrName.Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
                        IntToken = IntNext
                    ElseIf BlnDotNext AndAlso (StrName.Equals("sys", StringComparison.OrdinalIgnoreCase) OrElse StrName.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) Then
                        Dim StrView As String = (StrName & "_" & LstTokens(FunNext(IntNext)).Text.Trim("["c, "]"c)).ToLowerInvariant()
                        HstPriViews.Add(StrView)
                        ObjText.Append(" ").Append(StrView)
                        IntToken = FunNext(IntNext)
                    Else
                        ObjText.Append(" ").Append(If(StrName.Equals("ISNULL", StringComparison.OrdinalIgnoreCase), "IFNULL", ObjToken.Text))
                    End If
                Case TSqlTokenType.UnicodeStringLiteral
                    ObjText.Append(" ").Append(ObjToken.Text.Substring(1))
                Case TSqlTokenType.Variable
                    LstVars.Add(ObjToken.Text)
                    ObjText.Append(" @v_").Append(ObjToken.Text.Substring(1).ToLowerInvariant())
                Case TSqlTokenType.Delete
                    ObjText.Append(If(LstTokens(IntNext).TokenType = TSqlTokenType.From, " DELETE", " DELETE FROM"))
                Case TSqlTokenType.LessThan, TSqlTokenType.GreaterThan, TSqlTokenType.EqualsSign, TSqlTokenType.Bang
                    ' <>, >=, <= and != come as two tokens; they stay together.
                    If Not ObjText.ToString().EndsWith("<") AndAlso Not ObjText.ToString().EndsWith(">") AndAlso Not ObjText.ToString().EndsWith("!") OrElse IsTrivia(LstTokens(IntToken - 1)) Then ObjText.Append(" ")
                    ObjText.Append(ObjToken.Text)
                Case Else
                    ObjText.Append(" ").Append(ObjToken.Text)
            End Select
            IntToken += 1
        End While
        Return ObjText.ToString()
    End Function

    Private Shared Function IsTrivia(ByVal ObjToken As TSqlParserToken) As Boolean
        Return ObjToken.TokenType = TSqlTokenType.WhiteSpace OrElse ObjToken.TokenType = TSqlTokenType.SingleLineComment OrElse ObjToken.TokenType = TSqlTokenType.MultilineComment
    End Function

    Private Shared Function TextOf(ByVal ObjFragment As TSqlFragment) As String
        Dim ObjText As New StringBuilder()
        For IntToken As Integer = ObjFragment.FirstTokenIndex To ObjFragment.LastTokenIndex
            ObjText.Append(ObjFragment.ScriptTokenStream(IntToken).Text)
        Next
        Return ObjText.ToString()
    End Function

    ''' <summary>Fills the temporary tables that stand for the catalog views a statement names.</summary>
    Private Sub PrepareViews()
        For Each StrView As String In HstPriViews
            Select Case StrView
                Case "sys_objects"
                    ' Only tables ('U') and procedures ('P') are listed, under hashed ids; SQL
                    ' Server's sys.objects also holds views, constraints and other objects, under
                    ' ids it assigns itself.
                    Execute("CREATE TEMP TABLE IF NOT EXISTS sys_objects (name TEXT COLLATE NOCASE, object_id INT, type TEXT COLLATE NOCASE); DELETE FROM sys_objects;" &
                            "INSERT INTO sys_objects SELECT name, OBJECT_ID(name), 'U' FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'")
                    For Each StrProc As String In Store.ProcedureNames()
                        Execute("INSERT INTO sys_objects VALUES ('" & StrProc.Replace("'", "''") & "', " & Store.ObjectId(StrProc) & ", 'P')")
                    Next
                Case "sys_columns", "information_schema_columns"
                    Execute("CREATE TEMP TABLE IF NOT EXISTS " & StrView & " (TABLE_NAME TEXT COLLATE NOCASE, COLUMN_NAME TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, object_id INT, ORDINAL_POSITION INT, column_id INT, DATA_TYPE TEXT COLLATE NOCASE); DELETE FROM " & StrView & ";" &
                            "INSERT INTO " & StrView & " SELECT t.name, c.name, c.name, OBJECT_ID(t.name), c.cid + 1, c.cid + 1, lower(c.type) FROM main.sqlite_master t, pragma_table_info(t.name) c WHERE t.type = 'table' AND t.name NOT LIKE 'sqlite%'")
                Case "information_schema_parameters"
                    Execute("CREATE TEMP TABLE IF NOT EXISTS information_schema_parameters (SPECIFIC_NAME TEXT COLLATE NOCASE, PARAMETER_NAME TEXT COLLATE NOCASE, ORDINAL_POSITION INT, DATA_TYPE TEXT COLLATE NOCASE, PARAMETER_MODE TEXT); DELETE FROM information_schema_parameters")
                    For Each StrProc As String In Store.ProcedureNames()
                        Dim ObjProc As CreateProcedureStatement = Store.GetProcedure(StrProc)
                        For IntParam As Integer = 0 To ObjProc.Parameters.Count - 1
                            Dim ObjParam As ProcedureParameter = ObjProc.Parameters(IntParam)
                            Execute(String.Format("INSERT INTO information_schema_parameters VALUES ('{0}', '{1}', {2}, '{3}', '{4}')", StrProc.Replace("'", "''"), ObjParam.VariableName.Value, IntParam + 1, TypeNameOf(ObjParam.DataType).ToLowerInvariant(), If(ObjParam.Modifier = ParameterModifier.Output, "INOUT", "IN")))
                        Next
                    Next
                Case Else
                    HstPriViews.Clear()
                    Throw New SqlError(208, "Invalid object name '" & StrView & "'.")
            End Select
        Next
        HstPriViews.Clear()
    End Sub

    Private Sub CreateTable(ByVal ObjCreate As CreateTableStatement)
        Dim LstParts As New List(Of String)
        For Each ObjColumn As ColumnDefinition In ObjCreate.Definition.ColumnDefinitions
            Dim StrType As String = TypeNameOf(ObjColumn.DataType)
            Dim ObjSqlType As SqlDataTypeReference = CType(ObjColumn.DataType, SqlDataTypeReference)
            ' The length goes into the SQLite column type, which SQLite does not enforce, so a
            ' longer text is stored whole, unlike SQL Server, which refuses it with a truncation
            ' error.
            If ObjSqlType.Parameters.Count > 0 Then StrType &= "(" & String.Join(",", ObjSqlType.Parameters.Select(Function(ObjLit) ObjLit.Value)) & ")"
            Dim StrPart As String = "[" & ObjColumn.ColumnIdentifier.Value & "] "
            If ObjColumn.IdentityOptions IsNot Nothing Then
                ' Any IDENTITY seed and increment are ignored: SQLite numbers from 1 upward by 1.
                StrPart &= "INTEGER PRIMARY KEY AUTOINCREMENT"
            Else
                StrPart &= StrType & If(StrType.Contains("CHAR"), " COLLATE NOCASE", "")
                ' Only NOT NULL, a column PRIMARY KEY and DEFAULT are carried over; CHECK, FOREIGN
                ' KEY, column UNIQUE and table-level constraints are dropped, so SQLite enforces
                ' none of them, unlike SQL Server.
                For Each ObjConstraint As ConstraintDefinition In ObjColumn.Constraints
                    If TypeOf ObjConstraint Is NullableConstraintDefinition AndAlso Not CType(ObjConstraint, NullableConstraintDefinition).Nullable Then StrPart &= " NOT NULL"
                    If TypeOf ObjConstraint Is UniqueConstraintDefinition AndAlso CType(ObjConstraint, UniqueConstraintDefinition).IsPrimaryKey Then StrPart &= " PRIMARY KEY"
                Next
                If ObjColumn.DefaultConstraint IsNot Nothing Then StrPart &= " DEFAULT (" & Translate(ObjColumn.DefaultConstraint.Expression, New HashSet(Of String)) & ")"
            End If
            LstParts.Add(StrPart)
        Next
        Execute("CREATE TABLE [" & ObjCreate.SchemaObjectName.BaseIdentifier.Value & "] (" & String.Join(", ", LstParts) & ")")
    End Sub

    ''' <summary>Bit columns take 1/0 and 'True'/'False', as SQL Server converts them; the texts are stored as 1/0.</summary>
    Private Sub NormaliseBits(ByVal StrTable As String)
        If Not DicPriBitColumns.ContainsKey(StrTable) Then
            Dim LstBits As New List(Of String)
            Using ObjCmd As SqliteCommand = ObjPriDb.CreateCommand()
                ObjCmd.CommandText = "SELECT name FROM pragma_table_info($table) WHERE upper(type) = 'BIT'"
                ObjCmd.Parameters.AddWithValue("$table", StrTable)
                Using ObjReader As SqliteDataReader = ObjCmd.ExecuteReader()
                    While ObjReader.Read()
                        LstBits.Add(ObjReader.GetString(0))
                    End While
                End Using
            End Using
            DicPriBitColumns(StrTable) = LstBits
        End If
        For Each StrColumn As String In DicPriBitColumns(StrTable)
            Execute(String.Format("UPDATE [{0}] SET [{1}] = CASE lower(trim([{1}])) WHEN 'true' THEN 1 WHEN 'false' THEN 0 ELSE CAST(trim([{1}]) AS INTEGER) END WHERE typeof([{1}]) = 'text'", StrTable, StrColumn))
        Next
    End Sub

    Private Shared Function TypeNameOf(ByVal ObjType As DataTypeReference) As String
        Return CType(ObjType, SqlDataTypeReference).SqlDataTypeOption.ToString().ToUpperInvariant()
    End Function

    ''' <summary>A value converted to a declared T-SQL type: whole numbers, 1/0 for bit, Double, DateTime or text.</summary>
    Private Shared Function ConvertTo(ByVal ObjValue As Object, ByVal ObjType As DataTypeReference) As Object
        If ObjValue Is Nothing OrElse TypeOf ObjValue Is DBNull Then Return Nothing
        Dim StrType As String = TypeNameOf(ObjType)
        If StrType.Contains("CHAR") Then
            Dim StrValue As String = If(TypeOf ObjValue Is Boolean, If(CBool(ObjValue), "1", "0"), Convert.ToString(ObjValue, Globalization.CultureInfo.InvariantCulture))
            Dim ObjLength As Literal = CType(ObjType, SqlDataTypeReference).Parameters.FirstOrDefault()
            If TypeOf ObjLength Is IntegerLiteral Then StrValue = Left(StrValue, CInt(ObjLength.Value))
            Return StrValue
        End If
        Return ConvertTo(ObjValue, StrType)
    End Function

    Private Shared Function ConvertTo(ByVal ObjValue As Object, ByVal StrType As String) As Object
        Dim ObjCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Select Case StrType
            Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY" : Return If(Convert.ToString(ObjValue, ObjCulture).Trim() = "", 0.0, Convert.ToDouble(ObjValue, ObjCulture))
            ' A DATE value keeps its time of day here, unlike SQL Server, whose date type drops
            ' it.
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : Return If(TypeOf ObjValue Is DateTime, ObjValue, DateTime.Parse(Convert.ToString(ObjValue, ObjCulture), ObjCulture))
        End Select
        If TypeOf ObjValue Is Boolean Then Return If(CBool(ObjValue), 1L, 0L)
        Dim StrValue As String = Convert.ToString(ObjValue, ObjCulture).Trim()
        ' 'true' and 'false' give 1 and 0 for whole-number types as well as bit, and '1.5' is
        ' truncated to 1, unlike SQL Server, which takes those words only for bit and fails with
        ' error 245 converting '1.5' to int.
        If StrValue.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
        If StrValue.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
        If StrValue = "" Then Return 0L
        Dim DblValue As Double
        If Not Double.TryParse(StrValue, Globalization.NumberStyles.Float, ObjCulture, DblValue) Then Throw New SqlError(245, "Conversion failed when converting the nvarchar value '" & StrValue & "' to data type " & StrType.ToLowerInvariant() & ".")
        Dim LngValue As Long = CLng(Math.Truncate(DblValue))
        Return If(StrType = "BIT", If(LngValue <> 0, 1L, 0L), LngValue)
    End Function
End Class
