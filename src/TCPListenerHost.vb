Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Collections.Concurrent


''' <summary>
''' Accepts TCP connections on a configurable address and port and turns each client's incoming
''' bytes into text messages split on a terminator. Startup creates the listener and a cancellation
''' source, then launches an accept loop that adds each client to a shared, locked list and hands it
''' to its own read loop without waiting for it. Each read loop raises connect, raw-bytes, messages
''' and disconnect events. A read loop ends on timeout, a zero-byte read, an error or cancellation,
''' and then removes its client from the list. Shutdown cancels the token, stops the listener and
''' clears the list, while the send methods write ASCII text or raw bytes to one stream or to a
''' snapshot of all clients.
''' </summary>
Friend Class TCPListenerHost

#Region "Fields - General"

    ''' <summary>
    ''' Created anew by each successful Startup; its token is shared by the accept loop and every
    ''' read loop, which check it at the top of each pass.
    ''' </summary>
    Private _Cts As CancellationTokenSource
    Private _Listener As TcpListener

#End Region

#Region "Properties - General"

    ''' <summary>
    ''' Read only in Startup, so a change to the address or port takes effect on the next start.
    ''' </summary>
    Public Property ListenIPAddress As IPAddress = IPAddress.Any
    Public Property ListenPort As Integer = 6950

    ''' <summary>
    ''' An empty string turns off that send; the welcome text goes out on connect and the timeout
    ''' text just before an idle client is closed.
    ''' </summary>
    Public Property WelcomeMessage As String = ""
    Public Property TimeoutMessage As String = ""
    Public Property ByeMessage As String = ""

    ''' <summary>
    ''' Idle limit per read: by default a client that sends nothing for 15 seconds is disconnected.
    ''' </summary>
    Private _ConnectionTimeout As TimeSpan = TimeSpan.FromSeconds(15)
    Public Property ConnectionTimeout As TimeSpan
        Get
            Return _ConnectionTimeout
        End Get
        Set(value As TimeSpan)
            ' Any negative value is stored as -1 ms, which Task.Delay treats as an infinite wait,
            ' so a negative setting disables the idle timeout; for example -5 s becomes -1 ms.
            If value < TimeSpan.Zero Then value = TimeSpan.FromMilliseconds(-1)
            If Not _ConnectionTimeout.Equals(value) Then
                _ConnectionTimeout = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Splits received text into messages; the CRLF default also turns on the line-ending
    ''' normalization in the read loop.
    ''' </summary>
    Public Property InboundMessageTerminator As String = vbNewLine
    ''' <summary>
    ''' Appended to every string sent through SendMessageAsync.
    ''' </summary>
    Public Property OutboundMessageTerminator As String = vbNewLine

#End Region

#Region "Constructor"

    Public Sub New()
        'no action
    End Sub

    Public Sub New(ByVal tcpPort As Integer)
        _ListenPort = tcpPort
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True without doing anything if already starting or started. If the listener fails to
    ''' start, both fields are reset to Nothing, status goes back to Stopped and False is returned.
    ''' </summary>
    Public Function Startup() As Boolean
        If Me.Status = StatusEnum.Starting Or
           Me.Status = StatusEnum.Started Then
            Return True
        End If

        Me.Status = StatusEnum.Starting

        Dim initStatusDict As New Dictionary(Of String, String)
        initStatusDict.Add("listenIPAddress", _ListenIPAddress.ToString)
        initStatusDict.Add("listenPort", ToInvariantString(_ListenPort))

        _Cts = New CancellationTokenSource

        _Listener = New TcpListener(_ListenIPAddress, _ListenPort)
        Try
            _Listener.Start()

            ' Being an Async Sub, the call returns at its first await, so Startup never waits for
            ' clients to arrive.
            AcceptClientsAsync(_Listener, _Cts.Token)

            Me.Status = StatusEnum.Started

            Return True

        Catch ex As Exception
            _Cts = Nothing
            _Listener = Nothing
            Me.Status = StatusEnum.Stopped

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels first so the loops see the request, then stops the listener, which makes the pending
    ''' accept fail so the loop can notice the cancelled token. Clearing the list only drops
    ''' references; each client is disposed by its own read loop's Using block when that loop exits.
    ''' </summary>
    Public Sub Shutdown()
        If Me.Status = StatusEnum.Stopped Or
           Me.Status = StatusEnum.Stopping Then Exit Sub

        Me.Status = StatusEnum.Stopping

        Try
            If _Cts IsNot Nothing Then
                _Cts.Cancel()
                _Cts = Nothing
            End If

            If _Listener IsNot Nothing Then
                If Me.ByeMessage <> "" Then

                End If

                _Listener.Stop()
                _Listener = Nothing
            End If

            SyncLock _ClientConnections
                _ClientConnections.Clear()
            End SyncLock

        Catch ex As Exception

        End Try

        Me.Status = StatusEnum.Stopped
    End Sub

#End Region

#Region "Status"

    Public Enum StatusEnum
        Stopped = 0
        Starting = 1
        Started = 2
        Stopping = 3
    End Enum

    Private _Status As StatusEnum = StatusEnum.Stopped '<-- not reasonable to change value from here
    ''' <summary>
    ''' Startup and Shutdown read this value to skip calls that would repeat the current state.
    ''' </summary>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Set(ByVal value As StatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
            End If
        End Set
    End Property

#End Region

#Region "Connection Manager"

    ''' <summary>
    ''' Holds every accepted client until its read loop finishes, and is always accessed under
    ''' SyncLock on itself because the accept loop, read loops, Shutdown and SendMessageToAll run
    ''' concurrently.
    ''' </summary>
    Private ReadOnly _ClientConnections As New List(Of TcpClient)

#End Region

#Region "Events"

    Public Event ClientConnected(ByVal sender As TCPListenerHost, ByVal e As ClientConnectedEventArgs)
    ''' <summary>
    ''' Receives the same args object that ClientConnected got, so BytesRecieved then holds the
    ''' session total.
    ''' </summary>
    Public Event ClientDisconnected(ByVal sender As TCPListenerHost, ByVal e As ClientConnectedEventArgs)
    Public Event RawBytesRecieved(ByVal sender As TCPListenerHost, ByVal e As BytesReceivedEventArgs)
    Public Event MessagesReceived(ByVal sender As TCPListenerHost, ByVal e As MessagesReceivedEventArgs)

    ''' <summary>
    ''' The private parameterless constructor forces every derived args type to supply a client and
    ''' its sequence number.
    ''' </summary>
    Public MustInherit Class TcpHostEventArgsBase
        Inherits EventArgs

        Private Sub New()
            'disallowed
        End Sub

        Sub New(ByVal client As TcpClient, ByVal clientSequenceNumber As Integer)
            Me.ClientSequenceNumber = clientSequenceNumber
            Me.Client = client
        End Sub

        Public ClientSequenceNumber As Integer

        Public Client As TcpClient

    End Class

    Public Class ClientConnectedEventArgs
        Inherits TcpHostEventArgsBase

        Sub New(ByVal client As TcpClient, ByVal clientSequenceNumber As Integer)
            MyBase.New(client, clientSequenceNumber)
        End Sub

        Public BytesRecieved As Long 'sum byte count recieved by client since connection

    End Class

    Public Class BytesReceivedEventArgs
        Inherits TcpHostEventArgsBase

        Sub New(ByVal client As TcpClient, ByVal clientSequenceNumber As Integer)
            MyBase.New(client, clientSequenceNumber)
        End Sub

        ''' <summary>
        ''' A fresh array sized to exactly the bytes of one read.
        ''' </summary>
        Public Bytes() As Byte

    End Class

    Public Class MessagesReceivedEventArgs
        Inherits TcpHostEventArgsBase

        Sub New(ByVal client As TcpClient, ByVal clientSequenceNumber As Integer)
            MyBase.New(client, clientSequenceNumber)
        End Sub

        ''' <summary>
        ''' Complete messages from one read with terminators removed; an empty string stands for an
        ''' empty line.
        ''' </summary>
        Public Messages As List(Of String)

    End Class

#End Region

#Region "Client Connection Handler"

    ''' <summary>
    ''' Loops accepting clients until the token is cancelled. Any accept error, including the one
    ''' raised once the listener is stopped, is swallowed so the loop can re-check the token.
    ''' </summary>
    Private Async Sub AcceptClientsAsync(ByVal listener As TcpListener,
                                         ByVal ct As CancellationToken)
        Dim clientSequence As Long = 0

        Do Until ct.IsCancellationRequested
            Try
                Dim client As TcpClient = Await listener.AcceptTcpClientAsync().ConfigureAwait(False)

                clientSequence += 1
                ' Wraps back to 0 just below Long.MaxValue so the increment cannot overflow a
                ' Long.
                If clientSequence >= 9223372036854775707 Then
                    clientSequence = 0
                End If

                ' Registered before its handler starts, so SendMessageToAll can reach it at once.
                SyncLock _ClientConnections
                    _ClientConnections.Add(client)
                End SyncLock
                HandleClientConnection(client, CInt(clientSequence), ct) 'returns immediately

            Catch ex As Exception

            End Try

        Loop

    End Sub

    ''' <summary>
    ''' Runs one client's session: it raises ClientConnected, optionally sends the welcome, then
    ''' repeatedly races a read against a delay. Each read becomes raw-byte and message events until
    ''' timeout, a zero-byte read, an exception or cancellation. Afterwards the client is disposed,
    ''' removed from the list and ClientDisconnected is raised.
    ''' </summary>
    Private Async Sub HandleClientConnection(ByVal client As TcpClient,
                                             ByVal clientSequenceNumber As Integer,
                                             ByVal ct As CancellationToken)
        Dim bytesRead() As Byte

        Dim eventArgs = New ClientConnectedEventArgs(client, clientSequenceNumber)

        ' Keeps text after the last terminator across reads, so a message split over several
        ' packets is joined before it is reported.
        Dim strMsgAccumulator As String = ""
        Dim previousEndedWithCr As Boolean 'the last read's CR already ended its message

        Dim receiveTimeout As Task 'this is a timeout delay task
        Dim receiveRead As Task(Of Integer) 'this is a read task

        RaiseEvent ClientConnected(Me, eventArgs)

        Using client 'will dispose when readloop ends
            Dim stream As NetworkStream = client.GetStream

            'send welcome message to newly connected client if requested
            If WelcomeMessage > "" Then
                Await SendMessageAsync(stream, WelcomeMessage)
            End If

            Do Until ct.IsCancellationRequested 'client readloop
                ReDim bytesRead(4095)

                ' The delay restarts every pass, so the timeout measures silence since the last
                ' read rather than the whole session length.
                receiveTimeout = Task.Delay(ConnectionTimeout)

                Try
                    receiveRead = Nothing
                    Try
                        ' If starting the read throws, receiveRead stays Nothing; Task.WhenAny
                        ' then throws on the null task and the outer Catch ends the session.
                        receiveRead = stream.ReadAsync(bytesRead, 0, bytesRead.Length, ct)
                    Catch ex As IO.IOException

                    Catch ex As Exception

                    End Try

                    ' Whichever task finishes first decides the outcome; the other task is simply
                    ' left behind.
                    Dim completedTask As Task = Await Task.WhenAny(receiveTimeout, receiveRead).ConfigureAwait(False)

                    If completedTask Is receiveTimeout Then 'check if timeout elapsed
                        If TimeoutMessage > "" Then
                            Await SendMessageAsync(stream, TimeoutMessage)
                        End If

                        Exit Do 'exit client readloop
                    Else 'read operation completed first
                        ' If the read faulted, Result throws an AggregateException, which the
                        ' general Catch turns into the end of the session.
                        Dim icharsread = receiveRead.Result
                        ' A zero-byte read means the peer closed its side of the connection.
                        If icharsread = 0 Then Exit Do 'client is gone so exit read loop

                        ' The running total is kept on the shared args object and reported with
                        ' ClientDisconnected.
                        Interlocked.Add(eventArgs.BytesRecieved, icharsread)

                        If bytesRead.Length > 0 Then
                            Dim chars() As Byte = New Byte(icharsread - 1) {}
                            Array.Copy(bytesRead, chars, icharsread)

                            RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs(client, clientSequenceNumber) With {.Bytes = chars})

                            ' ASCII decoding turns any byte above 127 into '?', so the raw-bytes
                            ' event is the only lossless view of the data.
                            Dim newString As String = Encoding.ASCII.GetString(chars)
                            strMsgAccumulator &= newString

                            'delete backspaced chars from the string
                            Dim idx As Integer = strMsgAccumulator.IndexOf(ControlChars.Back)
                            ' Each backspace deletes itself and the character before it, even text
                            ' left over from an earlier read; a leading backspace is just dropped.
                            ' Example: "ab", backspace, "c" becomes "ac".
                            While idx >= 0
                                If idx > 0 Then
                                    strMsgAccumulator = strMsgAccumulator.Remove(idx - 1, 2)
                                Else
                                    strMsgAccumulator = strMsgAccumulator.Substring(1)
                                End If

                                idx = strMsgAccumulator.IndexOf(ControlChars.Back)
                            End While

                            'replace/normalize line terminators in case CR and LF are recieved separately
                            'e.g. telnet, hyperterm and some other environments do this
                            If Me.InboundMessageTerminator.Equals(vbCrLf) Then
                                ' A CR that ended the last read already closed a message, so an LF
                                ' opening this read is its other half and is dropped. CRLF is
                                ' collapsed first so it isn't doubled. Example: "hi" CR gives
                                ' message "hi"; the next read, LF "yo" LF, gives "yo".
                                If previousEndedWithCr AndAlso strMsgAccumulator.StartsWith(vbLf, StringComparison.Ordinal) Then strMsgAccumulator = strMsgAccumulator.Substring(1)
                                previousEndedWithCr = strMsgAccumulator.EndsWith(vbCr, StringComparison.Ordinal)
                                strMsgAccumulator = strMsgAccumulator.Replace(vbCrLf, vbCr)
                                strMsgAccumulator = strMsgAccumulator.Replace(vbLf, vbCr)
                                strMsgAccumulator = strMsgAccumulator.Replace(vbCr, vbCrLf)
                            End If

                            'parse Messages
                            Dim completeMsgsToSend As New List(Of String) 'holds complete messages to send

                            ' Peels off every complete message in turn, and a terminator at index
                            ' 0 yields an empty message. Example: "a", CRLF, CRLF, "b" yields "a"
                            ' and "", leaving "b" to wait for more data.
                            Dim term As Integer = strMsgAccumulator.IndexOf(Me.InboundMessageTerminator,
                                                                            StringComparison.InvariantCultureIgnoreCase)
                            While term >= 0
                                Dim nextMsg As String = ""
                                If term > 0 Then
                                    nextMsg = strMsgAccumulator.Substring(0, term)
                                End If

                                strMsgAccumulator = strMsgAccumulator.Substring(term + Me.InboundMessageTerminator.Length)

                                completeMsgsToSend.Add(nextMsg)

                                term = strMsgAccumulator.IndexOf(Me.InboundMessageTerminator,
                                                                 StringComparison.InvariantCultureIgnoreCase)
                            End While
                            ' The event is raised only when at least one complete message was
                            ' found.
                            If completeMsgsToSend.Count > 0 Then
                                RaiseEvent MessagesReceived(Me, New MessagesReceivedEventArgs(client, clientSequenceNumber) With {.Messages = completeMsgsToSend})
                            End If
                        End If
                    End If

                Catch ex As IO.IOException
                    Exit Do

                Catch ex As Exception
                    Exit Do

                End Try

            Loop 'client readloop

        End Using

        ' By now the Using block has disposed the client, so a removal here drops a closed
        ' connection.
        Try
            SyncLock _ClientConnections
                _ClientConnections.Remove(client)
            End SyncLock
        Catch ex As Exception

        End Try

        RaiseEvent ClientDisconnected(Me, eventArgs)

    End Sub

#End Region

#Region "Send Message Methods"

    ''' <summary>
    ''' Returns False instead of throwing on any encoding or write failure, so a broken connection
    ''' shows up only in the result.
    ''' </summary>
    Public Async Function SendMessageAsync(ByVal stream As NetworkStream,
                                           ByVal message As String) As Task(Of Boolean)
        Try
            Dim send() As Byte = Encoding.ASCII.GetBytes(message & Me.OutboundMessageTerminator) 'consider optimizing copying of terminator
            Await stream.WriteAsync(send, 0, send.Length).ConfigureAwait(False)

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Async Function SendBytesAsync(ByVal stream As NetworkStream,
                                         ByVal message() As Byte) As Task(Of Boolean)
        ' Nothing or an empty array counts as success with nothing written.
        If message Is Nothing OrElse message.Length = 0 Then Return True
        Try
            Await stream.WriteAsync(message, 0, message.Length).ConfigureAwait(False)
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the list under the lock so no lock is held while awaiting, and the sends work on that
    ''' copy.
    ''' </summary>
    Public Async Function SendMessageToAll(ByVal message As String) As Task(Of Boolean)
        'first create a snapshot collection of current connections
        Dim snapshot As List(Of TcpClient)
        SyncLock _ClientConnections
            snapshot = _ClientConnections.ToList 'copy
        End SyncLock

        Dim completionQueue As New ConcurrentQueue(Of TcpClient)

        ' Only clients whose GetStream throws right away are queued for removal; a write that
        ' fails later just yields False.
        Dim arrResults() As Boolean =
            Await Task.WhenAll(snapshot.ToList.Select(
                Function(c)
                    Try
                        Return SendMessageAsync(c.GetStream, message)

                    Catch ex As Exception
                        completionQueue.Enqueue(c)
                        Return Task.FromResult(Of Boolean)(False)
                    End Try
                End Function))

        Dim disConnected As TcpClient = Nothing
        While completionQueue.TryDequeue(disConnected)
            Try
                SyncLock _ClientConnections
                    _ClientConnections.Remove(disConnected)
                End SyncLock
            Catch ex As Exception

            End Try
        End While

        ' True if at least one client got the message; with no clients the result is False.
        Return arrResults.Any(Function(b) b = True)

    End Function

#End Region

End Class
