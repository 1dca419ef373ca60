''' <summary>
''' Drives the program's real entry point and its setup dialog, which block the test thread in
''' ShowDialog and Application.Run, from a timer that acts on whatever forms are open. The first
''' test types a name, waits until the chat window lists two users, has a second client send a
''' message, and closes the window once it shows; it then checks the list, the shown text and the
''' sign-off that closing causes. The second test answers the colour dialog by setting DialogResult
''' on every form other than the setup form.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartSignsOnWithTheSetupAndSignsOffWhenTheWindowCloses()
        Dim watcher = Connect("Obs")
        Dim listed As String() = Nothing
        Dim shown As String = Nothing
        Dim deadline = DateTime.Now.AddSeconds(20)
        ' A WinForms timer, whose Tick runs on this thread inside the modal and Application.Run
        ' loops, acts on the forms while Main blocks.
        Dim driver As New Timer With {.Interval = 100}
        AddHandler driver.Tick, Sub()
                                    ' A copy of OpenForms is walked because closing a form changes
                                    ' it.
                                    For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                                        Dim setup = TryCast(form, SetupChat)
                                        If setup IsNot Nothing AndAlso setup.Visible Then
                                            setup.UsernameTextBox.Text = "Zed"
                                            setup.OKButton.PerformClick()
                                        End If
                                        Dim window = TryCast(form, ChatWindow)
                                        If window Is Nothing Then Continue For
                                        If listed Is Nothing AndAlso window.UsernamesListBox.Items.Count = 2 Then
                                            listed = window.UsernamesListBox.Items.Cast(Of String)().ToArray()
                                            watcher.SendChatMessage("hello")
                                        End If
                                        ' The window is closed after 20 s regardless, so Main
                                        ' returns and the asserts fail instead of hanging.
                                        If window.ChatHistoryTextBox.Text.Contains("hello") OrElse DateTime.Now > deadline Then
                                            shown = window.ChatHistoryTextBox.Text
                                            window.Close()
                                        End If
                                    Next
                                End Sub
        driver.Start()
        Try
            Start.Main({})
        Finally
            driver.Stop()
        End Try
        ' The sign-off notice shows that closing the window disconnected Zed.
        Assert.True(WaitFor(Function() HasMessage(watcher, "Server", "Zed has signed off")))
        watcher.Disconnect()
        Assert.Equal({"Obs", "Zed"}, listed)
        Assert.Contains("{Obs} (1)  hello", shown)
    End Sub

    <Fact>
    Public Sub ColourDialogCancelKeepsTheColourAndOkTakesTheNewOne()
        Using setup As New SetupChat()
            setup.Show()
            Dim answer = DialogResult.Cancel
            Dim driver As New Timer With {.Interval = 100}
            AddHandler driver.Tick, Sub()
                                        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                                            ' answer is read at each tick, so changing it between
                                            ' clicks changes how the colour dialog closes.
                                            If form IsNot setup Then form.DialogResult = answer
                                        Next
                                    End Sub
            driver.Start()
            setup.SetChatColorButton.PerformClick()
            ' Red is expected as the colour before any dialog is accepted.
            Assert.Equal(Color.Red, setup.chatColor)
            answer = DialogResult.OK
            setup.SetChatColorButton.PerformClick()
            driver.Stop()
            Assert.NotEqual(Color.Red, setup.chatColor)
            Assert.Equal(setup.chatColor, setup.SetChatColorButton.BackColor)
        End Using
    End Sub
End Class
