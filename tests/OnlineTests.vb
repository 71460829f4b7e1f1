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
End Class
