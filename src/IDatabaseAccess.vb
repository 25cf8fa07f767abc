Imports System.Data.SqlClient

''' <summary>
''' The database operations of the program, implemented by ClsDatabaseAccess.
''' </summary>
Public Interface IDatabaseAccess
    ''' <summary>
    ''' The DataTable is passed ByRef, so an implementation may replace the caller's table object
    ''' itself; a select query is the only SQL this overload receives.
    ''' </summary>
    Function FunPubBatchUpdate(ByRef ObjLocDataTable As DataTable, ByVal StrLocSelectQuery As String) As Boolean
    ''' <summary>
    ''' Each of the insert, update and delete statements comes with its own parameter array, passed
    ''' ByRef like the table.
    ''' </summary>
    Function FunPubBatchUpdate(ByRef ObjLocDataTable As DataTable, ByVal StrLocInsertQuery As String, ByRef ArrLocInsertParameters() As SqlParameter, ByVal StrLocUpdateQuery As String, ByRef ArrLocUpdateParameters() As SqlParameter, ByVal StrLocDeleteQuery As String, ByRef ArrLocDeleteParameters() As SqlParameter) As Boolean
    Function FunPubExecuteStoredProc(ByVal StrLocStoredProcName As String) As Boolean
    Function FunPubExecuteStoredProc(ByVal StrLocStoredProcName As String, ByRef ArrLocSqlParameters() As SqlParameter) As Boolean
    ''' <summary>
    ''' Callers that leave out the last two arguments pass an empty table name and Nothing for the
    ''' parameter array.
    ''' </summary>
    Function FunPubExecuteStoredProc(ByRef ObjLocDataSet As DataSet, ByVal StrLocStpName As String, Optional ByVal StrLocTableName As String = "", Optional ByVal ArrSqlPara As SqlParameter() = Nothing) As Boolean
    Function FunPubGetDataReader(ByVal StrLocSQLQuery As String) As SqlDataReader
    Function FunPubGetDataReader(ByVal StrLocStoredProcName As String, ByRef ArrLocSqlParameters() As SqlParameter) As SqlDataReader
    Function FunPubGetDataSet(ByRef ObjLocDataSet As DataSet, ByVal StrLocSQLQuery As String, Optional ByVal StrLocTableName As String = "") As Boolean
    ''' <summary>
    ''' Leaving out the last argument passes True for BlnLocClearDataTable.
    ''' </summary>
    Function FunPubGetDataTable(ByRef ObjLocDataTable As DataTable, ByVal StrLocSQLQuery As String, Optional ByVal BlnLocClearDataTable As Boolean = True) As Boolean
    Function FunPubGetSingleField(ByVal StrLocSQLQuery As String) As String
    Function FunPubGetSingleFieldWithTrans(ByVal StrLocSQLQuery As String) As String
    Function FunPubInsertUpdateDelete(ByVal StrLocSQLQuery As String, Optional ByVal ArrLocSqlParameters() As SqlParameter = Nothing) As Boolean
    ''' <summary>
    ''' These three take and return nothing, so any transaction they act on is kept by the
    ''' implementing object between calls.
    ''' </summary>
    Sub BeginTransaction()
    Sub CommitTransaction()
    Sub RollbackTransaction()
End Interface
