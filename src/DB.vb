Imports System.Text.RegularExpressions
Imports System.Data.Common

''' <summary>
''' Provider-neutral data access. The settings are Shared fields, so every DB instance reads and
''' writes the same server, credentials, brand, provider and connection string. Only the cached
''' Connection belongs to each instance.
''' </summary>
Public Class DB

#Region "Declarations"

    ''' <summary>
    ''' Shared: a value set through any instance changes it for all instances.
    ''' </summary>
    Private Shared msDBUserID As String
    Private Shared msDBUserPass As String
    Private Shared msDBServer As String
    Private Shared msDBID As String
    Private Shared msDBSource As String
    Private Shared msDBPath As String

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' The PROVIDER options of IXLETEC connectivity
    ''' </summary>
    ''' <remarks></remarks>
    Enum Providers
        Odbc = 1
        OleDb = 2
        SqlClient = 3
        OracleClient = 4
        MySql = 5
    End Enum

    ''' <summary>
    ''' The DATABASE options of IXLETEC connectivity.
    ''' </summary>
    ''' <remarks></remarks>
    Enum DatabaseBrand
        ''' <summary>
        ''' SQLSERVER starts at 1, so the later names take 2 to 5. Any other number cast to this
        ''' type reaches the Case Else error branches.
        ''' </summary>
        SQLSERVER = 1
        ORACLE
        SQLBASE
        ACCESS
        ORACLEB
    End Enum

#End Region

#Region "Properties"

    Property DBPath() As String
        Get
            Return msDBPath
        End Get
        Set(ByVal value As String)
            msDBPath = value
        End Set
    End Property
    ''' <summary>
    ''' The brand decides both the connection string format and how Parm and Prepare rewrite
    ''' parameter names.
    ''' </summary>
    Property DBBrand() As DatabaseBrand
        Get
            Return miDBBrand
        End Get
        Set(ByVal value As DatabaseBrand)
            miDBBrand = value
        End Set
    End Property
    Property DBSource() As String
        Get
            Return msDBSource
        End Get
        Set(ByVal value As String)
            msDBSource = value
        End Set
    End Property
    Property DBID() As String
        Get
            Return msDBID
        End Get
        Set(ByVal value As String)
            msDBID = value
        End Set
    End Property
    Property DBServer() As String
        Get
            Return msDBServer
        End Get
        Set(ByVal value As String)
            msDBServer = value
        End Set
    End Property
    Property DBUserID() As String
        Get
            Return msDBUserID
        End Get
        Set(ByVal value As String)
            msDBUserID = value
        End Set
    End Property
    Property DBUserPass() As String
        Get
            Return msDBUserPass
        End Get
        Set(ByVal value As String)
            msDBUserPass = value
        End Set
    End Property
    Property FactoryProvider() As Providers
        Get
            Return moFactory
        End Get
        Set(ByVal value As Providers)
            moFactory = value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value here is returned by GetConnectionString as-is, and the separate server,
    ''' user and path settings are ignored.
    ''' </summary>
    Property ConnectionString() As String
        Get
            Return msConnectionString
        End Get
        Set(ByVal value As String)
            msConnectionString = value
        End Set
    End Property

#End Region

#Region "Common"

    ''' <summary>
    ''' Returns the invariant name that DbProviderFactories.GetFactory looks up in the registered
    ''' providers. An unknown value gives "", and GetFactory throws on it.
    ''' </summary>
    Private Shared Function GetFactoryByProvider(ByVal oGetFactory As Providers) As String
        Select Case oGetFactory
            Case Providers.Odbc
                Return "System.Data.Odbc"
            Case Providers.OleDb
                Return "System.Data.OleDb"
            Case Providers.SqlClient
                Return "System.Data.SqlClient"
            Case Providers.OracleClient
                Return "System.Data.OracleClient"
            Case Providers.MySql
                Return "CorLab.MySql.MySqlClient"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Creates a command to accomplish a query intended to the database connected.
    ''' </summary>
    ''' <param name="cmdType">The type of command to create ( either STORE PROCEDURE's or TEXT) </param>
    ''' <param name="cmdText"> The text of the command to create it might be a SP's name a SELECT CMD or other</param>
    ''' <returns>A command prepared to connectivy.</returns>
    ''' <remarks>No connection is open during the process</remarks>
    Public Function CreateCommand(Optional ByVal cmdType As CommandType = CommandType.Text, Optional ByVal cmdText As String = "") As DbCommand
        Dim oCommand As DbCommand
        oCommand = Connection.CreateCommand

        oCommand.CommandType = cmdType
        oCommand.CommandText = cmdText

        Return oCommand
    End Function

    ''' <summary>
    ''' Creates a command to accomplish a query intended to the database connected.
    ''' </summary>
    ''' <param name="cmdText">The text of the command to create it might be a SP's name a SELECT CMD or other</param>
    ''' <returns></returns>
    ''' <remarks>Over load works only with commands of TEXT type.</remarks>
    Public Function CreateCommand(ByVal cmdText As String) As DbCommand
        Dim oCommand As DbCommand

        oCommand = Connection.CreateCommand
        oCommand.CommandType = CommandType.Text
        oCommand.CommandText = cmdText

        Return oCommand
    End Function


    ''' <summary>
    ''' The select command shares the instance's cached Connection, while the adapter comes from a
    ''' fresh factory lookup.
    ''' </summary>
    Public Function CreateDataAdapter(ByVal cmdText As String) As DbDataAdapter
        Dim oDataAdapter As DbDataAdapter

        oDataAdapter = CreateDataAdapter()
        oDataAdapter.SelectCommand = CreateCommand(cmdText)

        Return oDataAdapter

    End Function

    ''' <summary>
    ''' Adds the parameters to the command parameters collection.
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <param name="name"></param>
    ''' <param name="type"></param>
    ''' <param name="FieldLength"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddParameter(ByVal cmd As DbCommand, ByVal name As String, ByVal type As System.Data.DbType, Optional ByVal FieldLength As Integer = 0)
        Dim oParameter As DbParameter

        oParameter = cmd.CreateParameter
        oParameter.DbType = type
        oParameter.ParameterName = name
        If FieldLength > 0 Then
            oParameter.Size = FieldLength
        End If

        cmd.Parameters.Add(oParameter)

    End Sub

    ''' <summary>
    ''' Cretas a parameter into current connectivity using factory based on the given parameters.
    ''' </summary>
    ''' <param name="name">Parameter name</param>
    ''' <param name="type">Parameter data type</param>
    ''' <param name="value">Parameter value</param>
    ''' <returns>Retrun a parameter that could be reused in the command to execute.</returns>
    Public Function CreateParameter(ByVal name As String, ByVal type As System.Data.DbType, ByVal value As Object) As IDataParameter
        Return CreateParameter(name, type, value, ParameterDirection.Input)
    End Function
    ''' <summary>
    ''' A command is created only to get a provider-specific parameter. The returned parameter is
    ''' not added to that command or to any other.
    ''' </summary>
    Public Function CreateParameter(ByVal name As String, ByVal type As System.Data.DbType, ByVal value As Object, ByVal direction As System.Data.ParameterDirection) As IDataParameter

        Dim oParameter As DbParameter = Nothing
        Dim command As DbCommand

        command = Connection.CreateCommand

        oParameter = command.CreateParameter

        If oParameter IsNot Nothing Then
            oParameter.ParameterName = name
            oParameter.DbType = type
            oParameter.Direction = direction
            oParameter.Value = value
        End If

        Return oParameter

    End Function

    ''' <summary>
    ''' Executes a commando not intended to return a reader or table.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <returns>The number of affected rows.</returns>
    ''' <remarks>The command could be a store procedure or a common text command. The number of affected rows will be return as integer</remarks>
    Public Function ExecuteNonQuery(ByVal cmdType As CommandType, ByVal cmdText As String) As Integer
        Return ExecuteNonQuery(cmdType, cmdText, Nothing)
    End Function

    ''' <summary>
    ''' Excecutes a commando not intended to return a reader or table.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <param name="cmdParms">List of parameters that will be used in the command</param>
    ''' <returns>The result is returned as integer</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As DbParameter) As Integer
        Dim oConnection As DbConnection
        Dim oCommand As DbCommand
        Dim Result As Integer

        oConnection = Connection
        oCommand = oConnection.CreateCommand

        Dim Transaction As DbTransaction = Nothing

        Try

            ' The connection string can be reassigned on every call because Finally leaves the
            ' connection closed, and a string can only be set on a closed connection.
            oConnection.ConnectionString = GetConnectionString()

            oCommand.Connection = oConnection
            oCommand.CommandText = cmdText
            oCommand.Parameters.Clear()
            oCommand.CommandType = cmdType

            If IsNothing(cmdParms) = False Then
                For Each oParameter As DbParameter In cmdParms
                    oCommand.Parameters.Add(oParameter)
                Next
            End If

            oConnection.Open()

            ' The command must carry the transaction, since the provider refuses a command on a
            ' connection with a pending local transaction unless it is enlisted.
            Transaction = oConnection.BeginTransaction()
            oCommand.Transaction = Transaction

            Result = oCommand.ExecuteNonQuery()
            ' Clearing detaches the caller's DbParameter objects, so they can be added to another
            ' command later. A parameter can sit in only one collection at a time.
            oCommand.Parameters.Clear()

            Transaction.Commit()
            Return Result

        Catch ex As DbException
            If Transaction IsNot Nothing Then Transaction.Rollback()
            ' Only the message of a DbException is kept. The original exception is not attached as
            ' the inner exception.
            Throw New Exception("DB Exception " & ex.Message)
        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw New Exception("ExecuteNonQuery Function", ex)
        Finally
            oConnection.Close()
            oCommand = Nothing
            cmdParms = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Executes the given command.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <returns>An object with the result </returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(ByVal cmdType As CommandType, ByVal cmdText As String) As Object
        Return ExecuteScalar(cmdType, cmdText, Nothing)
    End Function

    ''' <summary>
    ''' Same transaction and close rules as ExecuteNonQuery. Returns the first column of the first
    ''' row, or Nothing when the query gives no rows.
    ''' </summary>
    Public Function ExecuteScalar(ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As DbParameter) As Object
        Dim oFactory As DbProviderFactory
        Dim oConnection As DbConnection
        Dim oCommand As DbCommand

        oFactory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        oConnection = Connection
        oCommand = oConnection.CreateCommand

        Dim Transaction As DbTransaction = Nothing

        Try

            oConnection.ConnectionString = GetConnectionString()

            oCommand.Connection = oConnection
            oCommand.CommandText = cmdText
            oCommand.Parameters.Clear()
            oCommand.CommandType = cmdType

            If IsNothing(cmdParms) = False Then
                For Each oParameter As DbParameter In cmdParms
                    oCommand.Parameters.Add(oParameter)
                Next
            End If

            oConnection.Open()

            Transaction = oConnection.BeginTransaction()
            oCommand.Transaction = Transaction

            ExecuteScalar = oCommand.ExecuteScalar()
            oCommand.Parameters.Clear()

            Transaction.Commit()

        Catch ex As DbException
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw New Exception("DB Exception " & ex.Message)
        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw New Exception("ExecuteNonQuery Function", ex)
        Finally
            oConnection.Close()
            oCommand = Nothing
            cmdParms = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Pepares a command and returns a dataTable with the result of executing the given command.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <returns>A DataTable with the result of preparing and executing the command and text passed by context.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteTable(ByVal cmdType As CommandType, ByVal cmdText As String) As DataTable
        Return ExecuteTable(cmdType, cmdText, Nothing)
    End Function

    ''' <summary>
    ''' No transaction is used. PrepareCommand opens the cached Connection, Fill leaves it open, and
    ''' Finally closes it.
    ''' </summary>
    Public Function ExecuteTable(ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As DbParameter) As DataTable
        Dim oFactory As DbProviderFactory
        Dim oConnection As DbConnection
        Dim oCommand As DbCommand
        Dim oDataAdapter As DbDataAdapter

        oFactory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        oConnection = Connection

        Try

            oConnection.ConnectionString = GetConnectionString()

            oCommand = oConnection.CreateCommand
            PrepareCommand(oCommand, oConnection, cmdType, cmdText, cmdParms)

            oDataAdapter = oFactory.CreateDataAdapter

            Dim oTable As New DataTable()

            oDataAdapter.SelectCommand = oCommand
            oDataAdapter.Fill(oTable)

            oCommand.Parameters.Clear()

            Return oTable

        Catch ex As DbException
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            Throw New Exception("ExecuteTable Exception :", ex)
        Finally
            oConnection.Close()
            oCommand = Nothing
            oDataAdapter = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Executes a command and returns a dataset with the result of the preparing.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <returns>A dataset with the result of the command execution</returns>
    ''' <remarks></remarks>
    Public Function ExecuteDataSet(ByVal cmdType As CommandType, ByVal cmdText As String) As DataSet
        Return ExecuteDataSet(cmdType, cmdText, Nothing)
    End Function

    ''' <summary>
    ''' Uses a new connection from the factory rather than the cached Connection. Each result set of
    ''' the command becomes its own table in the DataSet.
    ''' </summary>
    Public Function ExecuteDataSet(ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As DbParameter) As DataSet
        Dim factory As DbProviderFactory
        Dim oConnection As DbConnection
        Dim oCommand As DbCommand
        Dim oDataAdapter As DbDataAdapter

        factory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        oConnection = factory.CreateConnection
        oDataAdapter = factory.CreateDataAdapter

        oCommand = oConnection.CreateCommand
        Try

            oConnection.ConnectionString = GetConnectionString()

            oCommand = oConnection.CreateCommand
            PrepareCommand(oCommand, oConnection, cmdType, cmdText, cmdParms)

            oDataAdapter = factory.CreateDataAdapter

            Dim oDataSet As New DataSet()

            oDataAdapter.SelectCommand = oCommand
            oDataAdapter.Fill(oDataSet)

            oCommand.Parameters.Clear()

            Return oDataSet

        Catch ex As DbException
            Throw New Exception("SQL Exception ", ex)
        Catch ex As Exception
            Throw New Exception("Execute DataSet", ex)
        Finally
            oConnection.Close()
            oCommand = Nothing
            oDataAdapter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prepares a command of a given type and returns a DbDataReader.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <returns>A DbDataReader with the result of the command execution</returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(ByVal cmdType As CommandType, ByVal cmdText As String) As DbDataReader
        Return ExecuteReader(cmdType, cmdText, Nothing)
    End Function
    ''' <summary>
    ''' The reader is returned on a connection that this method creates and opens; closing the
    ''' reader closes that connection.
    ''' </summary>
    Public Function ExecuteReader(ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As DbParameter) As DbDataReader
        Dim factory As DbProviderFactory
        Dim oConnection As DbConnection
        Dim oCommand As DbCommand
        Dim oDataAdapter As DbDataAdapter

        factory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        oConnection = factory.CreateConnection
        oConnection.ConnectionString = GetConnectionString()
        oDataAdapter = factory.CreateDataAdapter

        oCommand = oConnection.CreateCommand

        Try

            PrepareCommand(oCommand, oConnection, cmdType, cmdText, cmdParms)
            Dim oReader As DbDataReader
            oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

            oCommand.Parameters.Clear()

            Return oReader

        Catch ex As DbException
            oConnection.Close()
            Throw New Exception("SQL Exception ", ex)
        Catch ex As Exception
            oConnection.Close()
            Throw New Exception("ExecuteReader", ex)
        Finally
            oCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prepares a command of the given type and returns a DataRow with the result.
    ''' </summary>
    ''' <param name="cmdType">Type of command (store procedure or simple text)</param>
    ''' <param name="cmdText">Text of the command to be prepared.</param>
    ''' <returns>A DataRow with the result of the command execution.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteRow(ByVal cmdType As CommandType, ByVal cmdText As String) As DataRow
        Return ExecuteRow(cmdType, cmdText, Nothing)
    End Function

    ''' <summary>
    ''' Returns only the first row, or Nothing when no rows come back. Any further rows are
    ''' discarded, and the row still reaches its table through Row.Table.
    ''' </summary>
    Public Function ExecuteRow(ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As DbParameter) As DataRow
        Dim factory As DbProviderFactory
        Dim oConnection As DbConnection
        Dim oDataAdapter As DbDataAdapter
        Dim row As DataRow = Nothing
        Dim table As New DataTable

        factory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        oConnection = factory.CreateConnection
        oConnection.ConnectionString = GetConnectionString()

        Dim oCommand As DbCommand
        oCommand = oConnection.CreateCommand

        oDataAdapter = factory.CreateDataAdapter

        Try

            PrepareCommand(oCommand, oConnection, cmdType, cmdText, cmdParms)

            oDataAdapter.SelectCommand = oCommand
            oDataAdapter.Fill(table)
            oCommand.Parameters.Clear()

            If table.Rows.Count = 0 Then
                Return Nothing
            Else
                Return table.Rows(0)
            End If


        Catch ex As DbException
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            Throw New Exception("ExecuteRow", ex)
        Finally
            oConnection.Close()
            table = Nothing
            oCommand = Nothing
            oDataAdapter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Excecutes a Sql prepared statement for an Adapter
    ''' </summary>
    ''' <param name="oTable">A DataTable with the queries result</param>
    ''' <param name="cmdText">The command to be prepared.</param>
    ''' <param name="lngMaxID">Not set by this method.</param>
    ''' <returns>Always False.</returns>
    ''' <remarks>Depending on the user permissions the adapter commands will excecute the insert, delete or update commands.</remarks>
    Public Function ExcuteAdapter(ByVal oTable As DataTable, ByVal cmdText As String, Optional ByRef lngMaxID As Long = 0) As Boolean
        Dim factory As DbProviderFactory
        Dim oConnection As DbConnection
        Dim oDataAdapter As DbDataAdapter

        factory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        oConnection = factory.CreateConnection
        oConnection.ConnectionString = GetConnectionString()
        Dim oCommand As DbCommand
        oCommand = oConnection.CreateCommand


        oDataAdapter = factory.CreateDataAdapter

        Dim cb As DbCommandBuilder
        cb = factory.CreateCommandBuilder
        Dim transaction As DbTransaction = Nothing

        Try
            'open the DB connection
            If oConnection.State <> ConnectionState.Open Then
                oConnection.Open()
            End If

            ' The transaction is set on the select command before the builder calls below, which
            ' run against this open connection.
            transaction = oConnection.BeginTransaction()
            oCommand.Transaction = transaction
            oCommand.Connection = oConnection
            oCommand.CommandText = cmdText
            oCommand.CommandType = CommandType.Text

            oDataAdapter.SelectCommand = oCommand

            cb.DataAdapter = oDataAdapter
            'create fm command so it will fill the update/insert/delete commands
            cb.GetUpdateCommand()
            cb.GetInsertCommand()
            cb.GetDeleteCommand()

            ' Each row is sent as an insert, update or delete according to its RowState, all
            ' within the one transaction.
            oDataAdapter.Update(oTable)
            oDataAdapter.SelectCommand.CommandText = "SELECT @@IDENTITY"
            transaction.Commit()

        Catch ex As DbException
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception("ExeculateAdapter", ex)
        Finally
            If oConnection.State = ConnectionState.Open Then
                oConnection.Close()
            End If
            oCommand = Nothing
            oDataAdapter = Nothing
            cb = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prepares a command and its parameters to get a result
    ''' </summary>
    ''' <param name="cmd">The command to be prepared.</param>
    ''' <param name="conn">Connection DB to prepare the command with.</param>
    ''' <param name="cmdType">The type of command to execute ( store procedure or simple query)</param>
    ''' <param name="cmdText">The text of the command.</param>
    ''' <param name="cmdParms">An array of parameters used in case the command is TEXT, if on store procedures pass nothig.</param>
    ''' <returns>Always False.</returns>
    Public Function PrepareCommand(ByRef cmd As DbCommand, ByRef conn As DbConnection, ByRef cmdType As CommandType, ByRef cmdText As String, ByRef cmdParms() As DbParameter) As Boolean


        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If


        Try
            'Sets the connection to be used.
            cmd.Connection = conn
            'Sets the type of command and its text.
            cmd.CommandText = cmdText
            'Clears the parameters that might be already in the command.
            cmd.Parameters.Clear()
            cmd.CommandType = cmdType

            'validates and adds the parameters to the command.
            If IsNothing(cmdParms) = False Then
                For Each oParameter As DbParameter In cmdParms
                    cmd.Parameters.Add(oParameter)
                Next
            End If

        Catch ex As DbException
            Throw New Exception("DB Exception ", ex)
        Catch ex As Exception
            Throw New Exception("PrepareCommand : ", ex)
        End Try

    End Function

    ''' <summary>
    ''' Gets a string containning the name of the server,user etc in order to connect to the database.
    ''' </summary>
    ''' <returns>Returns a string object containning the server information.</returns>
    Public Function GetConnectionString() As String

        ' An explicitly set ConnectionString takes precedence. Otherwise the string is built for
        ' the current brand.
        Const Module_Name As String = "LanviLix.DB.GetConnectionString"
        Dim vsConnectionString As String = ""


        If Not String.IsNullOrEmpty(msConnectionString) Then
            Return msConnectionString
        End If

        Select Case miDBBrand
            Case DatabaseBrand.SQLSERVER
                ' Values are concatenated without quoting, so none of them may contain ';'.
                vsConnectionString = "server=" & msDBServer & ";" & _
                "Initial Catalog=" & msDBID & ";" & _
                "User ID=" & msDBUserID & ";" & _
                "Password=" & msDBUserPass
            Case DatabaseBrand.ORACLE
                vsConnectionString = "Provider=MSDASQL.1;Data Source=" & msDBSource & ";User ID=" & msDBUserID & ";Password=" & msDBUserPass & ";Persist Security Info=False"
            Case DatabaseBrand.SQLBASE
                vsConnectionString = "Provider=SQLBaseOLEDB;server=" & msDBServer & ";Initial Catalog=" & msDBID & ";User ID=" & msDBUserID & ";Password=" & msDBUserPass & ";Persist Security Info=False"
            Case DatabaseBrand.ACCESS
                vsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & msDBPath & ""
            Case DatabaseBrand.ORACLEB
                vsConnectionString = "Provider=MSDAORA.1;Data Source=" & msDBID & ";User ID=" & msDBUserID & ";Password=" & msDBUserPass & ";Persist Security Info=False"
            Case Else
                ' Err.Raise throws, so an unknown brand never yields a string.
                Err.Raise(vbObjectError + 1007, Module_Name, RF.ID_IxletecErrorMessage(1007, "Database Brand: " & miDBBrand.ToString))
        End Select

        Return vsConnectionString

    End Function

    ''' <summary>
    ''' Defaults are SqlClient and SQLSERVER. An empty string means the connection string is built
    ''' from the separate settings.
    ''' </summary>
    Private Shared moFactory As Providers = Providers.SqlClient
    Private Shared msConnectionString As String = ""
    Private Shared miDBBrand As DatabaseBrand = DatabaseBrand.SQLSERVER
    Private mvarConnection As DbConnection


    ''' <summary>
    ''' The connection is created on first access and reused by CreateCommand, CreateParameter,
    ''' ExecuteNonQuery, ExecuteScalar and ExecuteTable. Its provider is fixed at that moment, so a
    ''' later FactoryProvider change does not replace it.
    ''' </summary>
    Public ReadOnly Property Connection() As DbConnection
        Get
            If mvarConnection Is Nothing Then
                mvarConnection = CreateConnection()
            End If
            Return mvarConnection
        End Get
    End Property


    ''' <summary>
    ''' Creates the connection based on factory provider
    ''' </summary>
    ''' <returns>A Dbconnection object</returns>
    ''' <remarks>Depends on the provider brand</remarks>
    Public Function CreateConnection() As DbConnection

        Dim factory As DbProviderFactory

        ' Each call looks up the factory again, so the current FactoryProvider value is used.
        factory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        Return factory.CreateConnection()
    End Function

    ''' <summary>
    ''' Creates the data adapter
    ''' </summary>
    ''' <returns>A DbDataAdapter object</returns>
    ''' <remarks>It depends on the provider</remarks>
    Public Function CreateDataAdapter() As DbDataAdapter

        Dim factory As DbProviderFactory

        factory = DbProviderFactories.GetFactory(GetFactoryByProvider(moFactory))
        Return factory.CreateDataAdapter

    End Function

    ''' <summary>
    ''' Prepaers the name of the parameter based on the provider.
    ''' </summary>
    ''' <param name="name">The name of the parameter</param>
    ''' <returns>A string containning the specific provider defined name.</returns>
    Public Shared Function Parm(ByVal name As String) As String

        Const Module_Name As String = "LanviLix.DB.Prepare"

        Select Case miDBBrand
            Case DatabaseBrand.SQLSERVER, DatabaseBrand.ORACLE, DatabaseBrand.ACCESS, DatabaseBrand.ORACLEB
                ' The pattern is greedy, so pass one placeholder per call: "@{a}=@{b}" would
                ' become "@a}=@{b".
                Return Regex.Replace(name, "@{(.*)}", "@$1")
            Case DatabaseBrand.SQLBASE
                Return Regex.Replace(name, "@{(.*)}", "$1")
            Case Else
                Err.Raise(vbObjectError + 1007, Module_Name, RF.ID_IxletecErrorMessage(1007, "Database Brand: " & miDBBrand.ToString))
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Prepares a command name by replacing it with the given prefix based on the defined provider.
    ''' </summary>
    ''' <param name="cmd">The command to be prepared.</param>
    ''' <remarks></remarks>
    Public Shared Sub Prepare(ByVal cmd As DbCommand)

        Const Module_Name As String = "LanviLix.DB.Prepare"

        For Each oParameter As DbParameter In cmd.Parameters
            Dim name As String = oParameter.ParameterName

            Select Case miDBBrand
                ' Occurrences in the text become positional "?", so parameters must be added in
                ' the order their placeholders appear in the text.
                Case DatabaseBrand.ORACLE, DatabaseBrand.ACCESS, DatabaseBrand.ORACLEB
                    oParameter.ParameterName = Regex.Replace(name, "@{(.*)}", "@$1")
                    ' The original braced name is replaced. The closing brace keeps "@{ID}" from
                    ' matching inside "@{IDX}".
                    cmd.CommandText = cmd.CommandText.Replace(name, "?")

                Case DatabaseBrand.SQLSERVER
                    oParameter.ParameterName = Regex.Replace(name, "@{(.*)}", "@$1")
                    ' SQL Server keeps named parameters, so "@{ID}" in the text becomes "@ID" to
                    ' match the renamed parameter.
                    cmd.CommandText = cmd.CommandText.Replace(name, oParameter.ParameterName)

                Case DatabaseBrand.SQLBASE
                    oParameter.ParameterName = Regex.Replace(name, "@{(.*)}", "$1")
                    cmd.CommandText = cmd.CommandText.Replace(name, "?")

                Case Else
                    Err.Raise(vbObjectError + 1007, Module_Name, RF.ID_IxletecErrorMessage(1007, "Database Brand: " & miDBBrand.ToString))

            End Select

        Next

        cmd.Prepare()

    End Sub

#End Region

End Class
