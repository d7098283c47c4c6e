Imports System
Imports System.Data.Common

Imports LanviLix.Statics

''' <summary>
''' Connection settings live in Shared fields behind instance properties, so setting a property on
''' one DB instance changes it for every instance. Only the cached connection in mvarConnection
''' belongs to a single instance.
''' </summary>
Public Class DB

    'all dynamic parameters use the pattern:   @{name}
    Private Shared msDBUserID As String
    Private Shared msDBUserPass As String
    Private Shared msDBServer As String
    Private Shared msDBID As String
    Private Shared msDBSource As String
    Private Shared msDBPath As String
    Private Shared mbDBTurnEncryptionOn As Boolean
    ''' <summary>
    ''' This default stands only until DBBrand is set or GetConnectionString runs; both set the
    ''' provider from the brand.
    ''' </summary>
    Private Shared moFactory As Providers = Providers.SqlClient


    ''' <summary>
    ''' GetConnectionString handles SQLSERVER, ORACLE and ORACLEB; Parm and Prepare also handle
    ''' ACCESS and SQLBASE.
    ''' </summary>
    Public Enum DatabaseBrand
        SQLSERVER = 1
        ORACLE = 2
        SQLBASE = 3
        ACCESS = 4
        ORACLEB = 5
    End Enum
    ''' <summary>
    ''' Each value maps to an invariant name in GetFactoryByProvider; add new values in both places
    ''' together.
    ''' </summary>
    Public Enum Providers
        Odbc = 1
        OleDb = 2
        SqlClient = 3
        OracleClient = 4
        MySql = 5
    End Enum


    Private Shared msConnectionString As String = ""
    Private Shared miDBBrand As DatabaseBrand = DatabaseBrand.SQLSERVER

    Public Property DBPath() As String
        Get
            Return msDBPath
        End Get
        Set(ByVal value As String)
            msDBPath = value
        End Set
    End Property
    Public Property DBBrand() As DatabaseBrand
        Get
            Return miDBBrand
        End Get
        Set(ByVal value As DatabaseBrand)
            miDBBrand = value
            ' The provider follows the brand at once, as GetConnectionString sets it, so a connection
            ' or factory made before that call fits the brand's connection string.
            Select Case value
                Case DatabaseBrand.SQLSERVER : moFactory = Providers.SqlClient
                Case DatabaseBrand.ORACLE : moFactory = Providers.Odbc
                Case DatabaseBrand.ORACLEB : moFactory = Providers.OracleClient
            End Select
        End Set
    End Property
    Public Property DBSource() As String
        Get
            Return msDBSource
        End Get
        Set(ByVal value As String)
            msDBSource = value
        End Set
    End Property
    Public Property DBID() As String
        Get
            Return msDBID
        End Get
        Set(ByVal value As String)
            msDBID = value
        End Set
    End Property
    Public Property DBServer() As String
        Get
            Return msDBServer
        End Get
        Set(ByVal value As String)
            msDBServer = value
        End Set
    End Property
    Public Property DBUserID() As String
        Get
            Return msDBUserID
        End Get
        Set(ByVal value As String)
            msDBUserID = value
        End Set
    End Property
    Public Property DBUserPass() As String
        Get
            Return msDBUserPass
        End Get
        Set(ByVal value As String)
            msDBUserPass = value
        End Set
    End Property
    Public Property DBTurnEncryptionOn() As Boolean
        Get
            Return mbDBTurnEncryptionOn
        End Get
        Set(ByVal value As Boolean)
            mbDBTurnEncryptionOn = value
        End Set
    End Property
    ''' <summary>
    ''' Any value set here is replaced on the next DBBrand change or GetConnectionString call.
    ''' </summary>
    Public Property FactoryProvider() As Providers
        Get
            Return moFactory
        End Get
        Set(ByVal value As Providers)
            moFactory = value
        End Set
    End Property
    Public Property ConnectionString() As String
        Get
            Return msConnectionString
        End Get
        Set(ByVal value As String)
            msConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a provider to the invariant name for DbProviderFactories.GetFactory. That name must be
    ''' registered in the machine's configuration or GetFactory throws; an unmapped value yields an
    ''' empty name.
    ''' </summary>
    Private Shared Function GetFactoryByProvider(ByVal oProvider As DB.Providers) As String
        Select Case oProvider
            Case Providers.Odbc
                GetFactoryByProvider = "System.Data.Odbc"
            Case Providers.OleDb
                GetFactoryByProvider = "System.Data.OleDb"
            Case Providers.SqlClient
                GetFactoryByProvider = "System.Data.SqlClient"
            Case Providers.OracleClient
                GetFactoryByProvider = "System.Data.OracleClient"
            Case Providers.MySql
                GetFactoryByProvider = "MySql.Data.MySqlClient"
            Case Else
                GetFactoryByProvider = ""
        End Select
    End Function

    '======================================================================
    'Description 	Utility method to create a IDbCommand from the stored Connection.
    'Details 	
    'This method calls the CreateCommand() method of the "current connection".
    'The CreateCommand() method simply delegates to the current connection. If the 
    'connection is null, then the routine creates a connection first.
    '======================================================================
    Public Function CreateCommand(Optional ByVal cmdType As CommandType = CommandType.Text, _
                                          Optional ByVal cmdText As String = "") As Data.Common.DbCommand
        Dim cmd As Data.Common.DbCommand
        ' The command is bound to the cached Connection, which this call does not open.
        cmd = Connection.CreateCommand
        cmd.CommandType = cmdType
        cmd.CommandText = cmdText
        Return cmd
    End Function

    Public Function CreateCommand(ByVal cmdText As String) As Data.Common.DbCommand
        Dim cmd As Data.Common.DbCommand
        cmd = Connection.CreateCommand
        cmd.CommandType = CommandType.Text
        cmd.CommandText = cmdText
        Return cmd
    End Function
    '======================================================================
    'Description 	Create a command with a DbDataAdapter.
    'Details Overloaded method that simplifies calling CreateCommand which creates a IDbCommand that is used by a DbDataAdapter.
    '======================================================================
    Public Function CreateDataAdapter(ByVal cmdText As String) As DbDataAdapter
        Dim da As Data.Common.DbDataAdapter
        ' Only SelectCommand is set; this method gives the adapter no update commands.
        da = Me.CreateDataAdapter
        da.SelectCommand = Me.CreateCommand(cmdText)
        Return da
    End Function
    '======================================================================
    'Description 	Utility routine to set a collections
    'Details 	To simplify using dynamic parameters, this overloaded routine takes in the 
    'name of the parameter as well as the type. From this, we set the name of the 
    'parameter and the type.
    '======================================================================
    Public Shared Sub AddParameter(ByVal cmd As Data.Common.DbCommand, ByVal name As String, ByVal type As DbType, Optional ByVal FieldLength As Integer = 0)
        Dim p As Data.Common.DbParameter
        ' The value is left unset for the caller to assign. Size is set only for a positive
        ' FieldLength, leaving the provider default for 0 or less.
        p = cmd.CreateParameter
        p.DbType = type
        p.ParameterName = name
        If FieldLength > 0 Then p.Size = FieldLength
        cmd.Parameters.Add(p)
    End Sub

    '======================================================================
    'Description 	Utility routine to set a collections
    'Details 	To simplify using dynamic parameters, this overloaded routine takes in the 
    'name of the parameter as well as the type. From this, we set the name of the 
    'parameter and the type.
    '======================================================================
    Public Function CreateParameter(ByVal name As String, ByVal type As DbType, ByVal value As Object) As IDataParameter
        Return CreateParameter(name, type, value, ParameterDirection.Input)
    End Function

    Public Function CreateParameter(ByVal name As String, ByVal type As DbType, ByVal value As Object, _
                   ByVal direction As ParameterDirection) As IDataParameter

        Dim p As Data.Common.DbParameter = Nothing
        Dim cmd As Data.Common.DbCommand
        ' A throwaway command on the cached connection serves as the parameter factory, so the
        ' parameter belongs to the provider that created that connection.
        cmd = Connection.CreateCommand
        p = cmd.CreateParameter()
        If p IsNot Nothing Then
            p.ParameterName = name
            p.DbType = type
            p.Direction = direction
            p.Value = value
        End If
        Return p
    End Function

    Public Function ExecuteNonQuery(ByVal cmdType As CommandType, _
                          ByVal cmdText As String) As Integer

        Return ExecuteNonQuery(cmdType, cmdText, Nothing)
    End Function

    '======================================================================
    'Description 	Execute an update, delete or insert sql statement
    'Details 	Determines the number of rows affected. If there is an error, an 
    'exception is thrown.
    '======================================================================
    Public Function ExecuteNonQuery(ByVal cmdType As CommandType, _
                          ByVal cmdText As String, ByVal cmdParms As Data.Common.DbParameter()) As Integer
        Dim cmd As Data.Common.DbCommand
        Dim conn As Data.Common.DbConnection
        Dim trans As Data.Common.DbTransaction = Nothing

        'Returns the current database connection
        conn = Connection
        ' Connection is created once, from the provider of the brand set at that time.
        cmd = conn.CreateCommand
        ' The connection string is assigned on every call while the connection is closed.
        ' SqlClient rejects a change to it on an open connection, which is why Finally closes it
        ' each time.
        Try
            'We use a stored connection string against the database.

            conn.ConnectionString = Me.GetConnectionString
            cmd.Connection = conn
            cmd.CommandText = cmdText
            cmd.Parameters.Clear()

            cmd.CommandType = cmdType
            'If we passed in parameters, set the command
            If Not IsNothing(cmdParms) Then

                'Loop through each parameter and add to the command's parameters collection
                For Each p As Data.Common.DbParameter In cmdParms
                    cmd.Parameters.Add(p)
                Next
            End If

            ' Each call opens, runs in its own transaction and commits before returning, so two
            ' calls are never atomic together.
            conn.Open()

            'Begin a transaction
            trans = conn.BeginTransaction

            'Set the command's current transaction
            cmd.Transaction = trans
            ' Returns the rows affected; for statements that report no count, such as DDL,
            ' providers return -1.
            Dim val As Integer = cmd.ExecuteNonQuery

            ' In SqlClient a parameter can belong to only one command's collection at a time;
            ' clearing here frees the caller's array for reuse.
            cmd.Parameters.Clear()

            'Commit the transaction
            trans.Commit()

            Return val
        Catch ex As Data.Common.DbException
            ' trans is Nothing when Open or BeginTransaction failed, so only a started transaction
            ' is rolled back.
            If trans IsNot Nothing Then trans.Rollback()
            ' Only the DbException message survives, not its provider error details. Other
            ' exceptions keep the original as InnerException.
            Throw New Exception("DB Exception " & ex.Message)
        Catch ex As Exception

            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception("ExecuteNonQuery Function", ex)
        Finally
            ' Closing on every path leaves the cached connection closed, as the next call's
            ' ConnectionString assignment expects.
            conn.Close()
            cmd = Nothing
            cmdParms = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns True when Open succeeds and never returns False. A failure comes back as an
    ''' exception whose message holds the full inner exception text.
    ''' </summary>
    Public Function TestConnection() As Boolean

        Dim conn As Data.Common.DbConnection

        'Returns the current database connection
        conn = Connection

        Try
            'We use a stored connection string against the database.
            conn.ConnectionString = Me.GetConnectionString

            'Open the connection to verify it.
            conn.Open()

            Return True
        Catch ex As Exception
            Throw New Exception("Error connecting to the Database: " & ex.ToString)
        Finally
            conn.Close()
        End Try
    End Function


    Public Function ExecuteScalar(ByVal cmdType As CommandType, _
                             ByVal cmdText As String) As Object
        Return ExecuteScalar(cmdType, cmdText, Nothing)
    End Function
    '======================================================================
    'Details 	
    'Used to execute SELECT statements that only return a single row with a single column.
    'The ExecuteScalar method is used instead of ExecuteNonQuery when a result is required back from the SQL statement.
    'Generally this is from a Select statement.
    'If an error occurs, an exception is thrown.
    '======================================================================
    Public Function ExecuteScalar(ByVal cmdType As CommandType, _
                          ByVal cmdText As String, ByVal cmdParms As Data.Common.DbParameter()) As Object

        Dim factory As Data.Common.DbProviderFactory
        Dim cmd As Data.Common.DbCommand
        Dim conn As Data.Common.DbConnection
        Dim trans As Data.Common.DbTransaction = Nothing

        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        'Returns the current database connection
        conn = Connection
        cmd = conn.CreateCommand

        Try
            'Set the connection staring
            conn.ConnectionString = Me.GetConnectionString

            'Set the connection object
            cmd.Connection = conn

            'Clear any parameters
            cmd.CommandText = cmdText
            cmd.Parameters.Clear()
            cmd.CommandType = cmdType

            'If we passed in parameters, set the command
            If Not IsNothing(cmdParms) Then
                'Loop through each parameter and add to the command's parameters collection
                For Each p As Data.Common.DbParameter In cmdParms
                    cmd.Parameters.Add(p)
                Next
            End If

            conn.Open()
            'Begin a transaction
            trans = conn.BeginTransaction()

            'Set the command's current transaction
            cmd.Transaction = trans

            ' ExecuteScalar gives the first column of the first row: Nothing when no rows come
            ' back, and DBNull.Value when that cell is null.
            Dim val As Object = cmd.ExecuteScalar()

            cmd.Parameters.Clear()
            'Commit the transaction
            trans.Commit()

            Return val

        Catch ex As Data.Common.DbException
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception("DB Exception " & ex.Message)
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception("ExecuteNonQuery Function", ex)
        Finally
            conn.Close()
            cmd = Nothing
            cmdParms = Nothing
        End Try
    End Function

    Public Function ExecuteTable(ByVal cmdType As CommandType, _
                         ByVal cmdText As String) As DataTable
        Return ExecuteTable(cmdType, cmdText, Nothing)
    End Function
    '======================================================================
    'Details 	
    'Executes statements either using the CommandType constant set to "Text" or "StoredProcedure" or 
    'if you have SQL set to your liking as the CommandText. Returns a DataTable.
    '======================================================================
    Public Function ExecuteTable(ByVal cmdType As CommandType, _
                       ByVal cmdText As String, ByVal cmdParms As Data.Common.DbParameter()) As DataTable

        Dim factory As Data.Common.DbProviderFactory
        Dim da As Data.Common.DbDataAdapter
        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        Dim conn As Data.Common.DbConnection
        Dim cmd As Data.Common.DbCommand

        'Returns the current database connection
        conn = Connection

        Try

            'Set the connection staring
            conn.ConnectionString = Me.GetConnectionString

            'Create and prepare a command
            cmd = conn.CreateCommand

            ' PrepareCommand opens the connection and Fill leaves an open connection open, so the
            ' Close in Finally is what releases it. Reads here use no transaction.
            PrepareCommand(cmd, conn, cmdType, cmdText, cmdParms)

            'Prepare the Adapter
            da = factory.CreateDataAdapter
            Dim t As New DataTable

            'Set the command object of the adapter to the prepared comman
            da.SelectCommand = cmd

            da.Fill(t)
            cmd.Parameters.Clear()
            'Return the datatable
            Return t

        Catch ex As Data.Common.DbException
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            Throw New Exception("ExecuteTable Exception :", ex)
        Finally

            'Data Adapter doesn't need to be closed, only disposed.
            'Dispose handled automatically by GC
            conn.Close()
            cmd = Nothing
            da = Nothing

        End Try

    End Function

    Public Function ExecuteDataSet(ByVal cmdType As CommandType, _
                         ByVal cmdText As String) As DataSet
        Return ExecuteDataSet(cmdType, cmdText, Nothing)
    End Function
    '======================================================================
    'Details 	
    'Executes statements either using the CommandType constant set to "Text" or "StoredProcedure" or 
    'if you have SQL set to your liking as the CommandText. Returns a DataSet.
    '======================================================================
    Public Function ExecuteDataSet(ByVal cmdType As CommandType, _
                       ByVal cmdText As String, ByVal cmdParms As Data.Common.DbParameter()) As DataSet

        Dim factory As Data.Common.DbProviderFactory
        Dim conn As Data.Common.DbConnection
        Dim da As Data.Common.DbDataAdapter
        Dim cmd As Data.Common.DbCommand

        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        'Creates a new database connection
        conn = factory.CreateConnection
        da = factory.CreateDataAdapter
        cmd = conn.CreateCommand
        Try

            'Set the connection string
            conn.ConnectionString = Me.GetConnectionString

            'Create and prepare a command
            cmd = conn.CreateCommand

            PrepareCommand(cmd, conn, cmdType, cmdText, cmdParms)

            'Prepare the Adapter
            da = factory.CreateDataAdapter
            Dim oDataset As New DataSet

            'Set the command object of the adapter to the prepared comman
            da.SelectCommand = cmd

            ' Fill adds one DataTable per result set, named Table, Table1 and so on, so a batch
            ' returning several selects gives several tables.
            da.Fill(oDataset)
            cmd.Parameters.Clear()
            'Return the dataset
            Return oDataset

        Catch ex As Data.Common.DbException
            Throw New Exception("SQL Exception ", ex)
        Catch ex As Exception
            Throw New Exception("Execute DataSet", ex)
        Finally

            'Data Adapter doesn't need to be closed, only disposed.
            'Dispose handled automatically by GC
            conn.Close()
            cmd = Nothing
            da = Nothing

        End Try

    End Function
    Public Function ExecuteReader(ByVal cmdType As CommandType, _
                        ByVal cmdText As String) As Data.Common.DbDataReader
        Return ExecuteReader(cmdType, cmdText, Nothing)
    End Function
    '======================================================================
    'Details 	
    'Executes statements either using the CommandType constant set to "Text" or "StoredProcedure" or 
    'if you have SQL set to your liking as the CommandText. It uses the DataReader Object.
    'Because the method of populating DataReaders is by querying the database and receiving a stream of data that is sent to the client, 
    'you essentially need to leave the connection to the server open while you process the data on the client. While youre connected, you cant 
    'do any other processing with the connection. If youre using one connection for all your database code, this will have ripple-through effects on 
    'the rest of your application that uses that connection. Use this method only when you can immediately connect to the database, read your rows, do 
    'any processing on your data outside of this database connection, then disconnect from the database. If you think this method is useful to you, try to refrain from doing
    'any extra file IO or controlling user interface items like list controls within the reader loop. Try to spend the minimal time as possible while this DataReader
    'is being used, as it requires a live connection the entire time that it exists in memory. Again, avoid passing them to different methods or returning them. In short,
    'keep its lifespan as limited to one method as possible to avoid inadvertent memory-leak type bugs.
    '======================================================================
    Public Function ExecuteReader(ByVal cmdType As CommandType, _
                      ByVal cmdText As String, ByVal cmdParms As Data.Common.DbParameter()) As Data.Common.DbDataReader

        Dim factory As Data.Common.DbProviderFactory

        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        ' Each reader gets its own connection, opened by PrepareCommand. ExecuteReader runs with
        ' CommandBehavior.CloseConnection, so closing the returned reader closes this connection;
        ' on an error it is closed here.
        Dim conn As Data.Common.DbConnection = factory.CreateConnection()

        'Set the connection string
        conn.ConnectionString = Me.GetConnectionString

        Dim da As Data.Common.DbDataAdapter = factory.CreateDataAdapter
        Dim cmd As Data.Common.DbCommand = conn.CreateCommand

        Try
            'Prepare the command
            PrepareCommand(cmd, conn, cmdType, cmdText, cmdParms)

            'Execute the reader
            Dim dbRdr As Data.Common.DbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            cmd.Parameters.Clear()

            'If we passed in parameters, set the command
            If Not IsNothing(cmdParms) Then
                ' Only output parameters go back, for the reader to fill when it closes; input
                ' parameters stay free for the caller's next command.
                For Each p As Data.Common.DbParameter In cmdParms
                    If p.Direction <> ParameterDirection.Input Then cmd.Parameters.Add(p)
                Next
            End If
            'Return the reader.
            Return dbRdr

        Catch ex As Data.Common.DbException
            conn.Close()
            Throw New Exception("SQL Exception ", ex)
        Catch ex As Exception
            conn.Close()
            Throw New Exception("ExecuteReader", ex)
        Finally

            'The connection is left open for the reader.
            cmd = Nothing

        End Try
    End Function

    '======================================================================
    'Details 	
    'Executes statements either using the CommandType constant set to "Text" or "StoredProcedure" or 
    'if you have SQL set to your liking as the CommandText. It uses the DataTable Object.
    'The DataTable object is a single table within a DataSet. Items contained within a DataSet are DataTable objects. 
    'The DataTable contains a collection of rows listed in the Rows property, and a set of columns contained in the 
    'Columns property and a list of constraints contained in the Constraints property.
    'Returns the first row of the result, or Nothing if there are no rows.
    '======================================================================
    Public Function ExecuteRow(ByVal cmdType As CommandType, _
                       ByVal cmdText As String) As DataRow
        Return ExecuteRow(cmdType, cmdText, Nothing)
    End Function
    Public Function ExecuteRow(ByVal cmdType As CommandType, _
                       ByVal cmdText As String, ByVal cmdParms As Data.Common.DbParameter()) As DataRow

        Dim factory As Data.Common.DbProviderFactory
        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        Dim conn As Data.Common.DbConnection = factory.CreateConnection
        conn.ConnectionString = Me.GetConnectionString

        Dim cmd As Data.Common.DbCommand = conn.CreateCommand
        Dim da As Data.Common.DbDataAdapter = factory.CreateDataAdapter
        Dim dr As DataRow = Nothing
        Dim dt As New DataTable
        Try
            'Prepare the command
            PrepareCommand(cmd, conn, cmdType, cmdText, cmdParms)

            da.SelectCommand = cmd

            da.Fill(dt)
            cmd.Parameters.Clear()

            ' No rows gives Nothing rather than an exception. With several rows, all are fetched
            ' and only the first is returned.
            If dt.Rows.Count = 0 Then
                Return Nothing
            End If

            ' The row keeps its reference to dt, so row.Table and its columns stay usable after
            ' the local is cleared below.
            dr = dt.Rows(0)

            Return dr

        Catch ex As Data.Common.DbException
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            Throw New Exception("ExecuteRow", ex)
        Finally
            conn.Close()
            dt = Nothing
            cmd = Nothing
            da = Nothing
        End Try
    End Function

    '======================================================================
    'Details 	
    '   This method uses the DataAdapter as the method of updating the database. The
    '   SelectCommand is set from the given SQL statement, and a command builder generates
    '   the update, insert and delete commands from it. The changes in the DataTable are
    '   then written to the database inside a transaction.

    Public Function ExcuteAdapter(ByVal oTable As DataTable, ByVal cmdText As String, Optional ByRef lngMaxID As Long = 0) As Boolean

        Dim factory As Data.Common.DbProviderFactory
        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        Dim conn As Data.Common.DbConnection = factory.CreateConnection
        conn.ConnectionString = Me.GetConnectionString

        Dim cmd As Data.Common.DbCommand = conn.CreateCommand
        Dim da As Data.Common.DbDataAdapter = factory.CreateDataAdapter

        ' The builder derives INSERT, UPDATE and DELETE from cmdText. That query must select from
        ' a single table and return its primary key or a unique column; without key information
        ' GetUpdateCommand throws.
        Dim daCB As Data.Common.DbCommandBuilder = factory.CreateCommandBuilder
        Dim trans As Data.Common.DbTransaction = Nothing

        ' The connection is opened and the transaction begun before the builder runs, so its
        ' schema query and every row written share one transaction.
        Try
            'Open the Connection
            If conn.State <> ConnectionState.Open Then conn.Open()

            'Begin an Transaction
            trans = conn.BeginTransaction()

            ' The select command carries the transaction because the builder executes it to read
            ' the schema. SqlClient rejects a command that lacks the pending transaction of its
            ' connection.
            cmd.Transaction = trans
            cmd.Connection = conn
            cmd.CommandText = cmdText
            cmd.CommandType = CommandType.Text
            'Set the DataAdapter SELECT Command Text
            da.SelectCommand = cmd

            ' Update sends each added, modified and deleted row of oTable and accepts its changes.
            ' A table with no pending changes writes nothing and still commits.
            daCB.DataAdapter = da

            'Have the command builder generate the update, insert, delete commands
            daCB.GetUpdateCommand()
            ' Generating the commands here, inside the Try, makes a schema or key error fail
            ' before any row is written.
            daCB.GetInsertCommand()
            daCB.GetDeleteCommand()

            'Issue the Update.

            da.Update(oTable)

            'Set the DataAdapter SELECT Command Text to fetch the identity
            da.SelectCommand.CommandText = "SELECT @@IDENTITY"
            Dim oIdentity As Object = da.SelectCommand.ExecuteScalar()
            If Not IsDBNull(oIdentity) Then lngMaxID = CLng(oIdentity)

            'Commit the transaction
            trans.Commit()
            ExcuteAdapter = True

        Catch ex As Data.Common.DbException

            'Rollback the transaction
            If trans IsNot Nothing Then trans.Rollback()
            ' If Update fails partway, the rollback removes the earlier rows from the database,
            ' while those rows in oTable have already been accepted.
            Throw New Exception("DB Exception ", ex)

        Catch ex As Exception

            'Rollback the transaction
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception("ExeculateAdapter", ex)

        Finally

            'Make sure to close the Connection
            If conn.State = ConnectionState.Open Then conn.Close()
            cmd = Nothing
            da = Nothing
            daCB = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens conn before the Try, so an Open failure reaches the caller as the provider's own
    ''' exception rather than wrapped. The connection is left open for the caller to close.
    ''' </summary>
    Public Function PrepareCommand(ByRef cmd As Data.Common.DbCommand, _
                                   ByRef conn As Data.Common.DbConnection, _
                                   ByRef cmdType As CommandType, _
                                   ByRef cmdText As String, _
                                   ByRef cmdParms As Data.Common.DbParameter()) As Boolean

        'Open the connection if necessary
        If conn.State <> ConnectionState.Open Then conn.Open()

        Try
            'Set the command object properties.
            'Set the command to the connection
            cmd.Connection = conn
            'Set the command text
            cmd.CommandText = cmdText
            'Clear any existing parameters
            cmd.Parameters.Clear()
            'Set the command type()
            cmd.CommandType = cmdType

            'if we passed in parameters, set the command
            If Not IsNothing(cmdParms) Then

                'Loop through each parameter and add to the command's parameters() collection
                For Each p As Data.Common.DbParameter In cmdParms
                    cmd.Parameters.Add(p)
                Next

            End If
        Catch ex As Data.Common.DbException
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            Throw New Exception("PrepareCommand : ", ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds the string from the Shared settings and also sets moFactory for the brand. It must
    ''' therefore run before any factory lookup that should use that brand's provider. ACCESS and
    ''' SQLBASE fall to Case Else and raise error 1007 with the brand name.
    ''' </summary>
    Public Function GetConnectionString() As String

        Dim cMaskProc As String = "LanviLix.DB.GetConnectionString"
        Dim cfg As String = ""

        Select Case miDBBrand

            Case DatabaseBrand.SQLSERVER
                moFactory = Providers.SqlClient

                ' Encrypt=yes with TrustServerCertificate=no makes the client reject a server
                ' certificate that does not chain to a trusted root.
                If mbDBTurnEncryptionOn = True Then
                    cfg = "Data Source=" & msDBSource & ";server=" & msDBServer & ";Initial Catalog=" & msDBID & ";User ID=" & msDBUserID & ";Password=" & msDBUserPass & ";Encrypt=yes; TrustServerCertificate=no"
                Else
                    cfg = "Data Source=" & msDBSource & ";server=" & msDBServer & ";Initial Catalog=" & msDBID & ";User ID=" & msDBUserID & ";Password=" & msDBUserPass
                End If


            Case DatabaseBrand.ORACLE
                moFactory = Providers.Odbc
                ' ORACLE uses msDBServer as the DSN name; msDBSource and msDBID are not part of
                ' this string.
                cfg = "DSN=" & msDBServer & ";UID=" & msDBUserID & ";PWD=" & msDBUserPass & ";Integrated Security=no"

            Case DatabaseBrand.ORACLEB
                moFactory = Providers.OracleClient
                ' ORACLEB takes msDBID as the data source; msDBServer is not part of this string.
                cfg = "Data Source=" & msDBID & ";User ID=" & msDBUserID & ";Password=" & msDBUserPass & ";Persist Security Info=False"


            Case Else
                Err.Raise(vbObjectError + RequestFlow.ERROR_InvalidDatabaseBrand, cMaskProc, RF.ID_IxletecErrorMessage(RequestFlow.ERROR_InvalidDatabaseBrand, "Database Brand: " & miDBBrand.ToString))

        End Select

        Return cfg
    End Function

    '======================================================================
    'Details Returns a connection based on the stored connection string. 
    'Utility method to support convenience commands that require a connection, like BeginTransaction().
    '======================================================================
    Public ReadOnly Property Connection() As Data.Common.DbConnection
        Get
            'See if the connection is null.
            If mvarConnection Is Nothing Then

                'If it is, create it.
                mvarConnection = Me.CreateConnection
            End If

            ' Created once per instance from the provider that is current at first access. Later
            ' changes to moFactory or DBBrand do not replace it. It starts closed and with no
            ' connection string.
            Return mvarConnection
        End Get
    End Property

    Private mvarConnection As Data.Common.DbConnection
    ''' <summary>
    ''' Returns a new, closed connection with no connection string; the caller sets both.
    ''' </summary>
    Public Function CreateConnection() As Data.Common.DbConnection
        Dim factory As Data.Common.DbProviderFactory

        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        Return factory.CreateConnection

    End Function    'CreateConnection

    '======================================================================
    'Description 	Utility to create a DataAdapter
    'Details This is a creational method. It employs whatever technique you want for setting the DataAdapter based on your applications needs.
    'The underlying factory is required to provide this method.
    '======================================================================
    Public Function CreateDataAdapter() As Data.Common.DbDataAdapter

        Dim factory As Data.Common.DbProviderFactory

        factory = Data.Common.DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))

        Return factory.CreateDataAdapter

    End Function

    Public Shared Function Parm(ByVal name As String) As String
        'This replaces the database-independent parameter format into the native type.

        Dim cMaskProc As String = "LanviLix.DB.Prepare"

        Select Case miDBBrand
            Case DatabaseBrand.SQLSERVER, DatabaseBrand.ORACLE, DatabaseBrand.ACCESS, DatabaseBrand.ORACLEB
                'Replace @{Name} with @Name.
                Return System.Text.RegularExpressions.Regex.Replace(name, "@{(.*)}", "@$1")

            Case DatabaseBrand.SQLBASE
                'Replace @{Name} with Name.
                Return System.Text.RegularExpressions.Regex.Replace(name, "@{(.*)}", "$1")

            Case Else
                ' Err.Raise throws, so the Return below is not reached.
                Err.Raise(vbObjectError + RequestFlow.ERROR_InvalidDatabaseBrand, cMaskProc, RF.ID_IxletecErrorMessage(RequestFlow.ERROR_InvalidDatabaseBrand, "Database Brand: " & miDBBrand.ToString))

                Return ""

        End Select
    End Function

    ''' <summary>
    ''' Rewrites each @{Name} parameter into the brand's native form, in both the SQL text and the
    ''' parameter name. Each parameter must still be named @{Name} and must appear verbatim in
    ''' CommandText. For the '?' brands, parameters bind by position. Their order in the collection
    ''' must therefore match the order of placeholders in the SQL, and a placeholder written twice
    ''' needs two parameters.
    ''' </summary>
    Public Shared Sub Prepare(ByVal cmd As Data.Common.DbCommand)
        ' This is where the @{Parameter Name} is actually replaced in the SQL Commands for every one of the Database Brands.

        Dim cMaskProc As String = "LanviLix.DB.Prepare"

        Dim cName As String

        ' Run this once per command. On SQLBASE a second pass would find names already reduced to
        ' Name and replace every occurrence of that bare word in the SQL with '?'.
        For Each p As Data.Common.DbParameter In cmd.Parameters
            cName = p.ParameterName

            Select Case miDBBrand
                Case DatabaseBrand.ORACLE, DatabaseBrand.ACCESS, DatabaseBrand.ORACLEB
                    'They all need leading '@' for Access Query Builder to parse 
                    'and ODBC, OleDb, OracleClient are all happy with it too
                    p.ParameterName = System.Text.RegularExpressions.Regex.Replace(cName, "@{(.*)}", "@$1")
                    ' cName still holds the original @{Name}, read before the rename above, so the
                    ' SQL text is matched on the placeholder form.
                    cmd.CommandText = cmd.CommandText.Replace(cName, "?")

                Case DatabaseBrand.SQLSERVER
                    p.ParameterName = System.Text.RegularExpressions.Regex.Replace(cName, "@{(.*)}", "@$1")
                    cmd.CommandText = cmd.CommandText.Replace(cName, p.ParameterName)

                Case DatabaseBrand.SQLBASE
                    p.ParameterName = System.Text.RegularExpressions.Regex.Replace(cName, "@{(.*)}", "$1")
                    cmd.CommandText = cmd.CommandText.Replace(cName, "?")

                Case Else
                    Err.Raise(vbObjectError + RequestFlow.ERROR_InvalidDatabaseBrand, cMaskProc, RF.ID_IxletecErrorMessage(RequestFlow.ERROR_InvalidDatabaseBrand, "Database Brand: " & miDBBrand.ToString))

            End Select
        Next

        ' Prepare needs the command's connection to be open. SqlClient also needs an explicit
        ' nonzero Size on every variable-length parameter, which AddParameter sets only when
        ' FieldLength is positive.
        cmd.Prepare()
    End Sub

End Class
