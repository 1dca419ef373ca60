Imports System.Reflection

Public Class ChatClientTests
    <Fact>
    Public Sub SignsOnAsAMarkedNickAndJoinsTheChannel()
        Using raw As New RawIrc("Watch1")
            Dim ann = Connect("Ann")
            Try
                Assert.True(ann.IsConnected)
                ' Expects the nick to be the given name followed by |FC and four digits, and the
                ' join to go to #FYM, as seen from a second connection.
                Assert.Matches("^:Ann\|FC\d{4}!\S+ JOIN :#FYM$", raw.WaitForLine(Function(l) l.StartsWith(":Ann")))
            Finally
                ann.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TurnsOnlyColoursDarkerThanFiftyWhite()
        ' The two colours differ only in blue, 19 against 20, which is the boundary the test pins:
        ' the first should come back white and the second unchanged. Both connect to localhost, so
        ' a server must be listening there even for this check.
        Dim dark = New ChatClient("Dan", Color.FromArgb(10, 20, 19), "localhost", Nothing)
        Dim dim50 = New ChatClient("Dim", Color.FromArgb(10, 20, 20), "localhost", Nothing)
        dark.Disconnect()
        dim50.Disconnect()
        Assert.Equal(Color.White, dark.IRCUserColor)
        Assert.Equal(Color.FromArgb(10, 20, 20), dim50.IRCUserColor)
    End Sub

    <Fact>
    Public Sub GivesTimeoutWhenTheServerCannotBeReached()
        ' The .invalid domain never resolves, so the stub's connect fails without an event and the
        ' client's wait for sign-on runs out as a TimeoutException.
        Assert.Throws(Of TimeoutException)(Function() New ChatClient("Ann", Color.Blue, "unreachable.invalid", Nothing))
    End Sub

    <Fact>
    Public Sub SendsColourAndGameplayTagsWithSlashesDoubled()
        Using raw As New RawIrc("Watch2")
            Dim ann = Connect("Ann")
            ' The expected lines show the CRLF sent as " - " and each slash doubled; -16776961 is
            ' the ARGB of Color.Blue, which Connect gives every client.
            ann.SendChatMessage("a/b" & vbCrLf & "c")
            ann.SendGameplayMessage("move/1")
            ann.Disconnect()
            raw.WaitForLine(Function(l) l.EndsWith(" PRIVMSG #FYM :<color>-16776961</color>(1)  a//b - c"))
            ' A gameplay message puts the extra tag ahead of the colour and lacks the "(1)  "
            ' prefix that chat messages get.
            raw.WaitForLine(Function(l) l.EndsWith(" PRIVMSG #FYM :<gameplayMessage /><color>-16776961</color>move//1"))
        End Using
    End Sub

    <Fact>
    Public Sub ReceivesGameClientMessagesInTheirColourOnly()
        Dim ann = Connect("Ann")
        ' The private IrcClient is read by reflection so the end can show that no malformed
        ' message made the client sign on afresh.
        Dim clientField = GetType(ChatClient).GetField("client", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim signedOn = clientField.GetValue(ann)
        Try
            Using raw As New RawIrc("Plain")
                ' Sent before the rename, from a nick without the |FC mark, so it should be
                ' ignored despite its valid colour.
                raw.Send("PRIVMSG #FYM :<color>-16711936</color>from a plain nick")
                raw.Send("NICK Raw|FC0001")
                ' These three have no colour tag, a colour that is not a number, and the tags in
                ' the wrong order; none should reach the history.
                raw.Send("PRIVMSG #FYM :no colour")
                raw.Send("PRIVMSG #FYM :<color>blue</color>not a number")
                raw.Send("PRIVMSG #FYM :</color>-1<color>out of order")
                raw.Send("PRIVMSG #FYM :<color>-16711936</color>a//b")
                ' Only this one should be recorded, under the name without its |FC0001 mark and
                ' with the doubled slash undone.
                Assert.True(WaitFor(Function() HasMessage(ann, "Raw", "a/b")))
            End Using
            Assert.Same(signedOn, clientField.GetValue(ann))
            ' Server lines such as sign-on notices are left out, so only chat from Raw is counted.
            Dim received = ann.messageHistory.Where(Function(m) m.username <> "Server").ToList()
            Assert.Equal(1, received.Count)
            Assert.Equal(-16711936, received(0).messageColor.ToArgb())
            Assert.False(received(0).isGameplayMessage)
        Finally
            ann.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub MarksGameplayMessagesAndDropsThemWhenHidden()
        Dim ann = Connect("Ann")
        Dim bea = Connect("Bea")
        Try
            ann.SendGameplayMessage("move/1")
            ' Gameplay text arrives unchanged and flagged.
            Assert.True(WaitFor(Function() HasMessage(bea, "Ann", "move/1")))
            Assert.True(bea.messageHistory.Last().isGameplayMessage)
            bea.showGameplayMessages = False
            ann.SendGameplayMessage("move/2")
            ann.SendChatMessage("after")
            ' "after" is sent after move/2 on the same connection, so once it is in the history
            ' move/2 has been handled too, and its absence shows it was dropped.
            Assert.True(WaitFor(Function() HasMessage(bea, "Ann", "(1)  after")))
            Assert.False(HasMessage(bea, "Ann", "move/2"))
        Finally
            ann.Disconnect()
            bea.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub SignsANameOffOnlyWhenItsLastNickLeaves()
        Dim ann = Connect("Ann")
        Dim bea1 = Connect("Bea")
        Assert.True(WaitFor(Function() HasMessage(ann, "Server", "Bea has signed on")))
        ' A second client under the same name needs a nick of its own, so Bea should stay online
        ' while either is connected.
        Dim bea2 = Connect("Bea")
        bea1.Disconnect()
        ann.showUserLoggedOn = False
        Dim cal = Connect("Cal")
        ' Cal joins after bea1 quit, so seeing Cal listed means bea1's quit was handled before Bea
        ' is checked.
        Assert.True(WaitFor(Function() ann.usersOnline.Contains("Cal")))
        Assert.Contains("Bea", ann.usersOnline)
        bea2.Disconnect()
        Assert.True(WaitFor(Function() HasMessage(ann, "Server", "Bea has signed off")))
        ann.showUserLoggedOff = False
        cal.Disconnect()
        Assert.True(WaitFor(Function() Not ann.usersOnline.Contains("Cal")))
        ann.Disconnect()
        ' With the show flags off, Cal leaves no notice, and bea1 leaving adds none since bea2
        ' still held the name, so exactly two notices remain, all red.
        Assert.Equal({"Bea has signed on", "Bea has signed off"}, ann.messageHistory.Select(Function(m) m.message))
        Assert.True(ann.messageHistory.All(Function(m) m.messageColor = Color.Red))
    End Sub

    <Fact>
    Public Sub FillsTheListFromTheNamesReplyAndTheTimer()
        Dim ann = Connect("Ann")
        Dim bea = Connect("Bea")
        Try
            Assert.True(WaitFor(Function() bea.usersOnline.Contains("Ann") AndAlso bea.usersOnline.Contains("Bea")))
            ' Clearing the list checks that it is refilled with no new join, by the timer the test
            ' is named for.
            bea.usersOnline.Clear()
            Assert.True(WaitFor(Function() bea.usersOnline.Count = 2))
        Finally
            ann.Disconnect()
            bea.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ReturnsTheLatestMessagesWithinBounds()
        Dim ann = Connect("Ann")
        ' Disconnecting first keeps server notices out, so the history holds just the three
        ' recorded messages.
        ann.Disconnect()
        For Each message In {"one", "two", "three"}
            ann.RecordMessage("Ann", message, Color.Blue, False)
        Next
        Assert.Equal({"two", "three"}, ann.GetLatestMessages(2).Select(Function(m) m.message))
        ' Zero, a negative count and a count above the history size all give the whole history.
        Assert.Equal(3, ann.GetLatestMessages(0).Count)
        Assert.Equal(3, ann.GetLatestMessages(-1).Count)
        Assert.Equal(3, ann.GetLatestMessages(10).Count)
    End Sub

    <Fact>
    Public Sub ReconnectsAndRejoinsAfterAClientError()
        ' The raw nick carries the |FC mark so its "fail" message passes the game-client filter
        ' and reaches the throwing handler.
        Using raw As New RawIrc("Raw|FC0002")
            Dim ann = Connect("Ann")
            ' The exception escapes into the stub's line handling, which turns it into an Error
            ' event.
            AddHandler ann.MessageReceived, Sub(sender, m) If m.message = "fail" Then Throw New InvalidOperationException()
            Try
                Dim firstJoin = raw.WaitForLine(Function(l) l.StartsWith(":Ann|FC") AndAlso l.Contains(" JOIN "))
                raw.Send("PRIVMSG #FYM :<color>-1</color>fail")
                raw.WaitForLine(Function(l) l.StartsWith(":Ann|FC") AndAlso l.Contains(" QUIT "))
                ' A JOIN line that differs from the first shows the client signed on and joined
                ' again after quitting.
                raw.WaitForLine(Function(l) l.StartsWith(":Ann|FC") AndAlso l.Contains(" JOIN ") AndAlso l <> firstJoin)
                Assert.True(WaitFor(Function() ann.IsConnected))
                ann.SendChatMessage("back")
                raw.WaitForLine(Function(l) l.EndsWith("(1)  back"))
            Finally
                ann.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectsOnATimerAfterTheServerIsLost()
        Using relay As New Relay()
            relay.Open()
            Dim ann = Connect("Ann", "127.0.0.2")
            Dim quitter = Connect("Quitter", "127.0.0.2")
            Dim unable = False, quitterUnable = False
            AddHandler ann.UnableToReconnect, Sub() unable = True
            AddHandler quitter.UnableToReconnect, Sub() quitterUnable = True
            Try
                relay.Cut()
                ' Allows up to 25 seconds for both clients to give up reconnecting while the relay
                ' is closed.
                Assert.True(WaitFor(Function() unable AndAlso quitterUnable, 25))
                Assert.False(ann.IsConnected)
                quitter.Disconnect()
                relay.Open()
                Assert.True(WaitFor(Function() ann.IsConnected, 10))
                ' quitter was disconnected by hand, so it must stay offline for 3 seconds even
                ' though the server is reachable again.
                Assert.False(WaitFor(Function() quitter.IsConnected, 3))
                Using raw As New RawIrc("Watch3")
                    ann.SendChatMessage("back")
                    raw.WaitForLine(Function(l) l.EndsWith("(1)  back"))
                End Using
            Finally
                ann.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SendsNothingOnceKickedFromTheChannel()
        Using raw As New RawIrc("Op")
            Dim ann = Connect("Ann")
            Try
                ' The nick is cut from the JOIN prefix, between ":" and "!", so the kick names the
                ' exact nick.
                Dim nick = raw.WaitForLine(Function(l) l.StartsWith(":Ann|FC") AndAlso l.Contains(" JOIN ")).Substring(1).Split("!"c)(0)
                raw.Send("KICK #FYM " & nick)
                Dim channel = GetType(ChatClient).GetField("chatChannel", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' chatChannel becoming Nothing shows the client handled leaving the channel;
                ' sending afterwards should record nothing.
                Assert.True(WaitFor(Function() channel.GetValue(ann) Is Nothing))
                ann.SendChatMessage("after the kick")
                Assert.Empty(ann.messageHistory)
            Finally
                ann.Disconnect()
            End Try
        End Using
    End Sub
End Class
