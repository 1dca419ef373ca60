''' <summary>
''' A setup dialog that lets the user pick a chat color and a username. The color changes at once
''' when the color dialog returns OK. The username is copied from the text box into the public field
''' only when OK is clicked, just before the form closes.
''' </summary>
Public Class SetupChat
    Public chatColor As Color = Color.Red
    Public username As String = "Username"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        UsernameTextBox.Text = username
        SetChatColorButton.BackColor = chatColor
    End Sub

    Private Sub SetChatColorButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetChatColorButton.Click
        Dim myDialog As ColorDialog = New ColorDialog()
        If myDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            chatColor = myDialog.Color
            SetChatColorButton.BackColor = chatColor
        End If
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Hide()
        username = UsernameTextBox.Text
        Me.Close()
    End Sub

End Class
