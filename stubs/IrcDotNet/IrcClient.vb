' Stand-in for the IrcDotNet library, which no registry here serves: a small IRC client that
' speaks real IRC over TCP (port 6667), with only the members that RenneNex's ChatClient calls.
' Events are raised on the background thread that reads from the server.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class IrcClient
    Private Const Port As Integer = 6667
    Private tcp As TcpClient
    Private writer As StreamWriter
    Private reader As Thread
    Private closing As Boolean
    Private ended As Integer
    Private nickName As String
    Private ReadOnly joined As New Dictionary(Of String, IrcChannel)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly users As New Dictionary(Of String, IrcUser)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        LocalUser = New IrcLocalUser(Me)
        Channels = New IrcChannelCollection(Me)
    End Sub

    ''' <summary>
    ''' Stored but never read here, so nothing is throttled; the library's flood preventer delays
    ''' outgoing messages.
    ''' </summary>
    Public Property FloodPreventer As Object
    Public ReadOnly Property LocalUser As IrcLocalUser
    Public ReadOnly Property Channels As IrcChannelCollection
    Public ReadOnly Property IsConnected As Boolean
    Public ReadOnly Property IsRegistered As Boolean

    Public Event Connected As EventHandler
    Public Event Registered As EventHandler
    Public Event [Error] As EventHandler
    Public Event Disconnected As EventHandler

    ''' <summary>Returns at once; connecting, signing on and reading go on in the background.</summary>
    Public Sub Connect(hostName As String, useSsl As Boolean, registrationInfo As IrcUserRegistrationInfo)
        nickName = registrationInfo.NickName
        ' useSsl is ignored here and plain TCP on port 6667 is always used, whereas the library
        ' opens an SSL connection when asked.
        reader = New Thread(Sub() Run(hostName, registrationInfo)) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub Run(hostName As String, info As IrcUserRegistrationInfo)
        Dim stream As NetworkStream
        Try
            tcp = New TcpClient()
            tcp.Connect(hostName, Port)
            stream = tcp.GetStream()
        Catch ex As SocketException
            ' A failed connect raises no event in this stub, while the library raises
            ' ConnectFailed.
            Exit Sub ' never connected: the caller's waits run out
        End Try
        writer = New StreamWriter(stream, New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
        _IsConnected = True
        RaiseEvent Connected(Me, EventArgs.Empty)
        If Not String.IsNullOrEmpty(info.Password) Then SendLine("PASS " & info.Password)
        SendLine("NICK " & info.NickName)
        SendLine("USER " & info.UserName & " 0 * :" & info.RealName)
        Try
            Dim lines As New StreamReader(stream, New UTF8Encoding(False))
            Dim line = lines.ReadLine()
            While line IsNot Nothing
                ' A failure while handling one line is reported, and reading goes on.
                Try
                    HandleLine(line)
                Catch ex As Exception
                    ' Error here carries no exception, unlike the library, whose Error event
                    ' passes it in IrcErrorEventArgs.
                    RaiseEvent [Error](Me, EventArgs.Empty)
                End Try
                line = lines.ReadLine()
            End While
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            If Not closing Then RaiseEvent [Error](Me, EventArgs.Empty)
        End Try
        EndConnection()
    End Sub

    Private Sub HandleLine(line As String)
        Dim source As String = ""
        If line.StartsWith(":") Then
            Dim space = line.IndexOf(" "c)
            source = line.Substring(1, space - 1).Split("!"c)(0)
            line = line.Substring(space + 1)
        End If
        Dim trailingStart = line.IndexOf(" :")
        Dim args As New List(Of String)(If(trailingStart < 0, line, line.Substring(0, trailingStart)).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
        If trailingStart >= 0 Then args.Add(line.Substring(trailingStart + 2))

        Dim channel As IrcChannel = Nothing
        Select Case args(0).ToUpperInvariant()
            Case "PING"
                SendLine("PONG :" & args(1))
            Case "001"
                _IsRegistered = True
                RaiseEvent Registered(Me, EventArgs.Empty)
            Case "JOIN"
                If String.Equals(source, nickName, StringComparison.OrdinalIgnoreCase) Then
                    channel = New IrcChannel(args(1))
                    joined(channel.Name) = channel
                    LocalUser.OnJoinedChannel(channel)
                ElseIf joined.TryGetValue(args(1), channel) Then
                    channel.OnUserJoined(channel.AddUser(GetUser(source)))
                End If
            Case "353" ' names reply: me, channel type, channel, names with mode prefixes
                If joined.TryGetValue(args(3), channel) Then
                    For Each name In args(4).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        channel.AddUser(GetUser(name.TrimStart("~&@%+".ToCharArray())))
                    Next
                End If
            Case "366" ' end of names
                If joined.TryGetValue(args(2), channel) Then channel.OnUsersListReceived()
            Case "PRIVMSG"
                ' A PRIVMSG to anything but a joined channel, such as a private message to this
                ' nick, is dropped here, whereas the library raises it on the local user.
                If joined.TryGetValue(args(1), channel) Then channel.OnMessageReceived(GetUser(source), args(2))
            Case "PART"
                LeaveChannel(args(1), source)
            Case "KICK"
                LeaveChannel(args(1), args(2))
            Case "QUIT"
                Dim user As IrcUser = Nothing
                If Not users.TryGetValue(source, user) Then Exit Sub
                users.Remove(source)
                For Each joinedChannel In joined.Values
                    joinedChannel.RemoveUser(user)
                Next
                user.OnQuit()
        End Select
    End Sub

    Private Function GetUser(nick As String) As IrcUser
        Dim user As IrcUser = Nothing
        If Not users.TryGetValue(nick, user) Then
            user = New IrcUser(nick)
            users(nick) = user
        End If
        Return user
    End Function

    Private Sub LeaveChannel(channelName As String, nick As String)
        Dim channel As IrcChannel = Nothing
        If Not joined.TryGetValue(channelName, channel) Then Exit Sub
        If String.Equals(nick, nickName, StringComparison.OrdinalIgnoreCase) Then
            joined.Remove(channelName)
            LocalUser.OnLeftChannel(channel)
        Else
            channel.RemoveUser(GetUser(nick))
        End If
    End Sub

    Friend Sub SendLine(line As String)
        SyncLock Me
            If IsConnected Then writer.WriteLine(line)
        End SyncLock
    End Sub

    ''' <summary>Closes the connection; Disconnected is raised once, by whichever end comes first.</summary>
    Private Sub EndConnection()
        If Interlocked.Exchange(ended, 1) = 1 Then Exit Sub
        _IsConnected = False
        _IsRegistered = False
        If tcp IsNot Nothing Then tcp.Close()
        RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    Public Sub Disconnect()
        closing = True
        EndConnection()
    End Sub

    ''' <summary>Sends QUIT, waits up to timeout ms for the server to close, then closes.</summary>
    Public Sub Quit(timeout As Integer)
        SendLine("QUIT")
        If reader IsNot Nothing Then reader.Join(timeout)
        Disconnect()
    End Sub
End Class

Public Class StandardIrcClient
    Inherits IrcClient
End Class

Public Class IrcUserRegistrationInfo
    Public Property UserName As String
    Public Property NickName As String
    Public Property Password As String
    Public Property RealName As String
End Class

Public Class IrcLocalUser
    Private ReadOnly client As IrcClient

    Friend Sub New(client As IrcClient)
        Me.client = client
    End Sub

    Public Event JoinedChannel As EventHandler(Of IrcChannelEventArgs)
    Public Event LeftChannel As EventHandler(Of IrcChannelEventArgs)

    Public Sub SendMessage(channel As IrcChannel, text As String)
        client.SendLine("PRIVMSG " & channel.Name & " :" & text)
    End Sub

    Friend Sub OnJoinedChannel(channel As IrcChannel)
        RaiseEvent JoinedChannel(Me, New IrcChannelEventArgs With {.Channel = channel})
    End Sub

    Friend Sub OnLeftChannel(channel As IrcChannel)
        RaiseEvent LeftChannel(Me, New IrcChannelEventArgs With {.Channel = channel})
    End Sub
End Class

Public Class IrcChannelCollection
    Private ReadOnly client As IrcClient

    Friend Sub New(client As IrcClient)
        Me.client = client
    End Sub

    Public Sub Join(channelName As String)
        client.SendLine("JOIN " & channelName)
    End Sub
End Class
