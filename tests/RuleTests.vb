Imports Seat = DominoEngine.CPlayer.PlayerTypes

''' <summary>
''' The rules that a turn rests on, on a game whose form is never shown and which is not started:
''' hands are given and tiles laid by hand.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Four computer seats, seat 0 first, holding the given hands; a tile is written "a:b", a not
    ''' above b.
    ''' </summary>
    Private Shared Function NewGame(ByVal ParamArray hands() As String) As CGame
        ' The form is never shown and Start is never called, so the tests drive the game state
        ' directly instead of through a game loop.
        Dim game As New CGame(New Form, CGame.GameTypes.Normal)
        ' hands must hold four entries, one per seat; an empty string leaves that seat with no
        ' tiles.
        For i As Integer = 0 To 3
            game.GameState.CreatePlayer("P" & i, Seat.Computer)
            For Each name In hands(i).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                game.GameState.Players(i).AddDomino(Tile(game, name))
            Next
        Next
        Return game
    End Function

    Private Shared Function Tile(ByVal game As CGame, ByVal text As String) As CDomino
        ' Single throws unless exactly one tile has this text, so "6:5" fails where "5:6" is
        ' found.
        Return game.GameState.Dominos.Single(Function(d) d.ToString = text)
    End Function

    ''' <summary>
    ''' Lays a tile for a seat, which becomes the current player, at the right end or the left.
    ''' </summary>
    Private Shared Sub Lay(ByVal game As CGame, ByVal seat As Integer, ByVal text As String, Optional ByVal atLeft As Boolean = False)
        ' The tile need not come from that seat's hand; most tests open with a 6:6 that no hand
        ' holds.
        game.GameState.CurrentPlayerIndex = seat
        game.GameState.AddPlayedDomino(Tile(game, text), atLeft)
    End Sub

    <Theory>
    <InlineData(True, CGameState.CountPointsMode.All, 11)>
    <InlineData(True, CGameState.CountPointsMode.Losers, 7)>
    <InlineData(False, CGameState.CountPointsMode.Losers, 11)>
    Public Sub WinnerTakesThePipsLeftInTheHands(ByVal teamMode As Boolean, ByVal countPoints As CGameState.CountPointsMode, ByVal points As Integer)
        ' After 6:6 and 5:6, seat 1 is out and the others keep 2, 5 and 4 pips. All counts 11.
        ' Losers with partners leaves out seat 3 and counts 2+5=7. Losers without partners counts
        ' all three, 11.
        Using game As CGame = NewGame("1:1", "5:6", "2:3", "0:4")
            Dim gs As CGameState = game.GameState
            gs.TeamMode = teamMode
            gs.CountPoints = countPoints
            Lay(game, 0, "6:6")
            Lay(game, 1, "5:6")

            Assert.Equal(CGame.TurnStates.WinNormal, gs.CheckTurnState(False))
            Assert.Equal(points, gs.Players(1).Score)
            ' The message carries the same points as the score.
            Assert.Equal("Gana " & points & " puntos!", gs.Players(1).Message)
            Assert.Equal(1, gs.LastWinningPlayerIndex)
        End Using
    End Sub

    <Theory>
    <InlineData(True, 200, CGame.TurnStates.WinCapicua, 28)>
    <InlineData(False, 20, CGame.TurnStates.WinNormal, 3)>
    Public Sub CapicuaBonusIsAddedWhenItWinsOrFitsUnderMaxPoints(ByVal capicuaWins As Boolean, ByVal maxPoints As Short, ByVal state As CGame.TurnStates, ByVal points As Integer)
        ' The hands left are 1:1, 0:0 and 0:1, which make 3 pips. 28 is those 3 plus a 25 bonus. A
        ' MaxPoints of 20 cannot take 28, so that case is a plain win worth 3.
        Using game As CGame = NewGame("1:1", "0:0", "0:1", "2:4")
            Dim gs As CGameState = game.GameState
            gs.CapicuaWins = capicuaWins
            gs.MaxPoints = maxPoints
            Lay(game, 0, "6:6")
            Lay(game, 1, "2:6")
            Lay(game, 2, "4:6", True)
            ' 2:4 on the right end leaves a 4 at both ends.
            Lay(game, 3, "2:4")

            Assert.Equal(state, gs.CheckTurnState(False))
            Assert.Equal(points, gs.Players(3).Score)
        End Using
    End Sub

    <Theory>
    <InlineData(CGameState.CloseGameMode.NextInTurn, CGame.TurnStates.ClosedAndLoose, 2)>
    <InlineData(CGameState.CloseGameMode.AllPlayers, CGame.TurnStates.ClosedAndWon, 1)>
    Public Sub ClosedGameGoesToTheSideWithFewerPips(ByVal closeGame As CGameState.CloseGameMode, ByVal state As CGame.TurnStates, ByVal winner As Integer)
        ' Nobody holds a 5 or a 6. Seat 1 holds 3 pips against seat 2's 1, and 3 against 9 with
        ' partners.
        Using game As CGame = NewGame("4:4", "1:2 5:6", "0:1", "0:0")
            Dim gs As CGameState = game.GameState
            gs.CloseGame = closeGame
            ' The ends are 6 and 5, and no hand fits them.
            Lay(game, 0, "6:6")
            Lay(game, 1, "5:6")

            Assert.Equal(state, gs.CheckTurnState(False))
            ' All pips left make 12: 8 for seat 0, 3 for seat 1, 1 for seat 2 and 0 for seat 3.
            Assert.Equal(12, gs.Players(winner).Score)
            ' 3 - winner picks the other of seats 1 and 2.
            Assert.Equal(0, gs.Players(3 - winner).Score)
        End Using
    End Sub

    <Theory>
    <InlineData("2:6", CGame.TurnStates.OpeningPass, 25)>
    <InlineData("2:3", CGame.TurnStates.OpeningPassNotValid, 0)>
    Public Sub OpeningPassScoresOnlyWhenThePartnerCanPlay(ByVal partnerHand As String, ByVal state As CGame.TurnStates, ByVal points As Integer)
        ' On 6:6 only the partner at seat 2 can answer, and only with 2:6; 0:1 and 4:5 cannot
        ' play.
        Using game As CGame = NewGame("6:6 1:1", "0:1", partnerHand, "4:5")
            Dim gs As CGameState = game.GameState
            Lay(game, 0, "6:6")

            Assert.Equal(state, gs.CheckTurnState(False))
            Assert.Equal(points, gs.Players(0).Score)
        End Using
    End Sub

    <Theory>
    <InlineData(False, 25)>
    <InlineData(True, 50)>
    Public Sub AllPassBonusIsAddedWhenItWinsOrFitsUnderMaxPoints(ByVal allPassWins As Boolean, ByVal points As Integer)
        ' Only seat 1 can still play, on its 5.
        Using game As CGame = NewGame("1:1", "4:5 5:6", "0:1", "0:0")
            Dim gs As CGameState = game.GameState
            ' Seat 1 already has 25, so a further 25 would reach 50, above the 40 maximum. The
            ' bonus is then added only when AllPassWins is set.
            gs.MaxPoints = 40
            gs.AllPassPoints = 25
            gs.AllPassWins = allPassWins
            Lay(game, 0, "6:6")
            Lay(game, 1, "5:6")
            gs.Players(1).AddScore(25)

            ' The ends left are 6 and 5, and only seat 1's 4:5 fits them.
            Assert.Equal(CGame.TurnStates.AllPass, gs.CheckTurnState(False))
            Assert.Equal(points, gs.Players(1).Score)
        End Using
    End Sub

    <Theory>
    <InlineData("1:2 3:6", "3:6")>
    <InlineData("1:2 0:3", Nothing)>
    Public Sub ComputerPicksATileThatFitsOrNoneToPass(ByVal hand As String, ByVal expected As String)
        Using game As CGame = NewGame("6:6", hand, "0:0", "1:1")
            Dim gs As CGameState = game.GameState
            ' Both ends are 6, so 3:6 fits and 1:2 or 0:3 do not.
            Lay(game, 0, "6:6")
            gs.CurrentPlayerIndex = 1

            Dim play As CGame.PlayedDominoDef = gs.CurrentPlayer.Play(gs, 0)

            ' A pass returns no tile, and ?. turns that into Nothing to match the expected value.
            Assert.Equal(expected, play.Domino?.ToString)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ChainTextBeginsWithTheOpenLeftEndAndLinesUp(ByVal openAtLeft As Boolean)
        Using game As CGame = NewGame("", "", "", "")
            ' A lone 6:6 gives the same chain whichever end it is laid at.
            Lay(game, 0, "6:6", openAtLeft)
            Lay(game, 1, "2:6", True)
            ' 2:4 on a left end of 2 lies with its 4 outward.
            Lay(game, 2, "2:4", True)

            ' Each tile is written in chain order, so 2:4 appears as 4:2 with its matching 2 next
            ' to 2:6.
            Assert.Equal("4:2 - 2:6 - 6:6", game.GameState.sPlayedDominos())
        End Using
    End Sub

    <Fact>
    Public Sub ComputerLooksAtTheReplyTheNextSeatWouldChoose()
        ' Ends 6 and 0. After 1:6 the next seat would lay 0:1 on the 0, leaving 1 at both ends for
        ' its partner's 1:3. After 0:5 only seat 2 can play, and then seat 0 goes out with 1:6.
        Using game As CGame = NewGame("1:6 0:5", "0:1 3:3", "4:5 2:2", "1:3")
            Dim gs As CGameState = game.GameState
            ' Both opening tiles are laid under seat 1 and come from no hand, so every hand stays
            ' as given; 0:6 on the right leaves ends 6 and 0.
            Lay(game, 1, "6:6")
            Lay(game, 1, "0:6")
            For Each p In gs.Players
                ' The level is raised on all four seats before seat 0 is asked to play.
                p.DeepThinkingLevel = 4
            Next
            gs.CurrentPlayerIndex = 0

            Assert.Equal("0:5", gs.CurrentPlayer.Play(gs, 0).Domino.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub GoBackInALaterRoundKeepsEarlierScoresAndReopensTheOpenersEnd()
        Using game As CGame = NewGame("5:6", "6:6 0:1", "", "")
            Dim gs As CGameState = game.GameState
            ' Three resets place the plays in a later round, and the 17 points are scored between
            ' the second and third.
            gs.ResetRound()
            gs.ResetRound()
            gs.Players(1).AddScore(17)
            gs.ResetRound()
            ' The computers play as the game loop has them play: seat 0 opens with 5:6, seat 1 lays
            ' 6:6 on the right.
            For seat As Integer = 0 To 1
                gs.CurrentPlayerIndex = seat
                Dim play As CGame.PlayedDominoDef = gs.CurrentPlayer.Play(gs, 0)
                ' Insert is passed as the atLeft flag, the same way Lay passes it.
                gs.AddPlayedDomino(play.Domino, play.Insert)
            Next
            Assert.Equal("5:6 - 6:6", gs.sPlayedDominos())

            game.GoBack()

            ' After the step back only the opener's 5:6 remains, so its ends 5 and 6 are open
            ' again and the earlier score stays.
            Assert.Equal(17, gs.Players(1).Score)
            Assert.Equal(5, gs.ValidMoveLeft)
            Assert.Equal(6, gs.ValidMoveRight)
        End Using
    End Sub

    <Fact>
    Public Sub ShadeOfATranslucentColourKeepsItsAlpha()
        ' Halving the brightness of half-transparent red must keep alpha at 128.
        Assert.Equal(128, RGBHSL.ModifyBrightness(Color.FromArgb(128, Color.Red), 0.5).A)
    End Sub

    <Fact>
    Public Sub TileOfAGameWithoutAFormTakesANewLocation()
        ' The second game is built from the first one's state alone, without a form.
        Using game As CGame = NewGame("", "", "", ""), search As New CGame(game.GameState)
            Dim tile As New CDomino(1, 2, search)

            tile.NewLocation = New Point(3, 4)

            Assert.Equal(New Point(3, 4), tile.NewLocation)
        End Using
    End Sub

    <Fact>
    Public Sub DominosBackImageIsDrawnOnTheFaceDownTiles()
        Using game As New CGame(New Form, CGame.GameTypes.Normal)
            Dim tile As CDomino = game.GameState.Dominos(0)
            ' DominoSize is set so that the rendered tile falls inside the 50x80 bitmap drawn
            ' below.
            tile.DominoSize = 30
            Dim back As New Bitmap(20, 40)
            Using g As Graphics = Graphics.FromImage(back)
                g.Clear(Color.Red)
            End Using

            game.DominosBackImage = back

            ' Assert.Same requires every tile to hold this very bitmap.
            Assert.All(game.GameState.Dominos, Sub(d) Assert.Same(back, d.BackImage))
            Assert.Equal(CDomino.PaintModes.FaceDown, tile.PaintMode)
            Dim drawn As New Bitmap(50, 80)
            Using g As Graphics = Graphics.FromImage(drawn)
                tile.Render(g)
            End Using
            ' Each index i walks the bitmap row by row, with x = i Mod 50 and y = i \ 50. ToArgb
            ' also compares alpha, so the transparent untouched pixels never count as red.
            Dim red As Integer = Enumerable.Range(0, 50 * 80).Count(Function(i) drawn.GetPixel(i Mod 50, i \ 50).ToArgb() = Color.Red.ToArgb())
            Assert.True(red > 100, red & " red pixels")
        End Using
    End Sub
End Class
