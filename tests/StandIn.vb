Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' Starts a stand-in of stubs/ (built with the solution) under Mono for a test, and stops it again.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    Public ReadOnly Process As Process

    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "MobileCart.sln"))
                dir = dir.Parent
            End While
            Return dir.FullName
        End Get
    End Property

    ''' <summary>Runs stubs/Name/bin/Debug/net48/Name.exe with the arguments and waits until it listens on Port (0: no wait).</summary>
    Public Sub New(name As String, arguments As String, Optional port As Integer = 0)
        Dim exe = Path.Combine(RepoRoot, "stubs", name, "bin", "Debug", "net48", name & ".exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardInput = True}
        Process = Process.Start(info)
        If port <> 0 Then WaitForPort(port)
    End Sub

    Public Shared Sub WaitForPort(port As Integer)
        Dim until = DateTime.Now.AddSeconds(20)
        Do
            Try
                Using c As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                If DateTime.Now > until Then Throw
                System.Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Process.HasExited Then Process.Kill() : Process.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
    End Sub
End Class
