' Stand-in for the IrcDotNet library's channels, users and event arguments (see IrcClient.vb),
' with only the members that RenneNex's ChatClient calls.
Public Class IrcChannel
    Friend Sub New(name As String)
        Me.Name = name
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Users As New List(Of IrcChannelUser)

    Public Event MessageReceived As EventHandler(Of IrcMessageEventArgs)
    Public Event UserJoined As EventHandler(Of IrcChannelUserEventArgs)
    Public Event UsersListReceived As EventHandler

    Friend Function AddUser(user As IrcUser) As IrcChannelUser
        Dim channelUser = Users.Find(Function(u) u.User Is user)
        If channelUser Is Nothing Then
            channelUser = New IrcChannelUser With {.User = user}
            Users.Add(channelUser)
        End If
        Return channelUser
    End Function

    Friend Sub RemoveUser(user As IrcUser)
        Users.RemoveAll(Function(u) u.User Is user)
    End Sub

    Friend Sub OnMessageReceived(source As IrcUser, text As String)
        RaiseEvent MessageReceived(Me, New IrcMessageEventArgs With {.Source = source, .Text = text})
    End Sub

    Friend Sub OnUserJoined(channelUser As IrcChannelUser)
        RaiseEvent UserJoined(Me, New IrcChannelUserEventArgs With {.ChannelUser = channelUser})
    End Sub

    Friend Sub OnUsersListReceived()
        RaiseEvent UsersListReceived(Me, EventArgs.Empty)
    End Sub
End Class

Public Class IrcChannelUser
    Public Property User As IrcUser
End Class

Public Class IrcUser
    Friend Sub New(nickName As String)
        Me.NickName = nickName
    End Sub

    Public ReadOnly Property NickName As String

    ''' <summary>The name a message's source goes by: the nick.</summary>
    Public ReadOnly Property Name As String
        Get
            Return NickName
        End Get
    End Property

    Public Event Quit As EventHandler(Of IrcCommentEventArgs)

    Friend Sub OnQuit()
        ' The quit event carries no comment in this stub, unlike IrcDotNet, whose
        ' IrcCommentEventArgs holds the quit message's comment.
        RaiseEvent Quit(Me, New IrcCommentEventArgs())
    End Sub
End Class

Public Class IrcChannelEventArgs
    Inherits EventArgs
    Public Property Channel As IrcChannel
End Class

Public Class IrcChannelUserEventArgs
    Inherits EventArgs
    Public Property ChannelUser As IrcChannelUser
End Class

Public Class IrcMessageEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' In this stub the source can only be a user, while IrcDotNet types it as IIrcMessageSource,
    ''' which can also be a server.
    ''' </summary>
    Public Property Source As IrcUser
    Public Property Text As String
End Class

Public Class IrcCommentEventArgs
    Inherits EventArgs
End Class
