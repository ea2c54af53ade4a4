Imports System.Configuration
Imports System.Data.SqlClient
Imports PrilaTor
Imports Xunit

' Runs through System.Data.SqlClient against the SQL Server stand-in (stubs/tds, MariaDB behind it).
Public Class SQLDBTests

    Private Shared Function Run(ByVal sql As String, ByVal returnType As SQLDB.DB_RETURN_TYPE) As Object
        Return SQLDB.ExecuteSQL(sql, returnType, SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP)
    End Function

    Public Sub New()
        Run("CREATE OR REPLACE TABLE numbers (n INT, name VARCHAR(20))", SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
        Run("INSERT INTO numbers SELECT seq, CONCAT('row ', seq) FROM seq_1_to_50", SQLDB.DB_RETURN_TYPE.DB_RETURN_NOTHING)
    End Sub

    <Fact>
    Public Sub ConnectionStringIsPickedByNameTypeAndRegion()
        Assert.Equal(ConfigurationManager.ConnectionStrings("PrilaTor.My.MySettings.HSM_APP_DEV").ConnectionString,
                     SQLDB.GetDBConnectionString(SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP))
        Assert.Contains("database=KeyCode", SQLDB.GetDBConnectionString(SQLDB.DB_NAME.KEYCODE, SQLDB.DB_REGION.PROD, SQLDB.CONNECT_TYPE.AUDIT))
    End Sub

    <Fact>
    Public Sub ExecuteSQLReturnsADataTable()
        Dim table As DataTable = Run("select n, name from numbers where n <= 3", SQLDB.DB_RETURN_TYPE.DB_RETURN_DATATABLE)
        Assert.Equal(3, table.Rows.Count)
        Assert.Equal("row 3", table.Rows(2)("name"))
    End Sub

End Class
