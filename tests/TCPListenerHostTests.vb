Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TCPListenerHostTests

    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused loopback port; the probe reads that port
    ''' and stops at once so the host can bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Sends each write with a pause between them and returns the messages raised until the last one expected arrives.</summary>
    Private Shared Function Receive(terminator As String, expectedCount As Integer, ParamArray writes As String()) As List(Of String)
        Dim host As New TCPListenerHost(FreePort()) With {.InboundMessageTerminator = terminator, .ListenIPAddress = IPAddress.Loopback}
        Dim received As New BlockingCollection(Of String)
        ' One event may carry several messages, so each is queued separately into a thread-safe
        ' collection that the test thread can wait on.
        AddHandler host.MessagesReceived, Sub(sender, e) e.Messages.ForEach(AddressOf received.Add)
        Assert.True(host.Startup())
        Try
            Using client As New TcpClient()
                client.Connect(IPAddress.Loopback, host.ListenPort)
                Dim stream = client.GetStream()
                For Each chunk In writes
                    Dim bytes = Encoding.ASCII.GetBytes(chunk)
                    stream.Write(bytes, 0, bytes.Length)
                    stream.Flush()
                    ' The pause gives each write time to arrive on its own, so chunks such as
                    ' "UNM" and "UTE" reach the host apart rather than merged into one read.
                    Thread.Sleep(100)
                Next
                Dim messages As New List(Of String)
                Dim message As String = Nothing
                ' The loop stops once expectedCount messages have come or none arrives within 5
                ' seconds, so a lost message makes the assertion fail on a shorter list instead of
                ' hanging the test.
                While messages.Count < expectedCount AndAlso received.TryTake(message, 5000)
                    messages.Add(message)
                End While
                Return messages
            End Using
        Finally
            ' Shutdown runs even when connecting or writing throws, so the listening port is
            ' released for the other tests.
            host.Shutdown()
        End Try
    End Function

    <Fact>
    Public Sub SeveralCommandsInOneWriteArriveAsSeparateMessages()
        ' With only LF as the terminator, the CR of the CRLF stays in the first message, giving
        ' "START" plus CR, then "MUTE" and "stop" with their case kept.
        Assert.Equal({"START" & vbCr, "MUTE", "stop"}, Receive(vbLf, 3, "START" & vbCrLf & "MUTE" & vbLf & "stop" & vbLf))
    End Sub

    <Fact>
    Public Sub CommandSplitOverTwoWritesArrivesWhole()
        Assert.Equal({"UNMUTE"}, Receive(vbLf, 1, "UNM", "UTE" & vbLf))
    End Sub

    <Fact>
    Public Sub BackspaceRemovesThePreviousCharacter()
        ' The backspace deletes the Z just before it, so "EXZ", backspace, "IT" yields "EXIT".
        Assert.Equal({"EXIT"}, Receive(vbLf, 1, "EXZ" & ControlChars.Back & "IT" & vbLf))
    End Sub

    <Fact>
    Public Sub CarriageReturnAndLineFeedInSeparateWritesEndOneMessage()
        ' The two-character terminator is matched across writes: "MUTE" plus CR, then LF, ends
        ' MUTE, and the same split ends STOP.
        Assert.Equal({"MUTE", "STOP"}, Receive(vbCrLf, 2, "MUTE" & vbCr, vbLf & "STOP" & vbCr, vbLf))
    End Sub

    <Fact>
    Public Sub StartupFailsWhenThePortIsTaken()
        Dim taken As New TcpListener(IPAddress.Loopback, 0)
        taken.Start()
        Try
            ' The port is already bound by taken, so Startup must report failure by returning
            ' False and leave Status at Stopped.
            Dim host As New TCPListenerHost(CType(taken.LocalEndpoint, IPEndPoint).Port) With {.ListenIPAddress = IPAddress.Loopback}
            Assert.False(host.Startup())
            Assert.Equal(TCPListenerHost.StatusEnum.Stopped, host.Status)
        Finally
            taken.Stop()
        End Try
    End Sub

End Class
