' Stand-in for the SQL-DMO COM library: the members the program calls, on System.Data.SqlClient.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace SQLDMO
    Public Class SQLServer
        Public Property LoginSecure As Boolean
        Private StrPriConnection As String = ""

        ''' <summary>Opens a connection to prove the login; a secure login asks for integrated security.</summary>
        Public Sub Connect(ByVal ServerName As String, ByVal Login As String, ByVal Password As String)
            Dim ObjBuilder As New SqlConnectionStringBuilder()
            ObjBuilder.DataSource = ServerName
            If LoginSecure Then
                ObjBuilder.IntegratedSecurity = True
            Else
                ObjBuilder.UserID = Login
                ObjBuilder.Password = Password
            End If
            ' The connection is closed again at once and only its string is kept, unlike SQL-DMO,
            ' whose Connect holds the connection open until DisConnect.
            Using ObjCnn As New SqlConnection(ObjBuilder.ConnectionString)
                ObjCnn.Open()
            End Using
            StrPriConnection = ObjBuilder.ConnectionString
        End Sub

        ''' <summary>The server's sp_who, one row per session.</summary>
        Public Function EnumProcesses() As QueryResults
            Dim ObjTable As New DataTable()
            Using ObjCnn As New SqlConnection(StrPriConnection)
                ObjCnn.Open()
                Using ObjAdapter As New SqlDataAdapter("EXEC sp_who", ObjCnn)
                    ObjAdapter.Fill(ObjTable)
                End Using
            End Using
            Return New QueryResults(ObjTable)
        End Function

        ''' <summary>Ends the login; the calls above each close their own connection.</summary>
        Public Sub DisConnect()
            StrPriConnection = ""
        End Sub

        Public ReadOnly Property Databases As DatabaseList
            Get
                Return New DatabaseList(StrPriConnection)
            End Get
        End Property
    End Class

    Public Class QueryResults
        Private ObjPriTable As DataTable

        Friend Sub New(ByVal ObjTable As DataTable)
            ObjPriTable = ObjTable
        End Sub

        Public ReadOnly Property Rows As Integer
            Get
                Return ObjPriTable.Rows.Count
            End Get
        End Property

        ''' <summary>Rows and columns count from 1.</summary>
        Public Function GetColumnString(ByVal Row As Integer, ByVal Column As Integer) As String
            Return Convert.ToString(ObjPriTable.Rows(Row - 1)(Column - 1))
        End Function
    End Class

    Public Class DatabaseList
        Private StrPriConnection As String

        Friend Sub New(ByVal StrConnection As String)
            StrPriConnection = StrConnection
        End Sub

        Public Function Item(ByVal Name As String) As Database
            ' The name is not checked here, unlike SQL-DMO, whose Databases collection raises an
            ' error for a name it lacks; a wrong name fails only when a call opens the connection.
            Return New Database(New SqlConnectionStringBuilder(StrPriConnection) With {.InitialCatalog = Name}.ConnectionString)
        End Function
    End Class

    Public Class Database
        Private StrPriConnection As String

        Friend Sub New(ByVal StrConnection As String)
            StrPriConnection = StrConnection
        End Sub

        ''' <summary>Runs the script's batches, split at GO lines; the server's error is raised.</summary>
        Public Sub ExecuteImmediate(ByVal Command As String)
            Using ObjCnn As New SqlConnection(StrPriConnection)
                ObjCnn.Open()
                For Each StrBatch As String In Regex.Split(Command, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If StrBatch.Trim() <> "" Then
                        Using ObjCmd As New SqlCommand(StrBatch, ObjCnn)
                            ObjCmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            End Using
        End Sub
    End Class
End Namespace
