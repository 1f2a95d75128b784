' Wraps a single SQL Server connection that derived classes share through a protected field, and
' gives them helpers to run text commands and build SQL literals. OpenDatabase must succeed before
' any Execute method is called, because each Execute method locks on the connection object and so
' serializes commands from threads that share one manager. Failures are never thrown to the
' caller: every path routes exceptions to LogException and returns a default of -1, Nothing or 0.
' The shared AsValueString overloads turn values into SQL literal text for concatenated commands,
' and GetStringValue and GetIntegerValue map DBNull read back from queries to a caller-chosen
' default.
Imports System.Data.SqlClient

Namespace Data

Public MustInherit Class SqlConnectionManager
    ''' <summary>
    ''' The format has no format specifier named T, so T is copied as a literal, giving ISO-style
    ''' text with milliseconds in the invariant culture.
    ''' </summary>
    Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"
    ''' <summary>
    ''' Stays Nothing after a failed open or after CloseDatabase; IsOpen checks both this and the
    ''' connection state.
    ''' </summary>
    Protected mSqlConnection As SqlConnection

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return (mSqlConnection IsNot Nothing) AndAlso (mSqlConnection.State = ConnectionState.Open)
        End Get
    End Property

    ''' <summary>
    ''' Any earlier connection is closed first, so calling this again reconnects rather than leaking
    ''' a connection. An open failure is logged, not thrown, so callers must check IsOpen
    ''' afterwards.
    ''' </summary>
    Public Sub OpenDatabase(ByVal ConnectionString As String, Optional ByVal ConnnectionTimeout As Integer = 15)
        If mSqlConnection IsNot Nothing Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
        End If

        ConnectionString = SetSQLConnectTimeout(ConnectionString, ConnnectionTimeout)

        Try
            mSqlConnection = New SqlConnection(ConnectionString)
            mSqlConnection.Open()
        Catch ex As Exception
            mSqlConnection = Nothing
            LogException(ex, Nothing)
        End Try
    End Sub

    Public Sub CloseDatabase()
        If mSqlConnection IsNot Nothing Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the row count from the server, or -1 if every attempt failed. Error 1205 is the SQL
    ''' Server deadlock-victim error; because DeadlockCount is 1 on the first try, that error is
    ''' retried exactly once after a random 200 to 499 ms pause, and a second deadlock is logged
    ''' like any other error.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
        Dim RecordsAffected As Integer = -1

        SyncLock mSqlConnection
            Dim Deadlocked As Boolean = False
            Dim DeadlockCount As Integer = 0
            Do
                Deadlocked = False
                Try
                    DeadlockCount += 1
                    Dim SqlCmd As SqlClient.SqlCommand = mSqlConnection.CreateCommand
                    SqlCmd.CommandText = CmdText
                    RecordsAffected = SqlCmd.ExecuteNonQuery
                Catch sqlEx As SqlException
                    If ((sqlEx.Number = 1205) And (DeadlockCount < 2)) Then
                        System.Threading.Thread.Sleep(New Random().Next(200, 500))
                        Deadlocked = True
                    Else
                        LogException(sqlEx, CmdText)
                    End If
                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            Loop While Deadlocked
        End SyncLock

        Return RecordsAffected
    End Function

    ''' <summary>
    ''' Same retry rule as the overload above, but runs the caller's command object and overwrites
    ''' its CommandText, so parameters the caller added to it are kept.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SqlCmd As SqlClient.SqlCommand, ByVal CmdText As String) As Integer
        Dim RecordsAffected As Integer = -1

        SyncLock mSqlConnection
            Dim Deadlocked As Boolean = False
            Dim DeadlockCount As Integer = 0
            Do
                Deadlocked = False
                Try
                    DeadlockCount += 1
                    SqlCmd.CommandText = CmdText
                    RecordsAffected = SqlCmd.ExecuteNonQuery
                Catch sqlEx As SqlException
                    If ((sqlEx.Number = 1205) And (DeadlockCount < 2)) Then
                        System.Threading.Thread.Sleep(New Random().Next(200, 500))
                        Deadlocked = True
                    Else
                        LogException(sqlEx, CmdText)
                    End If
                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            Loop While Deadlocked
        End SyncLock

        Return RecordsAffected
    End Function

    ''' <summary>
    ''' Yields the first column of the first row, Nothing when there are no rows or on error, and
    ''' DBNull.Value when that column is SQL NULL.
    ''' </summary>
    Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
        Dim SingleItem As Object = Nothing

        SyncLock mSqlConnection
            Try
                Dim SqlCmd As SqlClient.SqlCommand = mSqlConnection.CreateCommand
                SqlCmd.CommandText = CmdText

                Dim Reader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
                Try
                    If Reader.Read Then
                        Try
                            SingleItem = Reader.Item(0)
                        Catch ex As Exception
                            SingleItem = Nothing
                            LogException(ex, CmdText)
                        End Try
                    End If
                Catch ex As Exception
                    LogException(ex, CmdText)
                Finally
                    ' Closing the reader in Finally frees the connection for the next command even
                    ' when reading fails.
                    Reader.Close()
                End Try
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try
        End SyncLock

        Return SingleItem
    End Function

    ''' <summary>
    ''' A DBNull or non-numeric result fails the conversion and becomes 0, as does an empty result,
    ''' so 0 can also mean the query failed.
    ''' </summary>
    Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
        Dim Count As Integer = 0

        Try
            Dim rv As Object = ExecuteSingleItemQuery(CmdText)
            If rv IsNot Nothing Then
                Try
                    Count = CType(rv, Integer)
                Catch
                    Count = 0
                End Try
            Else
                Count = 0
            End If
        Catch ex As Exception
            LogException(ex, CmdText)
        End Try

        Return Count
    End Function

    ''' <summary>
    ''' Sets the timeout as text in the connection string. The pattern is case-sensitive with
    ''' exactly one space, so "Server=x;;" with 30 has its trailing semicolons stripped and becomes
    ''' "Server=x;Connection Timeout=30", while "Connection Timeout=15" is replaced in place.
    ''' </summary>
    Public Shared Function SetSQLConnectTimeout(ByVal SQLConnectionString As String, ByVal ConnectionTimeout As Integer) As String
        Try
            Dim TimeoutStr As String = "Connection Timeout=" & ConnectionTimeout.ToString()

            If Text.RegularExpressions.Regex.Match(SQLConnectionString, "Connection[ ]Timeout=[0-9]*").Success Then
                Return Text.RegularExpressions.Regex.Replace(SQLConnectionString, "Connection[ ]Timeout=[0-9]*", TimeoutStr)
            Else
                Return Text.RegularExpressions.Regex.Replace(SQLConnectionString, "[;]*$", "") & ";" & TimeoutStr
            End If
        Catch
            Return SQLConnectionString
        End Try
    End Function

    ''' <summary>
    ''' Truncation happens before quotes are doubled, so doubling never counts against MaxLength:
    ''' "O'Brien" with MaxLength 3 becomes "O'B" and then "'O''B'".
    ''' </summary>
    Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
        Dim Rv As String = "NULL"

        If StrVal IsNot Nothing Then
            If StrVal.Length > MaxLength Then StrVal = StrVal.Substring(0, MaxLength)
            Rv = "'" & StrVal.Replace("'", "''") & "'"
        ElseIf AllowNulls Then
            Rv = "NULL"
        Else
            Rv = "NULL"
        End If

        Return Rv
    End Function

    Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
        Dim Rv As String = "NULL"

        ' A Char compared with Nothing tests for Chr(0), so the null character becomes NULL.
        If CharVal <> Nothing Then
            Rv = "'" & CStr(CharVal).Replace("'", "''") & "'"
        ElseIf AllowNulls Then
            Rv = "NULL"
        Else
            Rv = "NULL"
        End If

        Return Rv
    End Function

    Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
        ' Booleans become "1" or "0" to suit a SQL bit column.
        Return CStr(IIf(BoolVal, 1, 0))
    End Function

    Public Shared Function AsValueString(ByVal IntVal As Int32) As String
        Return IntVal.ToString()
    End Function

    Public Shared Function AsValueString(ByVal LongVal As Int64) As String
        Return LongVal.ToString()
    End Function

    Public Shared Function AsValueString(ByVal UIntVal As UInt32) As String
        Return UIntVal.ToString()
    End Function

    Public Shared Function AsValueString(ByVal ULongVal As UInt64) As String
        Return ULongVal.ToString()
    End Function

    Public Shared Function AsValueString(ByVal DateTimeVal As DateTime, Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT) As String
        Return "'" & DateTimeVal.ToString(DateFmt, System.Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        Else
            Return CType(Item, String)
        End If
    End Function

    Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        Else
            Return CType(Item, Integer)
        End If
    End Function

    Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
        If Ex IsNot Nothing Then
            Dim sqlEx As SqlException = TryCast(Ex, SqlException)
            If sqlEx IsNot Nothing Then
                ' For a SQL exception, logs the error count, then each error with its index,
                ' state, number and message, then the command text; other exceptions log the
                ' thread name and message but not the command text.
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "SQLException: {0} SQL Error(s)", sqlEx.Errors.Count)
                Dim rr As Integer = 0
                For Each err As SqlError In sqlEx.Errors
                    RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "SQL Err[{0}]: State[{1}] #[{2}] Msg[{3}]", rr, err.State, err.Number, err.Message)
                    rr += 1
                Next
                If CmdText IsNot Nothing Then
                    RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "SQL Command-Text={0}", CmdText)
                End If
            Else
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "Exception on thread[{0}] with msg[{1}]", System.Threading.Thread.CurrentThread.Name, Ex.Message)
            End If
        End If
    End Sub
End Class

End Namespace
