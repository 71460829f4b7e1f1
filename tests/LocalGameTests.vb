Imports Seat = DominoEngine.CPlayer.PlayerTypes

''' <summary>
''' A local game on a form, joined as the example joins it.
''' </summary>
Public Class LocalGameTests

    ''' <summary>
    ''' What a turn left behind, read while GameStatusChanged holds the game loop.
    ''' </summary>
    Private Class TurnSnapshot
        Public State As CGame.TurnStates
        Public Current, Left, Right As Integer
        Public Chain As List(Of CDomino)
        Public Hands As List(Of List(Of CDomino))

        ''' <summary>
        ''' The snapshot is built inside the GameStatusChanged handler, so it reads the state as the
        ''' game left it when it reported the turn, before the loop goes on.
        ''' </summary>
        Public Sub New(ByVal state As CGame.TurnStates, ByVal gs As CGameState)
            Me.State = state
            Current = gs.CurrentPlayerIndex
            Left = gs.ValidMoveLeft
            Right = gs.ValidMoveRight
            ' Chain holds only the tiles, in chain order: the computer test reads Chain(0) as the
            ' left end's tile and the last entry as the right end's. The players who laid them are
            ' dropped.
            Chain = gs.PlayedDominos.Select(Function(kv) kv.Key).ToList()
            ' Each hand is copied into a list of its own. A tile that a seat plays later still
            ' shows in this snapshot's hand, so a turn can be checked against the hand it was
            ' played from.
            Hands = gs.Players.Select(Function(p) p.Dominos.ToList()).ToList()
        End Sub
    End Class

    ''' <summary>
    ''' Callers attach the recorder before StartGame, so the opening and every later turn are
    ''' caught. The list returned keeps growing while the game runs, and readers take the same lock.
    ''' </summary>
    Private Shared Function RecordTurns(ByVal game As CGame) As List(Of TurnSnapshot)
        Dim turns As New List(Of TurnSnapshot)
        ' The handler runs on the game's side while the test thread polls or reads the list, so
        ' each Add is done under the list's lock.
        AddHandler game.GameStatusChanged, Sub(state)
                                               SyncLock turns
                                                   turns.Add(New TurnSnapshot(state, game.GameState))
                                               End SyncLock
                                           End Sub
        Return turns
    End Function

    ''' <summary>
    ''' Waits for the human at seat 0 to have the turn with a tile that fits, and the game loop
    ''' to wait for its drag.
    ''' </summary>
    Private Shared Sub WaitForHumanTurn(ByVal table As TestTable)
        Dim gs As CGameState = table.Game.GameState
        Dim human As CPlayer = gs.Players(0)
        ' PlayOpening has the 6-6 laid first, since no later turn can come before it.
        table.PlayOpening()
        ' The four conditions must hold at the same moment. The human's turn may come with nothing
        ' that fits, or before the opening is on the table, so the wait can span several rounds of
        ' computer turns within the limit of 180.
        Assert.True(TestTable.WaitUntil(Function() gs.CurrentPlayerIndex = 0 AndAlso human.HasTurn AndAlso gs.PlayedDominos.Count > 0 AndAlso human.Dominos.Any(Function(d) TestTable.Fits(d, gs)), 180))
        ' Only once the loop is parked waiting for the human's drag will the drags that follow be
        ' taken as the human's move.
        Assert.True(table.WaitParked())
    End Sub

    <Fact>
    Public Sub DealsSevenTilesToEachSeatAndTheDouble6Opens()
        Dim table As TestTable = TestTable.Local(Seat.Human, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            table.StartGame()
            Dim gs As CGameState = table.Game.GameState
            ' Four seats of seven tiles each make 28, the whole double-six set.
            Assert.All(gs.Players, Sub(p) Assert.Equal(7, p.Dominos.Count))
            ' A count of 28 distinct IDs across the hands means no tile was dealt twice.
            Assert.Equal(28, gs.Players.SelectMany(Function(p) p.Dominos).Select(Function(d) d.ID).Distinct().Count())
            ' Single also fails the test if no seat holds the 6-6, or if more than one does.
            Dim holder As CPlayer = gs.Players.Single(Function(p) p.HasDomino(6, 6))

            table.PlayOpening()

            Assert.True(gs.PlayedDominos(0).Key.Is(6, 6))
            ' Each entry of PlayedDominos pairs a tile with the player who laid it.
            Assert.Same(holder, gs.PlayedDominos(0).Value)
            Assert.False(holder.HasDomino(6, 6))
        Finally
            table.CloseTable()
        End Try
    End Sub

    <Fact>
    Public Sub ComputerSeatPlaysATileThatFitsOrPassesAndTheTurnMovesOn()
        Dim table As TestTable = TestTable.Local(Seat.Computer, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            Dim turns As List(Of TurnSnapshot) = RecordTurns(table.Game)
            table.StartGame()
            table.PlayOpening()
            ' Seven snapshots give at least six before-and-after pairs to compare.
            Assert.True(TestTable.WaitUntil(Function() turns.Count >= 7, 120))

            SyncLock turns
                ' Comparison starts at the second snapshot and stops one short of the end, so
                ' turns(i + 1) always exists.
                For i As Integer = 1 To turns.Count - 2
                    Dim before As TurnSnapshot = turns(i), after As TurnSnapshot = turns(i + 1)
                    ' Only a pair whose earlier snapshot is a plain turn is checked. A win or a
                    ' game end has no next seat to compare.
                    If before.State <> CGame.TurnStates.Normal Then Continue For
                    ' The seat after before.Current is the one that moves between the two
                    ' snapshots. For example, with Current 3 the mover is (3 + 1) Mod 4 = 0.
                    Dim mover As Integer = (before.Current + 1) Mod 4
                    Assert.Equal(mover, after.Current)
                    ' An unchanged chain length means the mover passed, and a pass is only allowed
                    ' when no tile in its hand fits either open end.
                    If after.Chain.Count = before.Chain.Count Then
                        Assert.DoesNotContain(before.Hands(mover), Function(d) TestTable.Fits(d, before.Left, before.Right))
                    Else
                        Assert.Equal(before.Chain.Count + 1, after.Chain.Count)
                        ' A tile laid at the left becomes Chain(0) and is new to the earlier
                        ' chain. For example, [a, b] becoming [c, a, b] means c went to the left;
                        ' [a, b, c] means it went to the right.
                        Dim atLeft As Boolean = Not before.Chain.Contains(after.Chain(0))
                        Dim played As CDomino = If(atLeft, after.Chain(0), after.Chain.Last())
                        Assert.Contains(played, before.Hands(mover))
                        Dim openEnd As Integer = If(atLeft, before.Left, before.Right)
                        ' The played tile must show the value of the end it was laid on, on one of
                        ' its two sides.
                        Assert.True(played.Value1 = openEnd OrElse played.Value2 = openEnd)
                    End If
                Next
            End SyncLock
        Finally
            table.CloseTable()
        End Try
    End Sub

    <Fact>
    Public Sub HumanTileDroppedOnAnEndIsPlayedOrGoesBackOrReordersTheHand()
        Dim table As TestTable = TestTable.Local(Seat.Human, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            table.StartGame()
            WaitForHumanTurn(table)
            Dim gs As CGameState = table.Game.GameState
            Dim human As CPlayer = gs.Players(0)
            Dim count As Integer = gs.PlayedDominos.Count

            ' Dropped on an end that it does not fit, the tile slides back to its place in the hand.
            Dim misfit As CDomino = human.Dominos.First(Function(d) Not TestTable.Fits(d, gs))
            ' NewLocation is the tile's place in the hand. It is read before the drag so the slide
            ' back can be checked against it.
            Dim place As Point = misfit.NewLocation
            ' A misfit matches neither end, so dropping it on the right end's centre must be
            ' refused.
            table.DragTile(misfit, TestTable.Centre(gs.PlayedDominoRight))
            Assert.True(human.HasDomino(misfit))
            Assert.Equal(count, gs.PlayedDominos.Count)
            ' The return is animated, so the tile's Location reaches its place only after some
            ' time.
            Assert.True(TestTable.WaitUntil(Function() misfit.Location = place, 5))

            ' Dropped on another tile of the hand, it takes that tile's place.
            Dim first As CDomino = human.Dominos.First(), last As CDomino = human.Dominos.Last()
            ' Dropping the last tile onto the first one moves it to index 0 and pushes the old
            ' first tile to index 1.
            table.DragTile(last, TestTable.Centre(first))
            Assert.Same(last, human.Dominos(0))
            Assert.Same(first, human.Dominos(1))

            ' Dropped on the end that it fits, it is played there.
            Dim fit As CDomino = human.Dominos.First(Function(d) TestTable.Fits(d, gs))
            ' PlayOnItsEnd drops the tile on an end it fits, which is expected to play it.
            table.PlayOnItsEnd(fit)
            Assert.False(human.HasDomino(fit))
            Assert.True(gs.PlayedDominos.Any(Function(kv) kv.Key Is fit AndAlso kv.Value Is human))
        Finally
            table.CloseTable()
        End Try
    End Sub

    <Fact>
    Public Sub ClickOnTheHumansNameBoxMarksATileThatFits()
        Dim table As TestTable = TestTable.Local(Seat.Human, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            table.StartGame()
            WaitForHumanTurn(table)
            Dim gs As CGameState = table.Game.GameState
            Dim human As CPlayer = gs.Players(0)
            Dim count As Integer = gs.PlayedDominos.Count

            ' The name box stands right of the hand's last tile.
            Dim last As CDomino = human.Dominos.Last()
            ' This point is 20 pixels past the last tile's right edge and 20 below its top, which
            ' lands inside the name box.
            Dim box As New Point(last.Left + last.Width + 20, last.Top + 20)
            ' A press and release at the same point acts as a click.
            table.Drag(box, box)

            ' A red back colour marks the suggested tile.
            Assert.True(TestTable.WaitUntil(Function() human.Dominos.Any(Function(d) d.BackColor = Color.Red), 10))
            Assert.All(human.Dominos.Where(Function(d) d.BackColor = Color.Red), Sub(d) Assert.True(TestTable.Fits(d, gs)))
            ' The suggestion only marks a tile; the chain keeps its length.
            Assert.Equal(count, gs.PlayedDominos.Count)
            ' The suggestion runs on its own thread, which the game does not wait for when disposed.
            Assert.True(TestTable.WaitUntil(Function() human.DeepThinkingPercentage = 0, 10))
        Finally
            table.CloseTable()
        End Try
    End Sub

    ''' <summary>
    ''' Pauses the game at a computer's turn and leaves that computer a single tile, which fits an
    ''' end; the other tiles of its hand leave the round.
    ''' </summary>
    Private Shared Function PauseWithOneTileLeft(ByVal table As TestTable) As CPlayer
        Dim gs As CGameState = table.Game.GameState
        table.PlayOpening()
        ' The game is paused once the opening is on the table, and it must be parked before any
        ' hand is edited, or the computer could play during the edit.
        table.Game.Pause()
        Assert.True(table.WaitParked())
        Dim computer As CPlayer = gs.CurrentPlayer
        ' The kept tile can be any seat's tile that fits an open end, including one from the
        ' computer's own hand.
        Dim keep As CDomino = gs.Players.SelectMany(Function(p) p.Dominos).First(Function(d) TestTable.Fits(d, gs))
        ' The tile is taken out of whichever hand holds it, so it never sits in two hands.
        For Each p In gs.Players
            If p.HasDomino(keep) Then p.PlayDomino(keep)
        Next
        ' The hand is copied with ToList because PlayDomino changes it while the loop walks it.
        For Each d In computer.Dominos.ToList()
            computer.PlayDomino(d)
        Next
        ' Holding only this fitting tile, the computer in turn empties its hand on resume, which
        ' ends the round.
        computer.AddDomino(keep)
        Return computer
    End Function

    <Theory>
    <InlineData(CGameState.NextPlayerToPlay.Winner, 0)>
    <InlineData(CGameState.NextPlayerToPlay.NextInTurn, 1)>
    Public Sub RoundThatEndsIsScoredAndTheNextRoundIsDealt(ByVal nextToPlay As CGameState.NextPlayerToPlay, ByVal openerAfterWinner As Integer)
        Dim table As TestTable = TestTable.Local(Seat.Computer, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            Dim turns As List(Of TurnSnapshot) = RecordTurns(table.Game)
            Dim gs As CGameState = table.Game.GameState
            ' The rule is set before StartGame so it applies from the first round.
            gs.NextToPlay = nextToPlay
            table.StartGame()
            Dim winner As CPlayer = PauseWithOneTileLeft(table)
            ' Team mode, counting all hands: the winner takes every other hand's pips.
            Dim pips As Integer = gs.Players.Sum(Function(p) If(p Is winner, 0, p.PointsInDominos))

            table.Game.Resume()

            Dim ending As TurnSnapshot = Nothing
            Assert.True(TestTable.WaitUntil(Function()
                                                ending = turns.LastOrDefault(Function(t) t.State = CGame.TurnStates.WinNormal OrElse t.State = CGame.TurnStates.WinCapicua)
                                                Return ending IsNot Nothing
                                            End Function))
            ' A capicua win adds CapicuaPoints on top of the pips; a plain win adds nothing.
            Dim bonus As Integer = If(ending.State = CGame.TurnStates.WinCapicua, gs.CapicuaPoints, 0)
            Assert.Equal(pips + bonus, winner.Score)
            ' In team mode the winner's partner carries the same score.
            Assert.Equal(winner.Score, gs.TeamPlayer(winner).Score)

            Assert.True(TestTable.WaitUntil(Function() gs.Round = 2 AndAlso gs.Players.All(Function(p) p.Dominos.Count = 7)))
            Assert.Equal(28, gs.Players.SelectMany(Function(p) p.Dominos).Select(Function(d) d.ID).Distinct().Count())
            ' The next turn told is the new round's opening.
            Assert.True(TestTable.WaitUntil(Function() turns.Last() IsNot ending))
            ' The snapshot right after the win is the new round's opening, and the chain holds
            ' just one tile there.
            Dim opening As TurnSnapshot = turns(turns.IndexOf(ending) + 1)
            Assert.Single(opening.Chain)
            ' With Winner the winner opens (offset 0); with NextInTurn the seat after it opens.
            ' For example, winner index 3 with NextInTurn gives (3 + 1) Mod 4 = 0.
            Assert.Equal((winner.Index + openerAfterWinner) Mod 4, opening.Current)
        Finally
            table.CloseTable()
        End Try
    End Sub

    <Fact>
    Public Sub GameEndsWhenAScoreReachesMaxPoints()
        Dim table As TestTable = TestTable.Local(Seat.Computer, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            Dim turns As List(Of TurnSnapshot) = RecordTurns(table.Game)
            Dim gs As CGameState = table.Game.GameState
            ' With MaxPoints at 1, any pips won end the game after the first round.
            gs.MaxPoints = 1
            table.StartGame()
            Dim winner As CPlayer = PauseWithOneTileLeft(table)

            table.Game.Resume()

            ' The game tells its winners in a message box, which the test closes.
            Dim box As Form = Nothing
            Assert.True(TestTable.WaitUntil(Function()
                                                ' Any open form other than the test's own table is
                                                ' taken to be the message box.
                                                box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f IsNot TestTable)
                                                Return box IsNot Nothing
                                            End Function))
            ' The box is closed through Invoke, on the thread that owns it.
            box.Invoke(New MethodInvoker(AddressOf box.Close))
            Assert.True(TestTable.WaitUntil(Function() turns.Last().State = CGame.TurnStates.GameEnd))
            Assert.False(gs.GameInProgress)
            Assert.Equal(1, winner.WinCount)
            Assert.Equal(1, gs.TeamPlayer(winner).WinCount)
            ' The round count stays at 1, since no next round is dealt.
            Assert.Equal(1, gs.Round)
        Finally
            table.CloseTable()
        End Try
    End Sub

    <Fact>
    Public Sub GoBackPauseResumeAndTheEndOfTheGamesThreads()
        Dim table As TestTable = TestTable.Local(Seat.Computer, Seat.Computer, Seat.Computer, Seat.Computer)
        Dim game As CGame = table.Game
        Dim gs As CGameState = game.GameState
        ' The tiles are listed before the game starts, so their animation threads can still be
        ' checked after the table is closed.
        Dim tiles As List(Of CDomino) = gs.Dominos.ToList()
        Try
            table.StartGame()
            table.PlayOpening()
            ' Waiting for two tiles means GoBack takes back a tile laid after the opening.
            Assert.True(TestTable.WaitUntil(Function() gs.PlayedDominos.Count >= 2))

            ' Paused, the computer in turn does not play.
            game.Pause()
            Assert.True(table.WaitParked())
            Dim count As Integer = gs.PlayedDominos.Count
            ' Two seconds give a computer time to play if the pause were not holding.
            Thread.Sleep(2000)
            Assert.Equal(count, gs.PlayedDominos.Count)

            ' GoBack puts the last tile back in its player's hand and reopens the end it covered.
            Dim last As CDomino = gs.LastPlayedDomino
            Dim player As CPlayer = gs.PlayedDominos.Single(Function(kv) kv.Key Is last).Value
            ' The covered value is the tile's side other than the one it left exposed. For
            ' example, 3-5 played with 5 exposed covered a 3, so GoBack must reopen that end with
            ' 3.
            Dim covered As Integer = If(last.Value1 = last.ExposedValueWhenPlayed, last.Value2, last.Value1)
            Dim atLeft As Boolean = gs.PlayedDominoLeft Is last
            game.GoBack()
            Assert.Equal(count - 1, gs.PlayedDominos.Count)
            Assert.True(player.HasDomino(last))
            Assert.Equal(covered, If(atLeft, gs.ValidMoveLeft, gs.ValidMoveRight))
            Assert.Same(player, gs.CurrentPlayer)
            Assert.True(player.HasTurn)

            ' Resume has that computer play again.
            game.Resume()
            ' The same computer plays once more, bringing the chain back to its earlier count.
            Assert.True(TestTable.WaitUntil(Function() gs.PlayedDominos.Count = count))

            game.Terminate()
            Assert.False(gs.GameInProgress)
            ' thRender is private, so it is read by reflection. The render thread must end after
            ' Terminate.
            Assert.True(TestTable.WaitUntil(Function() Not DirectCast(TestTable.PrivateField(game, "thRender"), Thread).IsAlive, 10))
        Finally
            table.CloseTable()
        End Try
        ' CloseTable is expected to dispose the game.
        Assert.True(game.IsDisposed)
        Dim threads As List(Of Thread) = tiles.Select(Function(d) DirectCast(TestTable.PrivateField(d, "AnimateThread"), Thread)).ToList()
        threads.Add(DirectCast(TestTable.PrivateField(game, "thGameLoop"), Thread))
        ' Every tile's AnimateThread and the game loop's thread must end after disposal.
        Assert.True(TestTable.WaitUntil(Function() threads.All(Function(t) Not t.IsAlive), 10))
    End Sub

    <Fact>
    Public Sub HumanTilePlayedOnAnEndRecordsTheValueItOpens()
        Dim table As TestTable = TestTable.Local(Seat.Human, Seat.Computer, Seat.Computer, Seat.Computer)
        Try
            table.StartGame()
            table.PlayOpening()
            Dim gs As CGameState = table.Game.GameState
            Dim human As CPlayer = gs.Players(0)
            ' The human's turn, with two different ends and, in a hand, a tile that fits one of them
            ' by its first value only; until then the human plays the first tile that fits.
            Dim tile As CDomino = Nothing, atLeft As Boolean
            Assert.True(TestTable.WaitUntil(Function()
                                                ' Each poll that finds the human parked with a fit
                                                ' but no suitable tile plays that fitting tile,
                                                ' which moves the game on toward the human's next
                                                ' turn.
                                                If gs.CurrentPlayerIndex <> 0 OrElse Not human.HasTurn OrElse Not human.Dominos.Any(Function(d) TestTable.Fits(d, gs)) OrElse Not table.WaitParked() Then Return False
                                                For Each toLeft In {True, False}
                                                    Dim openEnd As Integer = If(toLeft, gs.ValidMoveLeft, gs.ValidMoveRight), otherEnd As Integer = If(toLeft, gs.ValidMoveRight, gs.ValidMoveLeft)
                                                    ' The tile's first value matches one end while its
                                                    ' second matches neither end, so it can only be laid
                                                    ' on that end, with its first value against it. For
                                                    ' example, with ends 2 and 4, a 2-5 qualifies but a
                                                    ' 2-4 does not.
                                                    tile = gs.Players.SelectMany(Function(p) p.Dominos).FirstOrDefault(Function(d) d.Value1 = openEnd AndAlso d.Value2 <> openEnd AndAlso d.Value2 <> otherEnd)
                                                    atLeft = toLeft
                                                    ' Equal ends are skipped, since an end could then be
                                                    ' told apart only by its side.
                                                    If tile IsNot Nothing AndAlso openEnd <> otherEnd Then Return True
                                                Next
                                                table.PlayOnItsEnd(human.Dominos.First(Function(d) TestTable.Fits(d, gs)))
                                                Return False
                                            End Function, 180))

            ' The human gets that tile, still marked with the other end, as a tile's last play
            ' leaves it.
            For Each p In gs.Players
                If p.HasDomino(tile) Then p.PlayDomino(tile)
            Next
            human.AddDomino(tile)
            ' CanMove is set so the moved tile can be dragged from its new hand.
            tile.CanMove = True
            tile.ScoreSide = If(atLeft, CGame.PlaySides.Right, CGame.PlaySides.Left)
            ' The hand is laid out on the form's thread so the new tile gets a place from which it
            ' can be dragged.
            table.Invoke(New MethodInvoker(Sub() table.Game.PositionDominos(0)))
            table.DragTile(tile, TestTable.Centre(If(atLeft, gs.PlayedDominoLeft, gs.PlayedDominoRight)))

            Assert.False(human.HasDomino(tile))
            ' Laid on the end it matched, the tile leaves its second value open. For example, 2-5
            ' on a left end of 2 makes ValidMoveLeft 5, and GivenValue records that 5.
            Assert.Equal(tile.Value2, If(atLeft, gs.ValidMoveLeft, gs.ValidMoveRight))
            Assert.Equal(tile.Value2, tile.GivenValue)
        Finally
            table.CloseTable()
        End Try
    End Sub
End Class
