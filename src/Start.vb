''' <summary>
''' The start: SetupChat collects the name and colour, ChatClient signs on with them and
''' ChatWindow shows the chat. Usage: RenneNex.exe [server [password]].
''' </summary>
Module Start
    Sub Main(ByVal args As String())
        Dim setup As New SetupChat()
        setup.ShowDialog()
        Dim client As ChatClient
        Try
            client = New ChatClient(setup.username, setup.chatColor, If(args.Length > 0, args(0), "localhost"), If(args.Length > 1, args(1), Nothing))
        Catch ex As TimeoutException
            MessageBox.Show("Could not reach the chat server: " & ex.Message, "RenneNex")
            Exit Sub
        End Try
        Dim window As New ChatWindow(client)
        AddHandler window.Shown, Sub() window.NotifyHeaderSet()
        AddHandler window.FormClosed, Sub() client.Disconnect()
        Application.Run(window)
    End Sub
End Module
