Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A host form on its own UI thread, joined to a CGame as the example joins it, and the mouse
''' events that a user makes on that form.
''' </summary>
Public Class TestTable
    Inherits Form

    Public ReadOnly Game As CGame

    Private Sub New(ByVal gameType As CGame.GameTypes)
        ' Under Mono, a window mapped under the pointer starts a hover timer that all UI threads
        ' share, and two tables' threads racing on it kill the process: the pointer is kept off
        ' the tables.
        StartPosition = FormStartPosition.Manual
        Size = New Size(1000, 760)
        Cursor.Position = New Point(Screen.PrimaryScreen.Bounds.Right - 1, Screen.PrimaryScreen.Bounds.Bottom - 1)
        Game = New CGame(Me, gameType)
    End Sub

    ''' <summary>
    ''' Shows a table on a new UI thread; makePlayers runs there before the form is shown. Closing
    ''' the form disposes the game.
    ''' </summary>
    Public Shared Function Open(ByVal gameType As CGame.GameTypes, ByVal makePlayers As Action(Of CGame)) As TestTable
        Dim table As TestTable = Nothing
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 table = New TestTable(gameType)
                                 makePlayers(table.Game)
                                 AddHandler table.Shown, Sub() shown.Set()
                                 AddHandler table.FormClosed, Sub() table.Game.Dispose()
                                 Application.Run(table)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        shown.WaitOne()
        Return table
    End Function

    ''' <summary>
    ''' A local game of the given seats, seat 0 first, not started yet.
    ''' </summary>
    Public Shared Function Local(ByVal ParamArray seats() As CPlayer.PlayerTypes) As TestTable
        Return Open(CGame.GameTypes.Normal, Sub(game)
                                                For Each seat In seats
                                                    game.GameState.CreatePlayer(seat.ToString & game.GameState.Players.Count, seat)
                                                Next
                                            End Sub)
    End Function

    Public Sub StartGame(Optional ByVal waitForIt As Boolean = True)
        If waitForIt Then
            Invoke(New MethodInvoker(AddressOf Game.Start))
        Else
            BeginInvoke(New MethodInvoker(AddressOf Game.Start))
        End If
    End Sub

    Public Sub CloseTable()
        Invoke(New MethodInvoker(AddressOf Close))
    End Sub

    ''' <summary>
    ''' Presses the left button at one point, moves to another and releases it there.
    ''' </summary>
    Public Sub Drag(ByVal fromPoint As Point, ByVal toPoint As Point)
        Invoke(New MethodInvoker(Sub()
                                     OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, fromPoint.X, fromPoint.Y, 0))
                                     OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, toPoint.X, toPoint.Y, 0))
                                     OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, toPoint.X, toPoint.Y, 0))
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Drags a tile by its centre, once it has come to rest, so that its centre ends at toPoint.
    ''' </summary>
    Public Sub DragTile(ByVal d As CDomino, ByVal toPoint As Point)
        Assert.True(WaitUntil(Function() d.Location = d.NewLocation))
        Drag(Centre(d), toPoint)
    End Sub

    ''' <summary>
    ''' Drags a tile onto an end that it fits, the right end first.
    ''' </summary>
    Public Sub PlayOnItsEnd(ByVal d As CDomino)
        Dim gs As CGameState = Game.GameState
        Dim atRight As Boolean = d.Value1 = gs.ValidMoveRight OrElse d.Value2 = gs.ValidMoveRight
        DragTile(d, Centre(If(atRight, gs.PlayedDominoRight, gs.PlayedDominoLeft)))
    End Sub

    Public Shared Function Fits(ByVal d As CDomino, ByVal left As Integer, ByVal right As Integer) As Boolean
        Return d.Value1 = left OrElse d.Value2 = left OrElse d.Value1 = right OrElse d.Value2 = right
    End Function

    Public Shared Function Fits(ByVal d As CDomino, ByVal gs As CGameState) As Boolean
        Return Fits(d, gs.ValidMoveLeft, gs.ValidMoveRight)
    End Function

    Public Shared Function Centre(ByVal d As CDomino) As Point
        Return New Point(d.Left + d.Width \ 2, d.Top + d.Height \ 2)
    End Function

    Public ReadOnly Property BoardCentre As Point
        Get
            Return New Point(DisplayRectangle.Width \ 2, DisplayRectangle.Height \ 2)
        End Get
    End Property

    ''' <summary>
    ''' Plays the first round's opening: the 6-6 holder gets the turn, and a 6-6 that waits for a
    ''' drag on this table is dragged to the board's centre.
    ''' </summary>
    Public Sub PlayOpening()
        Dim holder As CPlayer = Game.GameState.Players.First(Function(p) p.HasDomino(6, 6))
        Dim double6 As CDomino = holder.Dominos.First(Function(d) d.Is(6, 6))
        Assert.True(WaitUntil(Function() holder.HasTurn OrElse Game.GameState.PlayedDominos.Count > 0))
        Assert.True(WaitParked())
        If double6.CanMove AndAlso Game.GameState.PlayedDominos.Count = 0 Then DragTile(double6, BoardCentre)
        Assert.True(WaitUntil(Function() Game.GameState.PlayedDominos.Count > 0, 60))
    End Sub

    ''' <summary>
    ''' True once the game loop has stayed parked for half a second, waiting for a play.
    ''' </summary>
    Public Function WaitParked() As Boolean
        Dim parkedSince As Date = Date.MaxValue
        Return WaitUntil(Function()
                             If Not CBool(PrivateField(Game, "canStopGameLoop")) Then
                                 parkedSince = Date.MaxValue
                             ElseIf parkedSince = Date.MaxValue Then
                                 parkedSince = Date.Now
                             End If
                             Return Date.Now - parkedSince > TimeSpan.FromMilliseconds(500)
                         End Function)
    End Function

    Public Shared Function PrivateField(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    ''' <summary>
    ''' Polls the condition until it holds; a game's lists may change while it is read, which
    ''' counts as not yet.
    ''' </summary>
    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do
            Try
                If condition() Then Return True
            Catch ex As InvalidOperationException
            Catch ex As ArgumentOutOfRangeException
            End Try
            Thread.Sleep(20)
        Loop While Date.Now < limit
        Return False
    End Function
End Class
