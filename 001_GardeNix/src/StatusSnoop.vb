Imports System
Imports System.Threading
Imports System.Data
Imports System.Data.SqlServerCe
Imports System.Net
Imports OpenNETCF.Desktop.Communication
Imports System.Text
Imports System.Net.Sockets
Imports System.Collections.Generic



''' <summary>
''' Broadcasts status over TCP. Initialize creates a listener on port 15000 for each distinct local
''' host address plus loopback. Start opens them and starts a half-second timer, and each timer tick
''' accepts pending clients into a shared socket array, then runs the optional SendDataOnConnect
''' callback. SendData turns a NameValuePairCollection into tagged text and writes it as ASCII to
''' every connected socket, closing dead ones so their slots can be reused. The calls must go
''' Initialize, Start, then Stop.
''' </summary>
Public Class StatusSnoop

#Region "Private Instance Members"

    Private Shared Thread As System.Threading.Thread
    Private Shared WithEvents connectionCheck As Timers.Timer = New Timers.Timer()

    Private Shared Listeners() As System.Net.Sockets.TcpListener
    Private Shared Sockets() As System.Net.Sockets.Socket

    ''' <summary>
    ''' Invoked once after each accepted connection; if never set, a new client gets nothing until
    ''' the next SendData.
    ''' </summary>
    Private Shared m_SendDataOnConnect As _SendDataOnConnectDelegate

#End Region

#Region "Events"

    Public Delegate Sub _SendDataOnConnectDelegate()

    Public Shared WriteOnly Property SendDataOnConnect() As _SendDataOnConnectDelegate
        Set(ByVal value As _SendDataOnConnectDelegate)
            m_SendDataOnConnect = value
        End Set
    End Property

#End Region

    Public Class NameValuePair
        Public variableName As String
        Public variableValue As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal Name As String, ByVal Value As String)
            variableName = Name
            variableValue = Value
        End Sub

    End Class

    Public Class NameValuePairCollection
        Inherits CollectionBase

        Public Function Add(ByVal pair As NameValuePair) As Integer
            Return List.Add(pair)
        End Function

        Default Public Property Item(ByVal index As Integer) As NameValuePair
            Get
                Return CType(List(index), NameValuePair)
            End Get
            Set(ByVal Value As NameValuePair)

                List(index) = Value

            End Set
        End Property

        ''' <summary>
        ''' Builds "&lt;name&gt;value&lt;/name&gt;" for each pair and skips pairs with an empty
        ''' name; values are not escaped. For example, (A,"1"), ("","x"), (B,"2") gives
        ''' "&lt;A&gt;1&lt;/A&gt;&lt;B&gt;2&lt;/B&gt;". If no pair is added, string_value is never
        ''' assigned and Nothing is returned.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim nvpEntry As NameValuePair
            Dim string_value As String
            For Each nvpEntry In List
                If Not nvpEntry.variableName = "" Then
                    string_value = string_value & "<" & nvpEntry.variableName & ">" & nvpEntry.variableValue & "</" & nvpEntry.variableName & ">"
                End If
            Next
            Return string_value
        End Function

    End Class

    Public Shared Sub SendData(ByVal Pairs As NameValuePairCollection)

        ' When Logging.Log_bit(28) returns True, nothing is sent at all.
        If Logging.Log_bit(28) Then Exit Sub

        Try

            If Not Pairs Is Nothing Then

                Dim sPacket As String = Pairs.ToString()
                ' These checks only break into the debugger; the packet is still sent afterwards.
                If Not sPacket.EndsWith("</DATA>") Then Debugger.Break()
                If sPacket.IndexOf("<NAME></NAME>") > -1 Then Debugger.Break()


                If Not Sockets Is Nothing Then
                    For i As Integer = 0 To Sockets.Length - 1
                        If Not Sockets(i) Is Nothing Then
                            ' A failed Send is ignored. A socket that reports not connected is
                            ' closed, and its slot is set to Nothing so get_next_available_socket
                            ' can hand it to the next client.
                            If Sockets(i).Connected Then
                                Try
                                    Sockets(i).Send(sPacket_to_bytes(sPacket))
                                Catch
                                End Try
                            Else
                                Sockets(i).Close()
                                Sockets(i) = Nothing
                            End If
                        End If
                    Next
                End If

            End If

        Catch

        End Try

    End Sub

    Public Shared Function IsAnyoneConnected() As Boolean

        If Not Sockets Is Nothing Then
            For Each socket As Net.Sockets.Socket In Sockets
                If Not socket Is Nothing AndAlso socket.Connected Then
                    Return True
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the first empty slot, growing the array only when none is free. For example, three
    ''' occupied slots lead to ReDim Preserve Sockets(3), which gives length 4 and returns index 3.
    ''' </summary>
    Private Shared Function get_next_available_socket() As Integer

        If Not Sockets Is Nothing Then
            For i As Integer = 0 To Sockets.Length - 1
                If Sockets(i) Is Nothing Then
                    Return i
                End If
            Next

            ReDim Preserve Sockets(Sockets.Length)
            Return Sockets.Length - 1

        Else

            ' First use: creates a one-element array and returns slot 0.
            ReDim Sockets(0)
            Return 0

        End If


    End Function

    Private Shared Function sPacket_to_bytes(ByVal sPacket As String) As Byte()
        ' Characters outside ASCII are encoded as '?'.
        Return System.Text.Encoding.ASCII.GetBytes(sPacket)
    End Function

    Private Shared Function bytes_to_string(ByVal objByte() As Byte) As String

        Return System.Text.Encoding.ASCII.GetString(objByte)
    End Function

    ''' <summary>
    ''' Each call appends listeners, so calling it twice creates a second set on the same endpoints.
    ''' </summary>
    Public Shared Sub Initialize()

        ' The machine's own addresses, and loopback for clients on this machine.
        For Each local_ip As System.Net.IPAddress In Net.Dns.GetHostByName(System.Environment.MachineName).AddressList.Concat({IPAddress.Loopback}).Distinct()

            If Listeners Is Nothing Then
                ReDim Listeners(0)
            Else
                ReDim Preserve Listeners(Listeners.Length)
            End If
            Listeners(Listeners.Length - 1) = New TcpListener(local_ip, 15000)
        Next

        ' Clients are accepted up to half a second after they connect.
        connectionCheck.Interval = 500

    End Sub

    Public Shared Sub Start()

        If Not Listeners Is Nothing Then
            For Each ts As Net.Sockets.TcpListener In Listeners
                ts.Start()
            Next

            connectionCheck.Start()

        Else

            ' Start before Initialize fails here, because no listener exists yet.
            Throw New Exception("Listeners haven't been initialized")

        End If
    End Sub

    Private Shared Sub ConnectionCheck_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles connectionCheck.Elapsed

        ' Pending is checked first, so AcceptSocket never blocks the timer; each listener accepts
        ' at most one client per tick. Any exception from accepting or from the callback is
        ' swallowed, and the other listeners are still polled.
        For Each ts As System.Net.Sockets.TcpListener In Listeners

            If ts.Pending Then
                Try
                    Dim socketIndex As Integer = get_next_available_socket()
                    Sockets(socketIndex) = ts.AcceptSocket

                    If Not m_SendDataOnConnect Is Nothing Then
                        m_SendDataOnConnect.Invoke()
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Stops listening and polling only; sockets already accepted stay in the array and keep
    ''' receiving SendData.
    ''' </summary>
    Public Shared Sub [Stop]()

        For Each ts As System.Net.Sockets.TcpListener In Listeners
            ts.Stop()
        Next

        connectionCheck.Stop()

    End Sub

End Class
