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

    ''' <summary>
    ''' Opens a table for the owner and one for the client, seats the owner's three computers and
    ''' the client's human in a new room, makes both machines' players, starts the owner's game,
    ''' then the client's, waits for the hands and plays on them.
    ''' </summary>
    Private Shared Sub PlayInRoom(ByVal name As String, ByVal play As Action(Of TestTable, TestTable))
        Dim owner As TestTable = TestTable.Open(CGame.GameTypes.RemoteServer, Sub(game) Return)
        Dim client As TestTable = TestTable.Open(CGame.GameTypes.RemoteClient, Sub(game) Return)
        Try
            StartRoom(name, owner, client)
            play(owner, client)
        Finally
            owner.CloseTable()
            client.CloseTable()
        End Try
    End Sub

    Private Shared Sub StartRoom(ByVal name As String, ByVal owner As TestTable, ByVal client As TestTable)
        Login(owner.Game, "owner." & name.ToLower() & "@example.com")
        owner.Game.CreateUpdateRemoteGame(name, False)
        For i As Integer = 1 To 3
            owner.Game.LoginIntoRoom(owner.Game.ID)
        Next
        Login(client.Game, "client." & name.ToLower() & "@example.com")
        client.Game.UpdateRoomSettingsFromServer(owner.Game.ID)
        client.Game.LoginIntoRoom(owner.Game.ID)
        MakePlayers(owner.Game, owner.Game.LoggedUser.ID)
        MakePlayers(client.Game, owner.Game.LoggedUser.ID)

        owner.StartGame()
        client.StartGame(False)
        Assert.True(TestTable.WaitUntil(Function() client.Game.GameState.Players.All(Function(p) p.Dominos.Count = 7)))
        Assert.Equal(Hands(owner.Game), Hands(client.Game))
    End Sub

    ''' <summary>
    ''' True while both machines show the same chain and the same seat in turn.
    ''' </summary>
    Private Shared Function Alike(ByVal owner As TestTable, ByVal client As TestTable) As Boolean
        Dim ownerState As CGameState = owner.Game.GameState, clientState As CGameState = client.Game.GameState
        Return ownerState.sPlayedDominos() = clientState.sPlayedDominos() AndAlso ownerState.CurrentPlayerIndex = clientState.CurrentPlayerIndex
    End Function

    ''' <summary>
    ''' Has the owner's computer or the client's human open the first round, waits for the human's
    ''' turn with a tile that fits and the client's loop to wait for its drag, and returns that tile.
    ''' </summary>
    Private Shared Function WaitForHumanFit(ByVal client As TestTable) As CDomino
        Dim gs As CGameState = client.Game.GameState
        Dim human As CPlayer = gs.Players.Single(Function(p) p.PlayerType = Seat.Human)
        ' The owner's computer plays its 6-6 by itself; the client's human drags its own.
        If human.HasDomino(6, 6) Then client.PlayOpening()
        Dim fit As CDomino = Nothing
        ' The human may still have the turn of its last play until the loop moves on, so the turn
        ' is checked again once the loop waits.
        Assert.True(TestTable.WaitUntil(Function()
                                            If gs.CurrentPlayer IsNot human OrElse Not client.WaitParked() OrElse gs.CurrentPlayer IsNot human OrElse Not human.HasTurn OrElse gs.PlayedDominos.Count = 0 Then Return False
                                            fit = human.Dominos.FirstOrDefault(Function(d) TestTable.Fits(d, gs))
                                            Return fit IsNot Nothing
                                        End Function, 180))
        Return fit
    End Function

    <Fact>
    Public Sub TwoMachinesPlayTheSameGame()
        PlayInRoom("Play", Sub(owner, client)
            Dim ownerState As CGameState = owner.Game.GameState

            ' Whoever opens, both machines reach the same chain by themselves; then the client's
            ' human plays when its turn comes, and both tables end up alike.
            Dim fit As CDomino = WaitForHumanFit(client)
            Assert.True(ownerState.PlayedDominos.Any(Function(kv) kv.Key.Is(6, 6)))
            client.PlayOnItsEnd(fit)
            Assert.True(TestTable.WaitUntil(Function() ownerState.PlayedDominos.Any(Function(kv) kv.Key.ID = fit.ID) AndAlso Alike(owner, client), 60))
        End Sub)
    End Sub

    <Fact>
    Public Sub AnotherMachinesSeatOpensALaterRound()
        PlayInRoom("Rounds", Sub(owner, client)
            Dim ownerState As CGameState = owner.Game.GameState, clientState As CGameState = client.Game.GameState

            ' On its turn the client's human keeps, on both machines, only a tile that fits, and
            ' wins the round with it. The winner opens the next round.
            Dim last As CDomino = WaitForHumanFit(client)
            Dim human As CPlayer = clientState.CurrentPlayer, nextRound As Integer = clientState.Round + 1
            For Each gs In {ownerState, clientState}
                For Each d In gs.Players(human.Index).Dominos.Where(Function(t) t.ID <> last.ID).ToList()
                    gs.Players(human.Index).PlayDomino(d)
                Next
            Next
            client.PlayOnItsEnd(last)

            Assert.True(TestTable.WaitUntil(Function() clientState.Round = nextRound AndAlso human.Dominos.Count = 7 AndAlso human.HasTurn AndAlso clientState.PlayedDominos.Count = 0, 60))
            Assert.True(client.WaitParked())
            Dim opener As CDomino = human.Dominos(0)
            client.DragTile(opener, client.BoardCentre)

            Assert.True(TestTable.WaitUntil(Function() ownerState.Round = nextRound AndAlso ownerState.PlayedDominos.Count > 0 AndAlso Alike(owner, client), 60))
            Assert.Equal(human.Index, ownerState.PlayedDominos.Single(Function(kv) kv.Key.ID = opener.ID).Value.Index)
        End Sub)
    End Sub
End Class
