' Connects this program to a single IRC channel, #FYM, and carries both chat and gameplay messages
' over it. ConnectToServer builds a fresh StandardIrcClient with a nickname made unique by a
' client marker and a time suffix. It then waits in turn for the connection, registration and
' channel join, and only after all three does it attach the drop and error handlers and start a
' one-shot user-list timer. Outgoing text is wrapped with the sender's ARGB colour and an optional
' gameplay tag, and incoming channel messages are unwrapped by the reverse steps. Both paths end
' in RecordMessage, which appends to the history and raises MessageReceived. Presence is kept in
' usersOnline by base name, and a drop or an error reconnects at once, falling back to a timer
' that retries every 5 seconds.
Imports System.Threading
Imports System.Timers
Imports IrcDotNet

Public Class ChatClient
    Private Const MAX_TIME_BETWEEN_PINGS As Integer = 5 * 60 * 1000
    Private Const TIME_BETWEEN_RECONNECT_TRIES As Integer = 5 * 1000 'in milliseconds

    ''' <summary>
    ''' One history entry. username is the base name without the client marker, and message is the
    ''' text as displayed, with the colour and gameplay tags already removed.
    ''' </summary>
    Public Structure ChatMessageInfo
        Dim username As String
        Dim message As String
        Dim messageColor As Color
        Dim isGameplayMessage As Boolean
    End Structure

#Region "Variables"


    Private IRCServer As String
    Private _IRCUsernameBase As String 'base version of username, without unique identifier preventing log-on conflicts
    ''' <summary>
    ''' Nickname actually registered: the base name, the "|FC" marker and the seconds plus
    ''' hundredths of the attempt time. It is regenerated on every connect attempt.
    ''' </summary>
    Private IRCUsernameUnique As String
    Private IRCServerPassword As String
    Private client As StandardIrcClient
    Private chatChannel As IrcChannel
    ''' <summary>
    ''' Counter shown in front of chat messages only. It goes up before each send, so the first
    ''' message reads "(1)  text", and it is not reset when the client reconnects.
    ''' </summary>
    Private messageSendCount As Integer = 0
    ''' <summary>
    ''' Base names of channel users whose nicknames carry the marker, each listed once. Several
    ''' sessions with the same base name share one entry.
    ''' </summary>
    Public usersOnline As New List(Of String)
    Private serverMessageColor As Color = Color.Red
    Private serverMessageUsername As String = "Server"
    ''' <summary>
    ''' Separates the base name from the unique suffix. Nicknames without it are treated as not
    ''' coming from this client and are ignored everywhere.
    ''' </summary>
    Private FYMClientIdentifier As String = "|FC"
    Private _IRCUserColor As Color 'local user's color
    Private _showUserLoggedOn As Boolean = True
    Private _showUserLoggedOff As Boolean = True
    Private _showGameplayMessages As Boolean = True
    Private _messageHistory As New List(Of ChatMessageInfo)
    Private _isConnected As Boolean = False
    ''' <summary>
    ''' Placed in front of the colour tag on gameplay messages so the receiving side can tell them
    ''' apart from chat.
    ''' </summary>
    Private gameplayMessageTag As String = "<gameplayMessage />"

    Private reconnectTimer As System.Timers.Timer

    Public Property showUserLoggedOn As Boolean
        Get
            Return _showUserLoggedOn
        End Get
        Set(value As Boolean)
            _showUserLoggedOn = value
        End Set
    End Property
    Public Property showUserLoggedOff As Boolean
        Get
            Return _showUserLoggedOff
        End Get
        Set(value As Boolean)
            _showUserLoggedOff = value
        End Set
    End Property
    Public Property showGameplayMessages As Boolean
        Get
            Return _showGameplayMessages
        End Get
        Set(value As Boolean)
            _showGameplayMessages = value
        End Set
    End Property

    Public Property IRCUserColor As Color
        Get
            Return _IRCUserColor
        End Get
        Set(value As Color)
            _IRCUserColor = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so callers see entries added later and can change
    ''' the history themselves.
    ''' </summary>
    Public ReadOnly Property messageHistory As List(Of ChatMessageInfo)
        Get
            Return _messageHistory
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    Public ReadOnly Property IRCUsernameBase As String
        Get
            Return _IRCUsernameBase
        End Get
    End Property
#End Region

    Public Sub New(ByVal username As String, ByVal chatColor As Color, ByVal serverURL As String, ByVal serverPassword As String)
        ' A near-black colour is swapped for white. For example, (10,20,15) sums to 45, which is
        ' under 50, so White is used. CInt makes the addition integer arithmetic, so the sum of
        ' three bytes can exceed 255.
        If (CInt(chatColor.R) + chatColor.G + chatColor.B < 50) Then chatColor = Color.White
        _IRCUsernameBase = username
        IRCUserColor = chatColor
        IRCServer = serverURL
        IRCServerPassword = serverPassword
        ' The constructor blocks until the channel is joined. If every attempt fails, it throws
        ' the TimeoutException from ConnectToServer.
        ConnectToServer()
    End Sub

    ''' <summary>
    ''' Makes maxRetries+1 attempts, three by default, with each stage allowed 5 s. Every attempt
    ''' starts over with a new client and a new nickname.
    ''' </summary>
    Private Sub ConnectToServer(Optional ByVal maxRetries As Integer = 2)
        Dim successful As Boolean = False
        Dim i As Integer = 0
        While Not successful And
            i <= maxRetries

            ' A 1 s pause comes between attempts but not before the first one.
            If i > 0 Then Thread.Sleep(1000)

            ' For example, base "Ann" at second 07.42 gives "Ann|FC0742". The suffix lets two
            ' sessions with the same base name log on without a nickname clash.
            IRCUsernameUnique = String.Format("{0}{1}{2}", IRCUsernameBase, FYMClientIdentifier, DateTime.Now.ToString("ssff"))
            ' A client left connected by a timed-out attempt is closed before it is replaced.
            If Not IsNothing(client) AndAlso client.IsConnected Then client.Disconnect()
            client = New StandardIrcClient()
            ' Clearing the flood preventer sends messages without throttling by the library.
            client.FloodPreventer = Nothing
            Dim registrationInfo As New IrcUserRegistrationInfo With {
                    .UserName = IRCUsernameBase,
                    .NickName = IRCUsernameUnique,
                    .Password = IRCServerPassword,
                    .RealName = IRCUsernameBase
                    }

            'initialize unanimous events
            Using registrationFinished As New ManualResetEventSlim(initialState:=False)
                Using connectionEstablished As New ManualResetEventSlim(initialState:=False)
                    'connect to map assignment channel
                    AddHandler client.Connected, Sub() connectionEstablished.Set()
                    AddHandler client.Registered, Sub() registrationFinished.Set()
                    client.Connect(IRCServer, False, registrationInfo)
                    ' A timeout counts as a failed attempt. Continue While leaves both Using
                    ' blocks, which disposes the wait handles, and loops back to build a new
                    ' client.
                    If Not connectionEstablished.Wait(5000) Then
                        Debug.Print("Chat server connection timed out")
                        i += 1
                        Continue While
                    End If
                End Using
                Debug.Print("Connected to chat server")
                ' Registration is awaited after the connection stage, since the Registered event
                ' may arrive some time after Connected.
                If Not registrationFinished.Wait(5000) Then
                    Debug.Print("Chat server registration unsuccessfuul")
                    i += 1
                    Continue While
                End If
                Debug.Print(String.Format("Registered on server as {0}", IRCUsernameUnique))
            End Using
            Using channelChanged As New ManualResetEventSlim(initialState:=False)
                ' The channel handler is attached before the signalling lambda, so it runs first
                ' and chatChannel is already set when the wait below returns.
                AddHandler client.LocalUser.JoinedChannel, AddressOf IrcClient_LocalUser_JoinedChannel
                AddHandler client.LocalUser.LeftChannel, AddressOf IrcClient_LocalUser_LeftChannel
                AddHandler client.LocalUser.JoinedChannel, Sub() channelChanged.Set()
                client.Channels.Join("#FYM") 'Restrict players to the use of only one game message channel
                If Not channelChanged.Wait(5000) Then
                    Debug.Print("Chat server channel change unsuccessful")
                    i += 1
                    Continue While
                End If
            End Using
            successful = True
        End While

        ' All attempts have failed. The reconnect paths catch this exception and hand over to the
        ' retry timer.
        If Not successful Then
            _isConnected = False
            Throw New TimeoutException("Chat server connection failed")
        End If

        _isConnected = True
        ' A successful connect cancels any pending retry.
        StopReconnectTimer()

        ' The drop and error handlers are attached only after a full join, so failures during the
        ' attempts above do not start a second reconnect.
        AddHandler client.Disconnected, AddressOf IrcClient_UnexpectedDisconnect
        AddHandler client.Error, AddressOf PotentialDisconnect_Handler

        ' One-shot timer: RequestUserList first runs 5 s after the join and reschedules itself
        ' while the list is still empty.
        userListTimer = New System.Threading.Timer(AddressOf RequestUserList, Nothing, WAIT_BEFORE_FIRST_LIST, Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' The drop and error handlers are removed before quitting, so a deliberate quit is not
    ''' mistaken for a drop and does not start a reconnect. The method waits up to 2 s for the
    ''' Disconnected event.
    ''' </summary>
    Public Sub Disconnect()
        StopReconnectTimer()
        If Not IsNothing(userListTimer) Then userListTimer.Dispose()
        If Not IsNothing(client) Then
            Using clientLeft As New ManualResetEventSlim(initialState:=False)
                RemoveHandler client.Disconnected, AddressOf IrcClient_UnexpectedDisconnect
                RemoveHandler client.Error, AddressOf PotentialDisconnect_Handler
                AddHandler client.Disconnected, Sub() clientLeft.Set()
                client.Quit(2000)
                If Not clientLeft.Wait(2000) Then
                    'Handle timeout.
                    'Currently don't care b/c game is closing
                    Exit Sub
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the text before the first marker, so "Ann|FC0742" becomes "Ann". A name without the
    ''' marker returns "", and callers take "" to mean ignore this user.
    ''' </summary>
    Public Function ParseUsername(ByVal username As String) As String
        If Not username.Contains(FYMClientIdentifier) Then Return "" 'Not a FYM client or gameplay message -- don't display
        Return username.Split(New String() {FYMClientIdentifier}, StringSplitOptions.None)(0)
    End Function

    Public Sub SendChatMessage(ByVal message As String)
        messageSendCount += 1
        ' Line breaks are flattened so multi-line input goes out as one IRC line. For example, the
        ' third message "hi" CrLf "yo" is sent as "(3)  hi - yo".
        message = message.Replace(vbCrLf, " - ")
        message = String.Format("({0})  {1}", messageSendCount, message)
        SendRawMessage(message, False)
    End Sub

    Public Sub SendGameplayMessage(ByVal message As String)
        SendRawMessage(message, True)
    End Sub

    ''' <summary>
    ''' Drops the message with only a debug print unless a client exists, is connected and
    ''' registered, and has joined #FYM. In that case nothing is recorded either.
    ''' </summary>
    Public Sub SendRawMessage(ByVal messageText As String, isGameplayMessage As Boolean)
        If (IsNothing(client)) Then
            Debug.Print("Cannot send message, no chat client defined")
            Exit Sub
        End If
        If (Not client.IsConnected OrElse
            Not client.IsRegistered) Then
            Debug.Print("Cannot send message, chat client is not connected to server")
            Exit Sub 'Don't log/send if client isn't fully connected
        End If
        If IsNothing(chatChannel) OrElse
            chatChannel.Name.ToLower <> "#fym" Then
            Debug.Print("Not connected to chat channel")
            Exit Sub
        End If

        ' The wire format is an optional gameplay tag, then "<color>", the ARGB integer,
        ' "</color>" and the text with each "/" doubled. For example, ARGB -1 and "a/b" give
        ' "<color>-1</color>a//b", and the receive path halves the slashes again.
        Dim messageToSend As String = String.Format("<color>{0}</color>{1}", IRCUserColor.ToArgb, messageText.Replace("/", "//"))
        If isGameplayMessage Then
            messageToSend = gameplayMessageTag & messageToSend
        End If
        client.LocalUser.SendMessage(chatChannel, messageToSend)
        ' The local copy uses the base name and the unescaped text, which is the same form the
        ' receive path records for other users.
        RecordMessage(IRCUsernameBase, messageText, IRCUserColor, isGameplayMessage)
    End Sub

    Public Sub RecordMessage(ByVal username As String, ByVal message As String, ByVal messageColor As Color, ByVal isGameplayMessage As Boolean)
        ' Gameplay messages are neither stored nor raised while the option is off. The check
        ' happens when a message is recorded, so turning the option on later does not restore
        ' skipped messages.
        If isGameplayMessage And Not _showGameplayMessages Then Exit Sub

        Dim messageInfo As New ChatMessageInfo
        With messageInfo
            .username = username
            .message = message
            .messageColor = messageColor
            .isGameplayMessage = isGameplayMessage
        End With
        _messageHistory.Add(messageInfo)
        RaiseEvent MessageReceived(Me, messageInfo)
    End Sub

    ''' <summary>
    ''' Returns the newest n entries, oldest first. An n of zero or less, including the default,
    ''' returns everything, and an n above the count is capped. With 10 entries and n=3, indices 7
    ''' to 9 come back. An empty history gives an empty list because the loop from 0 to -1 does not
    ''' run.
    ''' </summary>
    Public Function GetLatestMessages(Optional ByVal numMessagesToGet As Integer = -1) As List(Of ChatMessageInfo)
        Dim messageCount = messageHistory.Count
        If numMessagesToGet > 0 Then
            numMessagesToGet = Math.Min(numMessagesToGet, messageCount)
        Else
            numMessagesToGet = messageCount
        End If
        Dim startIndex = messageCount - numMessagesToGet
        Dim endIndex = messageCount - 1

        Dim returnList As New List(Of ChatMessageInfo)
        For i = startIndex To endIndex
            returnList.Add(messageHistory.Item(i))
        Next

        Return returnList
    End Function

#Region "(SERVER) Event handlers"
    Public Sub IrcClient_Connected(ByVal sender As Object, ByVal e As EventArgs)
    End Sub
#End Region
#Region "(CHANNEL) Event handlers"
    Public Sub IrcClient_LocalUser_JoinedChannel(ByVal sender As Object, ByVal e As IrcChannelEventArgs)
        ' chatChannel is set for any channel joined, but message and user handlers are attached
        ' only for #FYM. The senders check the channel name again before using it.
        chatChannel = e.Channel
        If chatChannel.Name.ToLower = "#fym" Then '#FYM is only valid channel
            AddHandler e.Channel.MessageReceived, AddressOf IrcClient_Channel_MessageReceived
            AddHandler e.Channel.UserJoined, AddressOf IrcClient_Channel_UserJoined
            AddHandler e.Channel.UsersListReceived, AddressOf IrcClient_Channel_UserListReceived
        End If
    End Sub

    Public Sub IrcClient_LocalUser_LeftChannel(ByVal sender As Object, ByVal e As IrcChannelEventArgs)
        ' Clearing the channel makes sending, user-list polling and the drop handlers all treat
        ' the client as not joined.
        chatChannel = Nothing
        RemoveHandler e.Channel.MessageReceived, AddressOf IrcClient_Channel_MessageReceived
        RemoveHandler e.Channel.UserJoined, AddressOf IrcClient_Channel_UserJoined
        RemoveHandler e.Channel.UsersListReceived, AddressOf IrcClient_Channel_UserListReceived
        Debug.Print(String.Format("Left the channel {0}", e.Channel.Name))
    End Sub

    Public Sub IrcClient_Channel_MessageReceived(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
        Debug.Print("Message received")
        Dim channel = CType(sender, IrcChannel) 'to pull names from the channel
        If channel.Name.ToLower <> "#fym" Then
            Debug.Print("Wrong channel: " & channel.Name.ToLower)
            Exit Sub
        End If

        ' Messages from nicknames without the marker are ignored.
        Dim username As String = ParseUsername(e.Source.Name)
        If username = "" Then 'Not a FYM client
            Debug.Print("Non-client username: " & e.Source.Name)
            Exit Sub
        End If

        Dim messageText = e.Text
        ' The tag is searched for anywhere in the text, and everything up to and including it is
        ' discarded.
        Dim gameplayMessageIndex = messageText.IndexOf(gameplayMessageTag)
        Dim isGameplayMessage As Boolean = False
        If gameplayMessageIndex <> -1 Then 'is gameplay message
            isGameplayMessage = True
            'NOTE: Just strip out the tag because that's easier and I'm lazy
            messageText = messageText.Substring(gameplayMessageIndex + gameplayMessageTag.Length)
        End If

        Dim colorStartIndex = messageText.IndexOf("<color>")
        Dim colorEndIndex = messageText.IndexOf("</color>")
        If (colorStartIndex = -1 Or
            colorEndIndex = -1) Then
            Debug.Print("Message has no color data: " & messageText)
            Exit Sub
        End If
        colorStartIndex = colorStartIndex + "<color>".Length
        Dim colorEndTagEndIndex = colorEndIndex + "</color>".Length
        ' Colour data out of order or not a number is treated as missing.
        Dim colorValue As Integer
        ' Take "<color>-65536</color>hi" as an example. The colour starts at index 7 and the
        ' closing tag at index 13, so "-65536" is parsed and passed to Color.FromArgb. The
        ' remaining text is "hi", with any "//" collapsed back to "/".
        If colorEndIndex < colorStartIndex OrElse
            Not Integer.TryParse(messageText.Substring(colorStartIndex, colorEndIndex - colorStartIndex), colorValue) Then
            Debug.Print("Message has no color data: " & messageText)
            Exit Sub
        End If
        Dim userColor = Color.FromArgb(colorValue)
        messageText = messageText.Substring(colorEndTagEndIndex).Replace("//", "/")

        RecordMessage(username, messageText, userColor, isGameplayMessage)
    End Sub

    Public Sub IrcClient_Channel_UserJoined(ByVal sender As Object, ByVal e As IrcChannelUserEventArgs)
        Dim channel As IrcChannel = CType(sender, IrcChannel)
        Debug.Print("User joined channel " & channel.Name & ": " & e.ChannelUser.User.NickName)
        If channel.Name.ToLower <> "#fym" Then
            Debug.Print("Wrong channel: " & channel.Name.ToLower)
            Exit Sub
        End If

        Dim parsedUsername = ParseUsername(e.ChannelUser.User.NickName)
        If parsedUsername = "" Then
            Debug.Print("Non-client username: " & e.ChannelUser.User.NickName)
            Exit Sub
        End If

        ' Removing the handler before adding it keeps exactly one Quit subscription per user, even
        ' when the list refresh has already hooked that user.
        RemoveHandler e.ChannelUser.User.Quit, AddressOf IrcClient_User_UserLeft
        AddHandler e.ChannelUser.User.Quit, AddressOf IrcClient_User_UserLeft

        ' Only the first nickname for a base name raises UserLoggedOn and the sign-on notice.
        ' Later sessions under the same name are silent.
        If Not usersOnline.Contains(parsedUsername) Then
            usersOnline.Add(parsedUsername)
            RaiseEvent UserLoggedOn(Me, parsedUsername) 'announce that a user logged on
            If _showUserLoggedOn Then RecordMessage(serverMessageUsername, parsedUsername & " has signed on", serverMessageColor, False)
        End If
    End Sub

    Public Sub IrcClient_User_UserLeft(ByVal sender As Object, ByVal e As IrcCommentEventArgs)
        Dim user As IrcUser = CType(sender, IrcUser)
        HandleUserExit(user.NickName)
    End Sub

    ''' <summary>
    ''' Removes the base name only when no channel nickname still starts with the base name plus the
    ''' marker, so a second open session keeps the user online.
    ''' </summary>
    Public Sub HandleUserExit(ByVal fullUsername As String)
        Dim parsedUsername = ParseUsername(fullUsername)
        If parsedUsername = "" Then
            Debug.Print("Non-client username: " & fullUsername)
            Exit Sub
        End If

        If Not usersOnline.Contains(parsedUsername) Then Exit Sub

        Dim userCount As Integer = 0
        For Each channelUser In chatChannel.Users
            If channelUser.User.NickName.StartsWith(parsedUsername & FYMClientIdentifier) Then userCount += 1
        Next

        If userCount = 0 Then
            usersOnline.Remove(parsedUsername)
            RaiseEvent UserLoggedOff(Me, parsedUsername)
            If _showUserLoggedOff Then RecordMessage(serverMessageUsername, parsedUsername & " has signed off", serverMessageColor, False)
        End If
    End Sub


    Public Sub IrcClient_Channel_UserListReceived(ByVal sender As Object, ByVal e As EventArgs)
        Dim channel As IrcChannel = CType(sender, IrcChannel)
        Debug.Print("Received user list for channel " & channel.Name)
        If (channel.Name.ToLower <> "#fym") Then
            Debug.Print("Wrong channel: " & channel.Name.ToLower)
            Exit Sub
        End If

        UpdateChannelList(channel)
    End Sub

    ''' <summary>
    ''' Rebuilds usersOnline from scratch and raises one UserListUpdated, not a UserLoggedOn for
    ''' each user. Quit handlers are hooked in the same remove-then-add way as on join.
    ''' </summary>
    Public Sub UpdateChannelList(ByVal channel As IrcChannel)
        usersOnline.Clear()
        For Each channelUser In channel.Users
            Dim parsedUsername = ParseUsername(channelUser.User.NickName)
            If parsedUsername = "" Then
                Debug.Print("Non-client username: " & channelUser.User.NickName)
                Continue For
            End If
            RemoveHandler channelUser.User.Quit, AddressOf IrcClient_User_UserLeft
            AddHandler channelUser.User.Quit, AddressOf IrcClient_User_UserLeft
            If Not usersOnline.Contains(parsedUsername) Then
                usersOnline.Add(parsedUsername)
            End If
        Next

        RaiseEvent UserListUpdated(Me, Nothing)
    End Sub

    Private userListTimer As System.Threading.Timer

    'It is not certain exactly when usersOnline is populated.
    'Ideally, you would combine this into GameManager.activeChat
    'somehow, where all you have to do is call usersOnline and know it is populated
    'In any case, here I am requesting the list every five seconds, until the list
    'has been populated once.  People will still be added one by one as the come online
    'but if the ChatClient is initialized long before the UI is loaded, there might
    'be a delay before the initial users are displayed
    Private Const WAIT_BEFORE_FIRST_LIST As Integer = 5000
    ''' <summary>
    ''' Timer callback. It polls every 5 s until the list has at least one name and then disposes
    ''' the timer. A failed refresh is swallowed so the next tick can try again.
    ''' </summary>
    Public Sub RequestUserList(ByVal state As Object)
        If Not _isConnected OrElse
            IsNothing(chatChannel) Then
            Exit Sub
        End If

        Try
            UpdateChannelList(chatChannel)
        Catch ex As Exception
            'Don't worry: it'll catch on next time tries
        End Try

        If usersOnline.Count = 0 Then
            userListTimer.Change(WAIT_BEFORE_FIRST_LIST, Timeout.Infinite)
        Else
            userListTimer.Dispose()
        End If

    End Sub
#End Region

    Public Sub IrcClient_UnexpectedDisconnect(ByVal sender As Object, ByVal e As EventArgs)
        ' Drops are ignored while the startup connect is still running. _isConnected is cleared
        ' before reconnecting, so a second drop or error event during the reconnect returns early
        ' here.
        If Not _isConnected Or _
            IsNothing(chatChannel) Then 'If channel is nothing -- still waiting for startup connect 
            Exit Sub
        End If
        _isConnected = False
        Try
            ConnectToServer()
        Catch ex As TimeoutException
            StartReconnectTimer()
            RaiseEvent UnableToReconnect(Me, Nothing)
        End Try
    End Sub

#Region "Handling reconnection"

    Public Sub StartReconnectTimer()
        ' The timer fires once; each failed attempt starts it again, so attempts never overlap and
        ' one follows 5 s after the last until StopReconnectTimer runs after a successful connect.
        reconnectTimer = New System.Timers.Timer(TIME_BETWEEN_RECONNECT_TRIES) With {.AutoReset = False}
        AddHandler reconnectTimer.Elapsed, AddressOf ReconnectTimer_Elapsed
        reconnectTimer.Start()
    End Sub
    ''' <summary>
    ''' Stops the timer and unhooks its handler. The timer object itself is kept, and
    ''' StartReconnectTimer replaces it.
    ''' </summary>
    Public Sub StopReconnectTimer()
        If IsNothing(reconnectTimer) Then Exit Sub
        reconnectTimer.Stop()
        RemoveHandler reconnectTimer.Elapsed, AddressOf ReconnectTimer_Elapsed
    End Sub

    ''' <summary>
    ''' Makes a single attempt (maxRetries 0) per tick. On failure it restarts the one-shot timer,
    ''' giving another try 5 s later.
    ''' </summary>
    Public Sub ReconnectTimer_Elapsed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ConnectToServer(0)
        Catch ex As TimeoutException
            'Keep trying to reconnect
            reconnectTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' An error event is treated as a possible drop. The flag is cleared, the client is
    ''' disconnected with any exception ignored, and then the same reconnect path as an unexpected
    ''' disconnect is followed.
    ''' </summary>
    Public Sub PotentialDisconnect_Handler(ByVal sender As Object, ByVal e As EventArgs)
        If Not _isConnected Or
            IsNothing(chatChannel) Then
            Exit Sub
        End If

        'Disconnect client if possible; exceptions are thrown if the client is already in a disconnected state.  
        'However, the exceptions DO throw precautions for if the client isn't prevented from reconnecting
        'Just ignore the exceptions while clearing the client object
        _isConnected = False
        Try
            client.Disconnect()
        Catch ex As Exception
            'Don't do anything. Just continue to reconnection process
        End Try

        'Try to reconnect
        Try
            ConnectToServer()
        Catch ex As TimeoutException
            StartReconnectTimer()
            RaiseEvent UnableToReconnect(Me, Nothing)
        End Try
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' MessageReceived is raised for the local user's own sent messages and for sign-on and
    ''' sign-off notices from the user "Server", as well as for channel messages.
    ''' </summary>
    Delegate Sub MessageReceivedEventHandler(ByVal sender As Object, ByVal messageInfo As ChatMessageInfo)
    Event MessageReceived As MessageReceivedEventHandler

    Delegate Sub UserLoggedOnEventHandler(ByVal sender As Object, ByVal username As String)
    Event UserLoggedOn As UserLoggedOnEventHandler

    Delegate Sub UserLoggedOffEventHandler(ByVal sender As Object, ByVal username As String)
    Event UserLoggedOff As UserLoggedOffEventHandler

    Delegate Sub UserListUpdatedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Event UserListUpdated As UserListUpdatedEventHandler

    Delegate Sub UnableToReconnectEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Event UnableToReconnect As UnableToReconnectEventHandler

#End Region

End Class
