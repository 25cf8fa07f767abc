' Wraps one open SQL Server connection per instance and runs queries, stored procedures and
' adapter batch updates on it, with all of them sharing that connection, an optional transaction
' and one command timeout. Instances come only from FunPubCreateDatabaseClass, which refuses a new
' one once three counted instances are live; the private constructor opens the connection, first
' with Windows authentication and then with user ID and password. A caller creates an instance,
' may call BeginTransaction, runs the data methods, commits or rolls back, and then calls Dispose
' to close the connection and give back its place in the count. Each data method catches its own
' errors, passes them to ErrorLog and reports failure through its return value instead of
' throwing.
Imports System.Configuration
Imports System.Data.SqlClient

Public Class ClsDatabaseAccess
    Implements IDatabaseAccess
    Implements IDisposable
    ''' <summary>
    ''' Opened once in the constructor and used by every command this instance builds; Dispose
    ''' closes it.
    ''' </summary>
    Private ObjPriSqlConnection As SqlConnection
    ''' <summary>
    ''' Set by BeginTransaction and attached to most commands, so they join the open transaction; it
    ''' is Nothing until a transaction is begun.
    ''' </summary>
    Private ObjPriSqlTransaction As SqlTransaction
    ''' <summary>
    ''' Default command timeout in seconds, since SqlCommand.CommandTimeout counts seconds; it is
    ''' used at start and by the reset property.
    ''' </summary>
    Private Const PriConstResetCmdTimeOut As Short = 200
    ''' <summary>
    ''' Applied to each command that sets CommandTimeout, so a change through the properties below
    ''' affects all later calls on this instance.
    ''' </summary>
    Private PriIntDbCommandTimeOut As Short = PriConstResetCmdTimeOut
    ''' <summary>
    ''' Shared by every instance in the process; the constructor adds one only after a successful
    ''' open, and Dispose subtracts one only for counted instances.
    ''' </summary>
    Private Shared IntPriInstanceCount As Short = 0
    ''' <summary>
    ''' True once this instance took one of the counted places, which Dispose gives back.
    ''' </summary>
    Private BlnPriCounted As Boolean
#Region "Setting Timeout Properties"
    ''' <summary>
    ''' Sets the timeout for all later commands on this instance, for example 600 for long-running
    ''' work; it stays until changed again.
    ''' </summary>
    WriteOnly Property FunPubSetCmdTimeOutArcv() As Short
        Set(ByVal value As Short)
            PriIntDbCommandTimeOut = value
        End Set
    End Property
    ''' <summary>
    ''' Passing True restores the 200-second default, and passing False leaves the current timeout
    ''' unchanged.
    ''' </summary>
    WriteOnly Property FunPubSetCmdTimeOutDefault() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                PriIntDbCommandTimeOut = PriConstResetCmdTimeOut
            End If
        End Set
    End Property
#End Region

#Region "Creating Database Object"
    ''' <summary>
    ''' The only way to get an instance, because the constructor is private. For example, with three
    ''' counted instances open, the next call shows a message and returns Nothing; after one is
    ''' disposed the count drops to 2 and the next call succeeds.
    ''' </summary>
    Public Shared Function FunPubCreateDatabaseClass() As ClsDatabaseAccess
        Try
            If IntPriInstanceCount >= 3 Then
                MsgBox("More Instances Are Not Allowed", MsgBoxStyle.Information, "ClsDatabaseAccess")
                Return Nothing
            Else
                Return New ClsDatabaseAccess
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPubCreateDatabaseClass", False)
        End Try
        Return Nothing
    End Function
#End Region

#Region "Constructor"
    Private Sub New()
        Dim StrLocConString As String = ""
        Dim IntLocDBType As Integer = 0
        Try
            ' The setting comes as a string and is converted implicitly; a value that cannot be
            ' converted throws and falls back to 0. Only the value 1 picks the ServerExp key; any
            ' other value uses Server.
            IntLocDBType = ConfigurationManager.AppSettings("DBEngineType")
        Catch ex As Exception
            IntLocDBType = 0
        End Try
        Try
            '**************Changes to see whether connection with just DB can be made or one with ID and pwd
            If IntLocDBType = 1 Then
                ' First attempt: integrated Windows security against the database named in
                ' StrPubUserDatabase.
                StrLocConString = "Server=" & ConfigurationManager.AppSettings("ServerExp") & ";Database=" & StrPubUserDatabase & ";Integrated Security = True "
            Else
                StrLocConString = "Server=" & ConfigurationManager.AppSettings("Server") & ";Database=" & StrPubUserDatabase & ";Integrated Security = True "
            End If
            Try
                If Not IsNothing(ObjPriSqlConnection) Then
                    ObjPriSqlConnection.Close()
                End If

                ObjPriSqlConnection = New SqlConnection
                ObjPriSqlConnection.ConnectionString = StrLocConString
                ObjPriSqlConnection.Open()
            Catch SQLExp As SqlException
                ObjPriSqlConnection = Nothing
                If IntLocDBType = 1 Then
                    ' Second attempt signs in with StrPubUserID and StrPubUserPWD. Only the
                    ' ServerExp form enables MultipleActiveResultSets, which lets several readers
                    ' stay open on this connection together.
                    StrLocConString = "Server=" & ConfigurationManager.AppSettings("ServerExp") & ";Uid=" & StrPubUserID & ";Pwd=" & StrPubUserPWD & ";Database=" & StrPubUserDatabase & ";MultipleActiveResultSets = true"
                Else
                    StrLocConString = "Server=" & ConfigurationManager.AppSettings("Server") & ";Uid=" & StrPubUserID & ";Pwd=" & StrPubUserPWD & ";Database=" & StrPubUserDatabase & ";"
                End If
                If Not IsNothing(ObjPriSqlConnection) Then
                    ObjPriSqlConnection.Close()
                End If

                ObjPriSqlConnection = New SqlConnection
                ObjPriSqlConnection.ConnectionString = StrLocConString
                ObjPriSqlConnection.Open()
            End Try
            ' Reached only after one of the two opens succeeds, so an instance whose opens both
            ' fail is still returned but never counted.
            IntPriInstanceCount += 1
            BlnPriCounted = True
        Catch ex As Exception
            Dim StrLocLogConString As String = StrLocConString
            ' The password is masked before the connection string goes into the error log.
            If Not String.IsNullOrEmpty(StrPubUserPWD) Then StrLocLogConString = StrLocLogConString.Replace(StrPubUserPWD, "*****")
            ErrorLog(ex, "ClsDatabaseAccess.New" & vbCrLf & StrLocLogConString, False)
        Finally
            StrLocConString = Nothing
            IntLocDBType = Nothing
        End Try
    End Sub
#End Region

#Region "Database Functions"
#Region "Update"
    ''' <summary>
    ''' Derives the insert, update and delete commands from the select query's schema through
    ''' SqlCommandBuilder, so the select must return the table's key columns for updates and deletes
    ''' to be generated. Rows are sent according to their RowState: Added rows are inserted,
    ''' Modified rows updated and Deleted rows deleted.
    ''' </summary>
    Public Function FunPubBatchUpdate(ByRef ObjLocDataTable As DataTable, ByVal StrLocSelectQuery As String) As Boolean Implements IDatabaseAccess.FunPubBatchUpdate
        Dim ObjLocSqlCmd As SqlCommand
        Dim ObjLocSqlDA As SqlDataAdapter
        Dim ObjLocSqlBuilder As SqlCommandBuilder
        Try
            ObjLocSqlCmd = New SqlCommand(StrLocSelectQuery, ObjPriSqlConnection)
            ObjLocSqlCmd.CommandTimeout = PriIntDbCommandTimeOut
            ObjLocSqlDA = New SqlDataAdapter(ObjLocSqlCmd)
            ObjLocSqlBuilder = New SqlCommandBuilder(ObjLocSqlDA)
            ' Bracket quoting lets generated commands handle column names that contain spaces or
            ' are reserved words.
            ObjLocSqlBuilder.QuotePrefix = "["
            ObjLocSqlBuilder.QuoteSuffix = "]"
            ' Set before the commands are generated, so the builder's insert, update and delete
            ' commands run inside the open transaction as well.
            ObjLocSqlDA.SelectCommand.Transaction = ObjPriSqlTransaction
            ObjLocSqlDA.UpdateCommand = ObjLocSqlBuilder.GetUpdateCommand
            ObjLocSqlDA.InsertCommand = ObjLocSqlBuilder.GetInsertCommand
            ObjLocSqlDA.DeleteCommand = ObjLocSqlBuilder.GetDeleteCommand
            ' Stops at the first failing row; earlier rows are already sent and committed unless a
            ' transaction is open and is rolled back.
            ObjLocSqlDA.Update(ObjLocDataTable)
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubBatchUpdate" & vbCrLf & StrLocSelectQuery, False)
            Return False
        Finally
            ObjLocSqlCmd = Nothing
            ObjLocSqlDA = Nothing
            ObjLocSqlBuilder = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses caller-written insert, update and delete statements instead of generated ones; each
    ''' parameter takes its row value through its SourceColumn. An empty statement leaves that
    ''' command unset, so the table must hold no rows in that state, or Update throws and the method
    ''' returns False.
    ''' </summary>
    Public Function FunPubBatchUpdate(ByRef ObjLocDataTable As DataTable, ByVal StrLocInsertQuery As String, ByRef ArrLocInsertParameters() As SqlParameter, ByVal StrLocUpdateQuery As String, ByRef ArrLocUpdateParameters() As SqlParameter, ByVal StrLocDeleteQuery As String, ByRef ArrLocDeleteParameters() As SqlParameter) As Boolean Implements IDatabaseAccess.FunPubBatchUpdate
        Dim ObjLocSqlCmdInsert As SqlCommand = Nothing
        Dim ObjLocSqlCmdUpdate As SqlCommand = Nothing
        Dim ObjLocSqlCmdDelete As SqlCommand = Nothing
        Dim ObjLocSqlDA As SqlDataAdapter
        Try
            ObjLocSqlDA = New SqlDataAdapter
            ' A Nothing table returns False without logging anything.
            If Not IsNothing(ObjLocDataTable) Then
                If StrLocInsertQuery <> "" Then
                    ObjLocSqlCmdInsert = New SqlCommand(StrLocInsertQuery, ObjPriSqlConnection)
                    ObjLocSqlCmdInsert.CommandTimeout = PriIntDbCommandTimeOut
                    ObjLocSqlDA.InsertCommand = ObjLocSqlCmdInsert
                    Dim IntLocCnt As Short = 0
                    ' When a statement is given, its parameter array must not be Nothing, because
                    ' reading Length on it throws and the whole call fails.
                    While IntLocCnt <= ArrLocInsertParameters.Length - 1
                        ObjLocSqlCmdInsert.Parameters.Add(ArrLocInsertParameters(IntLocCnt))
                        IntLocCnt += 1
                    End While
                    ObjLocSqlCmdInsert.Transaction = ObjPriSqlTransaction
                End If

                If StrLocUpdateQuery <> "" Then
                    ObjLocSqlCmdUpdate = New SqlCommand(StrLocUpdateQuery, ObjPriSqlConnection)
                    ObjLocSqlCmdUpdate.CommandTimeout = PriIntDbCommandTimeOut
                    ObjLocSqlDA.UpdateCommand = ObjLocSqlCmdUpdate
                    Dim IntLocCnt As Short = 0
                    While IntLocCnt <= ArrLocUpdateParameters.Length - 1
                        ObjLocSqlCmdUpdate.Parameters.Add(ArrLocUpdateParameters(IntLocCnt))
                        IntLocCnt += 1
                    End While
                    ObjLocSqlCmdUpdate.Transaction = ObjPriSqlTransaction
                End If

                If StrLocDeleteQuery <> "" Then
                    ObjLocSqlCmdDelete = New SqlCommand(StrLocDeleteQuery, ObjPriSqlConnection)
                    ObjLocSqlCmdDelete.CommandTimeout = PriIntDbCommandTimeOut
                    ObjLocSqlDA.DeleteCommand = ObjLocSqlCmdDelete
                    Dim IntLocCnt As Short = 0
                    While IntLocCnt <= ArrLocDeleteParameters.Length - 1
                        ObjLocSqlCmdDelete.Parameters.Add(ArrLocDeleteParameters(IntLocCnt))
                        IntLocCnt += 1
                    End While
                    ObjLocSqlCmdDelete.Transaction = ObjPriSqlTransaction
                End If

                ObjLocSqlDA.Update(ObjLocDataTable)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Builds the log text from all three statements, one per line, with an unused
            ' statement showing as a blank line.
            Dim StrLocCurrQuery As String = ""
            Try
                StrLocCurrQuery = StrLocCurrQuery & StrLocInsertQuery & vbCrLf
            Catch exp As Exception
            End Try
            Try
                StrLocCurrQuery = StrLocCurrQuery & StrLocUpdateQuery & vbCrLf
            Catch exp As Exception
            End Try

            Try
                StrLocCurrQuery = StrLocCurrQuery & StrLocDeleteQuery & vbCrLf
            Catch exp As Exception
            End Try
            ErrorLog(ex, "FunPubBatchUpdate" & vbCrLf & StrLocCurrQuery, False)
            Return False
        Finally
            ' Clearing releases the caller's SqlParameter objects, since a parameter can belong to
            ' only one command's collection at a time, so the same arrays can be passed to a later
            ' call.
            If Not IsNothing(ObjLocSqlCmdInsert) Then ObjLocSqlCmdInsert.Parameters.Clear()
            If Not IsNothing(ObjLocSqlCmdUpdate) Then ObjLocSqlCmdUpdate.Parameters.Clear()
            If Not IsNothing(ObjLocSqlCmdDelete) Then ObjLocSqlCmdDelete.Parameters.Clear()
            ObjLocSqlCmdInsert = Nothing
            ObjLocSqlCmdDelete = Nothing
            ObjLocSqlCmdUpdate = Nothing
            ObjLocSqlDA = Nothing
        End Try
    End Function

#End Region

#Region "Run Stored Procedures"
    ''' <summary>
    ''' Runs a parameterless procedure inside any open transaction; True means only that no
    ''' exception occurred, not that any rows were affected.
    ''' </summary>
    Public Function FunPubExecuteStoredProc(ByVal StrLocStoredProcName As String) As Boolean Implements IDatabaseAccess.FunPubExecuteStoredProc
        Dim ObjLocCmdStoredProc As SqlCommand
        Try
            ObjLocCmdStoredProc = New SqlCommand(StrLocStoredProcName, ObjPriSqlConnection)
            ObjLocCmdStoredProc.CommandType = CommandType.StoredProcedure
            ObjLocCmdStoredProc.Transaction = ObjPriSqlTransaction
            ObjLocCmdStoredProc.CommandTimeout = PriIntDbCommandTimeOut
            ObjLocCmdStoredProc.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubExecuteStoredProc  " & vbCrLf & StrLocStoredProcName, False)
            Return False
        Finally
            ObjLocCmdStoredProc = Nothing
        End Try
    End Function

    Public Function FunPubExecuteStoredProc(ByVal StrLocStoredProcName As String, ByRef ArrLocSqlParameters() As SqlParameter) As Boolean Implements IDatabaseAccess.FunPubExecuteStoredProc
        Dim ObjLocCmdStoredProc As SqlCommand
        Try
            ObjLocCmdStoredProc = New SqlCommand(StrLocStoredProcName, ObjPriSqlConnection)
            ObjLocCmdStoredProc.CommandType = CommandType.StoredProcedure
            ObjLocCmdStoredProc.Transaction = ObjPriSqlTransaction
            ObjLocCmdStoredProc.CommandTimeout = PriIntDbCommandTimeOut
            ' The array must not be Nothing. Output and return-value parameters in it still hold
            ' the values the procedure set after the call returns, even though the Finally block
            ' clears them from the command.
            For IntLocCnt As Short = 0 To ArrLocSqlParameters.Length - 1
                ObjLocCmdStoredProc.Parameters.Add(ArrLocSqlParameters(IntLocCnt))
            Next
            ObjLocCmdStoredProc.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubExecuteStoredProc  " & vbCrLf & StrLocStoredProcName, False)
            Return False
        Finally
            ' Clearing detaches the caller's parameters, so the same array can be passed again.
            If Not IsNothing(ObjLocCmdStoredProc) Then ObjLocCmdStoredProc.Parameters.Clear()
            ObjLocCmdStoredProc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's DataSet from the procedure's result sets. ArrSqlPara is optional here,
    ''' unlike the other overload.
    ''' </summary>
    Public Function FunPubExecuteStoredProc(ByRef ObjLocDataSet As DataSet, ByVal StrLocStpName As String, Optional ByVal StrLocTableName As String = "", Optional ByVal ArrSqlPara As SqlParameter() = Nothing) As Boolean Implements IDatabaseAccess.FunPubExecuteStoredProc
        Dim ObjLocCmd As SqlCommand
        Dim ObjLocDA As SqlDataAdapter
        Try
            ObjLocCmd = New SqlCommand()
            With ObjLocCmd
                .CommandType = CommandType.StoredProcedure
                .Connection = ObjPriSqlConnection
                .Transaction = ObjPriSqlTransaction
                .CommandText = StrLocStpName
                .CommandTimeout = PriIntDbCommandTimeOut
                If Not IsNothing(ArrSqlPara) Then
                    For IntLocCnt As Short = 0 To ArrSqlPara.Length - 1
                        .Parameters.Add(ArrSqlPara(IntLocCnt))
                    Next
                End If
            End With
            ObjLocDA = New SqlDataAdapter(ObjLocCmd)
            ' With a name, the first result set becomes that table and later ones get the name
            ' plus 1, 2 and so on; without one, the adapter uses Table, Table1 and so on. Fill
            ' adds to any rows already in the DataSet.
            If StrLocTableName <> "" Then
                ObjLocDA.Fill(ObjLocDataSet, StrLocTableName)
            Else
                ObjLocDA.Fill(ObjLocDataSet)
            End If
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubExecuteStoredProc" & vbCrLf & StrLocStpName, False)
            Return False
        Finally
            If Not IsNothing(ObjLocCmd) Then ObjLocCmd.Parameters.Clear()
            ObjLocCmd = Nothing
            ObjLocDA = Nothing
        End Try
    End Function
#End Region

#Region "Get From Database"
    ''' <summary>
    ''' No transaction is attached, so call this only while no transaction is open, because
    ''' SqlClient rejects such a command. The returned reader keeps the connection busy, and the
    ''' caller must close it before the next command, unless MultipleActiveResultSets is on.
    ''' </summary>
    Public Function FunPubGetDataReader(ByVal StrLocSQLQuery As String) As SqlDataReader Implements IDatabaseAccess.FunPubGetDataReader
        Dim ObjLocCmd As SqlCommand
        Try
            ObjLocCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection)
            ObjLocCmd.CommandTimeout = PriIntDbCommandTimeOut
            Dim ObjLocDataReaderLocal As SqlDataReader = ObjLocCmd.ExecuteReader
            Return ObjLocDataReaderLocal
        Catch ex As Exception
            ErrorLog(ex, "FunPubGetDataReader  " & vbCrLf & StrLocSQLQuery, False)
            Return Nothing
        Finally
            ObjLocCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The stored-procedure form of the reader call, with the same rules on transactions and
    ''' closing. The parameters stay attached to the command because nothing clears them here.
    ''' </summary>
    Public Function FunPubGetDataReader(ByVal StrLocStoredProcName As String, ByRef ArrLocSqlParameters() As SqlParameter) As SqlDataReader Implements IDatabaseAccess.FunPubGetDataReader
        Dim ObjLocCmd As SqlCommand
        Try
            ObjLocCmd = New SqlCommand(StrLocStoredProcName, ObjPriSqlConnection)
            With ObjLocCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = StrLocStoredProcName
                .Connection = ObjPriSqlConnection
                .CommandTimeout = PriIntDbCommandTimeOut
                For IntLocCnt As Short = 0 To ArrLocSqlParameters.Length - 1
                    .Parameters.Add(ArrLocSqlParameters(IntLocCnt))
                Next
            End With

            Dim ObjLocDataReaderLocal As SqlDataReader = ObjLocCmd.ExecuteReader
            Return ObjLocDataReaderLocal
        Catch ex As Exception
            ErrorLog(ex, "FunPubGetDataReader  " & vbCrLf & StrLocStoredProcName, False)
            Return Nothing
        Finally
            ObjLocCmd = Nothing
        End Try
    End Function

    Public Function FunPubGetDataSet(ByRef ObjLocDataSet As DataSet, ByVal StrLocSQLQuery As String, Optional ByVal StrLocTableName As String = "") As Boolean Implements IDatabaseAccess.FunPubGetDataSet
        Dim ObjLocSqlCmd As SqlCommand
        Dim ObjLocSQLDA As SqlDataAdapter
        Try
            ObjLocSqlCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection)
            ObjLocSqlCmd.Transaction = ObjPriSqlTransaction
            ObjLocSQLDA = New SqlDataAdapter(ObjLocSqlCmd)
            ' Setting the timeout after the adapter is built still applies, because the adapter
            ' holds this same command object.
            ObjLocSqlCmd.CommandTimeout = PriIntDbCommandTimeOut
            If StrLocTableName <> "" Then
                ObjLocSQLDA.Fill(ObjLocDataSet, StrLocTableName)
            Else
                ObjLocSQLDA.Fill(ObjLocDataSet)
            End If
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubGetDataSet  " & vbCrLf & StrLocSQLQuery, False)
            Return False
        Finally
            ObjLocSqlCmd = Nothing
            ObjLocSQLDA = Nothing
        End Try
    End Function

    ''' <summary>
    ''' By default the rows are cleared first, so the table holds only the new result. With False,
    ''' fetched rows are appended, or they replace existing rows that have the same primary key
    ''' value.
    ''' </summary>
    Public Function FunPubGetDataTable(ByRef ObjLocDataTable As DataTable, ByVal StrLocSQLQuery As String, Optional ByVal BlnLocClearDataTable As Boolean = True) As Boolean Implements IDatabaseAccess.FunPubGetDataTable
        Dim ObjLocCmd As SqlCommand
        Dim ObjLocSqlDA As SqlDataAdapter
        Try
            If BlnLocClearDataTable Then ObjLocDataTable.Rows.Clear()
            ObjLocCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection)
            ObjLocCmd.Transaction = ObjPriSqlTransaction
            ObjLocCmd.CommandTimeout = PriIntDbCommandTimeOut
            ObjLocSqlDA = New SqlDataAdapter(ObjLocCmd)
            ObjLocSqlDA.Fill(ObjLocDataTable)
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubGetDataTable   " & vbCrLf & StrLocSQLQuery, False)
            Return False
        Finally
            ObjLocCmd = Nothing
            ObjLocSqlDA = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text; for example, a count of 5 gives "5". No
    ''' rows, a NULL value and an error all give "", so callers cannot tell them apart. It runs
    ''' outside any transaction and with SqlCommand's default timeout rather than the class setting.
    ''' </summary>
    Public Function FunPubGetSingleField(ByVal StrLocSQLQuery As String) As String Implements IDatabaseAccess.FunPubGetSingleField
        Dim ObjLocCmd As SqlCommand
        Try
            ObjLocCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection)
            Dim ObjLodValue As Object = ObjLocCmd.ExecuteScalar
            If Not IsNothing(ObjLodValue) Then
                Return Convert.ToString(ObjLodValue)
            Else
                Return ""
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPubGetSingleField  " & vbCrLf & StrLocSQLQuery, False)
            Return ""
        Finally
            ObjLocCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The same as FunPubGetSingleField, except that the command joins the open transaction when
    ''' there is one, so it can read rows that transaction has changed but not yet committed.
    ''' </summary>
    Public Function FunPubGetSingleFieldWithTrans(ByVal StrLocSQLQuery As String) As String Implements IDatabaseAccess.FunPubGetSingleFieldWithTrans
        Dim objLocCmd As SqlCommand
        Try
            If Not ObjPriSqlTransaction Is Nothing Then
                objLocCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection, ObjPriSqlTransaction)
            Else
                objLocCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection)
            End If

            Dim ObjLodValue As Object = objLocCmd.ExecuteScalar
            If Not IsNothing(ObjLodValue) Then
                Return Convert.ToString(ObjLodValue)
            Else
                Return ""
            End If
        Catch ex As Exception
            ErrorLog(ex, "FunPubGetSingleField  " & vbCrLf & StrLocSQLQuery, False)
            Return ""
        Finally
            objLocCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Values given in ArrLocSqlParameters are sent apart from the text, as its @ parameters.
    ''' </summary>
    Public Function FunPubInsertUpdateDelete(ByVal StrLocSQLQuery As String, Optional ByVal ArrLocSqlParameters() As SqlParameter = Nothing) As Boolean Implements IDatabaseAccess.FunPubInsertUpdateDelete
        Dim ObjLocSqlCmd As SqlCommand
        Try
            ObjLocSqlCmd = New SqlCommand(StrLocSQLQuery, ObjPriSqlConnection)
            ObjLocSqlCmd.Transaction = Me.ObjPriSqlTransaction
            ObjLocSqlCmd.CommandTimeout = PriIntDbCommandTimeOut
            If Not IsNothing(ArrLocSqlParameters) Then ObjLocSqlCmd.Parameters.AddRange(ArrLocSqlParameters)
            ' The number of rows affected is discarded, so an UPDATE that matches no rows still
            ' returns True.
            ObjLocSqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ErrorLog(ex, "FunPubInsertUpdateDelete   " & vbCrLf & StrLocSQLQuery, False)
            Return False
        Finally
            If Not IsNothing(ObjLocSqlCmd) Then ObjLocSqlCmd.Parameters.Clear()
            ObjLocSqlCmd = Nothing
        End Try
    End Function
#End Region

#Region "Transaction Processing"
    ''' <summary>
    ''' Only one transaction per connection is allowed; a second call before commit or rollback
    ''' fails, is logged, and leaves the earlier transaction in the field.
    ''' </summary>
    Public Sub BeginTransaction() Implements IDatabaseAccess.BeginTransaction
        Try
            ObjPriSqlTransaction = ObjPriSqlConnection.BeginTransaction
        Catch ex As Exception
            ErrorLog(ex, "BeginTransaction", False)
        End Try
    End Sub

    Public Sub CommitTransaction() Implements IDatabaseAccess.CommitTransaction
        Try
            ' The field keeps the committed transaction object afterward; it is not reset to
            ' Nothing.
            ObjPriSqlTransaction.Commit()

        Catch ex As Exception
            ErrorLog(ex, "CommitTransaction", False)
            ' A failed commit is logged first and then rolled back, so none of the transaction's
            ' work stays.
            ObjPriSqlTransaction.Rollback()
        End Try
    End Sub

    Public Sub RollbackTransaction() Implements IDatabaseAccess.RollbackTransaction
        Try
            ' If no transaction was begun, the field is Nothing and the resulting error is caught
            ' and logged.
            ObjPriSqlTransaction.Rollback()
        Catch ex As Exception
            ErrorLog(ex, "RollbackTransaction", False)
        End Try
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Makes a second Dispose call do nothing, so the shared count is decremented at most once per
    ''' instance.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ObjPriSqlTransaction = Nothing
                ' Closing gives the connection back; clearing the transaction field first means no
                ' command can use it afterward.
                If ObjPriSqlConnection.State = ConnectionState.Open Then
                    ObjPriSqlConnection.Close()
                End If
                ObjPriSqlConnection = Nothing
            End If
            ' Checking BlnPriCounted keeps an instance whose open failed from taking back a place
            ' it never took.
            If BlnPriCounted Then IntPriInstanceCount -= 1

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime no finalization is needed, because Dispose(True) has already released
        ' the connection.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
