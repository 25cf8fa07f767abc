' Stand-in for SQL Server: a TDS listener on 127.0.0.1 that runs the program's T-SQL on SQLite.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Starts the listener; --fresh first removes the data folder, so the database is made anew.</summary>
    Sub Main(ByVal Args() As String)
        For Each StrLine As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "SqlServer.settings"))
            If StrLine.Contains("=") AndAlso Not StrLine.StartsWith("#") Then Settings(StrLine.Split("="c)(0).Trim()) = StrLine.Substring(StrLine.IndexOf("="c) + 1).Trim()
        Next
        Dim StrData As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, Settings("DataFolder")))
        If Args.Contains("--fresh") AndAlso Directory.Exists(StrData) Then Directory.Delete(StrData, True)
        Store.Open(StrData)
        Dim ObjListener As New TcpListener(IPAddress.Loopback, CInt(Settings("Port")))
        ObjListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Settings("Port") & ", database " & Settings("Database"))
        Do
            Dim ObjClient As TcpClient = ObjListener.AcceptTcpClient()
            Dim ObjThread As New Thread(Sub() Call New Session(ObjClient).Run())
            ObjThread.IsBackground = True
            ObjThread.Start()
        Loop
    End Sub
End Module
