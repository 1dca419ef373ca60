Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Helpers
    ''' <summary>Waits up to the given seconds for the condition, keeping this thread's windows running.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        ' The condition is checked before the deadline, so one that is already true gives True
        ' even with zero seconds.
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Return False
            ' DoEvents runs pending window messages, so forms and WinForms timers on this thread
            ' keep working while the test waits; the sleep polls every 20 ms.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return True
    End Function

    Public Function Connect(name As String, Optional server As String = "localhost") As ChatClient
        ' Every test client is blue with no password, so the colour checks in the tests rest on
        ' Color.Blue.
        Return New ChatClient(name, Color.Blue, server, Nothing)
    End Function

    Public Function HasMessage(client As ChatClient, username As String, message As String) As Boolean
        ' A copy is searched because the history can grow from the IRC reader thread while the
        ' test looks.
        Return client.messageHistory.ToArray().Any(Function(m) m.username = username AndAlso m.message = message)
    End Function
End Module

''' <summary>A bare IRC connection to the local ngircd that joins #FYM, to send or watch the wire.</summary>
Public Class RawIrc
    Implements IDisposable
    ''' <summary>
    ''' Field initializers connect before the constructor body runs, so the reader there can use the
    ''' stream.
    ''' </summary>
    Private ReadOnly tcp As New TcpClient("localhost", 6667)
    Private ReadOnly writer As New StreamWriter(tcp.GetStream()) With {.NewLine = vbCrLf, .AutoFlush = True}
    Private ReadOnly lines As New List(Of String)
    Private ReadOnly reading As Task

    Public Sub New(nick As String)
        Dim reader As New StreamReader(tcp.GetStream())
        reading = Task.Run(Sub()
                               Try
                                   Dim line = reader.ReadLine()
                                   While line IsNot Nothing
                                       ' Answers the server's pings itself so the server keeps
                                       ' this connection during long tests.
                                       If line.StartsWith("PING") Then Send("PONG" & line.Substring(4))
                                       SyncLock lines
                                           ' Lines are kept for the life of the connection and
                                           ' never cleared, so WaitForLine also finds a line that
                                           ' arrived before it was called.
                                           lines.Add(line)
                                       End SyncLock
                                       line = reader.ReadLine()
                                   End While
                               Catch ex As Exception
                               End Try
                           End Sub)
        Send("NICK " & nick)
        Send("USER raw 0 * :raw")
        Send("JOIN #FYM")
        ' 366 ends the names list after a join, so the constructor returns only once #FYM is
        ' joined.
        WaitForLine(Function(l) l.Contains(" 366 "))
    End Sub

    Public Sub Send(line As String)
        writer.WriteLine(line)
    End Sub

    Public Function WaitForLine(match As Func(Of String, Boolean)) As String
        Dim found As String = Nothing
        ' Fails the test if no line matches within WaitFor's default ten seconds.
        Assert.True(WaitFor(Function()
                                SyncLock lines
                                    found = lines.FirstOrDefault(match)
                                End SyncLock
                                Return found IsNot Nothing
                            End Function), "no such line from the server")
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Send("QUIT")
        ' Waits up to 5 s for the server to close after QUIT so the reading task ends before the
        ' socket is closed.
        reading.Wait(5000)
        tcp.Close()
    End Sub
End Class

''' <summary>A relay from 127.0.0.2:6667 to the local ngircd, which a test cuts to drop the clients on it.</summary>
Public Class Relay
    Implements IDisposable
    Private listener As TcpListener
    Private ReadOnly connections As New List(Of TcpClient)

    Public Sub Open()
        listener = New TcpListener(IPAddress.Parse("127.0.0.2"), 6667)
        ' ReuseAddress lets Open bind the same address again after Cut stopped the listener.
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        ' Each loop keeps its own listener, so once Cut stops it AcceptTcpClient throws and that
        ' loop ends, even after Open has made a new one.
        Dim current = listener
        Task.Run(Sub()
                     Try
                         While True
                             Dim inner = current.AcceptTcpClient()
                             ' Each accepted client gets its own connection to the real server,
                             ' piped both ways.
                             Dim outer = New TcpClient("localhost", 6667)
                             SyncLock connections
                                 connections.AddRange({inner, outer})
                             End SyncLock
                             Pipe(inner, outer)
                             Pipe(outer, inner)
                         End While
                     Catch ex As Exception
                     End Try
                 End Sub)
    End Sub

    Private Shared Sub Pipe(source As TcpClient, target As TcpClient)
        Task.Run(Sub()
                     Try
                         source.GetStream().CopyTo(target.GetStream())
                     Catch ex As Exception
                     End Try
                     ' When either direction ends, both sockets close, so the other pipe stops as
                     ' well.
                     source.Close()
                     target.Close()
                 End Sub)
    End Sub

    Public Sub Cut()
        listener.Stop()
        SyncLock connections
            ' Closing every socket drops the clients mid-session, and with the listener stopped
            ' their reconnects are refused until Open runs again.
            connections.ForEach(Sub(c) c.Close())
            connections.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cut()
    End Sub
End Class
