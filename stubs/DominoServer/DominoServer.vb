' A stand-in for the game server of DominoEngine's online play, not the real server: it keeps
' users, rooms with four seats, the hands of each round and the turns in memory, and answers the
' engine's plain HTTP GET requests with short plain-text replies. An empty reply means no, or
' nothing yet. It listens on the URL given as its argument, by default the ServerUrl setting.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Text

Public Module DominoServer

    Private Class User
        Public ID As Integer
        Public Name As String
        Public Password As String
    End Class

    Private Class Room
        Public Name As String
        Public Rules As String
        Public Created As Date
        Public Seats(3) As User
    End Class

    Private ReadOnly users As New Dictionary(Of String, User)
    Private ReadOnly rooms As New Dictionary(Of Integer, Room)
    ''' <summary>
    ''' Hands by room and round, and turns by room, round, tiles on the table before the turn, and seat.
    ''' </summary>
    Private ReadOnly plays As New Dictionary(Of String, String)
    Private lastRoomID As Integer

    Public Sub Main(ByVal args() As String)
        Dim listener As New HttpListener

        listener.Prefixes.Add(If(args.Length > 0, args(0), My.Settings.ServerUrl))
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim text As String = ""
            Try
                text = Answer(context.Request.Url.AbsolutePath.Trim("/"c), context.Request.QueryString)
            Catch ex As Exception
                ' A request about a room or user that does not exist gets an empty reply.
            End Try
            Dim reply() As Byte = Encoding.UTF8.GetBytes(text)
            context.Response.ContentType = "text/plain; charset=utf-8"
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal command As String, ByVal request As NameValueCollection) As String
        Dim room As Room = Nothing
        Dim user As User = Nothing

        If request("room") IsNot Nothing Then rooms.TryGetValue(CInt(request("room")), room)
        If request("user") IsNot Nothing Then user = users.Values.First(Function(u) u.ID = CInt(request("user")))

        Select Case command
            Case "login"
                ' An email's first login registers its password.
                Dim email As String = request("email"), password As String = request("password")
                If String.IsNullOrEmpty(email) OrElse String.IsNullOrEmpty(password) Then Return ""
                If Not users.ContainsKey(email) Then users(email) = New User With {.ID = users.Count + 1, .Name = email.Split("@"c)(0), .Password = password}
                user = users(email)
                If user.Password <> password Then Return ""
                Return user.ID & vbTab & user.Name
            Case "createroom"
                lastRoomID += 1
                rooms(lastRoomID) = New Room With {.Name = request("name"), .Rules = request("rules"), .Created = Date.Now}
                Return lastRoomID.ToString
            Case "updateroom"
                room.Name = request("name")
                room.Rules = request("rules")
            Case "rules"
                Return room.Rules
            Case "rooms"
                Return String.Join(vbLf, rooms.Select(Function(r) String.Join(vbTab, r.Key, r.Value.Name, r.Value.Created.Ticks, r.Value.Seats.Count(Function(s) s IsNot Nothing))))
            Case "seat"
                ' Seat -1 is the first free one. A user may hold several seats.
                Dim position As Integer = CInt(request("position"))
                If position = -1 Then position = Array.IndexOf(room.Seats, Nothing)
                If position < 0 OrElse room.Seats(position) IsNot Nothing Then Return ""
                room.Seats(position) = user
                Return position.ToString
            Case "leave"
                For i As Integer = 0 To 3
                    If room.Seats(i) Is user Then room.Seats(i) = Nothing
                Next
            Case "users"
                Return String.Join(vbLf, Enumerable.Range(0, 4).Where(Function(i) room.Seats(i) IsNot Nothing).Select(Function(i) String.Join(vbTab, room.Seats(i).ID, room.Seats(i).Name, i)))
            Case "closeroom"
                rooms.Remove(CInt(request("room")))
            Case "sethands", "setturn"
                plays(PlayKey(command, request)) = request("play")
            Case "gethands", "getturn"
                Dim play As String = Nothing
                If plays.TryGetValue(PlayKey(command, request), play) Then Return play
        End Select
        Return ""
    End Function

    Private Function PlayKey(ByVal command As String, ByVal request As NameValueCollection) As String
        Return String.Join("/", command.Substring(3), request("room"), request("round"), request("count"), request("seat"))
    End Function
End Module
