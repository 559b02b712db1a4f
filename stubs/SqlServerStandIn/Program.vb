' SQL Server stand-in. SQL Server can't be had on these machines, so this small TDS server listens on
' 127.0.0.1:1433 in its place and hands every request on to MariaDB (127.0.0.1:3306) through
' MySqlConnector. It serves only what the web service's System.Data.SqlClient calls send: login (the
' login's user, password and database open the MariaDB connection), SQL batches, stored procedures by
' name, sp_executesql, the key-information reads of SqlCommandBuilder, and transactions. T-SQL's
' [bracket] quoting becomes MariaDB's; the SQL itself must be MariaDB's. It is not SQL Server.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MySqlConnector

Module Program
    Sub Main(ByVal args As String())
        Dim Listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 1433))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & Listener.LocalEndpoint.ToString())
        Do
            Dim Session As New TdsSession(Listener.AcceptTcpClient())
            Dim Worker As New Thread(AddressOf Session.Run)
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection, with its own MariaDB connection.</summary>
Public Class TdsSession
    Private Const MariaDbServer As String = "Server=127.0.0.1;Port=3306;AllowUserVariables=True"
    Private Shared ReadOnly PreloginReply As Byte() = {&H0, &H0, &H1A, &H0, &H6, &H1, &H0, &H20, &H0, &H1, &H2, &H0, &H21, &H0, &H1,
        &H3, &H0, &H22, &H0, &H0, &H4, &H0, &H22, &H0, &H1, &HFF, &HF, &H0, &H7, &HD0, &H0, &H0, &H2, &H0, &H0}
    Private Shared ReadOnly BracketName As New Regex("'(?:[^']|'')*'|\[([^\]]*)\]")
    Private Shared ReadOnly BrowseOption As New Regex("\s*SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase)
    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Stream As NetworkStream
    Private m_Db As MySqlConnection
    Private m_Transaction As MySqlTransaction
    Private m_TransactionId As Long
    Private m_PacketId As Integer

    Public Sub New(ByVal Client As TcpClient)
        m_Client = Client
        m_Stream = Client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim MessageType As Integer
                Dim Message As Byte() = ReadMessage(MessageType)
                If Message Is Nothing Then Exit Do
                Dim Request As New TdsReader(Message)
                Dim Reply As New TdsWriter
                Dim FinalToken As Integer = &HFD
                Try
                    Select Case MessageType
                        Case &H12 : Reply.Raw(PreloginReply)
                        Case &H10 : Login(Request, Reply)
                        Case &H1 : Batch(Request, Reply)
                        Case &H3
                            FinalToken = &HFE
                            Rpc(Request, Reply)
                        Case &HE : TransactionRequest(Request, Reply)
                        Case &H6 : Reply.Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("The SQL Server stand-in does not serve TDS message type 0x" & Hex(MessageType) & ".")
                    End Select
                Catch ex As Exception
                    ' Errors carry MariaDB's own error number, or 50000 for a failure that is not
                    ' a MariaDB one, unlike SQL Server, which gives its own numbers, such as 208
                    ' for an unknown object name.
                    Reply.ErrorToken(If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000), 16, ex.Message)
                    Reply.Done(FinalToken, &H2, 0, 0)
                End Try
                SendMessage(Reply.ToArray())
            Loop
        Catch ex As IOException
        Finally
            If m_Db IsNot Nothing Then m_Db.Dispose()
            m_Client.Close()
        End Try
    End Sub

    ''' <summary>Joins a message's packets; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef MessageType As Integer) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadExactly(Header) Then Return Nothing
            MessageType = Header(0)
            Dim Payload((CInt(Header(2)) << 8 Or Header(3)) - 9) As Byte
            If Not ReadExactly(Payload) Then Return Nothing
            Message.Write(Payload, 0, Payload.Length)
            If (Header(1) And 1) = 1 Then Return Message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal Buffer As Byte()) As Boolean
        Dim Done As Integer = 0
        Do While Done < Buffer.Length
            Dim Count As Integer = m_Stream.Read(Buffer, Done, Buffer.Length - Done)
            If Count = 0 Then Return False
            Done += Count
        Loop
        Return True
    End Function

    ''' <summary>Sends a reply in packets of at most 4096 bytes.</summary>
    Private Sub SendMessage(ByVal Payload As Byte())
        Dim Offset As Integer = 0
        Do
            Dim Size As Integer = Math.Min(4088, Payload.Length - Offset)
            Dim Last As Boolean = Offset + Size >= Payload.Length
            m_PacketId = (m_PacketId + 1) And &HFF
            Dim Header As Byte() = {&H4, CByte(If(Last, 1, 0)), CByte((Size + 8) >> 8), CByte((Size + 8) And &HFF), &H0, &H33, CByte(m_PacketId), &H0}
            m_Stream.Write(Header, 0, 8)
            m_Stream.Write(Payload, Offset, Size)
            Offset += Size
            If Last Then Exit Do
        Loop
    End Sub

    Private Sub Login(ByVal Request As TdsReader, ByVal Reply As TdsWriter)
        Dim User As String = Text.Encoding.Unicode.GetString(Request.LoginField(40))
        Dim Password As Byte() = Request.LoginField(44)
        For i As Integer = 0 To Password.Length - 1
            Dim Plain As Integer = Password(i) Xor &HA5
            Password(i) = CByte(((Plain And &HF) << 4) Or (Plain >> 4))
        Next
        Dim Database As String = Text.Encoding.Unicode.GetString(Request.LoginField(68))
        Dim Settings As New MySqlConnectionStringBuilder(MariaDbServer)
        Settings.UserID = User
        Settings.Password = Text.Encoding.Unicode.GetString(Password)
        Settings.Database = Database
        Try
            m_Db = New MySqlConnection(Settings.ConnectionString)
            m_Db.Open()
        Catch ex As Exception
            m_Db = Nothing
            Reply.ErrorToken(18456, 14, "Login failed for user '" & User & "'. " & ex.Message)
            Reply.Done(&HFD, &H2, 0, 0)
            Return
        End Try
        Reply.EnvChange(1, Database, "master")
        Reply.Raw(New Byte() {&HE3, &H8, &H0, &H7, &H5, &H9, &H4, &HD0, &H0, &H34, &H0})
        Dim Ack As New TdsWriter
        Ack.U8(1)
        Ack.Raw(New Byte() {&H74, &H0, &H0, &H4})
        Ack.BVarchar("SQL Server stand-in")
        Ack.Raw(New Byte() {&HF, &H0, &H7, &HD0})
        Reply.Token(&HAD, Ack)
        ' The packet size is always reported as 4096, whatever size the login asked for, unlike
        ' SQL Server, which agrees to the size the client requests within its limits.
        Reply.EnvChange(4, "4096", "4096")
        Reply.Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>T-SQL's [name] quoting becomes MariaDB's `name`; string literals are left alone.</summary>
    Private Shared Function ToMariaDb(ByVal Sql As String) As String
        Return BracketName.Replace(Sql, Function(Found As Match) If(Found.Groups(1).Success, "`" & Found.Groups(1).Value & "`", Found.Value))
    End Function

    Private Sub Batch(ByVal Request As TdsReader, ByVal Reply As TdsWriter)
        Request.SkipAllHeaders()
        Dim Sql As String = Request.Utf16((Request.Data.Length - Request.Position) \ 2)
        ' SqlClient asks for schema and key information (as SqlCommandBuilder does) through these options.
        Dim SchemaOnly As Boolean = Sql.IndexOf("SET FMTONLY ON", StringComparison.OrdinalIgnoreCase) >= 0
        Dim KeyInfo As Boolean = Sql.IndexOf("SET NO_BROWSETABLE ON", StringComparison.OrdinalIgnoreCase) >= 0
        Execute(New MySqlCommand(ToMariaDb(BrowseOption.Replace(Sql, " ")), m_Db), Reply, &HFD, SchemaOnly, KeyInfo)
        Reply.Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>Runs a command and writes each result set, then a count for statements without one.</summary>
    Private Sub Execute(ByVal Command As MySqlCommand, ByVal Reply As TdsWriter, ByVal DoneToken As Integer, ByVal SchemaOnly As Boolean, ByVal KeyInfo As Boolean)
        Command.Transaction = m_Transaction
        Using Reader As MySqlDataReader = Command.ExecuteReader()
            Dim ResultSets As Integer = 0
            Do
                If Reader.FieldCount > 0 Then
                    ResultSets += 1
                    Dim Columns = Reader.GetColumnSchema()
                    WriteColumns(Reader, Columns, Reply, KeyInfo)
                    Dim Rows As Long = 0
                    Do While Reader.Read()
                        ' Under FMTONLY the statement has already run against MariaDB and only its
                        ' rows are held back, so inserts and updates take effect, unlike SQL
                        ' Server, which returns only the metadata without running the statement.
                        If SchemaOnly Then Continue Do
                        Reply.U8(&HD1)
                        For i As Integer = 0 To Reader.FieldCount - 1
                            Reply.Value(Reader.GetValue(i), Reader.GetFieldType(i), If(Columns(i).NumericScale, 0))
                        Next
                        Rows += 1
                    Loop
                    Reply.Done(DoneToken, &H11, &HC1, Rows)
                End If
            Loop While Reader.NextResult()
            If ResultSets = 0 Then Reply.Done(DoneToken, &H11, 0, Math.Max(Reader.RecordsAffected, 0))
        End Using
    End Sub

    ''' <summary>COLMETADATA, and with KeyInfo the base tables and key columns (TABNAME, COLINFO).</summary>
    Private Shared Sub WriteColumns(ByVal Reader As MySqlDataReader, ByVal Columns As ObjectModel.ReadOnlyCollection(Of Common.DbColumn), ByVal Reply As TdsWriter, ByVal KeyInfo As Boolean)
        Dim Tables As New List(Of String)
        Reply.U8(&H81)
        Reply.U16(Columns.Count)
        For i As Integer = 0 To Columns.Count - 1
            Dim Column = Columns(i)
            Dim Base As Boolean = Not String.IsNullOrEmpty(Column.BaseTableName)
            If Base AndAlso Not Tables.Contains(Column.BaseTableName) Then Tables.Add(Column.BaseTableName)
            Reply.I32(0)
            ' Every column is flagged nullable, whatever the table says, unlike SQL Server, which
            ' reports each column's own nullability.
            Reply.U16(1 Or If(Base, 8, 0) Or If(Column.IsAutoIncrement, &H10, 0))
            Reply.TypeInfo(Reader.GetFieldType(i), If(Column.NumericScale, 0))
            Reply.BVarchar(Column.ColumnName)
        Next
        If Not KeyInfo Then Return
        Dim Names As New TdsWriter
        For Each Table As String In Tables
            Names.U8(1)
            Names.UsVarchar(Table)
        Next
        Reply.Token(&HA4, Names)
        Dim Info As New TdsWriter
        For i As Integer = 0 To Columns.Count - 1
            Dim Column = Columns(i)
            Dim Renamed As Boolean = Not String.IsNullOrEmpty(Column.BaseColumnName) AndAlso Column.BaseColumnName <> Column.ColumnName
            Info.U8(i + 1)
            Info.U8(Tables.IndexOf(Column.BaseTableName) + 1)
            Info.U8(If(String.IsNullOrEmpty(Column.BaseTableName), 4, 0) Or If(Column.IsKey, 8, 0) Or If(Renamed, &H20, 0))
            If Renamed Then Info.BVarchar(Column.BaseColumnName)
        Next
        Reply.Token(&HA5, Info)
    End Sub

    Private Class RpcParameter
        Public Name As String
        Public IsOutput As Boolean
        Public Value As Object
    End Class

    ''' <summary>A stored procedure by name, or sp_executesql (procedure id 10).</summary>
    Private Sub Rpc(ByVal Request As TdsReader, ByVal Reply As TdsWriter)
        Request.SkipAllHeaders()
        Dim NameLength As Integer = Request.U16()
        Dim Name As String = If(NameLength = &HFFFF, "#" & Request.U16(), Request.Utf16(NameLength))
        Request.U16()
        Dim Given As New List(Of RpcParameter)
        Do While Not Request.AtEnd
            Dim Parameter As New RpcParameter
            Parameter.Name = Request.BVarchar()
            Parameter.IsOutput = (Request.U8() And 1) = 1
            Parameter.Value = Request.TypedValue()
            Given.Add(Parameter)
        Loop
        Dim Command As MySqlCommand
        If Name = "#10" OrElse Name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Command = New MySqlCommand(ToMariaDb(CStr(Given(0).Value)), m_Db)
            ' The parameter declarations in the second argument are skipped, so each value keeps
            ' the type the client sent it with, rather than the declared type SQL Server would
            ' convert it to.
            For Each Parameter As RpcParameter In Given.Skip(2)
                Command.Parameters.AddWithValue(Parameter.Name, If(Parameter.Value, DBNull.Value))
            Next
        Else
            ' Each of the procedure's own parameters takes the value passed under its name; one not passed is NULL.
            Command = New MySqlCommand(Name, m_Db)
            Command.CommandType = CommandType.StoredProcedure
            Command.Transaction = m_Transaction
            MySqlCommandBuilder.DeriveParameters(Command)
            For Each Own As MySqlParameter In Command.Parameters
                ' A passed name the procedure lacks is dropped without error, unlike SQL Server,
                ' which rejects it and which gives an unpassed parameter its default rather than
                ' NULL.
                Dim Match As RpcParameter = Given.Find(Function(p) SameName(p.Name, Own.ParameterName))
                Own.Value = If(Match Is Nothing OrElse Match.Value Is Nothing, DBNull.Value, Match.Value)
            Next
        End If
        Execute(Command, Reply, &HFF, False, False)
        ' The return status is always 0, unlike SQL Server, which sends the value of the
        ' procedure's RETURN.
        Reply.U8(&H79) : Reply.I32(0)
        For i As Integer = 0 To Given.Count - 1
            Dim Output As RpcParameter = Given(i)
            If Not Output.IsOutput Then Continue For
            Dim Own As MySqlParameter = Command.Parameters.Cast(Of MySqlParameter).FirstOrDefault(Function(p) SameName(Output.Name, p.ParameterName))
            Dim Result As Object = If(Own Is Nothing, DBNull.Value, Own.Value)
            Dim ResultType As Type = If(IsDBNull(Result) OrElse Result Is Nothing, GetType(String), Result.GetType())
            Reply.U8(&HAC)
            Reply.U16(i)
            Reply.BVarchar(Output.Name)
            Reply.U8(1)
            Reply.I32(0)
            Reply.U16(1)
            Reply.TypeInfo(ResultType, TdsWriter.ScaleOf(Result))
            Reply.Value(Result, ResultType, TdsWriter.ScaleOf(Result))
        Next
        Reply.Done(&HFE, 0, 0, 0)
    End Sub

    Private Shared Function SameName(ByVal First As String, ByVal Second As String) As Boolean
        Return String.Equals(First.TrimStart("@"c), Second.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Begin (5), commit (7) and rollback (8) of a transaction, answered with its descriptor.</summary>
    Private Sub TransactionRequest(ByVal Request As TdsReader, ByVal Reply As TdsWriter)
        Request.SkipAllHeaders()
        Dim Kind As Integer = Request.U16()
        Dim Change As New TdsWriter
        Select Case Kind
            Case 5
                m_Transaction = m_Db.BeginTransaction()
                m_TransactionId += 1
                Change.U8(8) : Change.U8(8) : Change.I64(m_TransactionId) : Change.U8(0)
            Case 7, 8
                If Kind = 7 Then m_Transaction.Commit() Else m_Transaction.Rollback()
                m_Transaction = Nothing
                Change.U8(If(Kind = 7, 9, 10)) : Change.U8(0) : Change.U8(8) : Change.I64(m_TransactionId)
            Case Else
                Throw New NotSupportedException("The SQL Server stand-in does not serve transaction request " & Kind & ".")
        End Select
        Reply.Token(&HE3, Change)
        Reply.Done(&HFD, 0, 0, 0)
    End Sub
End Class
