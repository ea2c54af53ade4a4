' Wraps SQL Server access through ADO.NET in two ways. Shared ExecuteSQL overloads look up a
' connection string by database, connect type and region, open a new connection for each call, run
' text SQL and return a table, a single value, a row count or an open reader. An instance holds
' one connection, one stored procedure or SQL command and a parameter list in mParams. Callers
' fill the list, call CreateCommand or CreateCommandSql, then ExecCommand or ExecuteReader,
' optionally between StartTransaction and Commit or RollBack. Shared helpers build SqlParameter
' objects, several of which turn empty or zero values into DBNull.
Imports System.Data.SqlClient
Public Class SQLDB


    ''' <summary>
    ''' Outside a transaction it is opened and closed by each call; it stays open from
    ''' StartTransaction until Commit or RollBack.
    ''' </summary>
    Dim mConnection As SqlConnection
    ''' <summary>
    ''' Not Nothing exactly while a transaction is running; IsInTransaction reads it, and Commit and
    ''' RollBack reset it.
    ''' </summary>
    Dim mtransaction As SqlTransaction
    Dim mCommand As SqlCommand
    ''' <summary>
    ''' Sent with every run of the current command; nothing in this class empties it, so parameters
    ''' added for one command go out again with the next unless the caller removes them.
    ''' </summary>
    Dim mParams As List(Of IDbDataParameter)
    Dim mConnectionString As String
    Dim mDataRegion As DB_REGION
    Dim mDBName As DB_NAME
    Dim mConnectType As CONNECT_TYPE
    'region Enums
    Public Enum DB_NAME
        HSM
        KEYCODE
        CUSTOMERCARE
    End Enum
    Public Enum DB_REGION
        LOCAL
        DEV
        PROD
    End Enum
    ''' <summary>
    ''' DB_RETURN_NOTHING and DB_RETURN_ROWS_AFFECTED both run ExecuteNonQuery and return the row
    ''' count; DATATABLE returns a filled DataTable, ROW1_COL1 the first cell or Nothing, and
    ''' DATAREADER an open reader.
    ''' </summary>
    Public Enum DB_RETURN_TYPE
        DB_RETURN_NOTHING = 0
        DB_RETURN_DATATABLE
        DB_RETURN_ROWS_AFFECTED
        DB_RETURN_ROW1_COL1
        DB_RETURN_DATAREADER
    End Enum
    ''' <summary>
    ''' AUDIT starts at 1, but only the member name reaches the settings key.
    ''' </summary>
    Public Enum CONNECT_TYPE
        AUDIT = 1
        APP
    End Enum

    ''' <summary>
    ''' Builds the connection from settings but does not open it; the first run or StartTransaction
    ''' opens it.
    ''' </summary>
    Public Sub New(ByVal DBName As SQLDB.DB_NAME, ByVal DBRegion As SQLDB.DB_REGION, ByVal ConnectType As SQLDB.CONNECT_TYPE)
        mDBName = DBName
        mDataRegion = DBRegion
        mConnectionString = GetDBConnectionString(mDBName, DBRegion, ConnectType)
        mConnection = New SqlConnection(mConnectionString)
        mParams = New List(Of IDbDataParameter)
    End Sub

#Region "Transaction"
    ''' <summary>
    ''' Leaves the connection open, so later ExecCommand and ExecuteReader calls attach this
    ''' transaction instead of closing the connection.
    ''' </summary>
    Public Sub StartTransaction()
        If mConnection.State <> ConnectionState.Open Then
            mConnection.Open()
        End If
        mtransaction = mConnection.BeginTransaction()
    End Sub
    ''' <summary>
    ''' Does nothing outside a transaction. The Finally clears the transaction and closes the
    ''' connection even when Rollback throws, so the instance goes back to opening a connection per
    ''' call.
    ''' </summary>
    Public Sub RollBack()
        If IsInTransaction Then
            Try
                mtransaction.Rollback()
            Finally
                mtransaction = Nothing
                mConnection.Close()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same cleanup as RollBack: a failed Commit still clears the transaction and closes the
    ''' connection before the exception leaves.
    ''' </summary>
    Public Sub Commit()
        If IsInTransaction Then
            Try
                mtransaction.Commit()
            Finally
                mtransaction = Nothing
                mConnection.Close()
            End Try
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Closing the connection also ends any reader from ExecuteReader that is still open on it.
    ''' </summary>
    Public Sub CloseConnection()
        If Not mConnection Is Nothing Then
            mConnection.Close()
        End If
    End Sub
    ReadOnly Property Parameters() As List(Of IDbDataParameter)
        Get
            Return mParams
        End Get
    End Property
    ''' <summary>
    ''' The index is a position in Parameters; one outside the list throws
    ''' ArgumentOutOfRangeException from the List indexer.
    ''' </summary>
    Public Sub SetDirection(ByVal index As Integer, ByVal direction As ParameterDirection)
        mParams(index).Direction = direction
    End Sub

    ''' <summary>
    ''' Reads a parameter's value back, for example an output value after ExecCommand, and returns
    ''' DBNull for a null SqlString.
    ''' </summary>
    Public Function GetValue(ByVal index As Integer) As Object
        Dim value As Object = mParams(index).Value


        If TypeOf (value) Is Integer _
           Or TypeOf (value) Is String _
           Or TypeOf (value) Is Long Then
            Return value
        ElseIf TypeOf (value) Is System.Data.SqlTypes.SqlString Then
            ' IsNull is reached by late binding on the Object, which needs Option Strict off.
            If value.IsNull Then
                Return DBNull.Value
            End If
            Return value
        ElseIf Not TypeOf (value) Is System.Data.SqlTypes.INullable Then
            ' Other plain values, such as Decimal, Double, Date, Boolean or DBNull, are returned too.
            Return value
        Else
            ' Any other SqlTypes value is read through its Value member by late binding.
            Return value.Value
        End If
    End Function
    Public Sub SetValue(ByVal index As Integer, ByVal value As Object)
        mParams(index).Value = value
    End Sub
    Public Sub SetDbType(ByVal index As Integer, ByVal value As DbType)
        mParams(index).DbType = value
    End Sub
    Private ReadOnly Property IsInTransaction() As Boolean
        Get
            Return Not mtransaction Is Nothing
        End Get
    End Property
    ''' <summary>
    ''' Replaces any earlier command. The parameter list is kept as it is, and taken from the earlier
    ''' command so that the next one can hold it.
    ''' </summary>
    Public Sub CreateCommand(ByVal spName As String)
        If Not mCommand Is Nothing Then mCommand.Parameters.Clear()
        ' The new command belongs to the shared connection; a transaction is attached only when
        ' ExecCommand or ExecuteReader runs it.
        mCommand = mConnection.CreateCommand()
        mCommand.CommandText = spName
        mCommand.CommandType = CommandType.StoredProcedure
    End Sub
    ''' <summary>
    ''' Same steps as CreateCommand, but the text runs as plain SQL instead of naming a procedure.
    ''' </summary>
    Public Sub CreateCommandSql(ByVal sqlString As String)
        If Not mCommand Is Nothing Then mCommand.Parameters.Clear()
        mCommand = mConnection.CreateCommand()
        mCommand.CommandText = sqlString
        mCommand.CommandType = CommandType.Text
    End Sub


    ''' <summary>
    ''' Outside a transaction the connection is opened for this call and closed in the Finally even
    ''' on error; inside one it stays open and the command joins the transaction.
    ''' </summary>
    Public Sub ExecCommand()
        If Not IsInTransaction Then
            If mConnection.State <> ConnectionState.Open Then
                mConnection.Open()
            End If
        Else
            mCommand.Transaction = mtransaction
        End If

        Try
            ' An SqlParameter can belong to only one command's collection, so a command that runs
            ' again first lets go of the list.
            mCommand.Parameters.Clear()
            mCommand.Parameters.AddRange(mParams.ToArray)
            mCommand.ExecuteNonQuery()
        Finally
            If Not IsInTransaction Then
                mConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ExecCommand, a successful call leaves the connection open, because the returned
    ''' reader needs it. With the default CloseConnection behaviour, closing the reader closes it;
    ''' with any other behaviour the caller has to call CloseConnection.
    ''' </summary>
    Public Function ExecuteReader(Optional ByVal pBehavior As CommandBehavior = CommandBehavior.CloseConnection) As IDataReader
        If Not IsInTransaction Then
            If mConnection.State <> ConnectionState.Open Then
                mConnection.Open()
            End If
        Else
            mCommand.Transaction = mtransaction
        End If
        Dim reader As IDataReader

        Try
            mCommand.Parameters.Clear()
            mCommand.Parameters.AddRange(mParams.ToArray)
            reader = mCommand.ExecuteReader(pBehavior)
        Finally
            ' A returned reader keeps the connection; with CloseConnection, closing the reader closes it.
            If Not IsInTransaction And reader Is Nothing Then
                mConnection.Close()
            End If
        End Try
        Return reader
    End Function

    Public Shared Function GetDBConnectionString(ByVal DBName As DB_NAME, ByVal DBRegion As DB_REGION, ByVal ConnectType As CONNECT_TYPE) As String

        ' The key joins database, connect type and region in that order, so HSM, AUDIT and PROD
        ' read the setting HSM_AUDIT_PROD.
        Dim setting As String = DBName.ToString & "_" & ConnectType.ToString & "_" & DBRegion.ToString
        Return My.Settings.Item(setting)
    End Function
    Public Shared Function ExecuteSQL(ByVal sql As String, ByVal returnType As DB_RETURN_TYPE, ByVal DBName As SQLDB.DB_NAME, ByVal DBRegion As SQLDB.DB_REGION, ByVal ConnectType As SQLDB.CONNECT_TYPE, ByVal maxRows As Integer) As Object
        ' Only calls that return results are wrapped; with maxRows 100 a query q becomes select *
        ' from (q) where ROWNUM <= 100.
        If returnType <> DB_RETURN_TYPE.DB_RETURN_NOTHING Then
            sql = "select * from (" & sql & ") where ROWNUM <= " & maxRows
        End If
        Return ExecuteSQL(sql, returnType, DBName, DBRegion, ConnectType)
    End Function
    ''' <summary>
    ''' Always wraps the query with the row limit, then runs it with the instance's parameter list
    ''' on a new connection, not on mConnection, so it does not join a transaction started here.
    ''' </summary>
    Public Function ExecuteSQL(ByVal sql As String, ByVal returnType As DB_RETURN_TYPE, ByVal ConnectType As SQLDB.CONNECT_TYPE, ByVal maxRows As Integer) As Object
        sql = "select * from (" & sql & ") where ROWNUM <= " & maxRows
        ' The old command lets go of the parameters so that the new SqlCommand can take them.
        If Not mCommand Is Nothing Then mCommand.Parameters.Clear()
        Return ExecuteSQL(sql, mParams.ToArray(), returnType, mConnectionString)
    End Function
    Public Shared Function ExecuteSQL_Page(ByVal sql As String, ByVal returnType As DB_RETURN_TYPE, ByVal DBName As SQLDB.DB_NAME, ByVal DBRegion As SQLDB.DB_REGION, ByVal ConnectType As SQLDB.CONNECT_TYPE, ByVal fromRow As Integer, ByVal toRow As Integer) As Object
        ' Numbers the rows as rowposition and keeps fromRow through toRow inclusive, so fromRow 11
        ' and toRow 20 return rows 11 to 20. The result then passes the 50000-row cap of the
        ' maxRows overload unless returnType is DB_RETURN_NOTHING.
        sql = "select pages.* from (select query.*,rownum as rowposition from (" & sql & ") query) " &
            "pages where rowposition >= " & fromRow & " and pages.rowposition <= " & toRow
        Return ExecuteSQL(sql, returnType, DBName, DBRegion, ConnectType, 50000)
    End Function
    ''' <summary>
    ''' Resolves the connection string from settings and hands the given parameters to the core
    ''' ExecuteSQL.
    ''' </summary>
    Private Shared Function ExecuteSQL(ByVal sql As String, ByVal parameters() As IDbDataParameter, ByVal returnType As DB_RETURN_TYPE, ByVal DBName As SQLDB.DB_NAME, ByVal DBRegion As SQLDB.DB_REGION, ByVal ConnectType As SQLDB.CONNECT_TYPE) As Object
        Dim connectionstring As String = GetDBConnectionString(DBName, DBRegion, ConnectType)

        Return ExecuteSQL(sql, parameters, returnType, connectionstring)
    End Function
    ''' <summary>
    ''' The caller supplies the SqlConnection object and its connection string is replaced. It is
    ''' opened here and closes when the returned reader is closed, because of
    ''' CommandBehavior.CloseConnection.
    ''' </summary>
    Public Shared Function ExecuteDataReader(ByVal sql As String,
                                             ByRef conConnection As SqlConnection,
                                             ByVal DBName As SQLDB.DB_NAME,
                                             ByVal DBRegion As SQLDB.DB_REGION,
                                             ByVal ConnectType As SQLDB.CONNECT_TYPE) As SqlDataReader
        Dim conString As String = ""
        conString = GetDBConnectionString(DBName, DBRegion, ConnectType)
        conConnection.ConnectionString = conString
        Dim com As SqlCommand = conConnection.CreateCommand
        com.CommandText = sql
        conConnection.Open()
        Return com.ExecuteReader(CommandBehavior.CloseConnection)
    End Function
    ''' <summary>
    ''' Runs text SQL with no parameters and no row limit on a new connection.
    ''' </summary>
    Public Shared Function ExecuteSQL(ByVal sql As String, ByVal returnType As DB_RETURN_TYPE, ByVal DBName As SQLDB.DB_NAME, ByVal DBRegion As SQLDB.DB_REGION, ByVal ConnectType As SQLDB.CONNECT_TYPE) As Object
        Dim connectionstring As String = GetDBConnectionString(DBName, DBRegion, ConnectType)
        Return ExecuteSQL(sql, Nothing, returnType, connectionstring)

    End Function
    ''' <summary>
    ''' Takes the same path as the ExecuteSQL overload above: no parameters, no row limit.
    ''' </summary>
    Public Shared Function ExecuteSQL2(ByVal sql As String, ByVal returnType As DB_RETURN_TYPE, ByVal DBName As SQLDB.DB_NAME, ByVal DBRegion As SQLDB.DB_REGION, ByVal ConnectType As SQLDB.CONNECT_TYPE) As Object
        Dim connectionstring As String = GetDBConnectionString(DBName, DBRegion, ConnectType)
        Return ExecuteSQL(sql, Nothing, returnType, connectionstring)
    End Function

    ''' <summary>
    ''' Uses the instance's parameters and connection string but opens its own connection, so it is
    ''' not part of a transaction begun by StartTransaction.
    ''' </summary>
    Public Function ExecuteSQL(ByVal sql As String, ByVal returnType As DB_RETURN_TYPE) As Object
        If Not mCommand Is Nothing Then mCommand.Parameters.Clear()
        Return ExecuteSQL(sql, mParams.ToArray(), returnType, mConnectionString)
    End Function
    ''' <summary>
    ''' Each call owns a new connection, and every command gets a 120-second timeout.
    ''' </summary>
    Private Shared Function ExecuteSQL(ByVal sql As String, ByVal parameters() As IDbDataParameter, ByVal returnType As DB_RETURN_TYPE, ByVal dbConnectionString As String) As Object

        Dim returnTable As DataTable
        Dim returnValue As Object = Nothing

        Dim cn As New SqlConnection(dbConnectionString)
        Dim cm As SqlCommand = Nothing
        Dim dba As SqlDataAdapter = Nothing
        Try
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            End If
            cm = cn.CreateCommand
            cm.CommandText = sql
            cm.CommandType = CommandType.Text
            cm.CommandTimeout = 120

            ' Parameters are added to this command and detached again in the Finally, so the same
            ' objects can be reused.
            If Not parameters Is Nothing Then
                For i As Integer = 0 To parameters.Length - 1
                    cm.Parameters.Add(parameters(i))
                Next
            End If

            ' Table and single-value results both go through a DataAdapter fill, so the whole
            ' result is loaded even when only the first cell is kept.
            If returnType = DB_RETURN_TYPE.DB_RETURN_DATATABLE Or returnType = DB_RETURN_TYPE.DB_RETURN_ROW1_COL1 Then
                returnTable = New DataTable
                dba = New SqlDataAdapter(cm)
                dba.Fill(returnTable)

                If returnType = DB_RETURN_TYPE.DB_RETURN_ROW1_COL1 Then
                    ' An empty result leaves returnValue as Nothing; a null first cell comes back
                    ' as DBNull.
                    If returnTable.Rows.Count > 0 And returnTable.Columns.Count > 0 Then
                        returnValue = returnTable.Rows(0)(0)

                    End If
                Else
                    returnValue = returnTable
                End If
            ElseIf returnType = DB_RETURN_TYPE.DB_RETURN_DATAREADER Then
                ' The connection is left open for the reader and closes with it.
                returnValue = cm.ExecuteReader(CommandBehavior.CloseConnection)

            Else
                returnTable = Nothing
                ' Reached by DB_RETURN_NOTHING and DB_RETURN_ROWS_AFFECTED, returning the count as
                ' an Integer, or -1 for statements such as a select that report none.
                returnValue = cm.ExecuteNonQuery()
            End If


        Catch ex As SqlClient.SqlException
            Throw ex
        Finally
            ' A SqlException thrown during cleanup is swallowed, so the result or the original
            ' error still leaves the method.
            Try
                ' The connection stays open for a reader, because closing it would end the reader;
                ' closing the reader closes it.
                If returnType <> DB_RETURN_TYPE.DB_RETURN_DATAREADER Then
                    cn.Close()
                End If
                ' The parameters are let go, so that the instance can send them again.
                If Not cm Is Nothing Then cm.Parameters.Clear()

                If Not dba Is Nothing Then
                    dba.Dispose()
                End If
            Catch ex As SqlClient.SqlException
            End Try

        End Try
        Return returnValue

    End Function


#Region "SQLParameter"
    ''' <summary>
    ''' SqlClient infers the parameter's type from the value.
    ''' </summary>
    Public Shared Function SQLParameter(ByVal name As String, ByVal value As Integer) As IDbDataParameter
        Dim parameter As SqlParameter = _
            New SqlParameter(name, value)

        Return parameter
    End Function
    Public Shared Function SQLParameter(ByVal name As String, ByVal value As Object) As IDbDataParameter
        Dim parameter As SqlParameter = _
            New SqlParameter(name, value)

        Return parameter
    End Function

    ''' <summary>
    ''' Nothing and an empty string both become DBNull; other text is sent as VarChar of the given
    ''' size.
    ''' </summary>
    Public Shared Function CreateSQLVarcharParam(ByVal name As String, ByVal value As String, ByVal size As Integer) As IDbDataParameter

        If value Is Nothing Then
            value = ""
        End If
        Dim parameter As SqlParameter = _
              New SqlParameter(name, SqlDbType.VarChar, size)

        parameter.Value = IIf(value = "", DBNull.Value, value)
        Return parameter
    End Function
    ''' <summary>
    ''' Nothing and empty become DBNull; other text is padded with spaces to size, so AB with size 5
    ''' is sent as AB followed by three spaces. Longer text is not cut.
    ''' </summary>
    Public Shared Function CreateCharParam(ByVal name As String, ByVal value As String, ByVal size As Integer) As IDbDataParameter
        If value Is Nothing Then
            value = ""
        End If
        Dim parameter As SqlParameter = _
               New SqlParameter(name, SqlDbType.Char, size)
        parameter.Value = IIf(value.Equals(""), DBNull.Value, value.PadRight(size))
        Return parameter
    End Function
    ''' <summary>
    ''' An ID of 0 is sent as DBNull and any other value as a 64-bit integer; DbType is set
    ''' explicitly after construction.
    ''' </summary>
    Public Shared Function CreateIDParam(ByVal name As String, ByVal value As Integer) As IDbDataParameter
        Dim parameter As SqlParameter = _
        New SqlParameter(name, DbType.Int64)
        parameter.DbType = DbType.Int64
        parameter.Value = IIf(value.Equals(0), DBNull.Value, value)
        Return parameter
    End Function
    ''' <summary>
    ''' Zero becomes DBNull only when nullforzero is True; a call with 0 and False sends 0.
    ''' </summary>
    Public Shared Function CreateSQLNumberParam(ByVal name As String, ByVal value As Integer, ByVal nullforzero As Boolean) As IDbDataParameter
        Dim parameter As SqlParameter = _
             New SqlParameter(name, DbType.Int64)
        parameter.DbType = DbType.Int64
        If value.Equals(0) Then
            If nullforzero Then
                parameter.Value = DBNull.Value
            Else
                parameter.Value = value
            End If
        Else
            parameter.Value = value
        End If
        Return parameter
    End Function
    ''' <summary>
    ''' An empty name gives an unnamed parameter with no explicit type. A value of 0.0 is sent as
    ''' DBNull, so zero cannot be stored through this helper.
    ''' </summary>
    Public Shared Function CreateDoubleParam(ByVal name As String, ByVal value As Double) As IDbDataParameter
        Dim parameter As SqlParameter
        If name = "" Then
            parameter = New SqlParameter
        Else
            parameter = _
             New SqlParameter(name, DbType.Double)

        End If
        parameter.Value = IIf(value.Equals(0), DBNull.Value, value)
        Return parameter
    End Function
    ''' <summary>
    ''' Unlike CreateDoubleParam, zero is kept as a value.
    ''' </summary>
    Public Shared Function CreateDecimalParam(ByVal name As String, ByVal value As Decimal) As IDbDataParameter
        Dim parameter As SqlParameter
        If name = "" Then
            parameter = New SqlParameter
        Else
            parameter = _
             New SqlParameter(name, DbType.Decimal)
        End If


        parameter.Value = value
        Return parameter
    End Function
    ''' <summary>
    ''' There is no null mapping: 0 is sent as 0.
    ''' </summary>
    Public Shared Function CreateIntegerParam(ByVal name As String, ByVal value As Integer) As IDbDataParameter
        Dim parameter As SqlParameter
        If name = "" Then

            parameter = New SqlParameter
        Else
            parameter = _
             New SqlParameter(name, DbType.Int64)
            parameter.DbType = DbType.Int64
        End If
        parameter.Value = value
        Return parameter
    End Function
    ''' <summary>
    ''' Builds day-month-year text with a two-digit day and the abbreviated month name, so day 5 of
    ''' month 3 gives 05-Mar- followed by the year under an English culture, since MonthName follows
    ''' the current culture.
    ''' </summary>
    Public Shared Function FormatDateFilter(ByVal value As DateTime) As String

        Return Format(value.Day, "0#") & "-" & MonthName(value.Month, True) & "-" & value.Year.ToString
    End Function
    ''' <summary>
    ''' A value equal to NULL_DATE is sent as DBNull; every other DateTime is sent as it is.
    ''' </summary>
    Public Shared Function CreateSQLDateParam(ByVal name As String, ByVal value As DateTime) As IDbDataParameter
        Dim parameter As SqlParameter = _
        New SqlParameter(name, DbType.DateTime)
        parameter.Value = IIf(value.Equals(NULL_DATE), DBNull.Value, value)
        Return parameter
    End Function

#End Region
    ''' <summary>
    ''' Marks no date for CreateSQLDateParam.
    ''' </summary>
    Public Const NULL_DATE As DateTime = #1/1/1900#


End Class
