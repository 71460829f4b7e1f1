Imports Seat = DominoEngine.CPlayer.PlayerTypes

''' <summary>
''' Online play through the stand-in server (stubs/DominoServer), run inside the test process on
''' the ServerUrl setting's address. Each test logs in users of its own.
''' </summary>
Public Class OnlineTests

    Private Shared ReadOnly server As Thread = StartServer()

    Private Shared Function StartServer() As Thread
        Dim listening As New Thread(Sub() DominoServer.Main(New String() {})) With {.IsBackground = True}
        listening.Start()
        Return listening
    End Function

    ''' <summary>
    ''' Logs the game in, once the server answers.
    ''' </summary>
    Private Shared Sub Login(ByVal game As CGame, ByVal email As String)
        Dim limit As Date = Date.Now.AddSeconds(10)
        Do
            Try
                Assert.True(game.LoginIntoServer(email, "secret"))
                Exit Sub
            Catch ex As Net.WebException When Date.Now < limit
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Private Shared Function Seats(ByVal game As CGame) As String
        Return String.Join(" ", game.GetUsersOnRoom().Select(Function(u) u.Name & "@" & u.Position))
    End Function

    <Fact>
    Public Sub UsersLogInAndShareARoom()
        Using owner As New CGame(New Form, CGame.GameTypes.RemoteServer), guest As New CGame(New Form, CGame.GameTypes.RemoteClient)
            Login(owner, "owner.rooms@example.com")
            Assert.Equal("owner.rooms", owner.LoggedUser.Name)
            owner.GameState.MaxPoints = 150
            owner.CreateUpdateRemoteGame("Rooms", False)
            Dim room As Integer = owner.ID
            For i As Integer = 1 To 3
                owner.LoginIntoRoom(room)
            Next
            Assert.False(owner.IsRoomReady)

            Login(guest, "guest.rooms@example.com")
            Dim listed As CGame.OnlinePlayRoom = guest.GetAvailableOnLinePlayRooms().Single(Function(r) r.ID = room)
            Assert.Equal("Rooms", listed.Name)
            Assert.Equal(3, listed.NumberOfPLayers)
            Assert.True(Date.Now - listed.DateCreated < TimeSpan.FromMinutes(1))
            guest.UpdateRoomSettingsFromServer(room)
            Assert.Equal(150S, guest.GameState.MaxPoints)
            guest.LoginIntoRoom(room)

            Assert.Equal(room, guest.ID)
            Assert.True(owner.IsRoomReady)
            Assert.True(guest.IsRoomReady)
            Assert.Equal("owner.rooms@0 owner.rooms@1 owner.rooms@2 guest.rooms@3", Seats(owner))
            Assert.Equal(Seats(owner), Seats(guest))
            Assert.Equal(owner.LoggedUser.ID, guest.GetUsersOnRoom(room)(0).ID)

            ' Rules the owner changes reach the guest.
            owner.GameState.TeamMode = False
            owner.GameState.CloseGame = CGameState.CloseGameMode.AllPlayers
            owner.GameState.CapicuaPoints = 30
            owner.CreateUpdateRemoteGame("Rooms", True)
            guest.UpdateRoomSettingsFromServer(room)
            Assert.False(guest.GameState.TeamMode)
            Assert.Equal(CGameState.CloseGameMode.AllPlayers, guest.GameState.CloseGame)
            Assert.Equal(30S, guest.GameState.CapicuaPoints)

            guest.LogoutFromRoom(room)
            Assert.False(owner.IsRoomReady)
            owner.CloseRoom()
            Assert.DoesNotContain(owner.GetAvailableOnLinePlayRooms(), Function(r) r.ID = room)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordAndEmptyEmailAreRefused()
        Using game As New CGame(New Form, CGame.GameTypes.RemoteClient)
            Login(game, "refused@example.com")
            Assert.False(game.LoginIntoServer("refused@example.com", "other"))
            Assert.False(game.LoginIntoServer("", "secret"))
            Assert.Equal("refused", game.LoggedUser.Name)
        End Using
    End Sub

    ''' <summary>
    ''' Makes the players from the room's users, in seat order: the owner's seats are its computers,
    ''' the logged user's other seat is the human, the rest are remote.
    ''' </summary>
    Private Shared Sub MakePlayers(ByVal game As CGame, ByVal ownerID As Integer)
        For Each user In game.GetUsersOnRoom()
            Dim type As Seat = If(user.ID = ownerID, Seat.Computer, If(user.ID = game.LoggedUser.ID, Seat.Human, Seat.Remote))
            game.GameState.CreatePlayer(user.Name & user.Position, type, 3, 0, user.ID = ownerID, user.ID, user.Position)
        Next
    End Sub

    Private Shared Function Hands(ByVal game As CGame) As String
        Return String.Join(" | ", game.GameState.Players.Select(Function(p) String.Join(",", p.Dominos.Select(Function(d) d.ID).OrderBy(Function(id) id))))
    End Function

    <Fact>
    Public Sub TwoMachinesPlayTheSameGame()
        Dim owner As TestTable = TestTable.Open(CGame.GameTypes.RemoteServer, Sub(game) Return)
        Dim client As TestTable = TestTable.Open(CGame.GameTypes.RemoteClient, Sub(game) Return)
        Try
            Login(owner.Game, "owner.play@example.com")
            owner.Game.CreateUpdateRemoteGame("Play", False)
            For i As Integer = 1 To 3
                owner.Game.LoginIntoRoom(owner.Game.ID)
            Next
            Login(client.Game, "client.play@example.com")
            client.Game.LoginIntoRoom(owner.Game.ID)
            Dim ownerID As Integer = owner.Game.LoggedUser.ID
            MakePlayers(owner.Game, ownerID)
            MakePlayers(client.Game, ownerID)

            owner.StartGame()
            client.StartGame(False)
            Dim ownerState As CGameState = owner.Game.GameState, clientState As CGameState = client.Game.GameState
            Assert.True(TestTable.WaitUntil(Function() clientState.Players.All(Function(p) p.Dominos.Count = 7)))
            Assert.Equal(Hands(owner.Game), Hands(client.Game))

            ' The 6-6 waits for a drag on the machine that plays its seat.
            Dim holder As CPlayer = ownerState.Players.Single(Function(p) p.HasDomino(6, 6))
            If holder.ID = ownerID Then
                owner.PlayOpening()
                client.PlayOpening()
            Else
                client.PlayOpening()
                owner.PlayOpening()
            End If

            ' The client's human plays when its turn comes; both tables end up alike.
            Dim human As CPlayer = clientState.Players.Single(Function(p) p.PlayerType = Seat.Human)
            Assert.True(TestTable.WaitUntil(Function()
                                                If clientState.CurrentPlayer Is human AndAlso human.HasTurn AndAlso CBool(TestTable.PrivateField(client.Game, "canStopGameLoop")) Then
                                                    Dim fit As CDomino = human.Dominos.FirstOrDefault(Function(d) d.Value1 = clientState.ValidMoveRight OrElse d.Value2 = clientState.ValidMoveRight)
                                                    If fit IsNot Nothing AndAlso clientState.PlayedDominos.Count = 1 Then client.DragTile(fit, TestTable.Centre(clientState.PlayedDominoRight))
                                                    Return ownerState.PlayedDominos.Count >= 2 AndAlso ownerState.sPlayedDominos() = clientState.sPlayedDominos() AndAlso ownerState.CurrentPlayerIndex = clientState.CurrentPlayerIndex
                                                End If
                                                Return False
                                            End Function, 180))
        Finally
            owner.CloseTable()
            client.CloseTable()
        End Try
    End Sub
End Class
