' A Windows Forms chat window that binds to a ChatClient, shows its incoming messages in a
' colored, scroll-aware history box and keeps a sorted list of online users. AttachToClient
' subscribes to the client's four events, and DetachFromClient removes them, also when the form is
' disposed. Client events may arrive on other threads, so history and user-list updates re-enter
' themselves through Invoke on the UI thread. Messages are dropped until NotifyHeaderSet runs; it
' then replays the client's stored messages. Enter in the input box sends the text through the
' client.
Imports System.Runtime.InteropServices
Public Class ChatWindow
    Public Sub New(ByVal client As ChatClient)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.AttachToClient(client)

    End Sub

    Public Delegate Sub UpdateUserListDelegate(ByVal client As ChatClient)
    Private client As ChatClient
    ''' <summary>
    ''' Gate for AddMessageToHistory: while False every message is discarded, so NotifyHeaderSet
    ''' must run before anything appears.
    ''' </summary>
    Private isHeaderSet = False
    <StructLayout(LayoutKind.Sequential)> Private Structure SCROLLINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public min As Integer
        Public max As Integer
        Public nPage As Integer
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure

    <DllImport("user32")> Private Shared Function GetScrollInfo(ByVal hwnd As IntPtr, ByVal nBar As Integer, ByRef scrollInfo As SCROLLINFO) As Integer
    End Function
    <DllImport("user32")> Private Shared Function LockWindowUpdate(ByVal handle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Shared by all instances and overwritten on each Get_ScrollInfo call, so IsAtBottom reads it
    ''' right after filling it.
    ''' </summary>
    Private Shared scrollInf As New SCROLLINFO
    Public Sub AttachToClient(ByVal client As ChatClient)
        ' Detaching first keeps a second attach from leaving old handlers on the previous client
        ' or doubling them on the same one.
        If Not IsNothing(Me.client) Then
            Me.DetachFromClient()
        End If
        Me.client = client
        AddHandler Me.client.MessageReceived, New ChatClient.MessageReceivedEventHandler(AddressOf HandleMessageReceived)
        AddHandler Me.client.UserLoggedOn, New ChatClient.UserLoggedOnEventHandler(AddressOf HandleUserLoggedOn)
        AddHandler Me.client.UserLoggedOff, New ChatClient.UserLoggedOffEventHandler(AddressOf HandleUserLoggedOff)
        AddHandler Me.client.UserListUpdated, New ChatClient.UserListUpdatedEventHandler(AddressOf HandleUserListUpdated)
        ' Fills the list at once, without waiting for the first user event.
        UpdateUserList(Me.client)
    End Sub

    Public Sub DetachFromClient()
        If Not IsNothing(client) Then
            ' RemoveHandler matches on target and method, so a newly built delegate removes the
            ' one added in AttachToClient.
            RemoveHandler client.MessageReceived, New ChatClient.MessageReceivedEventHandler(AddressOf HandleMessageReceived)
            RemoveHandler client.UserLoggedOn, New ChatClient.UserLoggedOnEventHandler(AddressOf HandleUserLoggedOn)
            RemoveHandler client.UserLoggedOff, New ChatClient.UserLoggedOffEventHandler(AddressOf HandleUserLoggedOff)

            RemoveHandler client.UserListUpdated, New ChatClient.UserListUpdatedEventHandler(AddressOf HandleUserListUpdated)
        End If
        client = Nothing
    End Sub

    Protected Sub HandleDispose(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        DetachFromClient()
    End Sub
    Public Sub SendMessage(ByVal message As String)
        client.SendChatMessage(message)
    End Sub

    Private Sub Chatwindow_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ChatSendTextBox.Select()
    End Sub
    Public Sub ChatSendTextBox_HandleKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ChatSendTextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter on empty text sends nothing, but the key is still suppressed below.
            If (ChatSendTextBox.Text <> "") Then
                SendMessage(ChatSendTextBox.Text)
                ChatSendTextBox.Text = ""
            End If
            'Suppress keypress so that the "Ding" dissapears when pressing enter.
            e.SuppressKeyPress = True
        ElseIf e.Control And e.KeyCode = Keys.A Then
            ' Ctrl+A support.
            ChatSendTextBox.SelectAll()
            e.SuppressKeyPress = True
        End If
    End Sub

    Public Sub HandleMessageReceived(ByVal sender As Object, ByVal messageInfo As ChatClient.ChatMessageInfo)
        'Don't repeat what we print when we send it to the client.
        If messageInfo.isGameplayMessage AndAlso messageInfo.username = client.IRCUsernameBase Then Exit Sub
        AddMessageToHistory(messageInfo)
    End Sub

    Public Delegate Sub AddMessageToHistoryDelegate(ByVal messageInfo As ChatClient.ChatMessageInfo)

    Public Sub AddMessageToHistory(ByVal messageInfo As ChatClient.ChatMessageInfo)
        ' Runs before the thread check, so early messages are dropped on any thread.
        If Not isHeaderSet Then Exit Sub
        If (ChatHistoryTextBox.InvokeRequired) Then
            Dim _d As New AddMessageToHistoryDelegate(AddressOf AddMessageToHistory)
            ' Re-enters this method on the UI thread with the same message.
            Me.Invoke(_d, New Object() {messageInfo})
        Else
            Dim txt = String.Format("{{{0}}} {1}", messageInfo.username, messageInfo.message)
            Me.AddRawTextToHistory(txt, messageInfo.messageColor)
        End If
    End Sub

    Public Sub AddRawTextToHistory(ByVal messageText As String, ByVal messageColor As Color)
        messageText = messageText + vbCrLf

        Dim atBottom = IsAtBottom(ChatHistoryTextBox)
        Dim prevSelectionStart = ChatHistoryTextBox.SelectionStart
        Dim prevSelectionLength = ChatHistoryTextBox.SelectionLength
        ' A user who has text selected is treated as not at the bottom, so the append restores the
        ' selection instead of jumping away from it.
        If atBottom AndAlso prevSelectionLength > 0 Then atBottom = False
        ' Character index shown at the top-left of the box, used later to scroll back to the same
        ' view.
        Dim newtopLine = ChatHistoryTextBox.GetCharIndexFromPosition(New Point(0, 0))
        ' Stops repainting while the selection is moved around to color the text and restore the
        ' view, so the box does not flicker.
        If Not atBottom Then LockWindowUpdate(ChatHistoryTextBox.Handle)
        Dim previousTextLength = ChatHistoryTextBox.TextLength
        Dim addedTextLength = messageText.Length
        ChatHistoryTextBox.AppendText(messageText)
        ' Selecting exactly the appended range colors only the new line; for example with 50
        ' existing characters and "hi" plus CRLF, characters 50 to 53 get messageColor.
        ChatHistoryTextBox.SelectionStart = previousTextLength
        ChatHistoryTextBox.SelectionLength = addedTextLength
        ChatHistoryTextBox.SelectionColor = messageColor
        If atBottom Then
            ChatHistoryTextBox.SelectionStart = ChatHistoryTextBox.Text.Length + 1
            ChatHistoryTextBox.SelectionLength = 0
            ChatHistoryTextBox.ScrollToCaret()
        Else
            ' Scrolling the caret to the old top index brings the earlier view back before
            ' repainting resumes and the user's selection is restored.
            ChatHistoryTextBox.SelectionStart = newtopLine
            ChatHistoryTextBox.ScrollToCaret()
            LockWindowUpdate(IntPtr.Zero)
            ChatHistoryTextBox.SelectionStart = prevSelectionStart

            ChatHistoryTextBox.SelectionLength = prevSelectionLength
        End If

    End Sub
    Public Sub NotifyHeaderSet()
        isHeaderSet = True
        If Not IsNothing(client) Then

            ' Replays stored messages that were dropped while isHeaderSet was False.
            For Each message In client.GetLatestMessages(-1)
                Me.AddMessageToHistory(message)
            Next
        End If
    End Sub
    Public Sub HandleUserLoggedOn(ByVal sender As Object, ByVal username As String)
        UpdateUserList(sender)
    End Sub

    Public Sub HandleUserLoggedOff(ByVal sender As Object, ByVal username As String)
        UpdateUserList(sender)
    End Sub

    Public Sub HandleUserListUpdated(ByVal sender As Object, ByVal e As EventArgs)
        UpdateUserList(sender)
    End Sub

    Public Sub UpdateUserList(ByVal client As ChatClient)
        If Me.UsernamesListBox.InvokeRequired Then
            Dim d As New UpdateUserListDelegate(AddressOf UpdateUserList)
            Me.Invoke(d, New Object() {client})
        Else
            ' Copies usersOnline before sorting, so the client's own collection keeps its order.
            Dim sortedUserList = New List(Of String)(client.usersOnline)
            sortedUserList.Sort()
            ' The list is rebuilt in full on every user event, not patched.
            UsernamesListBox.Items.Clear()
            UsernamesListBox.Items.AddRange(sortedUserList.ToArray())
        End If
    End Sub

    Private Shared Sub Get_ScrollInfo(ByVal control As Control)
        scrollInf = New SCROLLINFO()
        scrollInf.cbSize = Marshal.SizeOf(scrollInf)
        scrollInf.fMask = &H13
        GetScrollInfo(control.Handle, 1, scrollInf)
    End Sub

    Public Shared Function IsAtBottom(ByVal control As Control) As Boolean
        Get_ScrollInfo(control)
        ' Counts as bottom when the visible page ends within 20 units of the range maximum; for
        ' example max 1000, page 200, track position 785 gives 1005, so True.
        Return scrollInf.max <= scrollInf.nTrackPos + scrollInf.nPage + 20
    End Function

    Private Sub Link_Clicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles ChatHistoryTextBox.LinkClicked
        Dim linkUri As Uri = Nothing
        ' Only absolute URIs with an http or https scheme are opened; all other link text is
        ' ignored.
        If Not Uri.TryCreate(e.LinkText, UriKind.Absolute, linkUri) Then Exit Sub
        If linkUri.Scheme <> Uri.UriSchemeHttp AndAlso linkUri.Scheme <> Uri.UriSchemeHttps Then Exit Sub
        Try
            ' Any failure to start the handler is swallowed, so a bad link never raises an error
            ' in the UI.
            System.Diagnostics.Process.Start(linkUri.AbsoluteUri)
        Catch
        End Try
    End Sub

    Private Sub UsernamesListBox_MouseDoubleClick() Handles UsernamesListBox.MouseDoubleClick
        If Not IsNothing(UsernamesListBox.SelectedItem) Then
            Dim selectedUsername = "@" + UsernamesListBox.SelectedItem.ToString
            ' The mention is added at the front only once, however often the name is
            ' double-clicked.
            If Not ChatSendTextBox.Text.Contains(selectedUsername) Then
                ChatSendTextBox.Text = selectedUsername + " " + ChatSendTextBox.Text
            End If
            ChatSendTextBox.Select()
            ' Puts the caret after the existing text so typing continues at the end.
            ChatSendTextBox.SelectionStart = ChatSendTextBox.Text.Length()
        End If
    End Sub

End Class
