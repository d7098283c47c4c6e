Imports System.Data
Imports System.Data.Common
Imports LanviLix

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own Ixletec.INI, RequestFlow
''' and DB.
''' </summary>
Public Class DbTests

    Private ReadOnly moDB As DB

    Public Sub New()
        ' The settings are shared by every DB; RF.DB keeps its connection open, so a caller runs
        ' its statements on a DB of its own.
        OpenRequestFlow()
        ' Takes its connection settings from the INI just written. For example, DBServer is
        ' "lanvilix" until a test overwrites it.
        moDB = New DB
    End Sub

    ''' <summary>
    ''' Every parameter these tests pass is typed as a string.
    ''' </summary>
    Private Function Parameter(ByVal vsName As String, ByVal voValue As Object) As DbParameter
        Return CType(moDB.CreateParameter(vsName, DbType.String, voValue), DbParameter)
    End Function

    <Fact>
    Public Sub ConnectionStringForEachBrand()
        ' All five fields get distinct values, so each brand's string shows which fields it uses.
        moDB.DBSource = "source" : moDB.DBServer = "server" : moDB.DBID = "catalog" : moDB.DBUserID = "user" : moDB.DBUserPass = "pass"

        moDB.DBBrand = DB.DatabaseBrand.SQLSERVER
        ' SQLSERVER uses all five fields and the SqlClient provider.
        Assert.Equal("Data Source=source;server=server;Initial Catalog=catalog;User ID=user;Password=pass", moDB.GetConnectionString())
        Assert.Equal(DB.Providers.SqlClient, moDB.FactoryProvider)
        moDB.DBTurnEncryptionOn = True
        ' The encryption flag only appends a suffix after the password.
        Assert.EndsWith(";Password=pass;Encrypt=yes; TrustServerCertificate=no", moDB.GetConnectionString())
        ' Turned off again so the later brands are checked in their plain form.
        moDB.DBTurnEncryptionOn = False

        moDB.DBBrand = DB.DatabaseBrand.ORACLE
        ' ORACLE goes through ODBC with DBServer as the DSN; source and catalog don't appear.
        Assert.Equal("DSN=server;UID=user;PWD=pass;Integrated Security=no", moDB.GetConnectionString())
        Assert.Equal(DB.Providers.Odbc, moDB.FactoryProvider)

        moDB.DBBrand = DB.DatabaseBrand.ORACLEB
        ' ORACLEB uses the catalog as its Data Source and ignores DBServer.
        Assert.Equal("Data Source=catalog;User ID=user;Password=pass;Persist Security Info=False", moDB.GetConnectionString())
        Assert.Equal(DB.Providers.OracleClient, moDB.FactoryProvider)

        ' These two brands have no connection string. The exception text ends with the brand's
        ' name.
        For Each eBrand As DB.DatabaseBrand In {DB.DatabaseBrand.ACCESS, DB.DatabaseBrand.SQLBASE}
            moDB.DBBrand = eBrand
            Dim sMessage As String = Assert.ThrowsAny(Of Exception)(Function() moDB.GetConnectionString()).Message
            Assert.Equal("Invalid Database Brand specified in Ixletec.ini. Contact Support.  Database Brand: " & eBrand.ToString, sMessage)
        Next
    End Sub

    <Fact>
    Public Sub ParmAndPrepareRewritePlaceholders()
        ' Parm is shared, yet its output follows the brand just set: "@{Name}" becomes "@Name"
        ' here, and "Name" for SQLBASE.
        For Each eBrand As DB.DatabaseBrand In {DB.DatabaseBrand.SQLSERVER, DB.DatabaseBrand.ACCESS, DB.DatabaseBrand.ORACLEB}
            moDB.DBBrand = eBrand
            Assert.Equal("@Name", DB.Parm("@{Name}"))
        Next
        moDB.DBBrand = DB.DatabaseBrand.SQLBASE
        Assert.Equal("Name", DB.Parm("@{Name}"))

        ' ORACLE runs through ODBC, and DBServer still holds the INI's DSN, so this command
        ' reaches the test database.
        moDB.DBBrand = DB.DatabaseBrand.ORACLE
        Dim oCommand As DbCommand = moDB.CreateCommand("SELECT COUNT(*) FROM IDV_REQUESTFLOW WHERE REQUEST_TYPE = @{Type} AND QUEUE_TYPE = @{Queue}")
        DB.AddParameter(oCommand, "@{Type}", DbType.String, 20)
        DB.AddParameter(oCommand, "@{Queue}", DbType.String, 10)
        oCommand.Parameters(0).Value = "LOAN"
        oCommand.Parameters(1).Value = "B"
        oCommand.Connection.ConnectionString = moDB.GetConnectionString()
        oCommand.Connection.Open()
        Try
            ' Prepare swaps each "@{...}" in the text for a positional "?" and leaves the
            ' parameters named "@Type" and "@Queue". Values then bind by order: Type first, Queue
            ' second.
            DB.Prepare(oCommand)
            Assert.Equal("SELECT COUNT(*) FROM IDV_REQUESTFLOW WHERE REQUEST_TYPE = ? AND QUEUE_TYPE = ?", oCommand.CommandText)
            Assert.Equal("@Type", oCommand.Parameters(0).ParameterName)
            ' The seed data holds one LOAN request in queue B.
            Assert.Equal(1L, CLng(oCommand.ExecuteScalar()))
        Finally
            oCommand.Connection.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TestConnectionOpensOrRaises()
        ' TestConnection gives True or throws; a bad password doesn't produce False.
        Assert.True(moDB.TestConnection())
        moDB.DBUserPass = "wrong"
        Assert.Contains("Error connecting to the Database", Assert.ThrowsAny(Of Exception)(Function() moDB.TestConnection()).Message)
    End Sub

    <Fact>
    Public Sub ExecuteFunctionsReadAndWriteTheDatabase()
        ' Cleared first so a repeated run still inserts exactly one row.
        Sql("DELETE FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0100'")
        ' ODBC binds "?" by position, so the names @REQ and @NOTE don't matter, only their order.
        Assert.Equal(1, moDB.ExecuteNonQuery(CommandType.Text, "INSERT INTO ID_AUDIT (REQUEST_NUMBER, TIME_STAMP, ACCESS_USER, NOTE) VALUES (?, NOW(), 'SYSTEM', ?)",
                                             {Parameter("@REQ", "T0100"), Parameter("@NOTE", "from DB")}))
        Assert.Equal("from DB", Sql("SELECT NOTE FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0100'"))

        Const sRequests As String = "SELECT REQUEST_NUMBER, REQUEST_TYPE FROM IDV_REQUESTFLOW ORDER BY REQUEST_NUMBER"
        ' The seed data holds three requests, R0001 to R0003.
        Assert.Equal(3L, CLng(moDB.ExecuteScalar(CommandType.Text, "SELECT COUNT(*) FROM IDV_REQUESTFLOW")))
        Assert.Equal({"R0001", "R0002", "R0003"}, moDB.ExecuteTable(CommandType.Text, sRequests).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal(3, moDB.ExecuteDataSet(CommandType.Text, sRequests).Tables(0).Rows.Count)

        ' A reader's connection closes with the reader, or at once when the statement fails.
        Dim iConnections As Integer = Connections()
        Dim aRequest() As DbParameter = {Parameter("@REQ", "R0002")}
        Using oReader As DbDataReader = moDB.ExecuteReader(CommandType.Text, "SELECT REQUEST_TYPE FROM IDV_REQUESTFLOW WHERE REQUEST_NUMBER = ?", aRequest)
            Assert.True(oReader.Read())
            Assert.Equal("COPY", oReader.GetString(0))
        End Using
        ' A failed statement must throw without leaving a session open.
        Assert.ThrowsAny(Of Exception)(Function() moDB.ExecuteReader(CommandType.Text, "SELECT NO_SUCH_COLUMN FROM IDV_REQUESTFLOW"))
        ' Waits until the session count is back to the figure taken before the reader.
        Assert.Equal(iConnections, Connections(iConnections))
        ' The reader's parameters serve the next command.
        Assert.Equal("COPY", moDB.ExecuteRow(CommandType.Text, "SELECT REQUEST_TYPE FROM IDV_REQUESTFLOW WHERE REQUEST_NUMBER = ?", aRequest)(0))
        ' With no matching row ExecuteRow gives Nothing, not an empty row.
        Assert.Null(moDB.ExecuteRow(CommandType.Text, "SELECT REQUEST_TYPE FROM IDV_REQUESTFLOW WHERE REQUEST_NUMBER = 'none'"))
    End Sub

    ''' <summary>
    ''' The sessions of the database user, waiting a moment for closed ones to go.
    ''' </summary>
    Private Function Connections(Optional ByVal viExpected As Integer = -1) As Integer
        ' Polls up to 20 times, 100 ms apart, about two seconds in all, until the count equals
        ' viExpected. With -1 the first count is returned at once. The result is kept in the
        ' function's own name.
        For i As Integer = 1 To 20
            Connections = CInt(Sql("SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE USER = 'ixletec'"))
            If viExpected < 0 OrElse Connections = viExpected Then Exit For
            Threading.Thread.Sleep(100)
        Next
    End Function

    <Fact>
    Public Sub ExecuteUsesTheProviderOfTheBrandSetBeforeIt()
        ' SQLSERVER's provider was the last one set; ORACLE is set before a new DB's first call.
        For Each oCall As Func(Of DB, Object) In {Function(d As DB) d.ExecuteScalar(CommandType.Text, "SELECT COUNT(*) FROM IDV_REQUESTFLOW"),
                                                  Function(d As DB) d.ExecuteDataSet(CommandType.Text, "SELECT * FROM IDV_REQUESTFLOW").Tables(0).Rows.Count}
            ' GetConnectionString under SQLSERVER sets the SqlClient provider, as
            ' ConnectionStringForEachBrand shows. A count of 3 from the new DB proves the call
            ' used ODBC instead.
            moDB.DBBrand = DB.DatabaseBrand.SQLSERVER
            moDB.GetConnectionString()
            moDB.DBBrand = DB.DatabaseBrand.ORACLE
            Assert.Equal(3L, CLng(oCall(New DB)))
        Next
    End Sub

    <Fact>
    Public Sub ExcuteAdapterWritesAddedAndChangedRowsBack()
        ' Inserted directly so the adapter has one existing row to change.
        Sql("INSERT INTO ID_AUDIT (REQUEST_NUMBER, TIME_STAMP, ACCESS_USER, NOTE) VALUES ('A0001', NOW(), 'SYSTEM', 'first')")
        Const sAudit As String = "SELECT AUDIT_ID, REQUEST_NUMBER, TIME_STAMP, ACCESS_USER, NOTE FROM ID_AUDIT WHERE REQUEST_NUMBER = 'A0001'"
        Dim oTable As DataTable = moDB.ExecuteTable(CommandType.Text, sAudit)
        oTable.Rows(0)("NOTE") = "changed"
        ' AUDIT_ID stays DBNull so the database assigns it. ExcuteAdapter hands the new id back
        ' through lngMaxID.
        oTable.Rows.Add(DBNull.Value, "A0001", Date.Now, "SYSTEM", "added")
        Try
            Dim lngMaxID As Long = 0
            ' One call writes both the changed row and the added one.
            Assert.True(moDB.ExcuteAdapter(oTable, sAudit, lngMaxID))
            Assert.Equal("added", Sql("SELECT NOTE FROM ID_AUDIT WHERE AUDIT_ID = ?", lngMaxID))
            Assert.Equal("changed", Sql("SELECT NOTE FROM ID_AUDIT WHERE AUDIT_ID = ?", oTable.Rows(0)("AUDIT_ID")))
        Finally
            ' Runs even when an assertion fails, so A0001 rows never leak into other tests.
            Sql("DELETE FROM ID_AUDIT WHERE REQUEST_NUMBER = 'A0001'")
        End Try
    End Sub

End Class
