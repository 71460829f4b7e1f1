Option Strict On
Option Explicit On 

Imports DominoEngine.CGame

#Region "CGameState Class"

Public Class CGameState

#Region "Definitions and Constants"
    Private Structure GameFormatDef
        '----------------------------------------------------------------------------------------------------
        Dim MaxPoints As Short              ' Maximum number of points allowed to win the round.
        Dim OpeningPassPoints As Short      ' Number of points gained by the player when passing at the Opening.
        Dim OpeningPassWins As Boolean      ' Specifies whether a opening passing win th round  or not.
        Dim AllPassPoints As Short          ' Number of points gained when the round ends with and ALL_PASS condition.
        Dim AllPassWins As Boolean          ' Specifies whether an All passing win the round  or not.
        Dim CapicuaPoints As Short          ' Points gained when a player wins with a capicua.
        Dim CapicuaWins As Boolean          ' Specifies whether a capicua win the round  or not.
        Dim NextToPlay As NextPlayerToPlay  ' Indicates who starts the next round.
        Dim CloseGame As CloseGameMode      ' Indicates what happens when Closing a game.
        Dim CountPoints As CountPointsMode  ' Indicates when to car points:
        '                                   <winner> or <winner and non pasrtener>
        Dim WinWithDoublePoints As Short    ' Points gained when winning a round with a double
        Dim WinWithDoubleWins As Boolean    ' Points are gained when winning a round with a double
        Dim TeamMode As Boolean             ' True : Teams 0 & 1. False: Teams (0,2) and (1,3)
        '----------------------------------------------------------------------------------------------------
    End Structure

    Public Enum NextPlayerToPlay As Integer ' Defines who begins a round.
        Winner = 0
        NextInTurn
    End Enum

    Public Enum CloseGameMode As Integer    ' Defines what happens when players cannot play.
        NextInTurn = 0                      '  * The next Player in Turn is considered the winner.
        AllPlayers                          '  * The team that has the lower points in their dominos wins.
    End Enum

    Public Enum CountPointsMode As Integer  ' Defines when to count the points in the hnads of the losers.
        Losers = 0                          '  * Only the sum of the losers' points is counted by the winner.
        All                                 '  * The sum of the points of ALL players is counted by the winner.
    End Enum

#End Region

#Region " Class State variables "
    Private mPlayers As List(Of CPlayer)
    Private mDominos As List(Of CDomino)
    Private mCurrentPlayerIndex As Integer
    Private mPlayedDominos As List(Of KeyValuePair(Of CDomino, CPlayer))                 ' Keeps a List of the played dominos.
    Private mValidMoveLeft As Integer                ' Stores the Left validMove
    Private mValidMoveRight As Integer               ' Stores the Right validMove
    Private mLastPlayedIndex As Integer             ' Contains the index in mPlayedDominos of the last Domino played.
    Private mFirstPlayedIndex As Integer            ' Contains the index in mPlayedDominos of the first Domino played.
    Private mSelDomino As CDomino  ' Keeps the index of the selected domino

    Private mGameFormat As GameFormatDef

    Private mRound As Integer                       ' Number of the current round
    Private mLastWinningPlayerIndex As Integer      ' Declares the previous round winner

    Private mShowFirstPlayed As Boolean             ' Indicates when the First Domino must have a different 
    Private mIsFirstTurn As Boolean                 ' Indicates if it is the first turn (right after internal or automatic shuffling)
    Private mGameInProgress As Boolean              ' so we can pay attention to the time...

    Private mIsState As Boolean                     ' Indicates that this state is an intermediate state.

    Private mGame As CGame
    Private mPlayedDominosSize As Integer = 40
    Private mPlayedDominosColor As Color = Drawing.Color.White
    Private mCountDominosOnRoundEnd As Boolean
    Private mColorizeDominos As Boolean
#End Region

#Region "Initialization/Gameflow"
    ''' <summary>
    ''' Declared with upper bound 7, so it holds eight entries.
    ''' </summary>
    Public ValidDominos(7) As CDomino

    ''' <summary>
    ''' When isState is True the new state builds tiles cloned from initFrom and newly created
    ''' players, so it holds its own objects. Otherwise initFrom is not read and the state starts
    ''' empty with the default format. A defaultPlayerType other than Undefined replaces every
    ''' copied player's type.
    ''' </summary>
    Public Sub New(ByRef Game As CGame, ByVal isState As Boolean, ByRef initFrom As CGameState, Optional ByVal defaultPlayerType As CPlayer.PlayerTypes = CPlayer.PlayerTypes.Undefined)
        '------------------------------------------------------------------------------------
        'Constructor for CGameState
        '------------------------------------------------------------------------------------
        Dim pOrig As CPlayer, dOrig As CDomino, sOrig As CPlayer.ScoreData, d As CDomino, d2 As CDomino, kv As KeyValuePair(Of CDomino, CPlayer)

        mPlayers = New List(Of CPlayer)
        mDominos = New List(Of CDomino)
        mPlayedDominos = New List(Of KeyValuePair(Of CDomino, CPlayer))

        ' OpeningPassWins, AllPassWins and WinWithDoubleWins are not set here, so they start
        ' False. NextToPlay and CloseGame start at Winner and NextInTurn.
        mGameFormat.MaxPoints = 200
        mGameFormat.OpeningPassPoints = 25
        mGameFormat.AllPassPoints = 25
        mGameFormat.CapicuaPoints = 25
        mGameFormat.CapicuaWins = True
        mGameFormat.WinWithDoublePoints = 0 ' Default to NO points.
        mGameFormat.CountPoints = CountPointsMode.All
        mGameFormat.TeamMode = True

        mGame = Game
        mIsState = isState

        '-------------------------------------------------------------------------------------------------------
        ' If this is an intermediate state, make sure to first create a copy of every Element, like dominos and
        ' players so the User cannot alter them !
        '------------------------------------------------------------------------------------------------------- 
        If mIsState Then
            For Each dOrig In initFrom.Dominos
                mDominos.Add(dOrig.Clone(Nothing))
            Next

            For Each pOrig In initFrom.Players
                If defaultPlayerType = CPlayer.PlayerTypes.Undefined Then
                    ' CreatePlayer numbers players by list count, so copies are indexed in
                    ' initFrom's order. The lookups by pOrig.Index below rely on each player's
                    ' Index matching its position.
                    Me.CreatePlayer(pOrig.Name, pOrig.PlayerType, pOrig.DeepThinkingLevel)
                Else
                    ' Override players types if defaultPlayerType is set.
                    Me.CreatePlayer(pOrig.Name, defaultPlayerType, pOrig.DeepThinkingLevel)
                End If

                For Each sOrig In pOrig.ScoringHistory
                    mPlayers(pOrig.Index).ScoringHistory.Add(sOrig)
                Next

                ' Each hand tile is matched by equality to its clone, so the copied hand refers to
                ' objects in the new mDominos list.
                For Each d In pOrig.Dominos
                    ' Search for the equivalent domino in mDominos
                    For Each d2 In mDominos
                        If d = d2 Then
                            mPlayers(pOrig.Index).AddDomino(d2)
                            Exit For
                        End If
                    Next
                Next
            Next
            mCurrentPlayerIndex = initFrom.CurrentPlayerIndex
            ' Chain entries are mapped to the copied tile and player objects, keeping the chain
            ' order.
            For Each kv In initFrom.PlayedDominos
                mPlayedDominos.Add(New KeyValuePair(Of CDomino, CPlayer)(CDomino.GetDominoFromList(mDominos, kv.Key), CPlayer.GetPlayerFromList(mPlayers, kv.Value)))
            Next
            mValidMoveLeft = initFrom.ValidMoveLeft
            mValidMoveRight = initFrom.ValidMoveRight
            mLastPlayedIndex = initFrom.LastPlayedIndex
            mFirstPlayedIndex = initFrom.FirstPlayedIndex
            mIsFirstTurn = initFrom.IsFirstTurn
            mRound = initFrom.Round
            mGameInProgress = initFrom.GameInProgress
            mGameFormat.TeamMode = initFrom.TeamMode
        End If
    End Sub

    Public Sub Dispose()
        ' Dispose Players
        If Not mPlayers Is Nothing Then
            For Each player In mPlayers
                player.Dispose()
                player = Nothing
            Next
            mPlayers.Clear()
            mPlayers = Nothing
        End If

        ' Dispose Dominos
        If Not mDominos Is Nothing Then
            For Each domino In mDominos
                domino.Dispose()
                domino = Nothing
            Next
            mDominos.Clear()
            mDominos = Nothing
        End If

        ' Dispose Played Dominos
        If Not mPlayedDominos Is Nothing Then
            mPlayedDominos.Clear()
            mPlayedDominos = Nothing
        End If

    End Sub

    Public Property ColorizeDominos() As Boolean
        Get
            Return mColorizeDominos
        End Get
        Set(ByVal Value As Boolean)
            Dim kv As KeyValuePair(Of CDomino, CPlayer)
            ' Repaints the played tiles only when the setting changes: in each owner's colour when
            ' on, and in PlayedDominosColor when off.
            If Value <> mColorizeDominos Then
                mColorizeDominos = Value
                For Each kv In mPlayedDominos
                    kv.Key.BackColor = IIf(mColorizeDominos, kv.Value.DominosColor, mPlayedDominosColor)
                Next
            End If
        End Set
    End Property

    Public Property PlayedDominosSize() As Integer
        Get
            Return mPlayedDominosSize
        End Get
        Set(ByVal Value As Integer)
            Dim kv As KeyValuePair(Of CDomino, CPlayer)
            If mPlayedDominosSize <> Value Then
                mPlayedDominosSize = Value
                ' Resizes tiles already on the chain. Tiles added later take this size in
                ' AddPlayedDomino unless their orientation is ignored.
                For Each kv In mPlayedDominos
                    kv.Key.DominoSize = mPlayedDominosSize
                Next
            End If
        End Set
    End Property

    Public Property PlayedDominosColor() As Color
        Get
            Return mPlayedDominosColor
        End Get
        Set(ByVal Value As Color)
            Dim kv As KeyValuePair(Of CDomino, CPlayer)
            If mPlayedDominosColor <> Value Then
                mPlayedDominosColor = Value
                For Each kv In mPlayedDominos
                    kv.Key.BackColor = mPlayedDominosColor
                Next
            End If
        End Set
    End Property

    Public Property CountDominosOnRoundEnd() As Boolean
        Get
            Return mCountDominosOnRoundEnd
        End Get
        Set(ByVal Value As Boolean)
            mCountDominosOnRoundEnd = Value
        End Set
    End Property

    Public Overloads Sub CreatePlayer(ByVal name As String, ByVal playerType As CPlayer.PlayerTypes, Optional ByVal deepThinkingLevel As Integer = 3, Optional ByVal winCount As Integer = 0, Optional ByVal isRoomOwner As Boolean = False, Optional ByVal ID As Integer = 0, Optional ByVal position As Integer = -1)
        ' Create a new Player with the informaiton provided
        mPlayers.Add(New CPlayer(mGame, mPlayers.Count, isRoomOwner, position))
        With mPlayers(mPlayers.Count - 1)
            .Name = name
            .PlayerType = playerType
            .DeepThinkingLevel = deepThinkingLevel
            .WinCount = winCount
            .ID = ID
        End With
    End Sub

    Public Property CountPoints() As CountPointsMode
        ' indicates when to count points.
        Get
            Return mGameFormat.CountPoints
        End Get
        Set(ByVal Value As CountPointsMode)
            mGameFormat.CountPoints = Value
        End Set
    End Property

    Public Property NextToPlay() As NextPlayerToPlay
        Get
            Return mGameFormat.NextToPlay
        End Get
        Set(ByVal Value As NextPlayerToPlay)
            mGameFormat.NextToPlay = Value
        End Set
    End Property

    Public Property CloseGame() As CloseGameMode
        Get
            Return mGameFormat.CloseGame
        End Get
        Set(ByVal Value As CloseGameMode)
            mGameFormat.CloseGame = Value
        End Set
    End Property

    Public ReadOnly Property LastWinningPlayerIndex() As Integer
        Get
            Return mLastWinningPlayerIndex
        End Get
    End Property

    Public Property Round() As Integer
        Get
            Return mRound
        End Get
        Protected Friend Set(ByVal Value As Integer)
            mRound = Value
        End Set
    End Property

    Public Property MaxPoints() As Short
        ' Sets or Gets the number of Points of the winning score
        ' Once the game progresses, it cannot change !
        Get
            Return mGameFormat.MaxPoints
        End Get
        Set(ByVal Value As Short)
            ' While a game is in progress the new value is dropped without notice.
            If Not mGameInProgress Then
                mGameFormat.MaxPoints = Value
            End If
        End Set
    End Property

    Public Property CapicuaPoints() As Short
        ' Gets or sets the points given when a capicua is played.
        Get
            Return mGameFormat.CapicuaPoints
        End Get
        Set(ByVal Value As Short)
            If Not mGameInProgress Then
                ' Once the game progresses, it cannot change !
                mGameFormat.CapicuaPoints = Value
            End If
        End Set
    End Property

    Public Property CapicuaWins() As Boolean
        Get
            Return mGameFormat.CapicuaWins
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike the points values, the Wins flags can be changed during a game.
            mGameFormat.CapicuaWins = Value
        End Set
    End Property

    Public Property WinWithDoublePoints() As Short
        Get
            Return mGameFormat.WinWithDoublePoints
        End Get
        Set(ByVal Value As Short)
            mGameFormat.WinWithDoublePoints = Value
        End Set
    End Property

    Public Property WinWithDoubleWins() As Boolean
        Get
            Return mGameFormat.WinWithDoubleWins
        End Get
        Set(ByVal Value As Boolean)
            mGameFormat.WinWithDoubleWins = Value
        End Set
    End Property

    Public Property AllPassPoints() As Short
        ' Gets or sets the points given when a pass occurs.
        Get
            Return mGameFormat.AllPassPoints
        End Get
        Set(ByVal Value As Short)
            If Not mGameInProgress Then
                ' Once the game progresses, it cannot change !
                mGameFormat.AllPassPoints = Value
            End If
        End Set
    End Property

    Public Property AllPassWins() As Boolean
        Get
            Return mGameFormat.AllPassWins
        End Get
        Set(ByVal Value As Boolean)
            mGameFormat.AllPassWins = Value
        End Set
    End Property

    Public Property OpeningPassPoints() As Short
        ' Gets or sets the points given when a pass at opening occurs.
        Get
            Return mGameFormat.OpeningPassPoints
        End Get
        Set(ByVal Value As Short)
            If Not mGameInProgress Then
                ' Once the game progresses, it cannot change !
                mGameFormat.OpeningPassPoints = Value
            End If
        End Set
    End Property

    Public Property OpeningPassWins() As Boolean
        Get
            Return mGameFormat.OpeningPassWins
        End Get
        Set(ByVal Value As Boolean)
            mGameFormat.OpeningPassWins = Value
        End Set
    End Property

    ReadOnly Property IsState() As Boolean
        Get
            Return mIsState
        End Get
    End Property

    ReadOnly Property Players() As List(Of CPlayer)
        ' Returns a List of players
        Get
            Return mPlayers
        End Get
    End Property

    ReadOnly Property Dominos() As List(Of CDomino)
        ' Returns a List of Dominos.
        Get
            Return mDominos
        End Get
    End Property

    Public Property TeamMode() As Boolean
        Get
            Return mGameFormat.TeamMode
        End Get
        Set(ByVal Value As Boolean)
            mGameFormat.TeamMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a text of the chain from left to right, with tiles joined by " - ".
    ''' </summary>
    Public Function sPlayedDominos() As String
        Dim ret As String = "", kv As KeyValuePair(Of CDomino, CPlayer), val As String

        For Each kv In mPlayedDominos
            ' ret ends in the previous tile's text plus " - ", so Length - 4 is that tile's last
            ' character; the first tile meets the open left end instead. A non-double whose first
            ' character differs from it is reversed so that neighbouring characters line up.
            If kv.Key.IsDouble = False AndAlso If(ret = "", CStr(mValidMoveLeft), ret.Substring(ret.Length - 4, 1)) <> kv.Key.ToString.Substring(0, 1) Then
                val = ReverseStr(kv.Key.ToString)
            Else
                val = kv.Key.ToString
            End If
            ret &= val & " - "
        Next
        ' Drops the trailing " - " left by the loop; an empty chain yields "".
        If ret <> "" Then ret = ret.Substring(0, ret.Length - 3)

        Return ret
    End Function

    Private Shared Function ReverseStr(ByVal s As String) As String
        Dim ret As String = ""
        For i As Integer = s.Length - 1 To 0 Step -1
            ret &= s.Substring(i, 1)
        Next
        Return ret
    End Function

    Public Property CurrentPlayerIndex() As Integer
        Get
            Return mCurrentPlayerIndex
        End Get
        Set(ByVal Value As Integer)
            mCurrentPlayerIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing instead of raising when the current index is outside the player list.
    ''' </summary>
    Public ReadOnly Property CurrentPlayer() As CPlayer
        Get
            Try
                Return mPlayers(mCurrentPlayerIndex)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Overloads Function PreviousPlayer() As CPlayer
        ' note: it is considered that players play clockwise.
        Return mPlayers(PreviousPlayerIndex(mCurrentPlayerIndex))
    End Function

    Public Overloads Function PreviousPlayer(ByVal p As Integer) As CPlayer
        ' note: it is considered that players play clockwise.
        Return mPlayers(PreviousPlayerIndex(p))
    End Function

    Public Overloads Function NextPlayer() As CPlayer
        ' note: it is considered that players play clockwise.
        Return mPlayers(NextPlayerIndex(mCurrentPlayerIndex))
    End Function

    Public Overloads Function NextPlayer(ByVal p As Integer) As CPlayer
        ' note: it is considered that players play clockwise.
        Return mPlayers(NextPlayerIndex(p))
    End Function

    ''' <summary>
    ''' The seat helpers assume exactly four players: 0 wraps to 3, and 3 wraps to 0.
    ''' </summary>
    Public Overloads Shared Function PreviousPlayerIndex(ByVal p As Integer) As Integer
        ' note: it is considered that players play clockwise.
        If p = 0 Then
            Return 3
        Else
            Return p - 1
        End If
    End Function

    Public Overloads Function PreviousPlayerIndex() As Integer
        ' note: it is considered that players play clockwise.
        Dim p As Integer = mCurrentPlayerIndex
        If p = 0 Then
            Return 3
        Else
            Return p - 1
        End If
    End Function

    Public Overloads Function NextPlayerIndex(ByVal p As Integer) As Integer
        ' note: it is considered that players play clockwise.
        Return (p + 1) Mod 4
    End Function

    Public Overloads Function NextPlayerIndex() As Integer
        ' note: it is considered that players play clockwise.
        Return (mCurrentPlayerIndex + 1) Mod 4
    End Function

    ''' <summary>
    ''' Partners sit two seats apart: 0 with 2, and 1 with 3.
    ''' </summary>
    Public Overloads Function TeamPlayerIndex(ByVal p As Integer) As Integer
        ' Returns the teammate of this player
        Return NextPlayerIndex(NextPlayerIndex(p))
    End Function

    Public Overloads Function TeamPlayerIndex() As Integer
        ' Returns the idnex of the teammate of the current player
        Return TeamPlayerIndex(mCurrentPlayerIndex)
    End Function

    Public Overloads Function TeamPlayer(ByVal index As Integer) As CPlayer
        ' Returns the teammate of this player
        Return mPlayers(TeamPlayerIndex(index))
    End Function

    Public Overloads Function TeamPlayer(ByVal p As CPlayer) As CPlayer
        ' Returns the teammate of this player
        Return mPlayers(TeamPlayerIndex(p.Index))
    End Function

    Public Overloads Function TeamPlayer() As CPlayer
        ' Returns the teammate of the current player
        Return mPlayers(TeamPlayerIndex())
    End Function

#End Region

#Region "Class Properties"

    Public ReadOnly Property PlayedDominos() As List(Of KeyValuePair(Of CDomino, CPlayer))
        ' Returns the list of played dominos.
        Get
            Return mPlayedDominos
        End Get
    End Property

    Public Property ValidMoveLeft() As Integer
        Get
            Return mValidMoveLeft
        End Get
        Set(ByVal Value As Integer)
            mValidMoveLeft = Value
        End Set
    End Property

    Public Property ValidMoveRight() As Integer
        Get
            Return mValidMoveRight
        End Get
        Set(ByVal Value As Integer)
            mValidMoveRight = Value
        End Set
    End Property

    Public Property LastPlayedIndex() As Integer
        Get
            Return mLastPlayedIndex
        End Get
        Set(ByVal Value As Integer)
            ' Setting either chain index also resets the Direction of every played tile to
            ' Invalid.
            mLastPlayedIndex = Value
            ' Disable all possible directions of the played dominos.
            For Each kv As KeyValuePair(Of CDomino, CPlayer) In Me.PlayedDominos
                kv.Key.Direction = Directions.Invalid
            Next
        End Set
    End Property

    Public Property FirstPlayedIndex() As Integer
        Get
            Return mFirstPlayedIndex
        End Get
        Set(ByVal Value As Integer)
            mFirstPlayedIndex = Value
            ' Disable all possible directions of the played dominos.
            For Each kv As KeyValuePair(Of CDomino, CPlayer) In Me.PlayedDominos
                kv.Key.Direction = Directions.Invalid
            Next
        End Set
    End Property

    ReadOnly Property FirstPlayedDomino() As CDomino
        Get
            If mPlayedDominos.Count = 0 OrElse mFirstPlayedIndex > mPlayedDominos.Count Then
                Return Nothing
            Else
                Return mPlayedDominos(mFirstPlayedIndex).Key
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indexes the chain relative to the opening tile: offset 0 is the opening tile and positive
    ''' offsets go right. Returns Nothing for an empty chain or past the right end.
    ''' </summary>
    Default ReadOnly Property CenterDomino(ByVal offset As Integer) As CDomino
        Get
            If mPlayedDominos.Count = 0 OrElse mFirstPlayedIndex + offset >= mPlayedDominos.Count Then
                Return Nothing
            Else
                Return mPlayedDominos(mFirstPlayedIndex + offset).Key
            End If
        End Get
    End Property

    Public Property ShowFirstPlayed() As Boolean
        Get
            Return mShowFirstPlayed
        End Get
        Set(ByVal Value As Boolean)
            mShowFirstPlayed = Value
        End Set
    End Property

    ReadOnly Property LastPlayedDomino() As CDomino
        Get
            If mPlayedDominos.Count = 0 Then
                Return Nothing
            Else
                Return mPlayedDominos(mLastPlayedIndex).Key
            End If
        End Get
    End Property

    Public Property SelectedDomino() As CDomino
        Get
            Return mSelDomino
        End Get
        Set(ByVal Value As CDomino)
            mSelDomino = Value
        End Set
    End Property

    Public Property IsFirstTurn() As Boolean
        Get
            Return mIsFirstTurn
        End Get
        Set(ByVal Value As Boolean)
            mIsFirstTurn = Value
        End Set
    End Property

    Public Property GameInProgress() As Boolean
        Get
            Return mGameInProgress
        End Get
        Set(ByVal Value As Boolean)
            mGameInProgress = Value
        End Set
    End Property

    ''' <summary>
    ''' The rightmost tile of the chain, or Nothing when the chain is empty.
    ''' </summary>
    ReadOnly Property PlayedDominoRight() As CDomino
        Get
            If mPlayedDominos.Count = 0 Then
                Return Nothing
            Else
                Return mPlayedDominos(mPlayedDominos.Count - 1).Key
            End If
        End Get
    End Property

    ''' <summary>
    ''' The leftmost tile of the chain, or Nothing when the chain is empty.
    ''' </summary>
    ReadOnly Property PlayedDominoLeft() As CDomino
        Get
            If mPlayedDominos.Count = 0 Then
                Return Nothing
            Else
                Return mPlayedDominos(0).Key
            End If
        End Get
    End Property

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Clears the chain and advances the round number; hands and scores are left untouched. -1 on
    ''' both ends marks a chain with no open end yet.
    ''' </summary>
    Public Sub ResetRound()
        ' reinitializes the whole state to start a new Round.
        mPlayedDominos.Clear()
        mLastPlayedIndex = 0
        mValidMoveRight = -1
        mValidMoveLeft = -1
        mIsFirstTurn = True
        mRound = mRound + 1
    End Sub

    ''' <summary>
    ''' Places d at the left end (index 0) when insert is True, else at the right end. The chain
    ''' entry records CurrentPlayer as owner, so the current index must already point to whoever
    ''' played. The tile is not checked against the end: if Value1 does not equal it, Value2 is
    ''' taken as the matching half and Value1 becomes the new end.
    ''' </summary>
    Public Sub AddPlayedDomino(ByRef d As CDomino, ByVal insert As Boolean, Optional ByVal ignoreOrientation As Boolean = False)
        ' Adds a Played Domino to the List of played dominos.
        ' Appends it at the end.

        ' Memorize Index of Domino played by current Player
        CurrentPlayer.PlayDomino(d)

        ' Index of the Domino played
        d.Index = mPlayedDominos.Count

        If insert Then
            mPlayedDominos.Insert(0, New KeyValuePair(Of CDomino, CPlayer)(d, CurrentPlayer))

            If mPlayedDominos.Count = 1 Then
                ' this is the first dominos to be played !
                mValidMoveLeft = d.Value1
                mValidMoveRight = d.Value2
                If Not ignoreOrientation Then
                    If d.IsDouble Then
                        ' make it vertical if not winning
                        If d.IsHorizontal Then d.DefaultOrientation = CDomino.Orientations.VerticalValue1Top
                    Else
                        If d.IsVertical Then d.DefaultOrientation = CDomino.Orientations.HorizontalValue1Left
                    End If
                End If
            ElseIf d.Value1 = mValidMoveLeft Then
                ' if exact match with Value1, give orientation to the right, and advance left
                If Not ignoreOrientation Then d.DefaultOrientation = CDomino.Orientations.HorizontalValue1Right
                ' Example: a left end of 4 and a 4-2 tile leave 2 open on the left.
                mValidMoveLeft = d.Value2
            Else
                ' assign orientation for non-matching dominoes
                If Not ignoreOrientation Then d.DefaultOrientation = CDomino.Orientations.HorizontalValue1Left
                ' if not a match with Value1, advance left anyway...
                mValidMoveLeft = d.Value1
                ' ... but draw it in the opposite side of the player !
            End If
            ' Records the end this tile left open; CountValueOfPlayed compares against it.
            d.ExposedValueWhenPlayed = mValidMoveLeft
        Else
            ' Add Domino at the end of the List of played dominos.
            mPlayedDominos.Add(New KeyValuePair(Of CDomino, CPlayer)(d, CurrentPlayer))

            If mPlayedDominos.Count > 1 Then

                If d.Value1 = mValidMoveRight Then
                    If Not ignoreOrientation Then d.DefaultOrientation = CDomino.Orientations.HorizontalValue1Left
                    mValidMoveRight = d.Value2
                Else
                    If Not ignoreOrientation Then d.DefaultOrientation = CDomino.Orientations.HorizontalValue1Right
                    ' Example: a right end of 3 and a 6-3 tile leave 6 open on the right.
                    mValidMoveRight = d.Value1
                End If
            Else
                ' first time a ddomino is added, advance both sides.
                mValidMoveLeft = d.Value1
                mValidMoveRight = d.Value2
            End If
            d.ExposedValueWhenPlayed = mValidMoveRight
        End If

        If Not ignoreOrientation Then
            'Ensure pieces are face-up
            d.DominoSize = mPlayedDominosSize
            ' Uses the owner's colour when ColorizeDominos is on, otherwise the shared played
            ' colour.
            d.BackColor = IIf(mColorizeDominos, CurrentPlayer.DominosColor, mPlayedDominosColor)
            d.PaintMode = CDomino.PaintModes.FaceUp
        End If

        ' After a left insert the last played tile is at index 0; after a right add it is at the
        ' end of the list.
        If insert Then
            mLastPlayedIndex = 0
            d.ScoreSide = PlaySides.Left
        Else
            mLastPlayedIndex = mPlayedDominos.Count - 1
            d.ScoreSide = PlaySides.Right
        End If

        ' Take care of special cases on the first domino played.
        If mPlayedDominos.Count = 1 Then
            ' The opening tile starts at index 0.
            mFirstPlayedIndex = mPlayedDominos.Count - 1
            ' Take care of making the orientation vertical to avoid confusion with horizontal-orphan dominos
            If d.IsDouble Then
                'If horizontal, make it vertical.
                If d.IsHorizontal Then d.Orientation = CDomino.Orientations.VerticalValue1Top
            Else
                If d.IsVertical Then d.Orientation = CDomino.Orientations.HorizontalValue1Left
            End If
        Else
            ' If the domino was added tothe left, then the domino at position 0 becomes the 
            'center of the grop.
            If insert Then
                ' Each left insert pushes the opening tile one place right, and this keeps the
                ' index on it. Example: after two left inserts the opening tile sits at index 2.
                mFirstPlayedIndex += 1
            End If
        End If

        If Not ignoreOrientation Then
            ' Take care of making sure the doubles are always oriented vertically
            If d.IsDouble Then
                d.DefaultOrientation = CDomino.Orientations.VerticalValue1Top
            End If

            ' Make sure the domino cannot be moved anymore.
            d.CanMove = False
        End If
    End Sub

    ''' <summary>
    ''' A bonus that wins the round (points above 0 and its Wins flag set) is always allowed. Any
    ''' other bonus is allowed only if it keeps the player's score below MaxPoints. Example: a score
    ''' of 180 plus a 25-point bonus gives 205 against 200, so it is refused. p defaults to the
    ''' current player.
    ''' </summary>
    Private Function CanAddBonus(ByVal BonusPoints As Short, ByVal bonusType As CPlayer.ScoreData.BonusTypes, Optional ByVal p As CPlayer = Nothing) As Boolean
        ' Checks that adding points for passing will not move the player out of limits
        ' return False if the max. points are reached.
        If p Is Nothing Then p = CurrentPlayer

        Select Case bonusType
            Case CPlayer.ScoreData.BonusTypes.AllPass
                If mGameFormat.AllPassPoints > 0 AndAlso mGameFormat.AllPassWins Then Return True
            Case CPlayer.ScoreData.BonusTypes.OpeningPass
                If mGameFormat.OpeningPassPoints > 0 AndAlso mGameFormat.OpeningPassWins Then Return True
            Case CPlayer.ScoreData.BonusTypes.Capicua
                If mGameFormat.CapicuaPoints > 0 AndAlso mGameFormat.CapicuaWins Then Return True
            Case CPlayer.ScoreData.BonusTypes.WinDouble
                If mGameFormat.WinWithDoublePoints > 0 AndAlso mGameFormat.WinWithDoubleWins Then Return True
        End Select
        Return p.Score + BonusPoints < mGameFormat.MaxPoints
    End Function

    ''' <summary>
    ''' Decides the outcome after the current player's move and applies its scoring. An empty hand
    ''' is a win. With only the first tile down, it checks for an opening pass. Otherwise it checks
    ''' for a closed game, an all-pass or a normal turn. With isSimulation set, scores still change,
    ''' but no messages are written apart from the next player's "Pasa...", and hands are not
    ''' revealed.
    ''' </summary>
    Public Function CheckTurnState(ByVal isSimulation As Boolean) As TurnStates
        ' Checks if the current player is the Winner, if there is an ALL_PASS condition
        ' or just determines that the turn is normal.
        Dim canPass As Boolean

        'Preset turn state to normal
        CheckTurnState = TurnStates.Normal

        ' If Player has no dominos left, then the player has won.
        If Me.CurrentPlayer.Dominos.Count = 0 Then
            ' Add cummulative points -if any- to the player's score.
            Me.AddPlayersPoints(mCurrentPlayerIndex)
            ' A capicua needs both open ends to show the same number and the last tile not to be a
            ' double.
            If mValidMoveLeft = mValidMoveRight AndAlso Not Me.LastPlayedDomino.IsDouble Then
                If Me.CanAddBonus(mGameFormat.CapicuaPoints, CPlayer.ScoreData.BonusTypes.Capicua) Then
                    CurrentPlayer.AddScore(mGameFormat.CapicuaPoints, CPlayer.ScoreData.BonusTypes.Capicua)
                    If Not isSimulation Then CurrentPlayer.Message = "Gana " & CStr(CurrentPlayer.ScoreNormalOnRound(-1)) & " puntos" & vbCrLf & " más " & Me.mGameFormat.CapicuaPoints.ToString & " de capicua!"
                    CheckTurnState = TurnStates.WinCapicua
                Else
                    If Not isSimulation Then CurrentPlayer.Message = "Gana " & CStr(CurrentPlayer.ScoreNormalOnRound(-1)) & " puntos" & vbCrLf & " pero los " & Me.mGameFormat.CapicuaPoints.ToString & " puntos " & vbCrLf & "de capicua no caben"
                    CheckTurnState = TurnStates.WinNormal
                End If
            ElseIf Me.LastPlayedDomino.IsDouble Then
                ' add a bonus for winning 
                If mGameFormat.WinWithDoublePoints > 0 AndAlso Me.CanAddBonus(mGameFormat.WinWithDoublePoints, CPlayer.ScoreData.BonusTypes.WinDouble) Then
                    CurrentPlayer.AddScore(mGameFormat.WinWithDoublePoints, CPlayer.ScoreData.BonusTypes.WinDouble)
                    If Not isSimulation Then CurrentPlayer.Message = "Gana " & CStr(CurrentPlayer.ScoreNormalOnRound(-1)) & " puntos" & vbCrLf & " más " & Me.mGameFormat.WinWithDoublePoints.ToString & " puntos " & vbCrLf & "por dominar con un doble"
                    CheckTurnState = TurnStates.WinDouble
                Else
                    If Not isSimulation Then CurrentPlayer.Message = "Gana " & CStr(CurrentPlayer.ScoreNormalOnRound(-1)) & " puntos!"
                    CheckTurnState = TurnStates.WinNormal
                End If
            Else
                If Not isSimulation Then CurrentPlayer.Message = "Gana " & CStr(CurrentPlayer.ScoreNormalOnRound(-1)) & " puntos!"
                CheckTurnState = TurnStates.WinNormal
            End If
        ElseIf mPlayedDominos.Count = 1 Then
            ' special case for the opening of the turn
            canPass = False ' assume the next player cannot play...
            ' If the next player holds any tile matching either end, the turn is normal. Exit
            ' Function here also skips revealing hands and SetWinningPlayer.
            For Each d2 As CDomino In mPlayers(NextPlayerIndex(mCurrentPlayerIndex)).Dominos
                With d2
                    If .Value1 = mValidMoveLeft OrElse .Value1 = mValidMoveRight OrElse .Value2 = mValidMoveLeft OrElse .Value2 = mValidMoveRight Then
                        CheckTurnState = TurnStates.Normal
                        Exit Function
                    End If
                End With
            Next
            ' If playing initial turn and domino cannot be post bythe next player...
            ' ...then this is an OPENING_PASS only if the previous player is playing WITH THE SAME TEAM !
            If mPlayedDominos(0).Value.Index = mCurrentPlayerIndex Then
                If mGameFormat.TeamMode Then
                    For Each d3 As CDomino In mPlayers(Me.TeamPlayerIndex(mCurrentPlayerIndex)).Dominos
                        With d3
                            If .Value1 = mValidMoveLeft OrElse .Value1 = mValidMoveRight OrElse .Value2 = mValidMoveLeft OrElse .Value2 = mValidMoveRight Then
                                canPass = True
                                Exit For
                            End If
                        End With
                    Next
                Else
                    canPass = True
                End If
            End If
            ' The next player is told to pass whichever branch follows, even in a simulation.
            mPlayers(NextPlayerIndex(mCurrentPlayerIndex)).Message = "Pasa..."
            If canPass Then
                If Me.CanAddBonus(mGameFormat.OpeningPassPoints, CPlayer.ScoreData.BonusTypes.OpeningPass) Then
                    CurrentPlayer.AddScore(mGameFormat.OpeningPassPoints, CPlayer.ScoreData.BonusTypes.OpeningPass)
                    If Not isSimulation Then CurrentPlayer.Message = "Obtiene" & vbCrLf & mGameFormat.OpeningPassPoints.ToString & " puntos!"
                Else
                    If Not isSimulation Then CurrentPlayer.Message = "Los " & mGameFormat.OpeningPassPoints.ToString & " puntos del pase" & vbCrLf & "no caben"
                End If
                CheckTurnState = TurnStates.OpeningPass
            ElseIf mPlayedDominos(0).Value.Index = mCurrentPlayerIndex Then
                CheckTurnState = TurnStates.OpeningPassNotValid
            Else
                CheckTurnState = TurnStates.Normal
            End If
        Else
            ' Normal case for each driection...
            ' Traverse all the players and make sure nobody can play.
            ' if no one can play then it's ALL_PASS
            canPass = True
            Dim allPass As Boolean = True

            For Each player As CPlayer In mPlayers
                For Each d2 As CDomino In player.Dominos
                    ' If the domino can be placed on any side, break out of the loop !
                    With d2
                        If .Value1 = mValidMoveLeft OrElse .Value1 = mValidMoveRight OrElse .Value2 = mValidMoveLeft OrElse .Value2 = mValidMoveRight Then
                            allPass = False
                            If player Is CurrentPlayer Then
                                ' Leaves only the current player's own tiles; the outer loop goes
                                ' on to check the other players.
                                Exit For
                            Else
                                canPass = False
                            End If
                        End If
                    End With
                Next
                ' Once both flags are False the turn is normal, so the remaining players need not
                ' be checked.
                If allPass = False AndAlso canPass = False Then Exit For
            Next

            ' If nobody found dominos that can be placed, check different possibilities.
            If allPass Then
                ' First, check if the player has less points on his dominos.   
                ' if it has then he wins the round.
                Dim P1Points As Integer = CurrentPlayer.PointsInDominos
                Dim P2Points As Integer = NextPlayer.PointsInDominos

                ' Partners' pips are added only in team mode with CloseGameMode.AllPlayers;
                ' otherwise just the current and the next player are compared.
                If mGameFormat.TeamMode AndAlso mGameFormat.CloseGame = CloseGameMode.AllPlayers Then
                    P1Points = P1Points + TeamPlayer(CurrentPlayer).PointsInDominos
                    P2Points = P2Points + TeamPlayer(NextPlayer).PointsInDominos
                End If

                ' A tie goes to the current player. Example: 12 against 15 pips means the current
                ' player wins and the next player is told about the 3-point margin.
                If (P1Points) <= (P2Points) Then
                    Me.AddPlayersPoints(Me.mCurrentPlayerIndex)
                    If Not isSimulation Then
                        CurrentPlayer.Message = "Cerrado y" & vbCrLf & "gana " & CStr(CurrentPlayer.ScoreNormalOnRound(-1)) & " puntos!"
                        NextPlayer.Message = "Pierde por" & vbCrLf & (P2Points - P1Points).ToString & " puntos"
                    End If
                    CheckTurnState = TurnStates.ClosedAndWon
                Else
                    Me.AddPlayersPoints(Me.NextPlayerIndex)
                    If Not isSimulation Then
                        NextPlayer.Message = "Gana " & CStr(NextPlayer.ScoreNormalOnRound(-1)) & " puntos!"
                        CurrentPlayer.Message = "Cerrado y " & vbCrLf & "pierde por" & vbCrLf & (P1Points - P2Points).ToString & " puntos"
                    End If
                    CheckTurnState = TurnStates.ClosedAndLoose
                End If
            ElseIf canPass Then
                ' Reached when only the current player can still play and the rest of the table
                ' must pass.
                If Me.CanAddBonus(mGameFormat.AllPassPoints, CPlayer.ScoreData.BonusTypes.AllPass) Then
                    CurrentPlayer.AddScore(mGameFormat.AllPassPoints, CPlayer.ScoreData.BonusTypes.AllPass)
                    If Not isSimulation Then CurrentPlayer.Message = "Obtiene" & vbCrLf & mGameFormat.AllPassPoints.ToString & " puntos!"
                Else
                    If Not isSimulation Then CurrentPlayer.Message = "Los " & mGameFormat.AllPassPoints.ToString & " puntos de la" & vbCrLf & "vuelta no caben"
                End If

                CheckTurnState = TurnStates.AllPass
            Else
                CheckTurnState = TurnStates.Normal
            End If
        End If

        ' Hands are revealed only when the round has ended and only outside simulations.
        If Not isSimulation Then
            If CheckTurnState = TurnStates.ClosedAndLoose OrElse _
                CheckTurnState = TurnStates.ClosedAndWon OrElse _
                 CheckTurnState = TurnStates.WinCapicua OrElse _
                  CheckTurnState = TurnStates.WinNormal OrElse _
                   CheckTurnState = TurnStates.WinDouble Then
                ' If Closing or winning, show all dominos
                For Each p As CPlayer In mPlayers
                    p.ShowDominos()
                Next
            End If
        End If

        ' Runs for every outcome, simulations included, so IsWinning and the shared team histories
        ' follow the latest scores.
        SetWinningPlayer()
    End Function

    ''' <summary>
    ''' Weights how often exposedValue already appears in the chain. Each played tile holding it
    ''' adds 1, except non-doubles laid by the current player or, in team mode, by the partner. Such
    ''' a tile adds 3 if it left exposedValue open when played, plus 1 more if the opening tile also
    ''' holds the value; otherwise it adds 2. Example: an own 3-5 that left 5 open, with a 5-5
    ''' opening tile, counts 4 for value 5 before the opening tile's own 1.
    ''' </summary>
    Public Function CountValueOfPlayed(ByVal exposedValue As Integer) As Integer
        ' counts the value of the played dominos with <exposedValue>
        Dim teamIndex As Integer = TeamPlayerIndex()

        CountValueOfPlayed = 0

        ' now look in the played dominos for dominos that matches the exposedValue
        For Each kv As KeyValuePair(Of CDomino, CPlayer) In mPlayedDominos
            If kv.Key.Value1 = exposedValue OrElse kv.Key.Value2 = exposedValue Then
                If Not kv.Key.IsDouble AndAlso (kv.Value.Index = mCurrentPlayerIndex OrElse (TeamMode AndAlso (kv.Value.Index = teamIndex))) Then
                    If kv.Key.ExposedValueWhenPlayed = exposedValue Then
                        CountValueOfPlayed += 3
                        If FirstPlayedDomino.Value1 = exposedValue OrElse FirstPlayedDomino.Value2 = exposedValue Then
                            CountValueOfPlayed += 1 ' Give 1 more when the first domino holds the value
                        End If
                    Else
                        CountValueOfPlayed += 2
                    End If
                Else
                    CountValueOfPlayed += 1
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Adds the pips left in hands to the winning player and records that player as the last
    ''' winner. In team mode with CountPointsMode.All the winner takes every hand, its own and its
    ''' partner's included; with Losers it takes only the two opponents' hands. Without team mode
    ''' the winner always takes all other hands and CountPoints is not consulted. Example: hands of
    ''' 0, 8, 5 and 12, with player 0 winning and player 2 as partner, give 25 under All and 20
    ''' under Losers.
    ''' </summary>
    Public Sub AddPlayersPoints(ByVal winningPlayer As Integer)
        ' Add the points in the dominos of the Losers to the score of the winning player
        Dim teamIndex As Integer

        If mGameFormat.TeamMode Then
            teamIndex = TeamPlayerIndex(winningPlayer)
            For Each player As CPlayer In mPlayers
                If mGameFormat.CountPoints = CountPointsMode.All Then
                    '  (mGameFormat.CountPoints = CountPointsMode.All) we dont apply
                    ' this rule to the loser's points. (all count ! )
                    mPlayers(winningPlayer).AddScore(player.PointsInDominos, CPlayer.ScoreData.BonusTypes.None)
                ElseIf player IsNot mPlayers(winningPlayer) And player IsNot mPlayers(teamIndex) Then
                    ' if (mGameFormat.CountPoints <> CountPointsMode.All) do not
                    ' count the points of teh winning player and its partner
                    mPlayers(winningPlayer).AddScore(player.PointsInDominos, CPlayer.ScoreData.BonusTypes.None)
                End If
            Next

        Else    ' Not in team mode: the winner counts the points in the Dominos of all other players.
            ' only the winner is maintained as the winner. The rest of the players do not
            ' get any points
            For Each player As CPlayer In mPlayers
                If player IsNot mPlayers(winningPlayer) Then
                    mPlayers(winningPlayer).AddScore(player.PointsInDominos, CPlayer.ScoreData.BonusTypes.None)
                End If
            Next
        End If
        Me.mLastWinningPlayerIndex = winningPlayer
    End Sub

    ''' <summary>
    ''' Marks as winning the first player in list order holding the highest score above 0. When all
    ''' scores are 0, nobody is marked. In team mode the partner is marked too.
    ''' </summary>
    Private Sub SetWinningPlayer()
        ' Cycles through players and sets IsWinning to the player with 
        ' the most points

        Dim playerWinning As CPlayer = Nothing
        Dim maxScore As Integer = 0

        If mGameFormat.TeamMode Then
            ' In team mode the two partners end up sharing one history list: the higher scorer's,
            ' or player 2's or 3's on a tie.
            mPlayers(0).ScoringHistory = IIf(mPlayers(0).Score > mPlayers(2).Score, mPlayers(0).ScoringHistory, mPlayers(2).ScoringHistory)
            mPlayers(2).ScoringHistory = mPlayers(0).ScoringHistory
            mPlayers(1).ScoringHistory = IIf(mPlayers(1).Score > mPlayers(3).Score, mPlayers(1).ScoringHistory, mPlayers(3).ScoringHistory)
            mPlayers(3).ScoringHistory = mPlayers(1).ScoringHistory
        End If

        For Each p As CPlayer In mPlayers
            p.IsWinning = False
            If p.Score > maxScore Then
                maxScore = p.Score
                playerWinning = p
            End If
        Next

        If playerWinning IsNot Nothing Then
            playerWinning.IsWinning = True
            If mGameFormat.TeamMode Then TeamPlayer(playerWinning.Index).IsWinning = True
        End If

    End Sub

    ''' <summary>
    ''' GivenValue is set to whichever half does not equal the current open end on the tile's
    ''' ScoreSide. A tile whose ScoreSide is neither Left nor Right is left unchanged.
    ''' </summary>
    Public Sub SetGivenValue(ByVal d As CDomino)
        ' Sets the Given Value for this Domino depending on the current state of
        ' the board.
        Select Case d.ScoreSide
            Case PlaySides.Left
                If d.Value1 = mValidMoveLeft Then
                    d.GivenValue = d.Value2
                Else
                    d.GivenValue = d.Value1
                End If
            Case PlaySides.Right
                If d.Value1 = mValidMoveRight Then
                    d.GivenValue = d.Value2
                Else
                    d.GivenValue = d.Value1
                End If
        End Select
    End Sub
#End Region

End Class
#End Region
