' Part of the SQL Server stand-in: the TDS protocol side.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' One client connection: the TDS 7.4 messages that SqlClient sends (PRELOGIN, LOGIN7, SQL batch,
''' RPC, transaction manager requests, attention) and the token stream of the answers.
''' </summary>
Partial Public Class Session
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared IntPriNextSpid As Integer = 50
    Public Shared ReadOnly Sessions As New Concurrent.ConcurrentDictionary(Of Integer, Session)

    Private ObjPriClient As TcpClient
    Private ObjPriStream As Stream
    Private IntPriPacketSize As Integer = 4096
    Public ReadOnly Spid As Integer
    Public LoginName As String = ""
    Private ObjPriOut As New BinaryWriter(New MemoryStream(), Encoding.Unicode)

    ''' <summary>Types of the values that cross the wire.</summary>
    Public Enum TdsType
        Int1
        Int2
        Int4
        Int8
        Bit
        Float
        DateTime
        NVarChar
    End Enum

    Public Sub New(ByVal ObjClient As TcpClient)
        Me.New()
        ObjPriClient = ObjClient
        ObjPriStream = ObjClient.GetStream()
    End Sub

    Public Sub New()
        ' Session IDs only count upward from 51 and are never reused, whereas SQL Server hands out
        ' and reuses its own session IDs.
        Spid = Threading.Interlocked.Increment(IntPriNextSpid)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim BytStatus As Byte
                Dim BytType As Byte
                Dim BytMsg() As Byte = ReadMessage(BytType, BytStatus)
                If BytMsg Is Nothing Then Exit Do
                If (BytStatus And &H18) <> 0 Then ResetSession()
                Dim ObjIn As New BinaryReader(New MemoryStream(BytMsg), Encoding.Unicode)
                Select Case BytType
                    Case 18 : SendPreLoginResponse()
                    Case 16 : If Not Login(BytMsg) Then Exit Do
                    Case 1
                        SkipAllHeaders(ObjIn)
                        RunBatch(Encoding.Unicode.GetString(BytMsg, CInt(ObjIn.BaseStream.Position), BytMsg.Length - CInt(ObjIn.BaseStream.Position)))
                    Case 3
                        SkipAllHeaders(ObjIn)
                        RunRpc(ObjIn)
                    Case 14
                        SkipAllHeaders(ObjIn)
                        RunTransactionRequest(ObjIn.ReadUInt16())
                    ' An attention is answered with a DONE carrying the attention flag only after
                    ' the previous request has already run to its end, so nothing is actually
                    ' cancelled, unlike SQL Server, which stops the running request.
                    Case 6 : WriteDone(&H20, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            Sessions.TryRemove(Spid, Nothing)
            ResetSession()
            CloseDatabase()
            ObjPriClient.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the one marked end of message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef BytType As Byte, ByRef BytStatus As Byte) As Byte()
        Dim ObjMsg As New MemoryStream()
        Dim BytHeader(7) As Byte
        Dim BlnFirst As Boolean = True
        Do
            If Not ReadExactly(BytHeader) Then Return Nothing
            If BlnFirst Then BytType = BytHeader(0) : BytStatus = BytHeader(1) : BlnFirst = False
            Dim BytBody((BytHeader(2) * 256 + BytHeader(3)) - 9) As Byte
            If Not ReadExactly(BytBody) Then Return Nothing
            ObjMsg.Write(BytBody, 0, BytBody.Length)
            If (BytHeader(1) And 1) = 1 Then Return ObjMsg.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal BytBuffer() As Byte) As Boolean
        Dim IntRead As Integer = 0
        While IntRead < BytBuffer.Length
            Dim IntCount As Integer = ObjPriStream.Read(BytBuffer, IntRead, BytBuffer.Length - IntRead)
            If IntCount <= 0 Then Return False
            IntRead += IntCount
        End While
        Return True
    End Function

    ''' <summary>Sends the collected tokens as one tabular-result message, split into packets.</summary>
    Private Sub Flush()
        Dim BytData() As Byte = CType(ObjPriOut.BaseStream, MemoryStream).ToArray()
        ObjPriOut = New BinaryWriter(New MemoryStream(), Encoding.Unicode)
        If ObjPriStream Is Nothing Then Return
        Dim IntOffset As Integer = 0
        Dim BytPacketId As Byte = 1
        Do
            Dim IntLen As Integer = Math.Min(IntPriPacketSize - 8, BytData.Length - IntOffset)
            Dim BlnLast As Boolean = IntOffset + IntLen >= BytData.Length
            Dim BytHeader() As Byte = {4, CByte(If(BlnLast, 1, 0)), CByte((IntLen + 8) >> 8), CByte((IntLen + 8) And 255), CByte(Spid >> 8), CByte(Spid And 255), BytPacketId, 0}
            ObjPriStream.Write(BytHeader, 0, 8)
            ObjPriStream.Write(BytData, IntOffset, IntLen)
            IntOffset += IntLen
            BytPacketId = CByte((BytPacketId + 1) Mod 256)
            If BlnLast Then Exit Do
        Loop
        ObjPriStream.Flush()
    End Sub

    Private Shared Sub SkipAllHeaders(ByVal ObjIn As BinaryReader)
        ObjIn.BaseStream.Position = ObjIn.ReadUInt32()
    End Sub

    Private Sub SendPreLoginResponse()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator.
        Dim BytData()() As Byte = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim IntOffset As Integer = BytData.Length * 5 + 1
        For IntOption As Integer = 0 To BytData.Length - 1
            ObjPriOut.Write(CByte(IntOption))
            WriteBigEndian16(IntOffset)
            WriteBigEndian16(BytData(IntOption).Length)
            IntOffset += BytData(IntOption).Length
        Next
        ObjPriOut.Write(CByte(&HFF))
        For Each BytOption As Byte() In BytData
            ObjPriOut.Write(BytOption)
        Next
    End Sub

    Private Sub WriteBigEndian16(ByVal IntValue As Integer)
        ObjPriOut.Write(CByte(IntValue >> 8))
        ObjPriOut.Write(CByte(IntValue And 255))
    End Sub

    ''' <summary>LOGIN7: the SQL login and database of the settings, else SQL Server's login errors.</summary>
    Private Function Login(ByVal BytMsg() As Byte) As Boolean
        Dim ObjIn As New BinaryReader(New MemoryStream(BytMsg))
        Dim FunField = Function(IntPos As Integer) As String
                           ObjIn.BaseStream.Position = IntPos
                           Dim IntOffset As Integer = ObjIn.ReadUInt16()
                           Return Encoding.Unicode.GetString(BytMsg, IntOffset, ObjIn.ReadUInt16() * 2)
                       End Function
        ' The packet size the client asks for is taken as it stands, with no negotiation or upper
        ' limit such as SQL Server applies.
        IntPriPacketSize = BitConverter.ToInt32(BytMsg, 8)
        LoginName = FunField(40)
        Dim BytPassword() As Byte = Encoding.Unicode.GetBytes(FunField(44))
        For IntLocCnt As Integer = 0 To BytPassword.Length - 1
            Dim BytValue As Integer = BytPassword(IntLocCnt) Xor &HA5
            BytPassword(IntLocCnt) = CByte(((BytValue << 4) And &HF0) Or (BytValue >> 4))
        Next
        Dim StrDatabase As String = FunField(68)
        If StrDatabase = "" Then StrDatabase = Settings("Database")
        ' Integrated (Windows) security, flagged by the high bit of the second option-flags byte,
        ' always fails with error 18456 here, while SQL Server can accept such logins.
        If (BytMsg(25) And &H80) <> 0 OrElse Not String.Equals(LoginName, Settings("Login"), StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(BytPassword) <> Settings("Password") Then
            WriteError(18456, 14, "Login failed for user '" & LoginName & "'.")
            WriteDone(2, 0)
            Flush()
            Return False
        End If
        If Not String.Equals(StrDatabase, Settings("Database"), StringComparison.OrdinalIgnoreCase) Then
            WriteError(4060, 11, "Cannot open database """ & StrDatabase & """ requested by the login. The login failed.")
            WriteDone(2, 0)
            Flush()
            Return False
        End If
        OpenDatabase()
        ' The database change always names "master" as the old value, whatever the login's default
        ' would be on SQL Server.
        WriteEnvChange(1, Settings("Database"), "master")
        WriteEnvChange(7, Collation, New Byte() {})
        WriteEnvChange(4, CStr(IntPriPacketSize), CStr(IntPriPacketSize))
        ' LOGINACK always reports this fixed program name and fixed version bytes rather than a
        ' real server build.
        Dim StrProgram As String = "Microsoft SQL Server"
        ObjPriOut.Write(CByte(&HAD))
        ObjPriOut.Write(CUShort(1 + 4 + 1 + StrProgram.Length * 2 + 4))
        ObjPriOut.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(StrProgram)
        ObjPriOut.Write(New Byte() {16, 0, 0, 0})
        WriteDone(0, 0)
        Sessions(Spid) = Me
        Return True
    End Function

    Private Sub RunTransactionRequest(ByVal IntRequest As Integer)
        ' The transaction descriptor is just the session ID widened to eight bytes, not a
        ' descriptor issued by a transaction manager as in SQL Server.
        Dim BytDescriptor() As Byte = BitConverter.GetBytes(CLng(Spid))
        Try
            Select Case IntRequest
                Case 5
                    BeginTransaction()
                    WriteEnvChange(8, BytDescriptor, New Byte() {})
                Case 7
                    CommitTransaction()
                    WriteEnvChange(9, New Byte() {}, BytDescriptor)
                Case 8
                    RollbackTransaction()
                    WriteEnvChange(10, New Byte() {}, BytDescriptor)
            End Select
            WriteDone(0, 0)
        Catch ex As Exception
            ' Exceptions other than SqlError are reported as error 50000 with severity 16, a
            ' number SQL Server reserves for user-raised messages.
            WriteError(If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000), 16, ex.Message)
            WriteDone(2, 0)
        End Try
    End Sub

    ''' <summary>RPC requests: each call's name and parameters, run as EXEC with the OUTPUT values sent back.</summary>
    Private Sub RunRpc(ByVal ObjIn As BinaryReader)
        Do While ObjIn.BaseStream.Position < ObjIn.BaseStream.Length
            Dim IntNameLen As Integer = ObjIn.ReadUInt16()
            Dim StrProc As String = If(IntNameLen = &HFFFF, "#" & ObjIn.ReadUInt16(), New String(ObjIn.ReadChars(IntNameLen)))
            ObjIn.ReadUInt16()
            Dim LstArgs As New List(Of ProcArgument)
            Do While ObjIn.BaseStream.Position < ObjIn.BaseStream.Length
                Dim BytNext As Byte = ObjIn.ReadByte()
                If BytNext = &H80 OrElse BytNext = &HFF Then Exit Do
                Dim ObjArg As New ProcArgument With {.Name = New String(ObjIn.ReadChars(BytNext))}
                ObjArg.IsOutput = (ObjIn.ReadByte() And 1) = 1
                ObjArg.Value = ReadTypedValue(ObjIn, ObjArg.WireType)
                LstArgs.Add(ObjArg)
            Loop
            Try
                Dim IntStatus As Integer = ExecuteProcedure(StrProc, LstArgs, True)
                ObjPriOut.Write(CByte(&H79))
                ObjPriOut.Write(IntStatus)
                For IntLocCnt As Integer = 0 To LstArgs.Count - 1
                    If LstArgs(IntLocCnt).IsOutput Then
                        ObjPriOut.Write(CByte(&HAC))
                        ObjPriOut.Write(CUShort(IntLocCnt))
                        WriteBVarChar(LstArgs(IntLocCnt).Name)
                        ObjPriOut.Write(CByte(1))
                        ObjPriOut.Write(0)
                        ObjPriOut.Write(CUShort(1))
                        WriteTypeInfo(LstArgs(IntLocCnt).WireType)
                        WriteValue(LstArgs(IntLocCnt).WireType, LstArgs(IntLocCnt).Value)
                    End If
                Next
                WriteDone(0, 0, &HFE)
            Catch ex As Exception
                WriteError(If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000), 16, ErrorText(ex), StrProc)
                WriteDone(2, 0, &HFE)
            End Try
        Loop
    End Sub

    ''' <summary>A parameter value as SqlClient sends it; WireType says how to send it back.</summary>
    Private Shared Function ReadTypedValue(ByVal ObjIn As BinaryReader, ByRef WireType As TdsType) As Object
        Dim BytType As Byte = ObjIn.ReadByte()
        Select Case BytType
            Case &H26, &H68, &H6D, &H6F
                Dim IntMax As Integer = ObjIn.ReadByte()
                Dim IntLen As Integer = ObjIn.ReadByte()
                Select Case BytType
                    Case &H26 : WireType = If(IntMax = 1, TdsType.Int1, If(IntMax = 2, TdsType.Int2, If(IntMax = 4, TdsType.Int4, TdsType.Int8)))
                    Case &H68 : WireType = TdsType.Bit
                    Case &H6D : WireType = TdsType.Float
                    Case Else : WireType = TdsType.DateTime
                End Select
                If IntLen = 0 Then Return Nothing
                Dim BytValue() As Byte = ObjIn.ReadBytes(IntLen)
                Select Case BytType
                    Case &H26 : Return If(IntLen = 1, CLng(BytValue(0)), If(IntLen = 2, CLng(BitConverter.ToInt16(BytValue, 0)), If(IntLen = 4, CLng(BitConverter.ToInt32(BytValue, 0)), BitConverter.ToInt64(BytValue, 0))))
                    Case &H68 : Return BytValue(0) <> 0
                    Case &H6D : Return If(IntLen = 4, CDbl(BitConverter.ToSingle(BytValue, 0)), BitConverter.ToDouble(BytValue, 0))
                    Case Else
                        If IntLen = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(BytValue, 0)).AddMinutes(BitConverter.ToUInt16(BytValue, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(BytValue, 0)).AddMilliseconds(BitConverter.ToUInt32(BytValue, 4) * 10 / 3.0)
                End Select
            ' Decimal and numeric parameters become doubles and are sent back as float, so
            ' precision beyond a double is lost, unlike SQL Server, which keeps exact decimals.
            Case &H6A, &H6C
                Dim BytScale As Byte = ObjIn.ReadBytes(3)(2)
                WireType = TdsType.Float
                Dim IntLen As Integer = ObjIn.ReadByte()
                If IntLen = 0 Then Return Nothing
                Dim BlnPositive As Boolean = ObjIn.ReadByte() = 1
                Dim ObjValue As New Numerics.BigInteger(ObjIn.ReadBytes(IntLen - 1).Concat(New Byte() {0}).ToArray())
                Return CDbl(ObjValue) / Math.Pow(10, BytScale) * If(BlnPositive, 1, -1)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                WireType = TdsType.NVarChar
                Dim IntMax As Integer = ObjIn.ReadUInt16()
                If BytType <> &HA5 AndAlso BytType <> &HAD Then ObjIn.ReadBytes(5)
                Dim BytValue() As Byte
                If IntMax = &HFFFF Then
                    If ObjIn.ReadUInt64() = ULong.MaxValue Then Return Nothing
                    Dim ObjPlp As New MemoryStream()
                    Do
                        Dim IntChunk As Integer = ObjIn.ReadInt32()
                        If IntChunk = 0 Then Exit Do
                        ObjPlp.Write(ObjIn.ReadBytes(IntChunk), 0, IntChunk)
                    Loop
                    BytValue = ObjPlp.ToArray()
                Else
                    Dim IntLen As Integer = ObjIn.ReadUInt16()
                    If IntLen = &HFFFF Then Return Nothing
                    BytValue = ObjIn.ReadBytes(IntLen)
                End If
                ' Non-Unicode character parameters are always decoded as Latin-1, ignoring the
                ' collation bytes the client sent, whereas SQL Server uses the collation's code
                ' page.
                Return If(BytType = &HE7 OrElse BytType = &HEF, Encoding.Unicode.GetString(BytValue), Encoding.Latin1.GetString(BytValue))
        End Select
        Throw New SqlError(8016, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Type 0x" & BytType.ToString("X2") & " is not supported.")
    End Function

    ''' <summary>COLMETADATA, the rows and a DONE with their count.</summary>
    Public Sub WriteResultSet(ByVal StrNames As IList(Of String), ByVal ArrTypes() As TdsType, ByVal LstRows As List(Of Object()), ByVal BytDoneToken As Byte)
        ObjPriOut.Write(CByte(&H81))
        ObjPriOut.Write(CUShort(StrNames.Count))
        For IntCol As Integer = 0 To StrNames.Count - 1
            ObjPriOut.Write(0)
            ObjPriOut.Write(CUShort(1))
            WriteTypeInfo(ArrTypes(IntCol))
            WriteBVarChar(StrNames(IntCol))
        Next
        For Each ArrRow As Object() In LstRows
            ObjPriOut.Write(CByte(&HD1))
            For IntCol As Integer = 0 To StrNames.Count - 1
                WriteValue(ArrTypes(IntCol), ArrRow(IntCol))
            Next
        Next
        WriteDone(&H11, LstRows.Count, BytDoneToken)
    End Sub

    Private Sub WriteTypeInfo(ByVal EnuType As TdsType)
        Select Case EnuType
            Case TdsType.Int1, TdsType.Int2, TdsType.Int4, TdsType.Int8 : ObjPriOut.Write(New Byte() {&H26, CByte(FunPriSize(EnuType))})
            Case TdsType.Bit : ObjPriOut.Write(New Byte() {&H68, 1})
            Case TdsType.Float : ObjPriOut.Write(New Byte() {&H6D, 8})
            Case TdsType.DateTime : ObjPriOut.Write(New Byte() {&H6F, 8})
            Case Else
                ' Every text column and output parameter is declared as nvarchar of 8000 bytes;
                ' there is no nvarchar(max) column as SQL Server would send.
                ObjPriOut.Write(CByte(&HE7))
                ObjPriOut.Write(CUShort(8000))
                ObjPriOut.Write(Collation)
        End Select
    End Sub

    Private Shared Function FunPriSize(ByVal EnuType As TdsType) As Integer
        Return If(EnuType = TdsType.Int1, 1, If(EnuType = TdsType.Int2, 2, If(EnuType = TdsType.Int4, 4, 8)))
    End Function

    Private Sub WriteValue(ByVal EnuType As TdsType, ByVal ObjValue As Object)
        If EnuType = TdsType.NVarChar Then
            If ObjValue Is Nothing Then
                ObjPriOut.Write(CUShort(&HFFFF))
            Else
                ' Text longer than 4000 characters is cut off silently, while SQL Server would
                ' return the whole value from a max column.
                Dim BytText() As Byte = Encoding.Unicode.GetBytes(Left(Convert.ToString(ObjValue, Globalization.CultureInfo.InvariantCulture), 4000))
                ObjPriOut.Write(CUShort(BytText.Length))
                ObjPriOut.Write(BytText)
            End If
            Return
        End If
        If ObjValue Is Nothing Then
            ObjPriOut.Write(CByte(0))
            Return
        End If
        Select Case EnuType
            Case TdsType.Int1 : ObjPriOut.Write(CByte(1)) : ObjPriOut.Write(CByte(ObjValue))
            Case TdsType.Int2 : ObjPriOut.Write(CByte(2)) : ObjPriOut.Write(CShort(ObjValue))
            Case TdsType.Int4 : ObjPriOut.Write(CByte(4)) : ObjPriOut.Write(CInt(ObjValue))
            Case TdsType.Int8 : ObjPriOut.Write(CByte(8)) : ObjPriOut.Write(CLng(ObjValue))
            Case TdsType.Bit : ObjPriOut.Write(CByte(1)) : ObjPriOut.Write(CByte(If(CBool(ObjValue), 1, 0)))
            Case TdsType.Float : ObjPriOut.Write(CByte(8)) : ObjPriOut.Write(CDbl(ObjValue))
            Case TdsType.DateTime
                Dim DtmValue As DateTime = CDate(ObjValue)
                ObjPriOut.Write(CByte(8))
                ObjPriOut.Write(CInt((DtmValue.Date - New DateTime(1900, 1, 1)).TotalDays))
                ObjPriOut.Write(CUInt(Math.Round(DtmValue.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub

    Private Sub WriteBVarChar(ByVal StrText As String)
        ObjPriOut.Write(CByte(StrText.Length))
        ObjPriOut.Write(Encoding.Unicode.GetBytes(StrText))
    End Sub

    Private Sub WriteEnvChange(ByVal BytType As Byte, ByVal StrNew As String, ByVal StrOld As String)
        ObjPriOut.Write(CByte(&HE3))
        ObjPriOut.Write(CUShort(3 + (StrNew.Length + StrOld.Length) * 2))
        ObjPriOut.Write(BytType)
        WriteBVarChar(StrNew)
        WriteBVarChar(StrOld)
    End Sub

    Private Sub WriteEnvChange(ByVal BytType As Byte, ByVal BytNew() As Byte, ByVal BytOld() As Byte)
        ObjPriOut.Write(CByte(&HE3))
        ObjPriOut.Write(CUShort(3 + BytNew.Length + BytOld.Length))
        ObjPriOut.Write(BytType)
        ObjPriOut.Write(CByte(BytNew.Length))
        ObjPriOut.Write(BytNew)
        ObjPriOut.Write(CByte(BytOld.Length))
        ObjPriOut.Write(BytOld)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub WriteDone(ByVal IntStatus As Integer, ByVal LngCount As Long, Optional ByVal BytToken As Byte = &HFD)
        ObjPriOut.Write(BytToken)
        ObjPriOut.Write(CUShort(IntStatus))
        ' The current-command field is fixed for every DONE token, whereas SQL Server reports the
        ' kind of statement that finished.
        ObjPriOut.Write(CUShort(&HC1))
        ObjPriOut.Write(LngCount)
    End Sub

    Public Sub WriteError(ByVal IntNumber As Integer, ByVal BytClass As Byte, ByVal StrMessage As String, Optional ByVal StrProc As String = "")
        ObjPriOut.Write(CByte(&HAA))
        ObjPriOut.Write(CUShort(4 + 1 + 1 + 2 + StrMessage.Length * 2 + 1 + 1 + StrProc.Length * 2 + 4))
        ObjPriOut.Write(IntNumber)
        ObjPriOut.Write(CByte(1))
        ObjPriOut.Write(BytClass)
        ObjPriOut.Write(CUShort(StrMessage.Length))
        ObjPriOut.Write(Encoding.Unicode.GetBytes(StrMessage))
        ObjPriOut.Write(CByte(0))
        WriteBVarChar(StrProc)
        ' The line number in an error is always 1, not the failing line of the batch as in SQL
        ' Server.
        ObjPriOut.Write(1)
    End Sub
End Class

''' <summary>An error that SQL Server would raise, sent to the client as an ERROR token.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal IntNumber As Integer, ByVal StrMessage As String)
        MyBase.New(StrMessage)
        Number = IntNumber
    End Sub
End Class

''' <summary>One argument of a procedure call.</summary>
Public Class ProcArgument
    Public Name As String = ""
    Public Value As Object
    Public IsOutput As Boolean
    Public WireType As Session.TdsType = Session.TdsType.NVarChar
    ''' <summary>For EXEC inside T-SQL: the caller's variable that takes the OUTPUT value.</summary>
    Public TargetVariable As String
End Class
