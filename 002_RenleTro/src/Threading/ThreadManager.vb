' Provides a base for classes that run their work on one named background thread. A subclass
' supplies Name and ThreadMain. Start launches ThreadMain through ThreadEntry, Shutdown sets a
' manual-reset event that ThreadMain can watch through ShutdownEvent, and WaitForShutdown joins
' the thread. ThreadEntry clears the event when ThreadMain ends, which lets Start launch a new
' thread.
Imports System.Threading
Imports RenleTro.Logger

Namespace Threading
Public MustInherit Class ThreadManager

	Public MustOverride ReadOnly Property Name() As String
	Protected MustOverride Sub ThreadMain()

	Protected mThread As Thread
	Private mShutdownEvent As ManualResetEvent

	Public ReadOnly Property IsRunning() As Boolean
		Get
			Return (mThread IsNot Nothing AndAlso mThread.IsAlive)
		End Get
	End Property

	'start the thread
	Public Sub Start()
		' The event serves as the running guard: it is non-null from Start until ThreadEntry
		' finishes.
		If (mShutdownEvent Is Nothing) Then
			mShutdownEvent = New ManualResetEvent(False)

			mThread = New Thread(AddressOf ThreadEntry)
			mThread.Name = Name
			mThread.Start()
		End If
	End Sub

	'flag the thread to shutdown
	Public Sub Shutdown()
		' Copied to a local because ThreadEntry may set the field to Nothing concurrently.
		Dim evt As ManualResetEvent = mShutdownEvent
		If (evt IsNot Nothing) Then
			evt.Set()
			OnShutdownEventSet()
			AppLogger.LogMsg(LogLevel.Information, "[Thread: {0}] Shutdown Flagged.", mThread.Name)
		End If
	End Sub

	Public Sub Interrupt()
		If (mThread IsNot Nothing) Then
			mThread.Interrupt()
		End If
	End Sub

	Public Sub Abort()
		If (mThread IsNot Nothing) Then
			mThread.Abort()
		End If
	End Sub

	'shutdown the thread and wait for up to millisecondsTimeout to allow it to complete
	Public Sub ShutdownWithWait(Optional ByVal millisecondsTimeout As Integer = -1)
		Shutdown()
		WaitForShutdown(millisecondsTimeout)
	End Sub

	'join the thread
	Public Sub WaitForShutdown(Optional ByVal millisecondsTimeout As Integer = -1)
		If (mThread IsNot Nothing) Then
			' A timeout of -1 waits indefinitely; an expired timeout is only logged.
			If (mThread.Join(millisecondsTimeout) = False) Then
				AppLogger.LogMsg(LogLevel.Error, "[Thread: {0}] Shutdown Timed Out.", mThread.Name)
			End If
		End If
	End Sub

	Protected Sub New()
	End Sub

	Protected ReadOnly Property ShutdownEvent() As ManualResetEvent
		Get
			Return mShutdownEvent
		End Get
	End Property

	Protected Overridable Sub OnShutdownEventSet()
	End Sub

	Private Sub ThreadEntry()

		AppLogger.LogMsg(LogLevel.Information, "[Thread: {0}] Thread Entry Started.", mThread.Name)

		Try
			ThreadMain()
		Catch ex As Exception
			' Exceptions from ThreadMain are logged here and not rethrown.
			AppLogger.LogMsg(LogLevel.Critical, "[Thread: {0}] Caught Unhandled Exception: {1}", mThread.Name, ex)
		Finally
			mShutdownEvent = Nothing
		End Try

		AppLogger.LogMsg(LogLevel.Information, "[Thread: {0}] Thread Entry Completed.", mThread.Name)
	End Sub

End Class
End Namespace
