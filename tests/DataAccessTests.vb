Imports System.Data
Imports System.Data.SqlClient
Imports Xunit

''' <summary>clsDBFunctions and clsMethods in process, against the stand-in and MariaDB (run.sh test starts them).</summary>
Public Class DataAccessTests

    ''' <summary>
    ''' Builds a new clsDBFunctions with only its SQLQuery set; the other helpers and most tests
    ''' start from it.
    ''' </summary>
    Friend Shared Function Db(ByVal Sql As String) As clsDBFunctions
        Dim Result As New clsDBFunctions
        Result.SQLQuery = Sql
        Return Result
    End Function

    Friend Shared Sub Run(ByVal Sql As String)
        Db(Sql).ExecuteQuery()
    End Sub

    ''' <summary>An instance whose pool holds one connection: a call that keeps its connection makes the next one wait in vain.</summary>
    Friend Shared Function OnePool(ByVal Sql As String) As clsDBFunctions
        ' Max Pool Size=1 allows one pooled connection, and Connect Timeout=3 bounds the wait for
        ' it, so two calls with this same connection string show within seconds whether the first
        ' gave its connection back.
        Dim Result As clsDBFunctions = Db(Sql)
        Result.ConnectionString &= ";Max Pool Size=1;Connect Timeout=3"
        Return Result
    End Function

    <Fact>
    Public Sub ReadsAQuery()
        ' Each test drops and recreates its own table, so a run does not depend on rows left by an
        ' earlier one.
        Run("DROP TABLE IF EXISTS t_read")
        Run("CREATE TABLE t_read (id INT PRIMARY KEY, name VARCHAR(20), price DECIMAL(10,2), seen DATETIME)")
        Run("INSERT INTO t_read VALUES (1, 'one', 1.50, '2026-01-02 03:04:05'), (2, NULL, NULL, NULL)")
        Dim View As DataView = Nothing
        ' The [t_read] quoting has to reach MariaDB as a usable table name, and row 2's NULLs have
        ' to come back as DBNull.
        Assert.True(Db("SELECT * FROM [t_read] ORDER BY id").GetReadOnlyData(View))
        Assert.Equal(2, View.Count)
        Assert.Equal("one", View(0)("name"))
        Assert.Equal(1.5D, CDec(View(0)("price")))
        Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 5), View(0)("seen"))
        Assert.True(IsDBNull(View(1)("name")))
        Dim Data As DataSet = Nothing
        Assert.True(Db("SELECT id FROM t_read").GetDataSet(Data))
        Assert.Equal(2, Data.Tables(0).Rows.Count)
        Assert.True(Db("SELECT * FROM t_read WHERE id = 2").DataExists())
        Assert.False(Db("SELECT * FROM t_read WHERE id = 3").DataExists())
        ' COUNT(*) returns a row even when it counts nothing, so the False below shows that the
        ' counted value is what decides.
        Assert.True(Db("SELECT COUNT(*) FROM t_read").DataCountMoreThanZero())
        Assert.False(Db("SELECT COUNT(*) FROM t_read WHERE id = 3").DataCountMoreThanZero())
    End Sub

    <Fact>
    Public Sub RunsAStatementAndAScalar()
        Run("DROP TABLE IF EXISTS t_scalar")
        Run("CREATE TABLE t_scalar (id INT PRIMARY KEY, note VARCHAR(5000))")
        Dim Command As New SqlCommand
        ' At 4500 characters the value is longer than 4000, so SqlClient sends it as
        ' NVARCHAR(max); read back as UTF-16, its 9000 bytes fill more than one 4096-byte reply
        ' packet.
        Command.Parameters.AddWithValue("@note", New String("x"c, 4500))
        Db("INSERT INTO t_scalar VALUES (1, @note)").ExecuteQuery(Command)
        Assert.Equal(4500, CInt(New clsDBFunctions().ExecuteScalar("SELECT LENGTH(note) FROM t_scalar")))
        Assert.Equal(New String("x"c, 4500), New clsDBFunctions().getExecuteScalar("SELECT note FROM t_scalar WHERE id = 1"))
        ' getExecuteScalar gives its connection back.
        Assert.Equal(1, CInt(OnePool("").getExecuteScalar("SELECT 1")))
        ' This second call on the one-connection pool times out after 3 seconds if the call above
        ' kept its connection.
        Assert.Equal(1, CInt(OnePool("").getExecuteScalar("SELECT 1")))
    End Sub

    <Fact>
    Public Sub AdapterParameterReachesTheDatabase()
        Run("DROP TABLE IF EXISTS t_adapter")
        Run("CREATE TABLE t_adapter (id INT PRIMARY KEY, name VARCHAR(20))")
        Run("INSERT INTO t_adapter VALUES (1, 'one'), (2, 'two')")
        Dim Adapter As New SqlDataAdapter("SELECT name FROM t_adapter WHERE id = @id", New clsDBFunctions().ConnectionString)
        Assert.True(New clsUtility().AddParameterToAdapter(Adapter, "@id", 2, DbType.Int32))
        Dim Table As New DataTable
        Adapter.Fill(Table)
        ' Single() fails unless exactly one row came back, so the row named two shows that the @id
        ' value of 2 was bound to the query.
        Assert.Equal("two", CStr(Table.Rows.Cast(Of DataRow).Single()("name")))
    End Sub

    <Fact>
    Public Sub ErrorsCarryMariaDbsMessage()
        Dim Failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() Run("SELECT * FROM no_such_table"))
        Assert.Contains("no_such_table", Failure.Message)
        ' Assert.Throws needs the exact type Exception with this message, so a SqlException from
        ' trying port 1 would fail it; the empty statement has to be rejected first.
        Failure = Assert.Throws(Of Exception)(Function() New clsDBFunctions With {.ConnectionString = "Data Source=127.0.0.1,1;Connect Timeout=1"}.ExecuteScalar(""))
        Assert.Equal("strSQL is empty string.", Failure.Message)
    End Sub

    <Fact>
    Public Sub TransactionsCommitAndRollBackTheirWork()
        Run("DROP TABLE IF EXISTS t_trans")
        Run("CREATE TABLE t_trans (id INT PRIMARY KEY)")
        Dim Work As clsDBFunctions = Db("INSERT INTO t_trans VALUES (1)")
        Assert.True(Work.BeginTransactions())
        Work.ExecuteQuery()
        ' A read on the same instance runs inside the transaction and sees the row.
        Work.SQLQuery = "SELECT * FROM t_trans WHERE id = 1"
        Assert.True(Work.DataExists())
        Work.CommitTransactions()
        Assert.True(Db("SELECT * FROM t_trans WHERE id = 1").DataExists())
        Work = Db("INSERT INTO t_trans VALUES (2)")
        Assert.True(Work.BeginTransactions())
        Work.ExecuteQuery()
        Work.RollBackTrans()
        Assert.False(Db("SELECT * FROM t_trans WHERE id = 2").DataExists())
        ' A commit on a connection that the database has dropped fails, and says so.
        Work = Db("INSERT INTO t_trans VALUES (3)")
        ' With pooling off, the connection that the KILL below ends is closed for good rather than
        ' going back to a pool that later calls draw from.
        Work.ConnectionString &= ";Pooling=False"
        Assert.True(Work.BeginTransactions())
        Work.ExecuteQuery()
        ' CONNECTION_ID() is read through Work, so the KILL ends the MariaDB connection that holds
        ' Work's open transaction.
        Run("KILL " & Work.ExecuteScalar("SELECT CONNECTION_ID()"))
        Assert.ThrowsAny(Of Exception)(Sub() Work.CommitTransactions())
        ' MariaDB discards a transaction whose connection is killed before commit, so row 3 must
        ' be absent.
        Assert.False(Db("SELECT * FROM t_trans WHERE id = 3").DataExists())
    End Sub

    <Fact>
    Public Sub SavesADataSetsChanges()
        Run("DROP TABLE IF EXISTS t_save")
        Run("CREATE TABLE t_save (id INT PRIMARY KEY, name VARCHAR(20))")
        Run("INSERT INTO t_save VALUES (1, 'before')")
        Dim Data As DataSet = Nothing
        Dim Work As clsDBFunctions = Db("SELECT id, name FROM t_save")
        Work.GetDataSet(Data)
        Data.Tables(0).Rows(0)("name") = "after"
        Data.Tables(0).Rows.Add(2, "added")
        Assert.True(New clsDBFunctions().SaveUsingDataSet(Data, "SELECT id, name FROM t_save"))
        ' A save that fails leaves the caller its changes, to mend and save again.
        Data.Tables(0).Rows.Add(1, "again")
        Assert.ThrowsAny(Of Exception)(Function() New clsDBFunctions().SaveUsingDataSet(Data, "SELECT id, name FROM t_save"))
        ' The failed row is at index 2, after the two saved rows; with id 3 it saves, and the
        ' final read expects all three names in id order.
        Data.Tables(0).Rows(2)("id") = 3
        Assert.True(New clsDBFunctions().SaveUsingDataSet(Data, "SELECT id, name FROM t_save"))
        Dim View As DataView = Nothing
        Db("SELECT name FROM t_save ORDER BY id").GetReadOnlyData(View)
        Assert.Equal({"after", "added", "again"}, View.Cast(Of DataRowView).Select(Function(r) CStr(r("name"))))
    End Sub

    <Fact>
    Public Sub GetReservedDaysReadsSysparms()
        Run("DELETE FROM Sysparms")
        Run("INSERT INTO Sysparms (spm_num_Id, spm_num_MaxReservedWeeks) VALUES (1, 6)")
        ' Sysparms was emptied above, so the one row inserted is what GetReservedDays reads, and
        ' its stored 6 comes back as 6.
        Assert.Equal(6.0, clsMethods.GetReservedDays())
    End Sub
End Class
