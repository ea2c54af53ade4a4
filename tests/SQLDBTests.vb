Imports System.Configuration
Imports System.Data.SqlClient
Imports PrilaTor
Imports Xunit

' Runs through System.Data.SqlClient against the SQL Server stand-in (stubs/tds, MariaDB behind it).
Public Class SQLDBTests

    ''' <summary>
    ''' Sends every statement to the HSM database in DEV with the APP connection type, so the tests
    ''' all share one schema.
    ''' </summary>
    Private Shared Function Run(ByVal sql As String, ByVal returnType As SQLDB.DB_RETURN_TYPE) As Object
        Return SQLDB.ExecuteSQL(sql, returnType, SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP)
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor rebuilds the numbers table
    ''' with rows 1 to 50, each named "row n", before every test. That undoes changes such as the
    ''' update in the rows-affected test.
    ''' </summary>
    Public Sub New()
        Run("CREATE OR REPLACE TABLE numbers (n INT, name VARCHAR(20))", SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
        Run("INSERT INTO numbers SELECT seq, CONCAT('row ', seq) FROM seq_1_to_50", SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
    End Sub

    <Fact>
    Public Sub ConnectionStringIsPickedByNameTypeAndRegion()
        ' The expected key is the settings prefix followed by database name, connection type and
        ' region, in that order.
        Assert.Equal(ConfigurationManager.ConnectionStrings("PrilaTor.My.MySettings.HSM_APP_DEV").ConnectionString,
                     SQLDB.GetDBConnectionString(SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP))
        Assert.Contains("database=KeyCode", SQLDB.GetDBConnectionString(SQLDB.DB_NAME.KEYCODE, SQLDB.DB_REGION.PROD, SQLDB.CONNECT_TYPE.AUDIT))
    End Sub

    <Fact>
    Public Sub ExecuteSQLReturnsADataTable()
        Dim table As DataTable = Run("select n, name from numbers where n <= 3", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE)
        Assert.Equal(3, table.Rows.Count)
        ' Rows come back in insertion order, so index 2 holds n = 3.
        Assert.Equal("row 3", table.Rows(2)("name"))
    End Sub

    <Fact>
    Public Sub ExecuteSQLReturnsTheFirstCell()
        ' A query with no rows gives Nothing, but a row whose cell is SQL NULL gives DBNull.Value,
        ' so callers can tell "no row" apart from "null value".
        Assert.Equal(50, Run("select count(*) from numbers", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
        Assert.Null(Run("select n from numbers where n > 50", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
        Assert.Equal(DBNull.Value, Run("select null from numbers", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
    End Sub

    <Fact>
    Public Sub ExecuteSQLReturnsTheRowsAffected()
        ' The update matches n = 41 to 50, which is 10 rows, and ExecuteSQL2 then reads the same
        ' count through its first-cell mode.
        Assert.Equal(10, Run("update numbers set name = 'high' where n > 40", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROWS_AFFECTED))
        Assert.Equal(10, SQLDB.ExecuteSQL2("select count(*) from numbers where name = 'high'", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1,
                                           SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP))
    End Sub

    <Fact>
    Public Sub ExecuteSQLReturnsADataReader()
        Dim session As Object
        ' connection_id() names the server session, so it shows which pooled connection the reader
        ' held.
        Using reader As SqlDataReader = Run("select n, connection_id() from numbers where n between 7 and 8", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATAREADER)
            Assert.True(reader.Read())
            Assert.Equal(7, reader.GetInt32(0))
            session = reader(1)
            Assert.True(reader.Read())
            Assert.False(reader.Read())
        End Using
        ' Closing the reader gives its connection back to the pool, so the next call reuses it.
        Assert.Equal(session, Run("select connection_id()", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
    End Sub

    <Fact>
    Public Sub ExecuteSQLWithMaxRowsLimitsTheRows()
        ' The final argument caps the result, so only 5 of the 50 rows come back.
        Dim table As DataTable = SQLDB.ExecuteSQL("select n from numbers", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE,
                                                  SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP, 5)
        Assert.Equal(5, table.Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecuteSQL_PageReturnsRowsWithinBothBounds()
        ' Both bounds are inclusive row positions: 40 - 21 + 1 = 20 rows, starting at 21 and
        ' ending at 40.
        Dim table As DataTable = SQLDB.ExecuteSQL_Page("select n from numbers", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE,
                                                       SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP, 21, 40)
        Assert.Equal(20, table.Rows.Count)
        Assert.Equal(21, table.Rows(0)("n"))
        Assert.Equal(40, table.Rows(19)("n"))
    End Sub

    <Fact>
    Public Sub ExecuteDataReaderClosesTheConnectionWithTheReader()
        ' The connection is handed over unopened. The reader still returns data, so
        ' ExecuteDataReader opens it, and closing the reader is what closes it again.
        Dim connection As New SqlConnection()
        Dim reader As SqlDataReader = SQLDB.ExecuteDataReader("select name from numbers where n = 9", connection,
                                                              SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP)
        Assert.True(reader.Read())
        Assert.Equal("row 9", reader.GetString(0))
        reader.Close()
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    <Fact>
    Public Sub ABadStatementThrowsSqlException()
        ' Server errors are not caught and surface to the caller as SqlException, with the
        ' server's text in the message.
        Dim ex As SqlException = Assert.Throws(Of SqlException)(Function() Run("select nothing from nowhere", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE))
        Assert.Contains("nowhere", ex.Message)
    End Sub

    Private Shared Function NewHSM() As SQLDB
        Return New SQLDB(SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP)
    End Function

    <Fact>
    Public Sub StoredProcedureReturnsItsOutputParameter()
        ' The procedure writes twice its DECIMAL input into its INT output parameter.
        Run("CREATE OR REPLACE PROCEDURE double_it(amount IN DECIMAL(10,2), result OUT INT) AS BEGIN result := amount * 2; END;",
            SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
        Dim db As SQLDB = NewHSM()
        ' Parameters are matched by position, so index 0 is amount and index 1 is result. Both
        ' start as integer parameters and are adjusted below.
        db.Parameters.Add(SQLDB.CreateIntegerParam("@amount", 1))
        db.Parameters.Add(SQLDB.CreateIntegerParam("@result", 0))
        ' Sent as an Int64, 2.5 would lose its half.
        db.SetValue(0, 2.5)
        ' The type change follows the value here, and the direction of result is set only after
        ' CreateCommand has built the command from the list.
        db.SetDbType(0, DbType.Decimal)
        db.CreateCommand("double_it")
        db.SetDirection(1, ParameterDirection.Output)
        db.ExecCommand()
        ' ExecCommand copies the output back into the list, and it reads as an Int64 (2.5 * 2 =
        ' 5). The input keeps its 2.5.
        Assert.Equal(5L, db.GetValue(1))
        Assert.Equal(2.5, db.GetValue(0))
        ' A second command on the instance takes the same parameter list.
        db.SetValue(0, 4)
        db.CreateCommand("double_it")
        db.ExecCommand()
        Assert.Equal(8L, db.GetValue(1))
    End Sub

    <Fact>
    Public Sub CreateCommandSqlReadsRowsWithParameters()
        Dim db As SQLDB = NewHSM()
        db.Parameters.Add(SQLDB.CreateIntegerParam("@low", 4))
        ' The two factories can be mixed in one list. BETWEEN is inclusive, so rows 4, 5 and 6
        ' come back.
        db.Parameters.Add(SQLDB.SQLParameter("@high", 6))
        db.CreateCommandSql("select name from numbers where n between @low and @high")
        Dim reader As IDataReader = db.ExecuteReader()
        Dim names As New List(Of String)
        While reader.Read()
            names.Add(reader.GetString(0))
        End While
        ' The reader is closed by hand because this test holds the only reference to it.
        reader.Close()
        Assert.Equal(New String() {"row 4", "row 5", "row 6"}, names.ToArray())
    End Sub

    <Fact>
    Public Sub InstanceExecuteSQLSendsTheInstanceParameters()
        Dim db As SQLDB = NewHSM()
        db.Parameters.Add(SQLDB.SQLParameter("@n", 12))
        Assert.Equal("row 12", db.ExecuteSQL("select name from numbers where n = @n", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
        ' Changing value 0 in place reuses the same parameter list for the next statement.
        db.SetValue(0, 13)
        Assert.Equal("row 13", db.ExecuteSQL("select name from numbers where n = @n", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
        Dim limited As SQLDB = NewHSM()
        limited.Parameters.Add(SQLDB.SQLParameter("@n", 30))
        ' The extra arguments pick the connection type and cap the rows at 3, so only the first
        ' three rows above 30 (31, 32, 33) come back.
        Dim table As DataTable = limited.ExecuteSQL("select n from numbers where n > @n", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE, SQLDB.CONNECT_TYPE.APP, 3)
        Assert.Equal(New Object() {31, 32, 33}, table.Rows.Cast(Of DataRow)().Select(Function(row) row("n")).ToArray())
    End Sub

    <Fact>
    Public Sub TransactionsCommitOrRollBackBothCommands()
        ' The ledger table is rebuilt only here, because the constructor sets up only numbers.
        Run("CREATE OR REPLACE TABLE ledger (n INT)", SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
        ' The first pass commits two rows and the second rolls back two, which leaves a count of
        ' 2.
        For Each commit As Boolean In New Boolean() {True, False}
            Dim db As SQLDB = NewHSM()
            db.StartTransaction()
            db.CreateCommandSql("insert into ledger values (1)")
            db.ExecCommand()
            db.CreateCommandSql("insert into ledger values (2)")
            db.ExecCommand()
            If commit Then db.Commit() Else db.RollBack()
        Next
        Assert.Equal(2, Run("select count(*) from ledger", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
        ' Without a transaction RollBack does nothing, and commands commit as they run.
        Dim plain As SQLDB = NewHSM()
        plain.CreateCommandSql("insert into ledger values (3)")
        plain.ExecCommand()
        plain.RollBack()
        ' The untransacted insert stays, so the count goes from 2 to 3.
        Assert.Equal(3, Run("select count(*) from ledger", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1))
    End Sub

    <Fact>
    Public Sub ParameterFactoriesSendNullAsTheirCommentsState()
        ' The columns follow the parameter order one for one, so ItemArray below lines up with
        ' each factory call.
        Run("CREATE OR REPLACE TABLE stored (varchar_empty VARCHAR(10), varchar_nothing VARCHAR(10), varchar_text VARCHAR(10), " &
            "char_padded VARCHAR(10), char_empty VARCHAR(10), id_zero BIGINT, id BIGINT, number_null BIGINT, number_zero BIGINT, " &
            "double_zero DOUBLE, double_value DOUBLE, decimal_zero DECIMAL(10,2), whole INT, date_null DATETIME, date_value DATETIME)",
            SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
        Dim db As SQLDB = NewHSM()
        db.Parameters.AddRange(New IDbDataParameter() {
            SQLDB.CreateSQLVarcharParam("@varchar_empty", "", 10), SQLDB.CreateSQLVarcharParam("@varchar_nothing", Nothing, 10),
            SQLDB.CreateSQLVarcharParam("@varchar_text", "Smith", 10), SQLDB.CreateCharParam("@char_padded", "AB", 5),
            SQLDB.CreateCharParam("@char_empty", "", 5), SQLDB.CreateIDParam("@id_zero", 0), SQLDB.CreateIDParam("@id", 7),
            SQLDB.CreateSQLNumberParam("@number_null", 0, True), SQLDB.CreateSQLNumberParam("@number_zero", 0, False),
            SQLDB.CreateDoubleParam("@double_zero", 0), SQLDB.CreateDoubleParam("@double_value", 1.5),
            SQLDB.CreateDecimalParam("@decimal_zero", 0), SQLDB.CreateIntegerParam("@whole", 9),
            SQLDB.CreateSQLDateParam("@date_null", SQLDB.NULL_DATE), SQLDB.CreateSQLDateParam("@date_value", #3/5/2024 10:30:00 AM#)})
        db.ExecuteSQL("insert into stored values (@varchar_empty, @varchar_nothing, @varchar_text, @char_padded, @char_empty, @id_zero, " &
                      "@id, @number_null, @number_zero, @double_zero, @double_value, @decimal_zero, @whole, @date_null, @date_value)",
                      SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
        Dim row As DataRow = CType(Run("select * from stored", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE), DataTable).Rows(0)
        ' From this expected row: an empty or Nothing varchar, an empty char, a zero ID, a zero
        ' double and a null-flagged zero number are all sent as NULL, as is NULL_DATE. A zero
        ' number without the flag is stored as 0, a zero decimal as 0.00, and the char value is
        ' padded to its size of 5.
        Assert.Equal(New Object() {DBNull.Value, DBNull.Value, "Smith", "AB   ", DBNull.Value, DBNull.Value, 7L, DBNull.Value, 0L,
                                   DBNull.Value, 1.5, 0D, 9, DBNull.Value, #3/5/2024 10:30:00 AM#}, row.ItemArray)
        ' The padding comes from the parameter's Char type, since the column itself is VARCHAR.
        Assert.Equal(SqlDbType.Char, CType(SQLDB.CreateCharParam("@char_padded", "AB", 5), SqlParameter).SqlDbType)
    End Sub

    <Fact>
    Public Sub FormatDateFilterGivesDayMonthNameAndYear()
        ' The culture is fixed so that the month abbreviation is predictable. The expected form is
        ' a two-digit day, a three-letter month and a four-digit year, joined by hyphens. The
        ' change remains on this thread after the test.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal("05-Mar-2024", SQLDB.FormatDateFilter(#3/5/2024#))
    End Sub

End Class
