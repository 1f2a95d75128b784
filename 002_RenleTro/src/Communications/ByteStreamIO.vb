Option Strict On
Option Explicit On

Namespace Communications
    ''' <summary>
    ''' Subclasses own the transport and call OnDataRx and OnConnectionStatusChanged. This base
    ''' turns received bytes into DataRx events and, when a delimiter is set, into LineRx events.
    ''' </summary>
    Public MustInherit Class ByteStreamIO

        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal Sender As ByteStreamIO, ByVal IsConnected As Boolean)
        Public Delegate Sub DataRxDelegate(ByVal Sender As ByteStreamIO, ByVal Data() As Byte, ByVal Count As Integer)
        Public Delegate Sub LineRxDelegate(ByVal Sender As ByteStreamIO, ByVal Line As String)

        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event DataRx As DataRxDelegate
        Public Event LineRx As LineRxDelegate

        ''' <summary>
        ''' Nothing turns line splitting off, and then only DataRx is raised.
        ''' </summary>
        Protected mLineDelimiter As String = Nothing
        ''' <summary>
        ''' Carries the text after the last delimiter from one ProcessLines call to the next.
        ''' </summary>
        Protected PartialLine As String = ""

        Public Sub New()
        End Sub

        ''' <summary>Close the connection</summary>
        Public MustOverride Sub Disconnect()

        ''' <summary>Write a buffer to the stream.
        ''' </summary>
        ''' <param name="Buffer"></param>
        ''' <param name="Size"></param>
        ''' <returns>True if successful, false if an error occured. Sets ErrorMessage.</returns>
        ''' <remarks></remarks>
        Public MustOverride Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean

        Public Property LineDelimiter() As String
            Get
                Return mLineDelimiter
            End Get
            Set(ByVal value As String)
                mLineDelimiter = value
            End Set
        End Property

        Public MustOverride ReadOnly Property IsConnected() As Boolean

        Public Overridable Function Send(ByVal Text As String) As Boolean
            ' Text goes out as UTF-8, but received lines are decoded as ASCII, so non-ASCII
            ' characters do not round-trip.
            Dim Buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)

            Return Send(Buffer, Buffer.Length)
        End Function

        Public Overridable Function Send(ByVal Buffer() As Byte) As Boolean
            Return Send(Buffer, Buffer.Length)
        End Function

        Protected Overridable Sub OnConnectionStatusChanged(ByVal IsConnected As Boolean)
            RaiseEvent ConnectionStatusChanged(Me, IsConnected)
        End Sub

        Protected Overridable Sub OnDataRx(ByVal Data() As Byte, ByVal Count As Integer)
            ' DataRx is raised before any LineRx for the same chunk. Handlers run synchronously on
            ' the calling thread.
            RaiseEvent DataRx(Me, Data, Count)

            If mLineDelimiter IsNot Nothing Then
                ProcessLines(Data, Count, mLineDelimiter)
            End If
        End Sub

        Protected Overridable Sub OnLineRx(ByVal Line As String)
            RaiseEvent LineRx(Me, Line)
        End Sub

        ''' <summary>
        ''' If lines are processed in OnDataRx (i.e. we call ProcessLines), then you may assume that
        ''' OnLineRx only gets called on the worker thread.
        '''
        ''' Processes incoming bytes to see if they form a line, if so calls OnLineRx while
        ''' still processing the worker thread.
        ''' </summary>
        ''' <param name="Data">Incoming Bytes from the device</param>
        ''' <param name="Count">The number of meaningful bytes in Data</param>
        Private Sub ProcessLines(ByVal Data() As Byte, ByVal Count As Integer, ByVal Delimiter As String)
            ' Any exception during decoding or line handling is discarded here, including one
            ' thrown by a LineRx handler.
            Try
                ' Combine any partial line from the last call to ProcessLines
                ' with most recently received text
                Dim IncomingLine As String = PartialLine & System.Text.Encoding.ASCII.GetString(Data, 0, Count)
                If IncomingLine IsNot Nothing AndAlso IncomingLine.Length > 0 Then
                    ' Split the IncomingLine into several lines
                    Dim Delimiters() As String = {Delimiter}
                    ' The remainder from the last call is joined on before splitting, so a
                    ' delimiter cut across two reads is still found. Example with delimiter
                    ' vbCrLf: remainder "AB" plus "C" & vbCrLf & "DE" gives {"ABC","DE"}. "ABC" is
                    ' raised and "DE" is kept.
                    Dim Lines() As String = IncomingLine.Split(Delimiters, StringSplitOptions.None)
                    ' Split always returns at least one element. The last element is the text
                    ' after the final delimiter, and it is empty when the chunk ends on a
                    ' delimiter.
                    If Lines.Length > 0 Then
                        ' Save anything after the last delimiter in the incoming line which may be a partial line
                        ' The expectation is that the next call to ProcessLines will return
                        ' more of this partial line mixed in with the start of the incoming text.
                        PartialLine = Lines(Lines.Length - 1)
                        ' Remove the partial line
                        System.Array.Resize(Lines, Lines.Length - 1)
                        For Each Line As String In Lines
                            ' Process each line in the list of lines
                            OnLineRx(Line)
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
