Imports System.Reflection

Public Class ChatWindowTests
    ''' <summary>
    ''' Reads a line's colour by selecting its first character, which moves the box's selection.
    ''' </summary>
    Private Shared Function ColourOfLine(window As ChatWindow, line As Integer) As Integer
        Dim history = window.ChatHistoryTextBox
        history.Select(history.GetFirstCharIndexFromLine(line), 1)
        Return history.SelectionColor.ToArgb()
    End Function

    <Fact>
    Public Sub OpensWithWhoIsOnlineAndReplaysTheHistory()
        Dim cal = Connect("Cal")
        Dim abe = Connect("Abe")
        Try
            Assert.True(WaitFor(Function() HasMessage(cal, "Server", "Abe has signed on")))
            Using window As New ChatWindow(cal)
                window.Show()
                ' The list is expected in name order, not the order the clients connected, and to
                ' include the local user.
                Assert.Equal({"Abe", "Cal"}, window.UsernamesListBox.Items.Cast(Of String)())
                ' Nothing is shown until NotifyHeaderSet replays the history.
                Assert.Equal("", window.ChatHistoryTextBox.Text)
                window.NotifyHeaderSet()
                Assert.Equal("{Server} Abe has signed on", window.ChatHistoryTextBox.Lines(0))
                Assert.Equal(Color.Red.ToArgb(), ColourOfLine(window, 0))
            End Using
        Finally
            cal.Disconnect()
            abe.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub SendsTheBoxOnEnterAndShowsItInTheUsersColour()
        Dim ann = Connect("Ann")
        Try
            Using window As New ChatWindow(ann)
                window.Show()
                window.NotifyHeaderSet()
                Dim box = window.ChatSendTextBox
                ' The key handler is called directly; Enter on the empty box should send and
                ' record nothing.
                window.ChatSendTextBox_HandleKeyDown(box, New KeyEventArgs(Keys.Enter))
                Assert.Empty(ann.messageHistory)
                box.Text = "a/b" & vbCrLf & "c"
                window.ChatSendTextBox_HandleKeyDown(box, New KeyEventArgs(Keys.Enter))
                Assert.Equal("", box.Text)
                ' The shown line keeps the slash single and joins the two lines with " - " after
                ' the "(1)  " prefix.
                Assert.Equal("{Ann} (1)  a/b - c", window.ChatHistoryTextBox.Lines(0))
                Assert.Equal(Color.Blue.ToArgb(), ColourOfLine(window, 0))
                box.Text = "xyz"
                box.SelectionStart = 3
                ' Ctrl+A should select all three characters even with the caret at the end.
                window.ChatSendTextBox_HandleKeyDown(box, New KeyEventArgs(Keys.Control Or Keys.A))
                Assert.Equal(3, box.SelectionLength)
            End Using
        Finally
            ann.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ShowsOthersMessagesButNotTheUsersOwnGameplay()
        Dim ann = Connect("Ann")
        Dim bea = Connect("Bea")
        Try
            Using window As New ChatWindow(ann)
                window.Show()
                window.NotifyHeaderSet()
                ann.SendGameplayMessage("own move")
                bea.SendChatMessage("hi")
                Assert.True(WaitFor(Function() window.ChatHistoryTextBox.Text.Contains("{Bea} (1)  hi")))
                ' Connect gives every client blue, so this checks that Bea's line keeps the
                ' sender's colour rather than the red of server notices.
                Assert.Equal(Color.Blue.ToArgb(), ColourOfLine(window, 1))
                ' Ann's own gameplay message should never appear in Ann's window.
                Assert.DoesNotContain("own move", window.ChatHistoryTextBox.Text)
            End Using
        Finally
            ann.Disconnect()
            bea.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub PutsAMentionOnceBeforeTheText()
        Dim ann = Connect("Ann")
        Try
            Using window As New ChatWindow(ann)
                window.Show()
                window.ChatSendTextBox.Text = "hi"
                window.UsernamesListBox.SelectedItem = "Ann"
                Dim doubleClick = GetType(ChatWindow).GetMethod("UsernamesListBox_MouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' Invoke with Nothing as arguments works only because the handler takes no
                ' parameters; calling it twice checks that the mention is added once.
                doubleClick.Invoke(window, Nothing)
                doubleClick.Invoke(window, Nothing)
                Assert.Equal("@Ann hi", window.ChatSendTextBox.Text)
            End Using
        Finally
            ann.Disconnect()
        End Try
    End Sub
End Class
