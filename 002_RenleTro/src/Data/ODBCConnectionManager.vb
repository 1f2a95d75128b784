' Holds one ODBC connection for derived classes and runs text commands against it. OpenDatabase
' must succeed before any query method is called, because those methods lock on the connection
' object to run one command at a time per manager. Failures inside the query methods are logged
' through LogException and show up as -1, Nothing or 0 results; deadlocked non-queries are retried
' once first. The shared AsValueString overloads render values as SQL literals for building
' command text. GetStringValue and GetIntegerValue read results back, with a default for SQL NULL.
Imports RenleTro.Logger
Imports System.Data.Odbc
Imports System.Threading

Namespace Data
Public MustInherit Class ODBCConnectionManager

    ''' <summary>
    ''' The T is not a format specifier and is copied as written; fff gives milliseconds.
    ''' </summary>
    Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

    ''' <summary>
    ''' Shared by all query methods, which also use it as their lock object.
    ''' </summary>
    Protected mOdbcConnection As Odbc.OdbcConnection

    ''=========================================================================
    '' Database connection management routines
    '' OpenDatabase
    '' CloseDatabase
    ''=========================================================================
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return (Not mOdbcConnection Is Nothing AndAlso _
            mOdbcConnection.State = ConnectionState.Open)
        End Get
    End Property

    ''' <summary>
    ''' Any existing connection is closed first. If opening fails, the field stays Nothing, so
    ''' IsOpen reports False and the error is only logged, not thrown.
    ''' </summary>
    Public Sub OpenDatabase(ByVal ConnectionString As String)
        If Not mOdbcConnection Is Nothing Then
            mOdbcConnection.Close()
            mOdbcConnection = Nothing
        End If

        Try
            mOdbcConnection = New Odbc.OdbcConnection(ConnectionString)
            mOdbcConnection.Open()
        Catch ex As Exception
            mOdbcConnection = Nothing
            LogException(ex, Nothing)
        End Try
    End Sub
    Public Sub CloseDatabase()
        If Not mOdbcConnection Is Nothing Then
            mOdbcConnection.Close()
            mOdbcConnection = Nothing
        End If
    End Sub

    ''=========================================================================
    '' Database Command/Query Methods
    '' ExecuteNonQuery
    '' ExecuteSingleItemQuery
    '' ExecuteCountQuery
    ''=========================================================================
    Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
        Dim RetVal As Integer = -1
        ' Queries on one manager run one at a time. The lock target must exist, so OpenDatabase
        ' must have succeeded; locking on Nothing throws before the Try is reached.
        SyncLock mOdbcConnection

            Dim Retry As Boolean = False
            Dim AttemptCnt As Integer = 0


            Do
                Retry = False
                Try
                    AttemptCnt += 1

                    ' A new command is built on each attempt, including the deadlock retry.
                    Dim OdbcCmd As Odbc.OdbcCommand = mOdbcConnection.CreateCommand()
                    OdbcCmd.CommandText = CmdText
                    RetVal = OdbcCmd.ExecuteNonQuery()
                Catch odbcEx As Odbc.OdbcException
                    ' Native error 1205 (deadlock) is retried only once, on the first attempt. The pause is
                    ' random, between 200 and 499 ms, because the upper bound of Random.Next is
                    ' exclusive. The randomness keeps competing callers from retrying at the same
                    ' moment.
                    If odbcEx.Errors(0).NativeError = 1205 And AttemptCnt < 2 Then
                        System.Threading.Thread.Sleep(New Random().Next(200, 500))
                        Retry = True
                    Else
                        LogException(odbcEx, CmdText)
                    End If
                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            Loop While Retry
        End SyncLock

        ' Stays -1 unless ExecuteNonQuery succeeded; any failure that is not retried is logged,
        ' not thrown.
        Return RetVal
    End Function

    Public Function ExecuteNonQuery(ByVal OdbcCmd As Odbc.OdbcCommand, ByVal CmdText As String) As Integer
        Dim RetVal As Integer = -1
        ' The caller supplies the command and keeps ownership of it, including any parameters.
        ' Only its CommandText is set here, again on each attempt, and the same one-time deadlock
        ' retry applies.
        SyncLock mOdbcConnection

            Dim Retry As Boolean = False
            Dim AttemptCnt As Integer = 0

            Do
                Retry = False
                Try
                    AttemptCnt += 1

                    OdbcCmd.CommandText = CmdText
                    RetVal = OdbcCmd.ExecuteNonQuery()
                Catch odbcEx As Odbc.OdbcException
                    If odbcEx.Errors(0).NativeError = 1205 And AttemptCnt < 2 Then
                        System.Threading.Thread.Sleep(New Random().Next(200, 500))
                        Retry = True
                    Else
                        LogException(odbcEx, CmdText)
                    End If
                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            Loop While Retry
        End SyncLock

        Return RetVal
    End Function

    Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
        Dim RetVal As Object = Nothing
        SyncLock mOdbcConnection

            Try
                Dim OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand()
                OdbcCmd.CommandText = CmdText

                Dim Reader As OdbcDataReader = OdbcCmd.ExecuteReader
                Try
                    Try
                        ' Only the first column of the first row is read. No rows leaves the
                        ' result as Nothing, while a SQL NULL comes back as DBNull.Value.
                        If Reader.Read Then
                            Try
                                RetVal = Reader(0)
                            Catch Ex As Exception
                                RetVal = Nothing
                                LogException(Ex, CmdText)
                            End Try
                        End If
                    Catch ex As Exception
                        LogException(ex, CmdText)
                    End Try
                Finally
                    ' The reader is closed even when reading throws, before the lock is released.
                    Reader.Close()
                End Try
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try
        End SyncLock

        Return RetVal
    End Function

    ''' <summary>
    ''' Takes no lock itself; the locking happens inside ExecuteSingleItemQuery.
    ''' </summary>
    Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
        Dim RetVal As Integer = 0
        Try
            Dim Count As Object = ExecuteSingleItemQuery(CmdText)
            If Not Count Is Nothing Then
                Try
                    ' CType converts any numeric type, so a COUNT of 7 returned as a Long gives 7.
                    ' DBNull or non-numeric text throws and yields 0, as does an empty result.
                    RetVal = CType(Count, Integer)
                Catch Ex As Exception
                    RetVal = 0
                End Try
            Else
                RetVal = 0
            End If
        Catch ex As Exception
            LogException(ex, CmdText)
        End Try
        Return RetVal
    End Function

    ''=========================================================================
    '' Static routines to format values for insertion into a database
    '' AsValueString
    ''=========================================================================
    Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
        ' Nothing becomes the unquoted literal null. Otherwise the text is cut to MaxLength,
        ' quotes are doubled and the result is wrapped in quotes: O'Brien with MaxLength 4 becomes
        ' O'Br, then 'O''Br'.
        Dim RetVal As String = "null"

        If Not StrVal Is Nothing Then
            If StrVal.Length > MaxLength Then StrVal = StrVal.Substring(0, MaxLength)
            RetVal = ("'" & StrVal.Replace("'", "''") & "'")
        ElseIf AllowNulls Then
            RetVal = "null"
        Else
            RetVal = "null"
        End If

        Return RetVal
    End Function
    Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
        Dim RetVal As String = "null"

        ' A Char compared with Nothing is compared with Chr(0), so only the NUL character gives
        ' null. A single quote becomes four quote characters, ''''.
        If Not CharVal = Nothing Then

            RetVal = ("'" & CStr(CharVal).Replace("'", "''") & "'")
        ElseIf AllowNulls Then
            RetVal = "null"
        Else
            RetVal = "null"
        End If

        Return RetVal
    End Function
    Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String

        ' IIf returns the Integer 1 or 0 as an Object, which is converted to the text 1 or 0 on
        ' return.
        Return IIf(BoolVal, 1, 0)
    End Function
    Public Shared Function AsValueString(ByVal IntVal As Integer) As String
        Return (IntVal.ToString())
    End Function
    Public Shared Function AsValueString(ByVal LongVal As Long) As String
        Return (LongVal.ToString())
    End Function
    Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
        Return (UIntVal.ToString())
    End Function
    Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
        Return (ULongVal.ToString())
    End Function
    Public Shared Function AsValueString(ByVal DateTimeVal As DateTime, Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT) As String
        ' Invariant culture keeps digits and separators fixed whatever the current thread culture
        ' is; the result is wrapped in single quotes.
        Return "'" & DateTimeVal.ToString(DateFmt, System.Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    ''=========================================================================
    '' Static routine to retrieve a string value 
    '' GetStringValue
    ''=========================================================================
    Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
        ' A DBNull column becomes the caller's default; any other value is converted to String
        ' implicitly on return.
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        Else
            Return Item
        End If
    End Function
    Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
        ' The same rule applies for integers; a non-DBNull value that cannot convert to Integer
        ' throws to the caller.
        If Convert.IsDBNull(Item) Then
            Return NULLValue
        Else
            Return Item
        End If
    End Function

    ''=========================================================================
    '' Routine to record and log an odbc exception
    '' LogException
    ''=========================================================================
    Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
        ' For an ODBC exception, every error in its chain is logged with its position, SQLSTATE,
        ' native code and message, followed by the query when one was given. Other exceptions log
        ' only their message. Each line starts with the current thread's name.
        Dim OdbcEx As Odbc.OdbcException = TryCast(Ex, Odbc.OdbcException)
        If OdbcEx IsNot Nothing Then
            AppLogger.LogMsg(LogLevel.Critical, "{0} - Begin Odbc Exception Chain [{1}]", _
                            Thread.CurrentThread.Name, OdbcEx.Errors.Count)

            Dim Index As Integer = 0
            For Each Err As Odbc.OdbcError In OdbcEx.Errors
                AppLogger.LogMsg(LogLevel.Critical, "{0} - Odbc Error[{1}]:{2}-{3}-{4}", _
                                Thread.CurrentThread.Name, Index, _
                                Err.SQLState, Err.NativeError, Err.Message)
                Index += 1
            Next

            If Not CmdText Is Nothing Then
                AppLogger.LogMsg(LogLevel.Critical, "Query: {0}", CmdText)
            End If
        Else
            AppLogger.LogMsg(LogLevel.Critical, "{0} - {1}", _
                            Thread.CurrentThread.Name, Ex.Message)
        End If

    End Sub

End Class
End Namespace
