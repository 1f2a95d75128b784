' Runs SQL text, non-query statements, single-value reads and stored procedures against SQL
' Server, ODBC or SQL Server Compact through one class. Each public Execute method first checks
' ConnectionString, then picks a provider from DataBaseType and calls a shared helper. That helper
' opens a fresh connection through a Get*Conn function, passes it to a function that builds and
' runs the command, and releases it in a Finally through Disconnect or DisconnectSqlServerCE.
' CommandTimeout and m_keepConnectionOpen are Shared, so a change made through one instance holds
' for every instance and every later call. Failures come back as nested exceptions whose messages
' name each method they passed through, so the provider's own error is the innermost one and
' GetBaseException reaches it.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe

Public Class DataAccess

    ''' <summary>
    ''' Selects the provider branch that every Execute method takes. It defaults to SqlServer, so
    ''' the parameterless constructor yields a SQL Server wrapper, but ConnectionString must still
    ''' be assigned before any call.
    ''' </summary>
    Public DataBaseType As enumDBType = enumDBType.SqlServer
    Public ConnectionString As String
    ''' <summary>
    ''' Timeout in seconds copied onto each SqlClient and ODBC command, and onto the
    ''' stored-procedure commands. Because it is Shared, a value set through one instance applies to
    ''' all of them until ResetCommandTimeout restores 30.
    ''' </summary>
    Public Shared CommandTimeout As Integer = 30
    ''' <summary>
    ''' Name given to each DataSet built by the query helpers. ExecuteQuery and ExecuteSP read it at
    ''' call time, so changing it affects only later calls.
    ''' </summary>
    Public DSName As String = "DataAccessDS"
    ''' <summary>
    ''' Shared flag read by all three disconnect routines. When it is True they return at once, so
    ''' every connection opened by the Get*Conn functions stays open. Only the four-argument
    ''' constructor assigns it, and the value then applies to every instance.
    ''' </summary>
    Shared m_keepConnectionOpen As Boolean = False

    Private SqlServerConn As SqlConnection
    Private ODBCConn As Odbc.OdbcConnection
    Private SQLServerCEConn As SqlServerCe.SqlCeConnection


    Public Enum enumDBType
        SqlServer
        ODBC
        SQLServerCE
    End Enum

    Public Sub New()


    End Sub

    ''' <summary>
    ''' Leaves ConnectionString unset, so any Execute call fails with "Connection String not set"
    ''' until the caller assigns it.
    ''' </summary>
    Public Sub New(ByVal DBType As enumDBType)
        DataBaseType = DBType
    End Sub

    Public Sub New(ByVal DBType As enumDBType, ByVal CS As String)
        DataBaseType = DBType
        Me.ConnectionString = CS
    End Sub

    ''' <summary>
    ''' Besides storing the type and the string, this sets the Shared keep-open flag and builds a
    ''' connection object for the chosen provider. Only the compact connection is opened here, so a
    ''' compact database that cannot be opened fails in the constructor rather than on first use.
    ''' </summary>
    Public Sub New(ByVal DBType As enumDBType, ByVal CS As String, ByVal KeepConnectionOpen As Boolean)
        DataBaseType = DBType
        Me.ConnectionString = CS

        m_keepConnectionOpen = KeepConnectionOpen

        Select Case DBType
            Case enumDBType.SqlServer
                SqlServerConn = New SqlClient.SqlConnection(CS)

            Case enumDBType.ODBC
                ODBCConn = New System.Data.Odbc.OdbcConnection(CS)

            Case enumDBType.SQLServerCE
                SQLServerCEConn = New SqlServerCe.SqlCeConnection(CS)
                SQLServerCEConn.Open()
        End Select

    End Sub

    ''' <summary>
    ''' Runs SqlStatement as text and returns the filled DataSet named DSName. The result is
    ''' assigned to the function name inside Finally. On success that returns the set from the
    ''' provider helper; on failure the wrapped exception propagates instead.
    ''' </summary>
    Public Function ExecuteQuery(ByVal SqlStatement As String) As DataSet

        Dim ds As New DataSet


        Try
            ' In Visual Basic a Nothing string compares equal to "", so both an unset and an empty
            ' ConnectionString stop here, before any provider is touched.
            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If

            ds = New DataSet

            Select Case DataBaseType
                Case enumDBType.ODBC
                    ds = ReadRecordsODBC(ConnectionString, SqlStatement, DSName)
                Case enumDBType.SqlServer
                    ds = ReadRecordsSqlServer(ConnectionString, SqlStatement, DSName)
                Case enumDBType.SQLServerCE
                    ds = ReadRecordsSqlServerCE(ConnectionString, SqlStatement, DSName)
            End Select


        Catch ex As Exception
            ' The current stack frame supplies this method's name, giving for example "Error in
            ' ExecuteQuery", and the provider's error is kept as the inner exception.
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            ExecuteQuery = ds
        End Try

    End Function


    ''' <summary>
    ''' Returns the affected-row count that the provider reports for the statement. RecordCount
    ''' starts at 0 and is copied to the function result in Finally.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SqlStatement As String) As Integer

        Dim RecordCount As Integer

        Try
            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If

            Select Case DataBaseType
                Case enumDBType.ODBC
                    RecordCount = ExecNonQueryODBC(ConnectionString, SqlStatement)
                Case enumDBType.SqlServer
                    RecordCount = ExecNonQuerySqlServer(ConnectionString, SqlStatement)
                Case enumDBType.SQLServerCE
                    RecordCount = ExecNonQuerySqlServerCE(ConnectionString, SqlStatement)
            End Select

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            ExecuteNonQuery = RecordCount
        End Try

    End Function

    ''' <summary>
    ''' Runs spName as a stored procedure through SqlClient with the given parameters and returns
    ''' all of its result sets in one DataSet named DSName.
    ''' </summary>
    Public Function ExecuteSP(ByVal SqlStatement As String, ByVal spName As String, ByVal Args() As SqlParameter) As DataSet
        Dim ds As New DataSet

        Try
            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If

            Select Case DataBaseType
                Case enumDBType.SqlServer
                    ds = ExecStoredProcedure(ConnectionString, spName, DSName, Args)
                Case enumDBType.ODBC
                Case enumDBType.SQLServerCE
            End Select

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)

        Finally
            ExecuteSP = ds
        End Try

    End Function

    ''' <summary>
    ''' Runs a stored procedure through SqlClient without reading rows and returns the count that
    ''' ExecuteNonQuery reports. recordCount starts at 0 before the call.
    ''' </summary>
    Public Function executeSPNonQuery(ByVal spName As String, ByVal arguments() As SqlParameter) As Integer
        Dim recordCount As Integer

        Try

            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If


            Select Case DataBaseType
                Case enumDBType.SqlServer
                    recordCount = StoreProcedureExecNonQuery(ConnectionString, spName, arguments)
                Case enumDBType.ODBC
                Case enumDBType.SQLServerCE
            End Select


        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            executeSPNonQuery = recordCount
        End Try

    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text. value starts as "", and each provider
    ''' helper turns both an empty result and a database NULL into "", so callers cannot tell the
    ''' two apart.
    ''' </summary>
    Public Function executeScalar(ByVal sqlStatement As String) As String

        Dim value As String = ""

        Try
            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If

            Select Case DataBaseType

                Case enumDBType.ODBC
                    value = ODBCReadOneRow(ConnectionString, sqlStatement)

                Case enumDBType.SqlServer
                    value = ReadOneRowSqlServer(ConnectionString, sqlStatement)

                Case enumDBType.SQLServerCE
                    value = SqlServerCEReadOneRow(ConnectionString, sqlStatement)
            End Select

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            executeScalar = value
        End Try

    End Function

    ''' <summary>
    ''' Opens a new SqlClient connection, fills a DataSet from the stored procedure and hands the
    ''' connection to Disconnect in Finally, whether or not the fill succeeded. Errors raised by
    ''' that release are swallowed, so they cannot replace an exception that is already propagating.
    ''' </summary>
    Private Shared Function ExecStoredProcedure( _
               ByVal ConnectionString As String, ByVal spName As String, ByVal DataSetName As String, ByVal Args() As SqlParameter) As DataSet


        Dim Conn As SqlClient.SqlConnection = Nothing

        Try

            Conn = GetSqlServerConn(ConnectionString)
            Return GetDataSet(Conn, spName, DataSetName, Args)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                ' Conn stays Nothing when GetSqlServerConn throws, so the release is skipped when
                ' nothing was opened.
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds a stored-procedure command on the caller's open connection, attaches the non-null
    ''' parameters and fills a DataSet named DataSetName. Each stage has its own message, so the
    ''' inner exception shows whether setup, parameter binding or execution failed.
    ''' </summary>
    Private Shared Function GetDataSet(ByRef Conn As SqlClient.SqlConnection, ByVal spName As String, ByVal DataSetName As String, ByVal Args() As SqlParameter) As DataSet

        Dim Cmd As SqlClient.SqlCommand = Nothing
        Dim da As SqlClient.SqlDataAdapter = Nothing
        Dim ds As DataSet = Nothing

        Try
            Try
                Cmd = New SqlClient.SqlCommand
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = spName
                Cmd.Connection = Conn
                ds = New DataSet(DataSetName)
                da = New SqlClient.SqlDataAdapter(Cmd)

            Catch ex As Exception
                Throw New Exception("Unable to setup dataset object", ex)
            End Try

            Try
                If Args IsNot Nothing Then
                    For Each a As SqlParameter In Args
                        ' Nothing entries in Args are skipped rather than added, so callers may
                        ' pass arrays with gaps.
                        If a IsNot Nothing Then
                            Cmd.Parameters.Add(a)
                        End If
                    Next
                End If

            Catch ex As Exception
                Throw New Exception("Unable to add or enumerate parameters", ex)
            End Try

            ' #### RETURN RECORDS FROM DATABASE INTO DATA SET ####
            Try
                ' Fill opens a connection only when it is closed. Here it is already open from
                ' GetSqlServerConn, so Fill leaves it open for the caller's Disconnect to close.
                da.Fill(ds)
            Catch ex As Exception
                ' The procedure name goes into the message, so a failing call reads "Unable to run
                ' command (" followed by the name and ")".
                Throw New Exception("Unable to run command (" + spName + ")", ex)
            End Try

            Return ds

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            ' Command and adapter are disposed whether or not the fill succeeded. Each is tested
            ' for Nothing first because setup may have failed before it was created.
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

            If da IsNot Nothing Then
                da.Dispose()
            End If
            da = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same open-run-release pattern as ExecStoredProcedure, but it returns the row count from
    ''' ExecSPNonQuery instead of a DataSet.
    ''' </summary>
    Private Shared Function StoreProcedureExecNonQuery( _
              ByVal ConnectionString As String, ByVal spName As String, ByVal Args() As SqlParameter) As Integer


        Dim Conn As SqlConnection = Nothing

        Try

            Conn = GetSqlServerConn(ConnectionString)
            Return ExecSPNonQuery(Conn, spName, Args)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Same command setup and parameter filtering as GetDataSet. The count from ExecuteNonQuery is
    ''' returned from inside the Try, and the Finally still disposes the command after that value is
    ''' captured.
    ''' </summary>
    Private Shared Function ExecSPNonQuery(ByRef Conn As SqlConnection, ByVal spName As String, ByVal Args() As SqlParameter) As Integer

        Dim Cmd As SqlCommand = Nothing

        Try
            Try
                Cmd = New SqlCommand
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = spName
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                If Args IsNot Nothing Then
                    For Each a As SqlParameter In Args

                        If a IsNot Nothing Then
                            Cmd.Parameters.Add(a)
                        End If

                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Unable to add or enumerate parameters", ex)
            End Try


            Try
                Return Cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If

            Cmd = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Opens a SqlClient connection, reads one value from the stored procedure through
    ''' ExecuteOneRowSP and releases the connection in Finally.
    ''' </summary>
    Private Shared Function ReadOneRowStoredProcedure( _
               ByVal ConnectionString As String, ByVal spName As String, ByVal Args() As SqlParameter) As String


        Dim Conn As SqlConnection = Nothing

        Try

            Conn = GetSqlServerConn(ConnectionString)
            Return ExecuteOneRowSP(Conn, spName, Args)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs a stored procedure on the caller's open connection and returns the first column of the
    ''' first row as text.
    ''' </summary>
    Private Shared Function ExecuteOneRowSP(ByRef Conn As SqlConnection, ByVal spName As String, ByVal Args() As SqlParameter) As String

        Dim Cmd As SqlCommand = Nothing

        Try
            Try
                Cmd = New SqlCommand
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = spName
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                If Args IsNot Nothing Then
                    For Each a As SqlParameter In Args
                        If a IsNot Nothing Then
                            Cmd.Parameters.Add(a)
                        End If
                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Unable to add or enumerate parameters", ex)
            End Try


            Try
                ' The scalar result is converted directly. A database NULL arrives as DBNull,
                ' whose ToString gives "". A Nothing from a procedure with no rows makes ToString
                ' throw, and that error is reported as "Unable to run command".
                Return Cmd.ExecuteScalar().ToString()
            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If

            Cmd = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a fresh ODBC connection, runs the text query into a named DataSet and releases the
    ''' connection afterwards, ignoring any error from the release.
    ''' </summary>
    Private Shared Function ReadRecordsODBC(ByVal ConnectionString As String, ByVal SqlStatement As String, ByVal DataSetName As String) As DataSet

        Dim Conn As Odbc.OdbcConnection

        Try

            Conn = GetODBCConn(ConnectionString)
            Return ExecSQLQuery(Conn, SqlStatement, DataSetName)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                ' Locals declared without an initializer start as Nothing in Visual Basic, so if
                ' GetODBCConn throws, this test is False and Disconnect is not called.
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Builds an ODBC text command on the open connection and fills a DataSet named DataSetName.
    ''' Setup and execution failures carry separate messages.
    ''' </summary>
    Private Shared Function ExecSQLQuery(ByVal Conn As Odbc.OdbcConnection, ByVal sqlText As String, ByVal DataSetName As String) As DataSet

        Dim Cmd As Odbc.OdbcCommand = Nothing
        Dim da As Odbc.OdbcDataAdapter = Nothing
        Dim ds As DataSet = Nothing

        Try
            Try
                Cmd = New Odbc.OdbcCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = CommandTimeout
                ' sqlText is sent exactly as given. Any values placed inside quoted literals must
                ' already have their quotes doubled, which formatSQL does.
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn

                ds = New DataSet(DataSetName)
                da = New Odbc.OdbcDataAdapter(Cmd)

            Catch ex As Exception
                Throw New Exception("Unable to setup dataset object", ex)
            End Try

            Try
                da.Fill(ds)

            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)

            End Try

            Return ds

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)

        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If

            Cmd = Nothing

            If da IsNot Nothing Then
                da.Dispose()
            End If

            da = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Opens an ODBC connection, runs a statement that returns no rows and releases the connection
    ''' in Finally. The driver's affected-row count is returned.
    ''' </summary>
    Private Shared Function ExecNonQueryODBC(ByVal ConnectionString As String, ByVal SqlStatement As String) As Integer
        Dim Conn As Odbc.OdbcConnection = Nothing
        Try
            Conn = GetODBCConn(ConnectionString)
            Return ExecSQLNonQuery(Conn, SqlStatement)

        Catch ex As Exception
            Throw ex
        Finally
            Try
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Runs sqlText as an ODBC text command on the caller's open connection and returns the count
    ''' reported by ExecuteNonQuery.
    ''' </summary>
    Private Shared Function ExecSQLNonQuery(ByVal Conn As Odbc.OdbcConnection, ByVal sqlText As String) As Integer

        Dim Cmd As Odbc.OdbcCommand = Nothing

        Try
            Try
                Cmd = New Odbc.OdbcCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                Return Cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens an ODBC connection, reads a single value through ExecSQLQueryOneRow and releases the
    ''' connection in Finally.
    ''' </summary>
    Private Shared Function ODBCReadOneRow( _
            ByVal ConnectionString As String, ByVal SqlStatement As String) As String

        Dim Conn As Odbc.OdbcConnection

        Try

            Conn = GetODBCConn(ConnectionString)
            Return ExecSQLQueryOneRow(Conn, SqlStatement)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Reads one value over ODBC. ExecuteScalar takes the first column of the first row and ignores
    ''' the rest of the result.
    ''' </summary>
    Private Shared Function ExecSQLQueryOneRow(ByRef Conn As Odbc.OdbcConnection, ByVal sqlText As String) As String

        Dim Cmd As Odbc.OdbcCommand = Nothing

        Try
            Dim value As Object

            Try
                Cmd = New Odbc.OdbcCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                value = Cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when the query yields no rows, and that case is
                ' mapped to "" here. A database NULL arrives as DBNull, whose ToString also gives
                ' "".
                If value Is Nothing Then
                    Return ""
                End If
                Return value.ToString()

            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

        End Try



    End Function

    ''' <summary>
    ''' Compact counterpart of ReadRecordsODBC. It opens through GetSQLServerCEConn, runs the query
    ''' and releases the connection through DisconnectSqlServerCE.
    ''' </summary>
    Private Shared Function ReadRecordsSqlServerCE(ByVal ConnectionString As String, ByVal SqlStatement As String, ByVal DataSetName As String) As DataSet

        Dim Conn As SqlServerCe.SqlCeConnection

        Try

            Conn = GetSQLServerCEConn(ConnectionString)
            Return SqlServerCEExecSQLQuery(Conn, SqlStatement, DataSetName)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                ' DisconnectSqlServerCE checks for Nothing itself. A failed open leaves Conn as
                ' Nothing, and that is still handled.
                DisconnectSqlServerCE(Conn)
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Fills a DataSet from a compact text command. No CommandTimeout is assigned, so the Shared
    ''' CommandTimeout has no effect on this path and the provider's default applies.
    ''' </summary>
    Private Shared Function SqlServerCEExecSQLQuery(ByRef Conn As SqlServerCe.SqlCeConnection, ByVal sqlText As String, ByVal DataSetName As String) As DataSet

        Dim Cmd As SqlServerCe.SqlCeCommand
        Dim da As SqlServerCe.SqlCeDataAdapter
        Dim ds As DataSet

        Try
            Try
                Cmd = New SqlServerCe.SqlCeCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
                ds = New DataSet(DataSetName)
                da = New SqlServerCe.SqlCeDataAdapter(Cmd)

            Catch ex As Exception
                Throw New Exception("Unable to setup dataset object", ex)
            End Try

            Try
                da.Fill(ds)
            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

            Return ds

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

            If da IsNot Nothing Then
                da.Dispose()
            End If
            da = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Opens a compact connection, runs a statement that returns no rows and releases the
    ''' connection in Finally. The count from the provider is returned.
    ''' </summary>
    Private Shared Function ExecNonQuerySqlServerCE(ByVal ConnectionString As String, ByVal SqlStatement As String) As Integer
        Dim Conn As SqlServerCe.SqlCeConnection

        Try
            Conn = GetSQLServerCEConn(ConnectionString)
            Return SqlServerCEExecSQLNonQuery(Conn, SqlStatement)

        Catch ex As Exception
            Throw ex
        Finally
            Try
                If Conn IsNot Nothing Then
                    DisconnectSqlServerCE(Conn)
                End If
            Catch

            End Try

            Conn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs sqlText as a compact text command on the caller's open connection and returns the count
    ''' from ExecuteNonQuery. As in the compact reader, no timeout is set.
    ''' </summary>
    Private Shared Function SqlServerCEExecSQLNonQuery(ByRef Conn As SqlServerCe.SqlCeConnection, ByVal sqlText As String) As Integer

        Dim Cmd As SqlServerCe.SqlCeCommand

        Try
            Try
                Cmd = New SqlServerCe.SqlCeCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try
            Try
                Return Cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a compact connection, reads a single value through SqlServerCEExecSQLQueryOneRow and
    ''' releases the connection in Finally.
    ''' </summary>
    Private Shared Function SqlServerCEReadOneRow( _
            ByVal ConnectionString As String, ByVal SqlStatement As String) As String

        Dim Conn As SqlServerCe.SqlCeConnection


        Try
            Conn = GetSQLServerCEConn(ConnectionString)
            Return SqlServerCEExecSQLQueryOneRow(Conn, SqlStatement)

        Catch ex As Exception
            Throw ex
        Finally

            Try
                If Conn IsNot Nothing Then
                    DisconnectSqlServerCE(Conn)
                End If
            Catch

            End Try

            Conn = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads one value from a compact database. It maps an empty result to "" in the same way as
    ''' the ODBC and SqlClient one-value readers.
    ''' </summary>
    Private Shared Function SqlServerCEExecSQLQueryOneRow(ByRef Conn As SqlServerCe.SqlCeConnection, ByVal sqlText As String) As String

        Dim Cmd As SqlServerCe.SqlCeCommand

        Try
            Dim value As Object

            Try
                Cmd = New SqlServerCe.SqlCeCommand
                Cmd.CommandType = CommandType.Text
                ' Zero is set explicitly here instead of the Shared CommandTimeout, so changing
                ' CommandTimeout does not reach compact single-value reads.
                Cmd.CommandTimeout = 0
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                value = Cmd.ExecuteScalar()
                If value Is Nothing Then
                    Return ""
                End If
                Return value.ToString()

            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs a text query through SqlClient with up to three attempts. Only a SqlException whose
    ''' message begins "Cannot continue the execution" leads to another attempt, each time on a
    ''' newly opened connection. Any other error leaves the method at once.
    ''' </summary>
    Private Shared Function ReadRecordsSqlServer(ByVal ConnectionString As String, ByVal SqlStatement As String, ByVal DataSetName As String) As DataSet

        Dim Conn As SqlClient.SqlConnection
        Dim RetryAttempt As Integer = 0
        Dim success As Boolean = False
        Dim ds As DataSet

        ' With RetryAttempt starting at 0, the condition allows attempts 0, 1 and 2. Three
        ' matching failures raise RetryAttempt to 3 and end the loop with ds never assigned, so
        ' Nothing is returned.
        While Not success And RetryAttempt < 3

            Try

                ' The connection is opened inside the retried block, so a matching error raised
                ' while opening also leads to another attempt.
                Conn = GetSqlServerConn(ConnectionString)
                ' An error from the fill reaches the catch wrapped twice, as "Error in
                ' ExecSQLQuerySqlServer" and then "Unable to run command". GetBaseException in the
                ' filter walks past both wrappers to the SqlException.
                ds = ExecSQLQuerySqlServer(Conn, SqlStatement, DataSetName)
                success = True

            Catch sqlEx As Exception When TypeOf sqlEx.GetBaseException() Is SqlException

                'test to see if it is a lock problem
                If sqlEx.GetBaseException().Message.StartsWith("Cannot continue the execution") Then
                    ' Counts this attempt and goes round again. The Finally below releases this
                    ' connection first, so the next attempt opens a new one through GetSqlServerConn.
                    RetryAttempt = RetryAttempt + 1
                Else
                    ' A bare Throw rethrows the same exception with its original stack trace.
                    Throw
                End If
            Catch ex As Exception
                Throw ex
            Finally

                Try
                    ' This runs after every attempt, successful or not. Unless keep-open is set,
                    ' the previous connection is therefore closed before the next attempt opens
                    ' another one.
                    If Conn IsNot Nothing Then
                        Disconnect(Conn)
                    End If
                Catch

                End Try

                Conn = Nothing

            End Try
        End While

        Return ds

    End Function

    ''' <summary>
    ''' Builds a SqlClient text command on the caller's open connection and fills a DataSet named
    ''' DataSetName. Setup and execution failures carry separate messages.
    ''' </summary>
    Private Shared Function ExecSQLQuerySqlServer(ByRef Conn As SqlClient.SqlConnection, ByVal sqlText As String, ByVal DataSetName As String) As DataSet

        Dim Cmd As SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet = Nothing

        Try
            Try
                Cmd = New SqlClient.SqlCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn

                ds = New DataSet(DataSetName)
                da = New SqlClient.SqlDataAdapter(Cmd)

            Catch ex As Exception
                Throw New Exception("Unable to setup dataset object", ex)
            End Try

            Try
                da.Fill(ds)

            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

            Return ds

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

            If da IsNot Nothing Then
                da.Dispose()
            End If
            da = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Opens a SqlClient connection, runs a statement that returns no rows and releases the
    ''' connection in Finally. Unlike ReadRecordsSqlServer, a lock error here is not retried.
    ''' </summary>
    Private Shared Function ExecNonQuerySqlServer(ByVal ConnectionString As String, ByVal SqlStatement As String) As Integer

        Dim Conn As SqlClient.SqlConnection

        Try
            Conn = GetSqlServerConn(ConnectionString)
            Return ExecSQLNonQuerySqlServer(Conn, SqlStatement)

        Catch ex As Exception
            Throw ex
        Finally
            Try
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If
            Catch

            End Try

            Conn = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Runs sqlText as a SqlClient text command on the caller's open connection and returns the
    ''' count reported by ExecuteNonQuery.
    ''' </summary>
    Private Shared Function ExecSQLNonQuerySqlServer(ByRef Conn As SqlClient.SqlConnection, ByVal sqlText As String) As Integer

        Dim Cmd As SqlClient.SqlCommand

        Try
            Try
                Cmd = New SqlClient.SqlCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                Return Cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a SqlClient connection, reads a single value through ExecSQLQueryOneRowSqlServer and
    ''' releases the connection in Finally.
    ''' </summary>
    Private Shared Function ReadOneRowSqlServer(ByVal ConnectionString As String, ByVal SqlStatement As String) As String

        Dim Conn As SqlClient.SqlConnection

        Try
            Conn = GetSqlServerConn(ConnectionString)
            Return ExecSQLQueryOneRowSqlServer(Conn, SqlStatement)

        Catch ex As Exception
            Throw ex
        Finally
            Try
                If Conn IsNot Nothing Then
                    Disconnect(Conn)
                End If

            Catch

            End Try

            Conn = Nothing

        End Try


    End Function
    ''' <summary>
    ''' Reads one value over SqlClient. Nothing from an empty result becomes "", and a DBNull also
    ''' becomes "" through its ToString.
    ''' </summary>
    Private Shared Function ExecSQLQueryOneRowSqlServer(ByRef Conn As SqlClient.SqlConnection, ByVal sqlText As String) As String

        Dim Cmd As SqlClient.SqlCommand

        Try
            Dim value As Object

            Try
                Cmd = New SqlClient.SqlCommand
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = CommandTimeout
                Cmd.CommandText = sqlText
                Cmd.Connection = Conn
            Catch ex As Exception
                Throw New Exception("Unable to setup command", ex)
            End Try

            Try
                value = Cmd.ExecuteScalar()
                If value Is Nothing Then
                    Return ""
                End If
                Return value.ToString()

            Catch ex As Exception
                Throw New Exception("Unable to run command", ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally

            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
            Cmd = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal: it's becomes
    ''' it''s, and a lone quote becomes two. A Nothing argument makes Replace throw, and that error
    ''' is wrapped with this method's name.
    ''' </summary>
    Public Shared Function formatSQL(ByVal strSQL As String) As String
        Try
            Return strSQL.Replace("'", "''")
        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Restores the Shared timeout to 30 seconds for every instance, undoing any earlier change to
    ''' CommandTimeout.
    ''' </summary>
    Public Shared Sub ResetCommandTimeout()
        CommandTimeout = 30
    End Sub

#Region "Connection Fucntions"

    ''' <summary>
    ''' Creates and opens a new ODBC connection and gives ownership to the caller, which must pass
    ''' it to Disconnect. Creation and opening share one inner Try, so every failure here is wrapped
    ''' twice. An empty string, for example, arrives as "Error in GetODBCConn", then "Error opening
    ''' connection", then "Connection String not set".
    ''' </summary>
    Private Shared Function GetODBCConn(ByVal ConnectionString As String) As Odbc.OdbcConnection

        Dim tmpConn As Odbc.OdbcConnection

        Try

            Try
                If ConnectionString = "" Then
                    Throw New Exception("Connection String not set")
                End If

                Try
                    tmpConn = New Odbc.OdbcConnection(ConnectionString)
                Catch ex As Exception
                    Throw New Exception("Error creating new connection", ex)
                End Try

                tmpConn.Open()
            Catch ex As Exception
                Throw New Exception("Error opening connection", ex)
            End Try

            Return tmpConn

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            ' Return has already captured the connection before Finally runs, so clearing tmpConn
            ' does not affect what the caller receives.
            tmpConn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a newly opened compact connection. The caller owns it and must pass it to
    ''' DisconnectSqlServerCE.
    ''' </summary>
    Private Shared Function GetSQLServerCEConn(ByVal ConnectionString As String) As SqlServerCe.SqlCeConnection

        Dim tmpConn As SqlServerCe.SqlCeConnection

        Try
            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If

            Try
                tmpConn = New SqlServerCe.SqlCeConnection(ConnectionString)
            Catch ex As Exception
                Throw New Exception("Error creating new connection", ex)
            End Try

            Try
                tmpConn.Open()
            Catch ex As Exception
                Throw New Exception("Error opening connection", ex)
            End Try

            Return tmpConn

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            tmpConn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates and opens a new SqlClient connection owned by the caller. Unlike GetODBCConn,
    ''' creation and opening are wrapped separately; a refused login, for example, arrives as "Error
    ''' in GetSqlServerConn", then "Error opening connection", then the SqlException.
    ''' </summary>
    Private Shared Function GetSqlServerConn(ByVal ConnectionString As String) As SqlConnection

        Dim tmpConn As SqlClient.SqlConnection

        Try
            If ConnectionString = "" Then
                Throw New Exception("Connection String not set")
            End If

            Try
                tmpConn = New SqlConnection(ConnectionString)
            Catch ex As Exception
                Throw New Exception("Error creating new connection", ex)
            End Try

            Try
                tmpConn.Open()
            Catch ex As Exception
                Throw New Exception("Error opening connection", ex)
            End Try

            Return tmpConn

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        Finally
            tmpConn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Closes and then disposes an ODBC connection unless keep-open is set. Conn is passed ByVal,
    ''' so the final assignment clears only this local copy; callers clear their own variable in
    ''' their Finally.
    ''' </summary>
    Private Shared Sub Disconnect(ByVal Conn As Odbc.OdbcConnection)

        Try
            ' Returning here skips both Close and Dispose, so while the flag is set each call
            ' leaves the connection it opened still open.
            If m_keepConnectionOpen Then
                Return
            End If

            If Conn IsNot Nothing Then
                If Conn.State <> ConnectionState.Closed Then
                    Conn.Close()
                End If
            End If

            If Conn IsNot Nothing Then
                Conn.Dispose()
            End If

            Conn = Nothing

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Compact counterpart of the ODBC Disconnect. It accepts Nothing, closes only a connection
    ''' that is not already closed, then disposes it. Conn is ByVal here as well.
    ''' </summary>
    Private Shared Sub DisconnectSqlServerCE(ByVal Conn As SqlServerCe.SqlCeConnection)

        Try
            If m_keepConnectionOpen Then
                Return
            End If

            If Conn IsNot Nothing Then
                If Conn.State <> ConnectionState.Closed Then
                    Conn.Close()
                End If
            End If

            If Conn IsNot Nothing Then
                Conn.Dispose()
            End If

            Conn = Nothing

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' SqlClient overload. Conn is ByRef, so the final assignment to Nothing also clears the
    ''' caller's variable. With the provider's default pooling, Close returns the physical
    ''' connection to the pool instead of ending it.
    ''' </summary>
    Private Shared Sub Disconnect(ByRef Conn As SqlClient.SqlConnection)

        Try
            If m_keepConnectionOpen Then
                Return
            End If

            If Conn IsNot Nothing Then
                If Conn.State <> ConnectionState.Closed Then
                    Conn.Close()
                End If
            End If

            If Conn IsNot Nothing Then
                Conn.Dispose()
            End If

            Conn = Nothing

        Catch ex As Exception
            Throw New Exception("Error in " & (New StackFrame()).GetMethod().Name, ex)
        End Try

    End Sub

#End Region

End Class
