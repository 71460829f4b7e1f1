Imports System.Threading.Thread
Imports System.Math
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class CGame
    Implements IDisposable

    Enum TurnStates
        Normal
        ClosedAndLoose
        ClosedAndWon
        AllPass
        WinNormal
        WinCapicua
        OpeningPass
        OpeningPassNotValid
        GameStart
        GameEnd
        GameAbort
        WinDouble
    End Enum
    Public Enum GameTypes
        Normal
        RemoteServer
        RemoteClient
    End Enum
    Public Event GameStatusChanged(state As TurnStates)
    Public Enum Directions
        Right
        SwitchUp
        Up
        SwitchLeft
        Left
        SwitchDown
        Down
        SwitchRight
        Invalid
    End Enum
    Public Enum PlaySides
        Left
        Right
        Undefined
    End Enum
    Private Delegate Sub RefreshOwnerFormDelegate()
    ''' <summary>
    ''' Pairs a tile with the end it goes to. Insert True places it at the left end, False at the
    ''' right.
    ''' </summary>
    Public Structure PlayedDominoDef
        Private mDomino As CDomino
        Private mInsert As Boolean
        Public Property Domino() As CDomino
            Get
                Return mDomino
            End Get
            Set(ByVal value As CDomino)
                mDomino = value
            End Set
        End Property
        Public Property Insert() As Boolean
            Get
                Return mInsert
            End Get
            Set(ByVal value As Boolean)
                mInsert = value
            End Set
        End Property
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf (obj) Is PlayedDominoDef Then
                Dim pd As PlayedDominoDef
                pd = CType(obj, PlayedDominoDef)

                Return (pd = Me)
            End If
            Return False
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Equal values always share Insert, so hashing on Insert alone stays consistent with
            ' =.
            Return mInsert.GetHashCode()
        End Function
        Public Shared Operator =(ByVal pd1 As PlayedDominoDef, ByVal pd2 As PlayedDominoDef) As Boolean
            If Not (pd1.Domino = pd2.Domino) OrElse pd1.Insert <> pd2.Insert Then
                Return False
            Else
                Return True
            End If
        End Operator
        ''' <summary>
        ''' The exact negation of =.
        ''' </summary>
        Public Shared Operator <>(ByVal pd1 As PlayedDominoDef, ByVal pd2 As PlayedDominoDef) As Boolean
            If Not (pd1.Domino = pd2.Domino) OrElse pd1.Insert <> pd2.Insert Then
                Return True
            Else
                Return False
            End If
        End Operator
    End Structure
    Public Structure OnlinePlayRoom
        Public Name As String
        Public ID As Integer
        Public DateCreated As Date
        Public NumberOfPLayers As Integer
        Public Sub New(ByVal id As Integer, name As String, ByVal dateCreated As Date, numberOfPlayers As Integer)
            Me.ID = id
            Me.Name = name
            Me.DateCreated = dateCreated
            Me.NumberOfPLayers = numberOfPlayers
        End Sub
    End Structure
    Public Class RemoteUser
        Private mID As Integer
        Private mName As String
        Private mPosition As Integer
        Public Sub New(ByVal id As Integer, name As String, position As Integer)
            Me.mID = id
            Me.mName = name
            Me.mPosition = position
        End Sub
        Public ReadOnly Property ID() As Integer
            Get
                Return mID
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Position() As Integer
            Get
                Return mPosition
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return mName
        End Function
    End Class

    ''' <summary>
    ''' Version number of the engine, taken from the engine's own assembly. Format is 
    ''' major.minor.build.revision.
    ''' </summary>
    Public Shared ReadOnly Property Version As Version
        Get
            Return GetType(CGame).Assembly.GetName().Version
        End Get
    End Property

    ''' <summary>
    ''' Creates a rotated version of the background image.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FormatBackImage()
        If mBoardBackImage Is Nothing Then Exit Sub

        ' The previous copy is disposed before it is replaced.
        If mBoardBackImageFixed IsNot Nothing Then
            mBoardBackImageFixed.Dispose()
        End If

        ' The rotated copy is always made fresh from mBoardBackImage, so repeated resizes do not
        ' stack rotations.
        mBoardBackImageFixed = mBoardBackImage.Clone()
        RotateImage(mBoardBackImageFixed, -45, Color.Transparent)

    End Sub
    Public Sub Render(g As Graphics, r As Rectangle)
        Dim w As Integer
        Dim h As Integer
        Dim scaleFactor As Double
        Dim ratio As Double

        ' mIsRendering keeps a nested paint from drawing over a frame that is only half done.
        If mIsRendering Then Exit Sub

        If GameState.IsState Then
            Exit Sub
        Else
            mIsRendering = True
        End If

        If mGameState.Players.Count = 4 Then
            ' Each margin grows with the hand size on its edge, and the side margins never go
            ' below 115 pixels. A DominosSize of 60 gives 135, while 40 falls to the 115 floor.
            mBoardMargins(0).X = Math.Max(115, mGameState.Players(3).DominosSize * 2 + 15) 'Board Margins
            mBoardMargins(0).Y = mGameState.Players(2).DominosSize * 2 + 15
            mBoardMargins(1).X = Math.Max(115, mGameState.Players(1).DominosSize * 2 + 20)
            mBoardMargins(1).Y = mGameState.Players(0).DominosSize * 2 + 15
        End If

        With g
            .Clear(mBackColor)
            .CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            .InterpolationMode = Drawing2D.InterpolationMode.Low
            .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighSpeed
            .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            w = mOwnerForm.DisplayRectangle.Width - (mBoardMargins(0).X + mBoardMargins(1).X)
            h = mOwnerForm.DisplayRectangle.Height - (mBoardMargins(0).Y + mBoardMargins(1).Y)
            FillRoundedRectangle(g, mBoardMargins(0).X, mBoardMargins(0).Y, w, h, 24, mBoardBackColor)
            DrawRoundedRectangle(g, mBoardMargins(0).X, mBoardMargins(0).Y, w, h, 24, mBoardBorderColor)

            If mBoardBackImage IsNot Nothing Then 'Image
                ' The image is drawn at the board's top-left at a quarter of the shorter side. An
                ' 800 by 600 board gives a height of 150 and a width of 150 times the aspect
                ' ratio.
                scaleFactor = Min(w, h) / 4
                ratio = mBoardBackImage.Width / mBoardBackImage.Height
                .DrawImage(mBoardBackImageFixed, mBoardMargins(0).X, mBoardMargins(0).Y, CSng(scaleFactor * ratio), CSng(scaleFactor))
            End If

            ' Small arrowheads above and below the first played tile mark where the chain started.
            If mGameState.ShowFirstPlayed AndAlso mGameState.FirstPlayedDomino IsNot Nothing Then

                Dim r2 As Rectangle
                Dim x1, y1 As Integer

                r2 = mGameState.FirstPlayedDomino.Bounds
                r2.Inflate(4, 4)
                x1 = r2.Left + (r2.Width \ 2)
                ' Moves the lower marker 4 pixels further down for shadowed tiles that are not
                ' rounded.
                y1 = If(mGameState.FirstPlayedDomino.DropShadow AndAlso Not mGameState.FirstPlayedDomino.Rounded, 4, 0) + r2.Bottom

                .DrawLine(Pens.Gray, x1 - 4, r2.Top - 4, x1, r2.Top)
                .DrawLine(Pens.Gray, x1 + 4, r2.Top - 4, x1, r2.Top)

                .DrawLine(Pens.Gray, x1 - 4, y1 + 4, x1, y1)
                .DrawLine(Pens.Gray, x1 + 4, y1 + 4, x1, y1)
            End If

        End With

        ' An error while drawing pieces still reaches the reset of mIsRendering below. If
        ' mIsRendering stayed True, every later Render would leave at the top.
        Try
            With GameState
                If .Players IsNot Nothing Then
                    Dim n As CDomino
                    For i = 0 To .PlayedDominos.Count - 1
                        n = .PlayedDominos(i).Key
                        If n.ZOrder = CDomino.ZOrders.Bottom Then
                            n.Render(g)
                        End If
                    Next

                    ' Top tiles are drawn in reverse list order, so a tile earlier in the list
                    ' ends up above a later one.
                    For i = .PlayedDominos.Count - 1 To 0 Step -1
                        n = .PlayedDominos(i).Key
                        If n.ZOrder = CDomino.ZOrders.Top Then
                            n.Render(g)
                        End If
                    Next

                    For Each p In .Players
                        For Each d In p.Dominos
                            d.Render(g)
                        Next
                        p.Render(g, r)
                    Next

                End If
            End With
        Catch ex As Exception
        End Try

        ' -1 means no overlay. ShowDominosSum keeps the running tally here.
        If mPointsOverlay <> -1 Then
            Dim sf As New StringFormat
            Dim font As Font
            Dim pos As Point
            Dim size As Size
            Dim brush1, brush2 As SolidBrush


            sf.Alignment = StringAlignment.Center
            font = New Font("Tahoma", 120, FontStyle.Bold, GraphicsUnit.Pixel)
            ' Measured on "999" so the box fits three digits and keeps its size while the count
            ' climbs.
            size = g.MeasureString("999", font, 9999).ToSize
            pos = New Point(mBoardMargins(0).X + (mOwnerForm.DisplayRectangle.Width - (mBoardMargins(0).X + mBoardMargins(1).X)) \ 2 - size.Width \ 2, _
                            mBoardMargins(0).Y + mOwnerForm.DisplayRectangle.Height - (mBoardMargins(0).Y + mBoardMargins(1).Y) - size.Height - 10)

            brush1 = New SolidBrush(RGBHSL.ModifyBrightness(mBackColor, 1.1))
            brush2 = New SolidBrush(RGBHSL.ModifyBrightness(mBackColor, 0.8))
            Dim pen1 As New Pen(System.Drawing.Color.AliceBlue, 2)
            Dim br1 As New SolidBrush(Color.FromArgb(128, pen1.Color))

            DrawRoundedRectangle(g, pos.X - 10, pos.Y - 10, size.Width + 10, size.Height + 10, 16, pen1)
            FillRoundedRectangle(g, pos.X - 10, pos.Y - 10, size.Width + 10, size.Height + 10, 16, br1)

            ' With centred alignment, the x coordinate is the text's midpoint.
            pos.X += size.Width \ 2 'Center
            ' A darker copy, offset by 2 pixels, is drawn first as a shadow under the lighter
            ' text.
            g.DrawString(mPointsOverlay.ToString(), font, brush2, pos.X + 2, pos.Y + 2, sf)
            g.DrawString(mPointsOverlay.ToString(), font, brush1, pos, sf)

            pen1.Dispose()
            br1.Dispose()
            brush2.Dispose()
            font.Dispose()
            brush1.Dispose()
            sf.Dispose()
        End If
        mIsRendering = False
    End Sub
    ''' <summary>
    ''' Causes rendering of the board on the owner form.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ForceRender()
        If Not mOwnerForm Is Nothing Then evRender.Set()
    End Sub
    Private Sub AutoRender()

        Do
            ' canStopRender is True only while the thread is blocked on the event, which is where
            ' Dispose lets it finish.
            canStopRender = True
            ' An AutoResetEvent holds one pending signal, so a burst of ForceRender calls during a
            ' move becomes a single repaint.
            evRender.WaitOne(-1, True)
            ' Terminate clears doRender and then sets the event, so this wake-up ends the thread.
            If Not doRender Then Exit Sub

            If Not GameState.IsState Then
                canStopRender = False
                RefreshOwnerForm()
            End If
        Loop While doRender
        canStopRender = True
    End Sub
    Private Sub RefreshOwnerForm()
        Dim d As New RefreshOwnerFormDelegate(AddressOf Me.DoRefreshOwnerForm)

        ' Invalidate has to run on the form's thread. Invoke blocks this thread until the UI
        ' thread has run it.
        mOwnerForm.Invoke(d)

    End Sub
    Private Sub DoRefreshOwnerForm()
        If mOwnerForm.Disposing Then Exit Sub

        mOwnerForm.Invalidate()
    End Sub
    Private Sub DominoIsMoving()
        ForceRender()
    End Sub

    ''' <summary>
    ''' Starts the game
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Start()
        Try
            canStopRender = True
            ' The render thread is made once and reused by later Start calls. A new game loop
            ' thread is made every time.
            If Not mOwnerForm Is Nothing AndAlso thRender Is Nothing Then
                thRender = New Thread(AddressOf AutoRender)
                thRender.SetApartmentState(System.Threading.ApartmentState.STA)
                thRender.Name = "AutoRender"
                thRender.Start()
            End If
            doRender = True

            ResetPlayersAndDominos(True)
            If Not mOwnerForm Is Nothing Then PositionDominos()

            doGameLoop = True
            canStopGameLoop = True
            thGameLoop = New Thread(AddressOf GameLoopSub)
            thGameLoop.SetApartmentState(System.Threading.ApartmentState.MTA)
            thGameLoop.Name = "GameLoop"
            thGameLoop.Start()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' User logged in
    ''' </summary>
    ''' <remarks></remarks>
    Private mLoggedUser As RemoteUser

    ''' <summary>
    ''' User logged into the remote server
    ''' </summary>
    Public ReadOnly Property LoggedUser() As RemoteUser
        Get
            Return mLoggedUser
        End Get
    End Property
    ''' <summary>
    ''' Logs in user into the remote server
    ''' </summary>
    ''' <param name="email">User email</param>
    ''' <param name="password">User password</param>
    ''' <returns>True if the login went through</returns>
    ''' <remarks></remarks>
    Public Function LoginIntoServer(ByVal email As String, ByVal password As String) As Boolean
        Dim user() As String = AskServer("login", "email", email, "password", password).Split(ControlChars.Tab)
        If user.Length < 2 Then Return False
        mLoggedUser = New RemoteUser(CInt(user(0)), user(1), -1)
        Return True
    End Function
    ''' <summary>
    ''' Creates or updates a game on the server
    ''' </summary>
    ''' <param name="gameName">Name of the room (Room for two playes, game for four, or game for 2 vs 2 (’Partida’))</param>
    ''' <param name="isUpdating">True if updating, false if creating a game</param>
    ''' <remarks></remarks>
    Public Sub CreateUpdateRemoteGame(ByVal gameName As String, ByVal isUpdating As Boolean)
        Dim rules As String

        mGameName = gameName
        With mGameState
            rules = String.Join(",", .MaxPoints, .OpeningPassPoints, .OpeningPassWins, .AllPassPoints, .AllPassWins, .CapicuaPoints, .CapicuaWins,
                                .WinWithDoublePoints, .WinWithDoubleWins, CInt(.NextToPlay), CInt(.CloseGame), CInt(.CountPoints), .TeamMode)
        End With
        If isUpdating Then
            AskServer("updateroom", "room", mID, "name", gameName, "rules", rules)
        Else
            mID = CInt(AskServer("createroom", "name", gameName, "rules", rules))
        End If
    End Sub
    ''' <summary>
    ''' Reads the rules of a room into the game state, in the order that CreateUpdateRemoteGame sends them
    ''' </summary>
    ''' <param name="roomID">ID of the room</param>
    ''' <remarks></remarks>
    Public Sub UpdateRoomSettingsFromServer(ByVal roomID As Integer)
        Dim rules() As String = AskServer("rules", "room", roomID).Split(","c)

        With mGameState
            .MaxPoints = CShort(rules(0))
            .OpeningPassPoints = CShort(rules(1))
            .OpeningPassWins = CBool(rules(2))
            .AllPassPoints = CShort(rules(3))
            .AllPassWins = CBool(rules(4))
            .CapicuaPoints = CShort(rules(5))
            .CapicuaWins = CBool(rules(6))
            .WinWithDoublePoints = CShort(rules(7))
            .WinWithDoubleWins = CBool(rules(8))
            .NextToPlay = CInt(rules(9))
            .CloseGame = CInt(rules(10))
            .CountPoints = CInt(rules(11))
            .TeamMode = CBool(rules(12))
        End With
    End Sub
    ''' <summary>
    ''' Sends a request to the game server, at the ServerUrl setting, and returns its plain-text reply
    ''' </summary>
    ''' <param name="command">What is asked</param>
    ''' <param name="nameValues">Names of the request's values, each followed by its value</param>
    ''' <remarks></remarks>
    Private Function AskServer(ByVal command As String, ByVal ParamArray nameValues() As Object) As String
        Dim url As String = My.Settings.ServerUrl & command & "?"

        For i As Integer = 0 To nameValues.Length - 2 Step 2
            url &= nameValues(i) & "=" & Uri.EscapeDataString(CStr(nameValues(i + 1))) & "&"
        Next
        Using client As New System.Net.WebClient
            client.Encoding = System.Text.Encoding.UTF8
            Return client.DownloadString(url)
        End Using
    End Function
    ''' <summary>
    ''' ID of the room, related to positions
    ''' </summary>
    ''' <remarks></remarks>
    Private mID As Integer
    Public Property ID() As Integer
        Get
            Return Me.mID
        End Get
        Set(ByVal value As Integer)
            Me.mID = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the game type: local, remote server or client
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property GameType() As GameTypes
        Get
            Return mGameType
        End Get
    End Property
    ''' <summary>
    ''' Thread that controls the game flow
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GameLoopSub()
        Dim gameAbort As Boolean
        Dim state As TurnStates

        mGameState.GameInProgress = True
        mGameState.IsFirstTurn = True
        mGameState.Round = 1

        RaiseEvent GameStatusChanged(TurnStates.GameStart)

        ' The opening play happens before the first wait. A computer's 6-6 has already set
        ' evPlayerPlayed, and the AutoResetEvent stays signalled, so the first WaitOne returns at
        ' once.
        PlayDouble6()
        Do

            canStopGameLoop = True 'Tell Dispose that we can kill the thread.
            ' AddPlayedDomino releases this after a play, a pass in NextTurn or PlayComputer
            ' releases it, and so does Dispose.
            evPlayerPlayed.WaitOne(-1, False)
            If Not doGameLoop Then 'Dispose sets doGameLoop to False and releases the event, so we can terminate the thread
                gameAbort = True
                Exit Do
            End If
            canStopGameLoop = False 'Do not let Dispose kill this thread in the middle of an execution

            mGameState.IsFirstTurn = False
            If mGameState.CurrentPlayer.IsShowingMessage Then Sleep(mDelay * 2)
            state = GameState.CheckTurnState(False)
            RaiseEvent GameStatusChanged(state)

            If mGameType <> GameTypes.Normal Then 'Recording of game has to be supported on client to be able to send actual remote game results
                If mGameState.CurrentPlayer.ID = mLoggedUser.ID Then SendTurnInformationToServer(state)
            End If

            ' Only ClosedAndLoose, Normal and the two opening-pass states move the turn on. A win
            ' or a closed round won keeps the current player, and AllPass leaves the index
            ' unchanged.
            Select Case state
                Case TurnStates.ClosedAndLoose
                    mGameState.CurrentPlayerIndex = GameState.NextPlayerIndex
                    ResetRound()
                Case TurnStates.ClosedAndWon, TurnStates.WinNormal, TurnStates.WinCapicua, TurnStates.WinDouble
                    ResetRound()
                Case TurnStates.AllPass
                    If GameState.CurrentPlayer.IsShowingMessage Then Sleep(mDelay * 2.5)
                    DisableTurns()
                Case TurnStates.Normal, TurnStates.OpeningPass
                    mGameState.CurrentPlayerIndex = GameState.NextPlayerIndex
                    DisableTurns()

                Case TurnStates.OpeningPassNotValid
                    mGameState.CurrentPlayerIndex = GameState.NextPlayerIndex
                    DisableTurns()
            End Select

            ' NextTurn runs on this thread, so a computer's delay and thinking hold the loop until
            ' it plays.
            If GameState.GameInProgress Then NextTurn()

        Loop While GameState.GameInProgress
        If gameAbort Then
            RaiseEvent GameStatusChanged(TurnStates.GameAbort)
        Else
            RaiseEvent GameStatusChanged(TurnStates.GameEnd)
        End If
        canStopGameLoop = True
    End Sub
    ''' <summary>
    ''' Tell the server about what’s going on
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendTurnInformationToServer(ByVal turnState As TurnStates)
        Dim count As Integer = mGameState.PlayedDominos.Count
        Dim play As String = "pass"

        ' A seat that laid a tile this turn owns the last played tile. A seat never passes while its
        ' own tile is the last one: the other three would have passed too, and the round be closed.
        If count > 0 AndAlso mGameState.PlayedDominos(mGameState.LastPlayedIndex).Value = mGameState.CurrentPlayer Then
            With mGameState.LastPlayedDomino
                play = String.Join(",", .ID, .ScoreSide = PlaySides.Left, .GivenValue)
            End With
            count -= 1
        End If
        ' The turn is known by its round, the tiles on the table before it, and its seat.
        AskServer("setturn", "room", mID, "round", mGameState.Round, "count", count, "seat", mGameState.CurrentPlayerIndex, "play", play)
    End Sub
    ''' <summary>
    ''' Game has achieved an stop state
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetRound()
        Dim maxScore As Boolean

        ' Turns are cleared first, so nobody can drag a tile while hands are being counted.
        DisableTurns()

        If mGameState.CountDominosOnRoundEnd Then ShowDominosSum(mGameState.LastWinningPlayerIndex)

        ' The next round's board starts with its first tile at the centre.
        centerDominoOffset = 0

        With GameState
            maxScore = False
            ' Only the first player in list order at or over MaxPoints is credited. In team mode
            ' the partner is credited too.
            For Each p In .Players
                If p.Score >= mGameState.MaxPoints Then
                    maxScore = True
                    Sleep(1000)

                    p.WinCount += 1
                    If .TeamMode Then
                        .TeamPlayer(p.Index).WinCount += 1
                        MsgBox(String.Format("¡'{0}' y '{1}' han ganado la partida!", p.Name, .TeamPlayer(p.Index).Name))
                    Else
                        MsgBox(String.Format("¡'{0}' ha ganado la partida!", p.Name))
                    End If
                    .GameInProgress = False
                    ' Leaves without resetting, so the final hands stay on the board.
                    Exit Sub
                End If
            Next

            ' ShowDominosSum already pauses, so this pause is only for rounds without a count.
            If Not mGameState.CountDominosOnRoundEnd Then Sleep(6000)
            ' maxScore is always False here because the True branch has already left, so scores
            ' carry over into the next round.
            ResetPlayersAndDominos(maxScore)

            ' NextInTurn gives the opening to the player after the current one. Winner gives it
            ' back to the current one.
            Select Case .NextToPlay
                Case CGameState.NextPlayerToPlay.NextInTurn
                    .NextPlayer(.CurrentPlayer.Index).HasTurn = True
                    ' NextTurn plays for the current player.
                    .CurrentPlayerIndex = .NextPlayerIndex
                Case CGameState.NextPlayerToPlay.Winner
                    .CurrentPlayer.HasTurn = True
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Put all dominos face down and play number dominos to each player
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetPlayersAndDominos(ByVal resetHand As Boolean)
        With mGameState

            For Each p In .Players
                ' Scoring history is cleared only for a new game, not between rounds.
                If resetHand Then p.ScoringHistory.Clear() 'Game points
                ' The loop ends only when PlayDomino takes the tile out of the hand. A For Each
                ' would not survive the hand changing under it.
                While p.Dominos.Count > 0
                    p.PlayDomino((p.Dominos(0)))
                End While
            Next

            .PlayedDominos.Clear()
            For Each d In .Dominos
                d.Status = CDomino.StatusConstants.IsAvailable
                d.PaintMode = CDomino.PaintModes.FaceDown
                d.Detach()
                d.MoveStep = 6
            Next

            .ResetRound()
        End With

        If mGameType = GameTypes.RemoteClient Then
            GetPlayersDominosFromServer()
        Else
            With GameState
                For Each p In .Players
                    DistributeDominos(p)
                    PositionDominos(p.Index)
                    p.InfoFollowsDominos = True
                Next
            End With
            If mGameType = GameTypes.RemoteServer Then SendPlayersDominosToServer()
        End If

    End Sub
    ''' <summary>
    ''' Returns true when all players in the current room are connected and ready to start the game, whether it is screen based of out of town online game
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsRoomReady() As Boolean
        Get
            If mGameType = GameTypes.Normal Then Return mGameState.Players.Count = 4
            Return GetUsersOnRoom().Count = 4
        End Get
    End Property
    ''' <summary>
    ''' Waits for the server to send all dominos of the players
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetPlayersDominosFromServer()
        Dim hands() As String = WaitForServer("gethands", "room", mID, "round", mGameState.Round).Split(";"c)

        ' An empty reply means that the game was disposed or terminated while waiting.
        If hands.Length < 4 Then Exit Sub
        With GameState
            For Each p In .Players
                For Each dominoID In hands(p.Index).Split(","c)
                    GiveDomino(p, .Dominos(CInt(dominoID)))
                Next
                PositionDominos(p.Index)
                p.InfoFollowsDominos = True
            Next
        End With
    End Sub
    ''' <summary>
    ''' Sends to the server all dominos of the players
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendPlayersDominosToServer()
        Dim hands As String = String.Join(";", mGameState.Players.Select(Function(p) String.Join(",", p.Dominos.Select(Function(d) d.ID))))

        AskServer("sethands", "room", mID, "round", mGameState.Round, "play", hands)
    End Sub
    ''' <summary>
    ''' Asks the server every ServerRefreshDelay ms until it answers, and stops asking when the game is
    ''' terminated (doRender) or disposed (doGameLoop, which Start sets once the first hands are dealt)
    ''' </summary>
    ''' <returns>The reply, empty when the game stopped first</returns>
    ''' <remarks></remarks>
    Private Function WaitForServer(ByVal command As String, ByVal ParamArray nameValues() As Object) As String
        Dim reply As String = AskServer(command, nameValues)

        Do While reply = "" AndAlso doRender AndAlso (doGameLoop OrElse thGameLoop Is Nothing)
            Sleep(ServerRefreshDelay)
            reply = AskServer(command, nameValues)
        Loop
        Return reply
    End Function
    ''' <summary>
    ''' Counts dominos of the losing players and shows them on screen for comfort
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowDominosSum(ByVal winningPlayer As Integer)
        Dim dominoWidth, i, col, teamPlayerIndex As Integer
        Dim topLeft As Point

        Sleep(2000)

        dominoWidth = 50
        topLeft = mBoardMargins(0)
        col = mOwnerForm.DisplayRectangle.Width - (mBoardMargins(0).X + mBoardMargins(1).X) - 10
        topLeft.X += 10
        topLeft.Y += 10
        mPointsOverlay = 0

        If mGameState.TeamMode Then 'Team
            teamPlayerIndex = mGameState.TeamPlayerIndex(winningPlayer)

            For Each p In mGameState.Players
                p.InfoFollowsDominos = False
                ' OrElse binds looser than And. Under CountPointsMode.All every hand counts;
                ' otherwise only the players outside the winning pair count.
                If mGameState.CountPoints = CGameState.CountPointsMode.All OrElse p <> mGameState.Players(winningPlayer) And p <> mGameState.Players(teamPlayerIndex) Then
                    For Each d In p.Dominos
                        d.MoveStep = 25
                        d.Orientation = CDomino.Orientations.VerticalValue1Top
                        d.DominoSize = dominoWidth

                        d.NewLocation = topLeft
                        d.PaintMode = CDomino.PaintModes.FaceUp
                        ' Team totals rise one pip at a time, 20 ms each, with a repaint per pip.
                        ' A 5-pip tile takes 100 ms plus the 800 ms pause.
                        For i = 1 To d.Value
                            mPointsOverlay += 1
                            Sleep(20)
                            ForceRender()
                        Next
                        Sleep(800)

                        topLeft.X += d.Size.Width + 10
                        ' Tiles are placed in rows starting 10 pixels inside the board's top-left
                        ' corner. A new row starts when x reaches col, which is 10 pixels short of
                        ' the board's right edge.
                        If topLeft.X >= col Then
                            topLeft.X = mBoardMargins(0).X + 10
                            topLeft.Y += d.Size.Height + 10
                        End If

                    Next
                End If
            Next
        Else
            For Each p In mGameState.Players
                p.InfoFollowsDominos = False
                If p <> mGameState.Players(winningPlayer) Then
                    For Each d In p.Dominos
                        d.MoveStep = 25
                        d.Orientation = CDomino.Orientations.VerticalValue1Top
                        d.DominoSize = dominoWidth

                        d.NewLocation = topLeft
                        d.PaintMode = CDomino.PaintModes.FaceUp
                        mPointsOverlay += d.Value
                        Sleep(800)

                        topLeft.X += d.Size.Width + 10
                        If topLeft.X >= col Then
                            topLeft.X = mBoardMargins(0).X + 10
                            topLeft.Y += d.Size.Height + 10
                        End If

                    Next
                End If
            Next

            ForceRender()
        End If
        Sleep(4000)

        ' Hides the points overlay again.
        mPointsOverlay = -1
    End Sub
    ''' <summary>
    ''' Disables the turns of all players
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisableTurns()
        ' Waits half of mDelay, 450 ms by default, before turns go off.
        Sleep(mDelay \ 2)

        For Each p In GameState.Players
            p.HasTurn = False
        Next
    End Sub
    ''' <summary>
    ''' Adds a domino to the table
    ''' </summary>
    ''' <param name="d">Domino to be added to the board</param>
    ''' <param name="insert">When true, domino is at left, else is right</param>
    ''' <remarks></remarks>
    Private Sub AddPlayedDomino(ByRef d As CDomino, ByVal insert As Boolean)
        GameState.AddPlayedDomino(d, insert, False)
        ' Closes the gap left in the hand.
        PositionDominos(GameState.CurrentPlayerIndex)
        ' The signal comes last, so the game loop sees the tile added and the hand repositioned.
        evPlayerPlayed.Set()
    End Sub
    ''' <summary>
    ''' Selects seven dominos and assigns them to a player
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DistributeDominos(ByVal player As CPlayer)
        Dim r1, r2, r3, r4, r5 As Integer

        Do
            Randomize()
            r1 = 1000 * Rnd()
            r2 = 3000 * Rnd()

            If r2 < r1 Then Randomize()

            Do
                ' Rnd is in [0, 1), so 28 * Rnd() + 1 rounds to 1..29 and r3 to 0..28. The value
                ' 28 is past the last tile, and the check below rejects it.
                r3 = CInt(28 * Rnd() + 1) - 1
                If r3 < 28 Then
                    r4 = r1 * Rnd()
                    r5 = r2 * Rnd()
                    If r4 = r5 OrElse r4 <= 0 Then Exit Do
                End If
            Loop

            ' A tile that is not available is skipped and another draw is made. The outer loop
            ' ends only at exactly seven tiles, so it needs seven available tiles; four players
            ' take all 28.
            If GameState.Dominos(r3).Status = CDomino.StatusConstants.IsAvailable Then
                GiveDomino(player, GameState.Dominos(r3))
            End If
        Loop While player.Dominos.Count() <> 7
    End Sub
    ''' <summary>
    ''' Puts a domino in a player's hand
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GiveDomino(ByVal player As CPlayer, ByVal d As CDomino)
        player.AddDomino(d)

        ' Human tiles are face up and can be dragged. Computer tiles are face down and
        ' fixed.
        If player.PlayerType = CPlayer.PlayerTypes.Human Then
            d.PaintMode = CDomino.PaintModes.FaceUp
            d.CanMove = True
        Else
            d.PaintMode = CDomino.PaintModes.FaceDown
            d.CanMove = False
        End If
        ' Switching the orientation turns every tile of the hand, the new one included.
        If player.DominosOrientation = CDomino.Orientations.VerticalValue1Top Then
            player.DominosOrientation = CDomino.Orientations.VerticalValue1Bottom
        Else
            player.DominosOrientation = CDomino.Orientations.VerticalValue1Top
        End If
    End Sub

    Private mGameType As GameTypes


    ''' <summary>
    ''' Game state
    ''' </summary>
    ''' <remarks></remarks>
    Private mGameState As CGameState
    Public Property GameState() As CGameState
        Get
            Return mGameState
        End Get
        Set(ByVal value As CGameState)
            mGameState = value
        End Set
    End Property

    ''' <summary>
    '''Game initialization
    ''' </summary>
    ''' <param name="initFrom">If initialized from saved game, loads it, else creates new game with defined max score</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef initFrom As CGameState, Optional ByVal DefaultPlayerType As CPlayer.PlayerTypes = CPlayer.PlayerTypes.Undefined)
        ' No form, events, threads or tiles are made here. Dispose allows for the missing events.
        mGameState = New CGameState(Me, True, initFrom, DefaultPlayerType)
    End Sub
    ''' <summary>
    ''' New CGame object
    ''' </summary>
    ''' <param name="ownerForm">Owner form</param>
    ''' <param name="gameType">Game is normal, acts like server or like client</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef ownerForm As Form, ByVal gameType As GameTypes)
        evPlayerPlayed = New AutoResetEvent(False)
        evRender = New AutoResetEvent(False)
        mGameState = New CGameState(Me, False, Nothing, CPlayer.PlayerTypes.Undefined)
        mOwnerForm = ownerForm

        mBackColor = Color.DarkKhaki
        mBoardBackColor = New SolidBrush(Color.GreenYellow)

        mGameType = gameType

        ' Handlers attach straight to ownerForm, so this constructor needs a form.
        AddEventHandlers()
        CreateDominos()
    End Sub
    Public Const ServerRefreshDelay As Integer = 3000
    Private canStopGameLoop As Boolean
    Private doGameLoop As Boolean 'set to true to run thread, false to kill it
    Private evPlayerPlayed As AutoResetEvent 'Signals when a player has made it’s play to the game loop thread
    Private thGameLoop As Thread 'Thread in charge of the game dynamic
    Private canStopRender As Boolean
    Private doRender As Boolean 'set to true to run thread, flase to kill it
    Private evRender As AutoResetEvent 'Signals render thread to draw game board and records
    Private thRender As Thread

    ''' <summary>
    ''' Index 0 holds the left (X) and top (Y) margins, and index 1 the right and bottom ones.
    ''' Render recomputes them from hand sizes.
    ''' </summary>
    Private mBoardMargins() As Point = New Point(1) {New Point(20, 20), New Point(20, 20)}
    Private mBoardBackColor As SolidBrush
    Private mBoardBorderColor As Pen = New Pen(Color.Black, 2)
    ''' <summary>
    ''' -1 hides the points overlay.
    ''' </summary>
    Private mPointsOverlay As Integer = -1
    Private mGameName As String
    Private mIsRendering As Boolean

    Private mOwnerForm As Form
    ''' <summary>
    ''' Base pacing in milliseconds. Waits use it whole, doubled, times 2.5 and halved.
    ''' </summary>
    Private mDelay As Integer = 900
    Private mBackColor As Color

    Private mIsSuggesting As Boolean
    Private mIsPaused As Boolean

    Private mBoardBackImage As Image
    Private mBoardBackImageFixed As Image
    Private mDominoBackImage As Image
    Private centerDominoOffset As Integer

    ''' <summary>
    ''' Color rendering via code, for fast background changing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Event BoardBackColorChanged()
    Public Property BoardBackColor() As Color
        Get
            Return mBoardBackColor.Color
        End Get
        Set(ByVal value As Color)
            mBoardBackColor.Dispose()
            mBoardBackColor = New SolidBrush(value)
            RaiseEvent BoardBackColorChanged()
        End Set
    End Property
    Public Property BoardBorderColor() As Color
        Get
            Return mBoardBorderColor.Color
        End Get
        Set(ByVal value As Color)
            mBoardBorderColor = New Pen(value, 2)
        End Set
    End Property

    Public Event BackColorChanged()
    Public Property BackColor() As Color
        Get
            Return mBackColor
        End Get
        Set(ByVal value As Color)
            mBackColor = value
            RaiseEvent BackColorChanged()
        End Set
    End Property


    ''' <summary>
    ''' Adds the handlers for mouse and form paint events
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddEventHandlers()
        AddHandler mOwnerForm.MouseDown, AddressOf Me.MouseDown
        AddHandler mOwnerForm.MouseMove, AddressOf Me.MouseMove
        AddHandler mOwnerForm.MouseUp, AddressOf Me.MouseUp
        AddHandler mOwnerForm.DoubleClick, AddressOf Me.ChangeOrientation
        AddHandler mOwnerForm.Resize, AddressOf Me.delPositionDominos
        AddHandler mOwnerForm.Paint, AddressOf Me.delRender
    End Sub
    Private Sub delRender(ByVal sender As Object, ByVal e As PaintEventArgs)
        Render(e.Graphics, Me.mOwnerForm.DisplayRectangle)
    End Sub

    Private Sub delPositionDominos(ByVal sender As Object, ByVal e As System.EventArgs)
        PositionDominos()
        FormatBackImage()
    End Sub
    ''' <summary>
    ''' Create 28 dominos with their unique identifier
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateDominos()
        Dim i, j, n As Integer

        ' j is the lower value and i runs from j to 6, so each pair appears once: 7+6+...+1 = 28
        ' tiles. IDs run 0..27 in this order, so 0-0 is 0, 0-6 is 6, 1-1 is 7 and 6-6 is 27.
        For j = 0 To 6
            For i = j To 6
                mGameState.Dominos.Add(New CDomino(j, i, Me)) 'Problem RefreshForm OwnerForm is nothing now we must not attach to it
                With mGameState.Dominos(mGameState.Dominos.Count - 1)
                    .Status = CDomino.StatusConstants.IsAvailable
                    .ID = n
                    n += 1

                    ' Tiles repaint while moving only in a game that has a form.
                    If mOwnerForm IsNot Nothing Then AddHandler .Moving, AddressOf Me.DominoIsMoving
                End With

            Next
        Next
    End Sub


    ''' <summary>
    ''' Set pointer to selected domino depending on mouse location over the form, if it hits a domino.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' When tiles overlap, the first hit in the Dominos list wins.
        mGameState.SelectedDomino = GetDominoAt(e.X, e.Y)

        If Not mGameState.SelectedDomino Is Nothing Then
            If mGameState.SelectedDomino.CanMove Then
                mGameState.SelectedDomino.MouseDown(e)
                mOwnerForm.Cursor = Cursors.NoMove2D
            Else
                ' A tile that cannot move is not kept selected, so MouseUp treats the click as
                ' landing on empty space.
                mGameState.SelectedDomino = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Releases selected domino and finds out if it is over any empty circle
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim thSuggest As Thread

        If Not mGameState.SelectedDomino Is Nothing Then
            mGameState.SelectedDomino.MouseUp(e)
            If mGameState.SelectedDomino.CanMove Then HandleUserPlay(mGameState.SelectedDomino, e)
            mGameState.SelectedDomino = Nothing
        ElseIf Not mIsSuggesting AndAlso Not mGameState.CurrentPlayer Is Nothing AndAlso mGameState.CurrentPlayer.PlayerType = CPlayer.PlayerTypes.Human Then
            With mGameState.CurrentPlayer
                ' A click on the current human's hit area, with no tile picked, has the computer
                ' logic play for that player on another thread. mIsSuggesting blocks a second
                ' request until the first ends.
                If .HasTurn AndAlso .TestHit(e.X, e.Y) Then 'Domino to be played by computer
                    mIsSuggesting = True
                    .DeepThinkingPercentage = 0.001
                    thSuggest = New Thread(AddressOf SuggestDomino)

                    thSuggest.Start()

                End If
            End With
        End If
        mOwnerForm.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Moves selected domino
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim newCursor As Cursor

        newCursor = Cursors.Default
        If Not mGameState.SelectedDomino Is Nothing Then
            newCursor = Cursors.NoMove2D
            mGameState.SelectedDomino.MouseMove(e)
        ElseIf Not mIsSuggesting AndAlso Not mGameState.CurrentPlayer Is Nothing AndAlso mGameState.CurrentPlayer.PlayerType = CPlayer.PlayerTypes.Human Then
            With mGameState.CurrentPlayer
                If .HasTurn AndAlso .TestHit(e.X, e.Y) Then 'Domino to be played by computer
                    newCursor = Cursors.Hand
                End If
            End With
        End If

        mOwnerForm.Cursor = newCursor
    End Sub
    ''' <summary>
    ''' Human needs a suggestion regarding what domino to play
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SuggestDomino()
        mGameState.CurrentPlayer.Play(mGameState, 0)
        mGameState.CurrentPlayer.DeepThinkingPercentage = 0
        mIsSuggesting = False
    End Sub

    ''' <summary>
    ''' Return the domino under the mouse, if any
    ''' </summary>
    ''' <param name="x">Mouse position X</param>
    ''' <param name="y">Mouse position Y</param>
    ''' <returns>The domino if found, if none nothing is returned</returns>
    ''' <remarks></remarks>
    Private Function GetDominoAt(ByVal x As Integer, ByVal y As Integer) As CDomino
        If mGameState.Dominos Is Nothing Then Return Nothing

        For Each d In mGameState.Dominos
            If d.Hit(x, y) Then
                Return d
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the domino that the selected domino is over, getting the one under the mouse first, or the one
    ''' in the center, in case user is not pointing to piece.
    ''' </summary>
    ''' <param name="ds">Domino to be played by user</param>
    ''' <param name="x">X coordinate of mouse</param>
    ''' <param name="y">Y coordinate of mouse</param>
    Public Function GetDominoUnderneath(ByRef ds As CDomino, ByVal x As Integer, ByVal y As Integer) As CDomino
        For Each d In mGameState.Dominos
            ' The dragged tile is itself under the mouse, so it is skipped.
            If d <> ds AndAlso d.Hit(x, y) Then
                Return d
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Position dominos in their location
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PositionDominos(Optional ByVal LimitPlayer As Integer = -1, Optional ByVal IsRecursing As Boolean = False)
        Static lastHeight As Integer
        Static lastWidth As Integer
        Dim d As CDomino
        Dim direction, lastDirection As Directions
        Dim d1, d2 As CDomino
        Dim x, y As Integer

        If mGameState.Players.Count < 4 Then
            ' With fewer than four players there is nothing to lay out, so the form is only
            ' repainted.
            RefreshOwnerForm()
            Exit Sub
        End If

        Dim i As Integer

        ' Hands are laid out again only when the form size has changed since the last call or when
        ' one player is named.
        If Not IsRecursing Then
            If lastWidth <> mOwnerForm.Width OrElse lastHeight <> mOwnerForm.Height OrElse LimitPlayer <> -1 Then
                lastWidth = mOwnerForm.Width
                lastHeight = mOwnerForm.Height
                With mGameState.Players.Item(0)
                    If .Dominos.Count > 0 Then
                        If LimitPlayer = -1 OrElse LimitPlayer = i Then
                            ' Centres player 0's row along the bottom edge, with each tile taking
                            ' its width plus 5 pixels. For a 1000-pixel area and seven 40-pixel
                            ' tiles, x = 500 - 7 * 45 \ 2 = 500 - 157 = 343.
                            x = mOwnerForm.DisplayRectangle.Width \ 2 - mGameState.Players.Item(i).Dominos.Count * (5 + mGameState.Players.Item(i).DominosWidth) \ 2
                            y = mOwnerForm.DisplayRectangle.Height - .DominosHeight - 10
                            For Each d In mGameState.Players.Item(i).Dominos
                                d.NewLocation = New Point(x, y)
                                x += mGameState.Players.Item(i).DominosWidth + 5
                            Next
                        End If
                    End If
                End With

                ' Seats follow NextPlayerIndex from index 0: the bottom row, then the right
                ' column, the top row and the left column.
                i = mGameState.NextPlayerIndex(i)
                If LimitPlayer = -1 OrElse LimitPlayer = i Then
                    mGameState.Players.Item(i).DominosOrientation = CDomino.Orientations.HorizontalValue1Left
                    x = mOwnerForm.DisplayRectangle.Width - mGameState.Players.Item(i).DominosWidth - 10
                    y = mBoardMargins(0).Y + (mOwnerForm.Height - mBoardMargins(0).Y - mBoardMargins(1).Y) \ 2 - mGameState.Players(i).Dominos.Count * (5 + mGameState.Players(i).DominosHeight) \ 2
                    For Each d In mGameState.Players.Item(i).Dominos
                        d.NewLocation = New Point(x, y)
                        y += d.Height + 5
                    Next
                End If

                i = mGameState.NextPlayerIndex(i)
                If LimitPlayer = -1 OrElse LimitPlayer = i Then
                    mGameState.Players.Item(i).DominosOrientation = CDomino.Orientations.VerticalValue1Bottom
                    x = mOwnerForm.DisplayRectangle.Width \ 2 - mGameState.Players(i).Dominos.Count * (5 + mGameState.Players(i).DominosWidth) \ 2
                    y = 5
                    For Each d In mGameState.Players.Item(i).Dominos
                        d.NewLocation = New Point(x, y)
                        x += mGameState.Players(i).DominosWidth + 5
                    Next
                End If

                i = mGameState.NextPlayerIndex(i)
                If LimitPlayer = -1 OrElse LimitPlayer = i Then
                    mGameState.Players.Item(i).DominosOrientation = CDomino.Orientations.HorizontalValue1Left
                    x = 3
                    y = mBoardMargins(0).Y + (mOwnerForm.DisplayRectangle.Height - mBoardMargins(0).Y - mBoardMargins(1).Y) \ 2 - mGameState.Players(i).Dominos.Count * (5 + mGameState.Players(i).DominosHeight) \ 2
                    For Each d In mGameState.Players.Item(i).Dominos
                        d.NewLocation = New Point(x, y)
                        y += d.Height + 5
                    Next
                End If
            End If
        End If

        If mGameState.PlayedDominos.Count = 0 Then Exit Sub

        direction = Directions.Right
        lastDirection = Directions.Left
        ' centerDominoOffset picks the tile drawn at the board centre. ResetRound sets it back to
        ' 0, and the edge checks below shift it. d1 follows the left end of the chain and d2 the
        ' right end.
        d1 = mGameState(centerDominoOffset) 'First dominio
        d2 = mGameState(centerDominoOffset) 'First dominio
        If d1 Is Nothing OrElse d2 Is Nothing Then Exit Sub

        Dim tl As Point
        Dim s As Size

        tl = New Point(mBoardMargins(0).X, mBoardMargins(0).Y)
        s = New Size(mOwnerForm.Width - mBoardMargins(0).X - mBoardMargins(1).X - 64, mOwnerForm.Height - mBoardMargins(0).Y - mBoardMargins(1).Y)

        d1.ZOrder = CDomino.ZOrders.Bottom

        ' Centres the anchor in the board area. The width of s leaves 64 pixels more on the right
        ' than the margins alone.
        d1.NewLocation = New Point(tl.X + (s.Width - d1.Width) \ 2, tl.Y + (s.Height - d1.Height) \ 2)
        If mGameState.PlayedDominos.Count = 1 Then Exit Sub


        ' Lays out the right arm, starting from the tile after the anchor. Each tile moves through
        ' the states Right, SwitchUp, Up, SwitchLeft and Left. A Switch state places the corner
        ' tile, and the state after it carries on the new run.
        For i = (mGameState.FirstPlayedIndex + centerDominoOffset + 1) To mGameState.PlayedDominos.Count - 1
            With mGameState.PlayedDominos(i).Key
                .ResetOrientation()

                ' Tiles on the first right run are Bottom and all others are Top. Render draws Top
                ' tiles last, so corners and returning runs sit above the first run.
                If direction = Directions.Right Then
                    .ZOrder = CDomino.ZOrders.Bottom
                Else
                    .ZOrder = CDomino.ZOrders.Top
                End If

                Select Case direction
                    Case Directions.Right 'Right
                        ' Leaves room for the next tile's extra width when that tile is a double,
                        ' so the turn comes before a double would cross the right edge.
                        If (d2.NewLocation.X + d2.Width + 2 + .Width + IIf(NextIsDouble(i), .RealWidth, 0)) >= tl.X + s.Width Then
                            ' Stepping i back makes the For loop lay this same tile again in the
                            ' new direction instead of skipping it.
                            i -= 1
                            direction = Directions.SwitchUp
                        Else
                            .QueLocation = New Point(d2.NewLocation.X + d2.Width + 2, d2.NewLocation.Y + (d2.Height - .Height) \ 2)
                            .SetQueLocation()
                            d2 = mGameState.PlayedDominos(i).Key
                        End If

                    Case Directions.SwitchUp, Directions.Up 'Right
                        If .IsDouble Then
                            If direction = Directions.Up Then .RotateLeft()
                        Else
                            .RotateLeft()
                        End If

                        If direction = Directions.SwitchUp Then
                            d2.ZOrder = CDomino.ZOrders.Top
                            If PreviousIsDouble(i) Then
                                .QueLocation = New Point(d2.NewLocation.X + d2.Width - .Width, d2.NewLocation.Y - .Height - 2)
                            Else
                                .QueLocation = New Point(d2.NewLocation.X + d2.Width + 2, d2.NewLocation.Y - .Height \ 2)
                            End If
                        Else
                            .QueLocation = New Point(d2.NewLocation.X + (d2.Width - .Width) \ 2, d2.NewLocation.Y - .Height - 2)
                        End If

                        If .QueLocation.Y - .RealWidth \ 2 <= tl.Y Then
                            i -= 1
                            direction = Directions.SwitchLeft
                        Else
                            .SetQueLocation()
                            d2 = mGameState.PlayedDominos(i).Key
                            direction = Directions.Up
                        End If

                    Case Directions.SwitchLeft, Directions.Left 'Left
                        If direction = Directions.SwitchLeft AndAlso .IsDouble Then
                            d = mGameState.PlayedDominos(i - 1).Key
                            d2.RotateLeft()
                            d2.NewLocation = New Point(d.NewLocation.X - d.Width \ 2, d.NewLocation.Y + d2.Height)
                        End If

                        If Not .IsDouble Then
                            .RotateLeft()
                            .RotateLeft()
                        End If

                        If direction = Directions.SwitchLeft AndAlso Not .IsDouble Then
                            .NewLocation = New Point(d2.NewLocation.X - .Width - 2, d2.NewLocation.Y)
                        Else
                            .NewLocation = New Point(d2.NewLocation.X - .Width - 2, d2.NewLocation.Y + (d2.Height - .Height) \ 2)
                        End If
                        d2 = mGameState.PlayedDominos(i).Key
                        ' If the left-running arm would reach the board's left edge, the anchor
                        ' moves one tile along the chain and the layout runs once more.
                        ' IsRecursing stops any further shift and skips the hand layout.
                        If .NewLocation.X - .RealWidth - .RealWidth \ 2 <= tl.X AndAlso Not IsRecursing Then
                            centerDominoOffset += 1
                            PositionDominos(, True)
                            Exit Sub
                        Else
                            direction = Directions.Left
                        End If

                End Select

                .Direction = direction
            End With
        Next

        ' Lays out the left arm backwards from the tile before the anchor. It mirrors the right
        ' arm: Left, SwitchDown, Down, SwitchRight, Right.
        For i = mGameState.FirstPlayedIndex + centerDominoOffset - 1 To 0 Step -1
            If mGameState.PlayedDominos(i).Key IsNot Nothing Then
                With mGameState.PlayedDominos(i).Key
                    .ResetOrientation()

                    If lastDirection = Directions.Left Then
                        .ZOrder = CDomino.ZOrders.Bottom
                    Else
                        .ZOrder = CDomino.ZOrders.Top
                    End If

                    Select Case lastDirection
                        Case Directions.Left 'left
                            If (d1.NewLocation.X - .Width - 2 - IIf(PreviousIsDouble(i), .RealWidth, 0)) <= tl.X + .Width \ 2 Then
                                ' Stepping i forward makes the Step -1 loop lay this same tile
                                ' again in the new direction.
                                i += 1
                                lastDirection = Directions.SwitchDown
                            Else
                                .QueLocation = New Point(d1.NewLocation.X - .Width - 2, d1.NewLocation.Y + (d1.Height - .Height) \ 2)
                                .SetQueLocation()
                                d1 = mGameState.PlayedDominos(i).Key
                            End If

                        Case Directions.SwitchDown, Directions.Down
                            If .IsDouble Then
                                If lastDirection = Directions.Down Then .RotateLeft()
                            Else
                                .RotateLeft()
                            End If

                            If lastDirection = Directions.SwitchDown Then
                                If NextIsDouble(i) Then
                                    .QueLocation = New Point(d1.NewLocation.X, d1.NewLocation.Y + d1.Height + 2)
                                Else
                                    .QueLocation = New Point(d1.NewLocation.X - .Width - 2, d1.NewLocation.Y + d1.Height - .Height \ 2)
                                End If
                            Else
                                .QueLocation = New Point(d1.NewLocation.X + (d1.Width - .Width) \ 2, d1.NewLocation.Y + d1.Height + 2)
                            End If

                            If .QueLocation.Y + .RealHeight + IIf(.IsDouble, .RealWidth, .RealHeight) >= tl.Y + s.Height Then
                                i += 1
                                lastDirection = Directions.SwitchRight
                            Else
                                .SetQueLocation()
                                d1 = mGameState.PlayedDominos(i).Key
                                lastDirection = Directions.Down
                            End If

                        Case Directions.Right, Directions.SwitchRight
                            If lastDirection = Directions.SwitchRight AndAlso .IsDouble Then
                                d = mGameState.PlayedDominos(i + 2).Key
                                d1.RotateLeft()
                                d1.NewLocation = New Point(d.NewLocation.X + d.Width + 2, d.NewLocation.Y + IIf(d.IsDouble, 0, d.Height - d1.Height))
                            End If

                            If Not .IsDouble Then
                                .RotateLeft()
                                .RotateLeft()
                            End If

                            If lastDirection = Directions.SwitchRight AndAlso Not .IsDouble Then
                                .NewLocation = New Point(d1.NewLocation.X + d1.Width + 2, d1.NewLocation.Y + d1.Height - .Height)
                            Else
                                .NewLocation = New Point(d1.NewLocation.X + d1.Width + 2, d1.NewLocation.Y + (d1.Height - .Height) \ 2)
                            End If
                            d1 = mGameState.PlayedDominos(i).Key
                            ' Mirror of the left-edge case: the anchor moves one tile toward the
                            ' start of the list and the layout runs once more.
                            If .NewLocation.X + .RealWidth + .RealWidth \ 2 >= tl.X + s.Width AndAlso Not IsRecursing Then
                                centerDominoOffset -= 1
                                PositionDominos(, True)
                                Exit Sub
                            Else
                                lastDirection = Directions.Right
                            End If
                    End Select

                    .Direction = lastDirection
                End With
            End If
        Next
    End Sub

    Private Function NextIsDouble(ByVal i As Integer) As Boolean
        ' A position past either end of the list counts as not double.
        If i < mGameState.PlayedDominos.Count - 1 Then
            Return mGameState.PlayedDominos(i + 1).Key.IsDouble
        End If
        Return False
    End Function
    Private Function PreviousIsDouble(ByVal i As Integer) As Boolean
        If i > 0 Then
            Return mGameState.PlayedDominos(i - 1).Key.IsDouble
        End If
        Return False
    End Function
    ''' <summary>
    ''' Change domino orientation, from vertical to horizontal and viceversa
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ChangeOrientation(ByVal sender As Object, ByVal e As EventArgs)
        If mGameState.SelectedDomino Is Nothing Then Exit Sub
        ' Any orientation other than VerticalValue1Bottom becomes VerticalValue1Bottom, so a
        ' horizontal tile turns vertical.
        If mGameState.SelectedDomino.Orientation = CDomino.Orientations.VerticalValue1Bottom Then
            mGameState.SelectedDomino.Orientation = CDomino.Orientations.VerticalValue1Top
        Else
            mGameState.SelectedDomino.Orientation = CDomino.Orientations.VerticalValue1Bottom
        End If
    End Sub

    ''' <summary>
    ''' Triggers actions that follow the addition of a domino to the board by user
    ''' </summary>
    ''' <param name="ds">Domino played by the user</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HandleUserPlay(ByRef ds As CDomino, ByVal e As MouseEventArgs)
        Dim d As CDomino
        Dim droppedOnBoard As Boolean
        Dim dLeftXP, dRightXP, dLeftYP, dRightYP, dLeftP, dRightP As Integer

        d = GetDominoUnderneath(ds, e.X, e.Y)
        ' A tile that was just played is already on the board.
        If ds = mGameState.LastPlayedDomino Then Exit Sub

        If Not d Is Nothing Then
            For Each p In mGameState.Players
                ' Dropping onto another tile of a human's hand reorders that hand instead of
                ' playing.
                If p.PlayerType = CPlayer.PlayerTypes.Human AndAlso p.HasDomino(d) Then 'if user is trying to play over an existing domino
                    p.ReorderDominos(d, ds)
                    PositionDominos(p.Index)
                    Exit Sub
                End If
            Next
        End If

        ' A tile whose owner does not have the turn goes back to the hand.
        For Each p In mGameState.Players
            If p.HasDomino(ds) Then
                If p.HasTurn Then
                    Exit For
                Else
                    PositionDominos(p.Index)
                    Exit Sub
                End If
            End If
        Next

        ' droppedOnBoard is True when the tile's vertical centre lies above the bottom margin,
        ' meaning it was dropped on the board and not on the bottom hand row, and no suggestion is
        ' running.
        droppedOnBoard = (ds.Top + ds.RealHeight \ 2 < mOwnerForm.DisplayRectangle.Height - mBoardMargins(1).Y) And Not mIsSuggesting
        If d Is Nothing Then   'if is not over any domino, check if we can open the board, or find the nearest domino if any

            If mGameState.IsFirstTurn AndAlso droppedOnBoard Then 'to start, first user needs to play only on the center
                ' In the first round the empty board takes only 6-6. Later rounds may open with
                ' any tile.
                If mGameState.PlayedDominos.Count = 0 AndAlso mGameState.Round = 1 Then
                    If ds.Is(6, 6) Then
                        ds.GivenValue = 6
                        ds.BackColor = Color.White
                        AddPlayedDomino(ds, False)
                        Exit Sub
                    End If
                Else
                    ds.BackColor = Color.White
                    AddPlayedDomino(ds, False)
                    Exit Sub
                End If
            ElseIf droppedOnBoard Then
                If mGameState.PlayedDominos.Count = 1 Then
                    d = mGameState.PlayedDominoLeft
                Else
                    dLeftXP = mGameState.PlayedDominoLeft.NewLocation.X - ds.Left
                    dLeftYP = mGameState.PlayedDominoLeft.NewLocation.Y - ds.Top
                    dRightXP = mGameState.PlayedDominoRight.NewLocation.X - ds.Left
                    dRightYP = mGameState.PlayedDominoRight.NewLocation.Y - ds.Top

                    ' The nearest open end is chosen by straight-line distance from the tile's
                    ' top-left corner. Offsets of 30 and 40 pixels give 50.
                    dLeftP = CInt(Math.Sqrt(dLeftXP ^ 2 + dLeftYP ^ 2)) 'Calculates distances from both sides of the board to the mouse position, in order 
                    dRightP = CInt(Math.Sqrt(dRightXP ^ 2 + dRightYP ^ 2)) 'to get filter not dominos but board sides

                    If dLeftP < dRightP Then 'Finds the best match
                        d = mGameState.PlayedDominoLeft
                    Else
                        d = mGameState.PlayedDominoRight
                    End If
                End If
            End If
        End If

        If Not d Is Nothing Then 'We have, here, a place to play our domino
            Dim addLeft, dominoMatch As Boolean

            dominoMatch = False
            If mGameState.PlayedDominos.Count = 1 Then
                ' With one tile down: if it is a double, the side is chosen by which half of the
                ' form the dragged tile is in. Otherwise the right end is tried before the left.
                If d.IsDouble Then
                    If ds.Value1 = mGameState.ValidMoveLeft OrElse ds.Value2 = mGameState.ValidMoveLeft Then
                        dominoMatch = True
                        addLeft = ds.NewLocation.X < mOwnerForm.Width / 2
                    End If
                Else
                    If ds.Value1 = mGameState.ValidMoveRight OrElse ds.Value2 = mGameState.ValidMoveRight Then
                        dominoMatch = True
                        addLeft = False
                    ElseIf ds.Value1 = mGameState.ValidMoveLeft OrElse ds.Value2 = mGameState.ValidMoveLeft Then
                        dominoMatch = True
                        addLeft = True
                    End If
                End If
            ElseIf d = mGameState.PlayedDominoRight Then
                If ds.Value1 = mGameState.ValidMoveRight OrElse ds.Value2 = mGameState.ValidMoveRight Then
                    dominoMatch = True
                    addLeft = False
                End If
            ElseIf d = mGameState.PlayedDominoLeft Then
                If ds.Value1 = mGameState.ValidMoveLeft OrElse ds.Value2 = mGameState.ValidMoveLeft Then
                    dominoMatch = True
                    addLeft = True
                End If
            End If

            If dominoMatch Then
                ds.BackColor = Color.White
                ' The given value is set before the tile joins the chain, from the end it joins.
                ds.ScoreSide = IIf(addLeft, PlaySides.Left, PlaySides.Right)
                mGameState.SetGivenValue(ds)
                AddPlayedDomino(ds, addLeft)
                Exit Sub
            End If
        End If
        ' With no valid place, the current hand is laid out again, which sends the tile back.
        PositionDominos(mGameState.CurrentPlayerIndex)
    End Sub

    ''' <summary>
    ''' At start of the game, one of the players is forced to play the double 6 domino if present
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PlayDouble6()
        Dim i As Integer

        For i = 0 To mGameState.Players.Count - 1
            ' CurrentPlayerIndex moves with the scan. If nobody holds 6-6, it is left at the last
            ' player.
            mGameState.CurrentPlayerIndex = i
            If mGameState.CurrentPlayer.HasDomino(6, 6) Then
                ' A computer plays the 6-6 at once, unless this machine is a RemoteClient. Otherwise
                ' the holder keeps the turn, and the loop waits for a drag or, for a seat of
                ' another machine, for the server.
                If mGameState.CurrentPlayer.PlayerType = CPlayer.PlayerTypes.Computer AndAlso mGameType <> GameTypes.RemoteClient Then 'computers do autmatic plays
                    For Each d In mGameState.CurrentPlayer.Dominos
                        If d.Is(6, 6) Then
                            mGameState.CurrentPlayer.HasTurn = True
                            mGameState.CurrentPlayer.DeepThinkingPercentage = 1

                            Sleep(mDelay)
                            mGameState.CurrentPlayer.PlayDomino(d)

                            AddPlayedDomino(d, False)
                            d.GivenValue = 6
                            Exit Sub
                        End If
                    Next
                Else
                    mGameState.CurrentPlayer.HasTurn = True
                    If mGameType = GameTypes.Normal Then
                        Exit For
                    ElseIf mGameState.CurrentPlayer.ID <> mLoggedUser.ID Then
                        WaitForPlayInfoFromServer()
                    End If
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Determines next player turn
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub NextTurn()

        Dim hasMatch As Boolean

        mGameState.PreviousPlayer.HasTurn = False

        mGameState.CurrentPlayer.HasTurn = True
        Select Case mGameState.CurrentPlayer.PlayerType
            Case CPlayer.PlayerTypes.Computer 'Computer to think and play
                If mGameType = GameTypes.RemoteClient Then
                    WaitForPlayInfoFromServer()
                Else
                    Sleep(mDelay)
                    PlayComputer()
                End If


            Case CPlayer.PlayerTypes.Human, CPlayer.PlayerTypes.Remote 'User points to a domino and the MouseUp handler is triggered
                ' Both ends at -1 means an empty board, where any tile may open, so the match
                ' check is skipped and the seat plays as if it had a match.
                hasMatch = True
                If mGameState.ValidMoveLeft <> mGameState.ValidMoveRight OrElse mGameState.ValidMoveLeft <> -1 Then
                    hasMatch = False 'Looking for one domino that match any empty side of the board 
                    For Each d In mGameState.CurrentPlayer.Dominos
                        With d
                            If .Value1 = mGameState.ValidMoveLeft OrElse _
                                .Value1 = mGameState.ValidMoveRight OrElse _
                                .Value2 = mGameState.ValidMoveLeft OrElse _
                                .Value2 = mGameState.ValidMoveRight Then

                                hasMatch = True
                                Exit For
                            End If
                        End With
                    Next
                End If
                If hasMatch Then
                    If mGameType <> GameTypes.Normal AndAlso mGameState.CurrentPlayer.ID <> mLoggedUser.ID Then WaitForPlayInfoFromServer()
                Else
                    mGameState.CurrentPlayer.Message = "Tu pasas...." 'Doesn't have a match
                    ' Having no matching tile is a pass: the loop is released without a play.
                    evPlayerPlayed.Set()
                End If

            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' List of available online play rooms
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetAvailableOnLinePlayRooms() As List(Of OnlinePlayRoom)
        Dim rooms As New List(Of OnlinePlayRoom)

        For Each line In AskServer("rooms").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim room() As String = line.Split(ControlChars.Tab)
            rooms.Add(New OnlinePlayRoom(CInt(room(0)), room(1), New Date(CLng(room(2))), CInt(room(3))))
        Next
        Return rooms
    End Function
    ''' <summary>
    ''' Loggin into available online game
    ''' </summary>
    ''' <param name="roomID">ID of game to login into</param>
    ''' <remarks></remarks>
    Public Sub LoginIntoRoom(ByVal roomID As Integer, Optional ByVal position As Integer = -1)
        AskServer("seat", "room", roomID, "user", mLoggedUser.ID, "position", position)
        mID = roomID
    End Sub
    ''' <summary>
    ''' Logout from current online game
    ''' </summary>
    ''' <param name="roomID">ID of game to logout from</param>
    ''' <remarks></remarks>
    Public Sub LogoutFromRoom(ByVal roomID As Integer)
        AskServer("leave", "room", roomID, "user", mLoggedUser.ID)
    End Sub
    ''' <summary>
    ''' Gets list of players in the room
    ''' If roomID is omitted, uses current for currently connected rooms
    ''' </summary>
    ''' <param name="roomID">ID of rom to inspect</param>
    ''' <remarks></remarks>
    Public Function GetUsersOnRoom(Optional ByVal roomID As Integer = -1) As List(Of RemoteUser)
        Dim users As New List(Of RemoteUser)

        If roomID = -1 Then roomID = mID
        ' The server lists the seated users in seat order.
        For Each line In AskServer("users", "room", roomID).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim user() As String = line.Split(ControlChars.Tab)
            users.Add(New RemoteUser(CInt(user(0)), user(1), CInt(user(2))))
        Next
        Return users
    End Function
    ''' <summary>
    ''' Closes active room
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseRoom()
        AskServer("closeroom", "room", mID)
    End Sub
    ''' <summary>
    ''' Waits for the server to send us the data about what played the next player
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WaitForPlayInfoFromServer()
        Dim play() As String = WaitForServer("getturn", "room", mID, "round", mGameState.Round, "count", mGameState.PlayedDominos.Count, "seat", mGameState.CurrentPlayerIndex).Split(","c)

        Select Case play(0)
            Case ""
                ' The game was disposed or terminated while waiting.
            Case "pass"
                mGameState.CurrentPlayer.Message = "Pasa..."
                evPlayerPlayed.Set()
            Case Else
                Dim d As CDomino = mGameState.CurrentPlayer.DominoID2Domino(CInt(play(0)))
                d.GivenValue = CInt(play(2))
                AddPlayedDomino(d, CBool(play(1)))
        End Select
    End Sub
    ''' <summary>
    ''' Computer's turn
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PlayComputer()
        Dim pd As PlayedDominoDef

        ' The deeper search, one level less than DeepThinkingLevel, is used only for the opening
        ' tile on an empty board.
        If mGameState.PlayedDominos.Count = 0 And mGameState.CurrentPlayer.DeepThinkingLevel > 1 Then
            pd = mGameState.CurrentPlayer.Play(mGameState, mGameState.CurrentPlayer.DeepThinkingLevel - 1)
        Else
            pd = mGameState.CurrentPlayer.Play(mGameState, 0)
        End If

        ' A pause during thinking drops the result without releasing the loop. Resume calls
        ' NextTurn so the computer plays again.
        If mIsPaused Then Exit Sub

        If pd.Domino Is Nothing Then
            mGameState.CurrentPlayer.Message = "Pasa..."
            evPlayerPlayed.Set()
        Else
            AddPlayedDomino(pd.Domino, pd.Insert)
        End If
    End Sub
    ''' <summary>
    ''' Pauses engine and player/AI virtual reflexion 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Pause()
        If mIsPaused Then Exit Sub
        mIsPaused = True
        mGameState.CurrentPlayer.AbortThinking()
    End Sub
    ''' <summary>
    ''' Resumes virtual reflexion of current player after a pause
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub [Resume]()
        If Not mIsPaused Then Exit Sub
        mIsPaused = False
        ' Only a computer turn is restarted; a human turn is still waiting for a drag.
        If mGameState.CurrentPlayer.PlayerType = CPlayer.PlayerTypes.Computer Then NextTurn() 'restart player thinking and playing
    End Sub
    ''' <summary>
    ''' Pauses engine and forces end of curent turn for all players
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GoFordward()
        Pause()
    End Sub
    ''' <summary>
    ''' Goes back to previous turn, undoing all turn states, and removing
    ''' already played dominos from current board
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GoBack()
        Dim playerPlayed As CPlayer
        Dim dominoPlayed, dominoFirst As CDomino
        Dim highestIndex As Integer
        Dim lastPosition As Integer
        Dim i As Integer
        Dim pd As New KeyValuePair(Of CDomino, CPlayer)


        Pause()

        ' At least two tiles are needed, so the first tile always stays down.
        If mGameState.PlayedDominos.Count <= 1 Then Exit Sub

        mGameState.CurrentPlayer.AbortThinking() 'Avoid further flow of engine

        dominoPlayed = Nothing
        playerPlayed = Nothing
        dominoFirst = mGameState.FirstPlayedDomino

        ' pd is the loop variable, so after Exit For it still holds the matching pair, which is
        ' removed below.
        For Each pd In mGameState.PlayedDominos
            If pd.Key = mGameState.LastPlayedDomino Then
                dominoPlayed = pd.Key
                playerPlayed = pd.Value
                Exit For
            End If
        Next


        For Each p In mGameState.Players
            p.HasTurn = False
            Dim sd As CPlayer.ScoreData

' Removing from ScoringHistory inside For Each breaks the enumeration, so the scan starts over
' after each removal.
StartAgain:
            For Each sd In p.ScoringHistory
                ' Entries of the current round, the one the undone tile was played in, are removed.
                If sd.Round = mGameState.Round Then
                    p.ScoringHistory.Remove(sd)
                    GoTo StartAgain
                End If
            Next
        Next

        dominoPlayed.CanMove = playerPlayed.PlayerType = CPlayer.PlayerTypes.Human
        mGameState.PlayedDominos.Remove(pd)

        playerPlayed.AddDomino(dominoPlayed)

        ' Players 1 and 3 sit in the side columns and hold horizontal tiles; players 0 and 2 hold
        ' vertical ones.
        If playerPlayed.Index = 1 OrElse playerPlayed.Index = 3 Then
            If dominoPlayed.IsVertical Then dominoPlayed.RotateLeft()
        Else
            If dominoPlayed.IsHorizontal Then dominoPlayed.RotateLeft()
        End If

        If mGameState.PlayedDominos.Count = 0 Then
            mGameState.FirstPlayedIndex = 0
            mGameState.LastPlayedIndex = 0
            mGameState.ValidMoveLeft = -1
            mGameState.ValidMoveRight = -1
        Else
            ' The last played tile is the one with the highest Index. highestIndex starts at 0, so
            ' only indexes above 0 are counted.
            For i = 0 To mGameState.PlayedDominos.Count - 1
                If mGameState.PlayedDominos(i).Key.Index > highestIndex Then
                    highestIndex = mGameState.PlayedDominos(i).Key.Index
                    lastPosition = i

                End If
            Next
            mGameState.LastPlayedIndex = lastPosition
            For i = 0 To mGameState.PlayedDominos.Count - 1
                If mGameState.PlayedDominos(i).Key = dominoFirst Then
                    mGameState.FirstPlayedIndex = i
                    Exit For
                End If
            Next
            ' Only the end the undone tile was on gets its open value back; at the round's first
            ' tile that is the value AddPlayedDomino opened that end with.
            Select Case dominoPlayed.ScoreSide
                Case PlaySides.Left
                    mGameState.ValidMoveLeft = If(mGameState.PlayedDominoLeft Is dominoFirst, dominoFirst.Value1, mGameState.PlayedDominoLeft.GivenValue)
                Case PlaySides.Right
                    mGameState.ValidMoveRight = If(mGameState.PlayedDominoRight Is dominoFirst, dominoFirst.Value2, mGameState.PlayedDominoRight.GivenValue)
            End Select
        End If

        mGameState.CurrentPlayerIndex = playerPlayed.Index
        mGameState.CurrentPlayer.HasTurn = True
        PositionDominos(mGameState.CurrentPlayerIndex)
        mGameState.sPlayedDominos()
    End Sub

    ''' <summary>
    ''' Stops rendering and the players' thinking, and ends the game
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Terminate()
        mIsPaused = True

        ' doRender is cleared before the event is set, so the thread that wakes sees it and exits.
        doRender = False
        evRender.Set()

        For Each p In mGameState.Players
            p.AbortThinking()
        Next
        GameState.GameInProgress = False

        ' DoEvents lets the UI thread run any pending Invoke from the render thread before
        ' shutdown goes on.
        Application.DoEvents()

    End Sub

    'Drwaing properties

    ''' <summary>
    ''' Background image of the board
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BoardBackImage() As Image
        Get
            Return mBoardBackImage
        End Get
        Set(ByVal value As Image)
            mBoardBackImage = value
            FormatBackImage()
        End Set
    End Property

    ''' <summary>
    ''' Background image of domino
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DominosBackImage() As Image
        Get
            Return mDominoBackImage
        End Get
        Set(ByVal value As Image)
            mDominoBackImage = value
            For Each d In mGameState.Dominos
                d.BackImage = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Form owning the engine
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OwnerForm() As Form
        Get
            Return Me.mOwnerForm
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return Me.disposedValue
        End Get
    End Property

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mOwnerForm IsNot Nothing Then
                    If doGameLoop Then
                        ' The flag is set first, then the code waits until the loop is parked at
                        ' its WaitOne. Setting the event then wakes the loop, which reads
                        ' doGameLoop and leaves.
                        doGameLoop = False
                        Do
                            Sleep(100)
                        Loop Until canStopGameLoop = True
                        evPlayerPlayed.Set()
                    End If

                    If doRender Then
                        Terminate()
                        Do
                            Sleep(100)
                        Loop Until canStopRender = True
                    End If

                    mBoardBackColor.Dispose()
                    mBoardBorderColor.Dispose()

                    ' Handlers are removed before the form reference is dropped.
                    RemoveHandler mOwnerForm.MouseDown, AddressOf Me.MouseDown
                    RemoveHandler mOwnerForm.MouseMove, AddressOf Me.MouseMove
                    RemoveHandler mOwnerForm.MouseUp, AddressOf Me.MouseUp
                    RemoveHandler mOwnerForm.DoubleClick, AddressOf Me.ChangeOrientation
                    RemoveHandler mOwnerForm.Resize, AddressOf Me.delPositionDominos
                    RemoveHandler mOwnerForm.Paint, AddressOf Me.delRender

                    ' Players stop their message timers, whose callbacks read the form, and free
                    ' their drawing resources while the form is still known.
                    mGameState.Dispose()
                    mOwnerForm = Nothing
                End If

                mGameState.Dispose()

                ' The events exist only when the constructor that takes a form has run.
                If Not Me.evPlayerPlayed Is Nothing Then
                    evPlayerPlayed.Close()
                    evRender.Close()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
