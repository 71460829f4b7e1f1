' Represents one seat at a domino table: the player's hand of CDomino objects, a running score
' history, an on-screen info box, and, for computer seats, the search that picks the next move.
' Two System.Threading timers animate the info box. Setting Message starts a zoom-in in
' ZoomMessage, which then hands over to a blinking phase in SwitchFlashState, which in turn starts
' a zoom-out; Render reads the size and offset fields they update. Move choice starts at
' Play(ogs): each playable domino is cloned and given heuristic Points, then tested in copied
' games by RunSimulation. RunSimulation asks each simulated player to Play again one recursion
' level deeper, and the candidate with the most Points wins.
Imports System.Drawing
Imports System.Threading

Public Class CPlayer
    Implements IDisposable

    Public Class ScoreData
        ''' <summary>
        ''' Add merges None entries of the same round into one ScoreData; every other bonus type is
        ''' kept as its own entry.
        ''' </summary>
        Public Enum BonusTypes 'Don't modify the order. if it has to be change, please test score in team and 1vs1 mode
            None = 0
            OpeningPass = 1
            AllPass = 2
            Capicua = 3
            WinDouble = 4
        End Enum

        'Properties
        Private mPoints As Integer
        ''' <summary>
        ''' The setter is Protected Friend so that ScoreHistory.Add can fold later points of the
        ''' same round into an existing entry instead of appending a new one.
        ''' </summary>
        Public Property Points() As Integer
            Get
                Return mPoints
            End Get
            Protected Friend Set(ByVal value As Integer)
                mPoints = value
            End Set

        End Property

        'Properties
        Private mBonusType As BonusTypes
        ReadOnly Property BonusType() As BonusTypes
            Get
                Return mBonusType
            End Get

        End Property

        'Properties
        Private mRound As Integer
        ReadOnly Property Round() As Integer
            Get
                Return mRound
            End Get

        End Property

        ''' <summary>
        ''' Round is fixed at creation. AddScore stamps it from the game's current round, and
        ''' ScoreNormalOnRound filters by it.
        ''' </summary>
        Sub New(ByVal round As Integer, ByVal points As Integer, ByVal bonusType As BonusTypes)
            mRound = round
            mPoints = points
            mBonusType = bonusType
        End Sub

    End Class

    ''' <summary>
    ''' Wraps a List(Of ScoreData) and keeps mSum in step with every mutation made through this
    ''' IList implementation, so Sum costs nothing to read.
    ''' </summary>
    Public Class ScoreHistory
        Implements IList(Of ScoreData)

        Dim mList As New List(Of ScoreData) 'History sorted by rounds.


        'Property Sum
        '   returns Summary of Score
        Private mSum As Integer
        ''' <summary>
        ''' This is never recomputed from the list. It stays correct only while every change goes
        ''' through Add, Insert, Remove, RemoveAt, Item or Clear.
        ''' </summary>
        ReadOnly Property Sum() As Integer
            Get
                Return mSum
            End Get
        End Property

        ''' <summary>
        ''' Entries worth zero points are dropped. A None entry for a round that already has a None
        ''' entry is added onto that entry instead of being appended. Example: in round 2, adding 5
        ''' and then 7 leaves one entry worth 12, and Sum rises by 12. Players can share one
        ''' ScoreHistory instance through the ScoringHistory setter, so a merged entry is seen by
        ''' both.
        ''' </summary>
        Sub Add(ByVal item As ScoreData) Implements ICollection(Of ScoreData).Add
            If item.Points = 0 Then Exit Sub
            If item.BonusType = ScoreData.BonusTypes.None Then
                For Each tmpItem In mList
                    If tmpItem.Round = item.Round AndAlso tmpItem.BonusType = ScoreData.BonusTypes.None Then
                        tmpItem.Points += item.Points
                        mSum += item.Points
                        Exit Sub
                    End If
                Next
            End If
            ' Bonus entries, and the first None entry of a round, are appended as new items.
            mList.Add(item)
            mSum += item.Points
        End Sub

        Sub Clear() Implements ICollection(Of ScoreData).Clear
            mList.Clear()
            ' Resets the cached total together with the list so that Sum reads 0.
            mSum = 0
        End Sub

        Function Contains(ByVal item As ScoreData) As Boolean Implements ICollection(Of ScoreData).Contains
            Return mList.Contains(item)
        End Function

        Sub CopyTo(ByVal array() As ScoreData, ByVal arrayIndex As Integer) Implements ICollection(Of ScoreData).CopyTo
            mList.CopyTo(array, arrayIndex)
        End Sub

        ReadOnly Property Count() As Integer Implements ICollection(Of ScoreData).Count
            Get
                Return mList.Count
            End Get
        End Property

        ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of ScoreData).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Function Remove(ByVal item As ScoreData) As Boolean Implements ICollection(Of ScoreData).Remove
            ' The item's current Points are subtracted only when the list actually contained it.
            Remove = mList.Remove(item)
            If Remove Then mSum -= item.Points
        End Function

        Function GetEnumerator() As IEnumerator(Of ScoreData) Implements IEnumerable(Of ScoreData).GetEnumerator
            Return mList.GetEnumerator
        End Function

        Function IndexOf(ByVal item As ScoreData) As Integer Implements IList(Of ScoreData).IndexOf
            Return mList.IndexOf(item)
        End Function

        Sub Insert(ByVal index As Integer, ByVal item As ScoreData) Implements IList(Of ScoreData).Insert
            ' Unlike Add, this does not merge same-round None entries and does not drop zero-point
            ' items. The cached sum is still adjusted.
            mList.Insert(index, item)
            mSum += item.Points
        End Sub

        Default Property Item(ByVal index As Integer) As ScoreData Implements IList(Of ScoreData).Item
            Get
                Return mList.Item(index)
            End Get
            Set(ByVal value As ScoreData)
                ' Sum moves by the difference between the new and old entries before the swap.
                ' Example: replacing a 4-point entry with a 10-point one adds 6.
                mSum += value.Points - mList.Item(index).Points
                mList.Item(index) = value
            End Set
        End Property

        Sub RemoveAt(ByVal index As Integer) Implements IList(Of ScoreData).RemoveAt
            ' Subtracts before removing, because after RemoveAt the same index would point at the
            ' next entry.
            mSum -= mList(index).Points
            mList.RemoveAt(index)
        End Sub

        Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Human hands are painted face up; Remote, Computer and Undefined hands are painted face down.
    ''' Both the PlayerType setter and AddDomino apply this rule.
    ''' </summary>
    Public Enum PlayerTypes
        Human
        Remote
        Computer
        Undefined
    End Enum

    Public Enum StatusConstants
        Available
        Playing
    End Enum

#Region "Properties and private variables"
    'Properties
    Private mName As String
    ''' <summary>
    ''' The live hand, which Dominos() returns directly. Dispose clears it and sets it to Nothing.
    ''' </summary>
    Private mDominos As List(Of CDomino)
    ''' <summary>
    ''' The domino's short side in pixels. DominosWidth and DominosHeight double it along the long
    ''' axis.
    ''' </summary>
    Private mDominosSize As Integer = 40
    Private mDominosColor As Color = Color.White
    Private mDominosOrientation As CDomino.Orientations = CDomino.Orientations.VerticalValue1Top
    ''' <summary>
    ''' mHasTurn drives the light-blue highlight and CanMove in the HasTurn setter. mIsWinning picks
    ''' the name brush in Render.
    ''' </summary>
    Private mHasTurn, mIsWinning As Boolean
    Private mMessage As String
    Private mGame As CGame
    ''' <summary>
    ''' Set at the start of Dispose. Render and ZoomMessage check it and stop drawing once teardown
    ''' has begun.
    ''' </summary>
    Private mIsDisposing As Boolean
    Private mDropShadow, mRoundedCorners As Boolean
    ''' <summary>
    ''' Owned by this player. ResetShadowColor rebuilds it whenever the game's back color changes,
    ''' and the ShadowColor setter replaces it.
    ''' </summary>
    Private mShadowColor As SolidBrush
    Private mIndex As Integer
    ''' <summary>
    ''' Polled between candidates in Play and on each loop pass in RunSimulation. A top-level Play
    ''' call clears it again.
    ''' </summary>
    Private mAbortThinking As Boolean
    Private mInfoFollowsDominos As Boolean
    Private mWinCount As Integer
    Private mID As Integer
    Private mIsRoomOwner As Boolean
    Private mPosition As Integer
    ''' <summary>
    ''' All score entries of this player. Score reads its cached Sum.
    ''' </summary>
    Private mScoringHistory As New ScoreHistory

    Private mBackColor As SolidBrush
    Private mForeColor As Pen

    'Fonts
    Private fontName, fontPoints, fontMessage As Font

    'Brush
    Private colorPointsNormal, colorPointsWining, colorMessage As SolidBrush

    'Color pen
    Private colorProgressBar As Pen

    'Timers
    Private tmrSwitchFlashState, tmrZoom As System.Threading.Timer

    ''' <summary>
    ''' The number of blink ticks left. ZoomMessage sets it to 13 when the zoom-in completes, and
    ''' while it is above zero Render shows the message instead of the progress bar.
    ''' </summary>
    Private mFlashMessageCounter As Integer
    ''' <summary>
    ''' Toggled on each SwitchFlashState tick, so the message is drawn on alternate ticks.
    ''' </summary>
    Private mShowFlashMessage As Boolean

    ''' <summary>
    ''' Resting size of the info box, which every Message change starts from.
    ''' </summary>
    Private Const msgWidthZoomOut As Integer = 100
    Private Const msgHeightZoomOut As Integer = 60

    ''' <summary>
    ''' Fully zoomed size of the box. The width, 200, is also used as the period in milliseconds of
    ''' the blink timer.
    ''' </summary>
    Private Const msgWidthZoomIn As Integer = 200
    Private Const msgHeightZoomIn As Integer = 120

    Private Enum ZoomDirections
        ZoomIn
        ZoomOut
    End Enum

    ''' <summary>
    ''' Tells ZoomMessage whether to grow or shrink the box on each tick.
    ''' </summary>
    Private msgZoomDir As ZoomDirections

    Private msgWidth As Integer = msgWidthZoomOut
    Private msgHeight As Integer = msgHeightZoomOut

    ''' <summary>
    ''' Pixel shifts applied while zooming so that the box grows toward the middle of the form. A
    ''' full zoom-out undoes the shifts of a full zoom-in.
    ''' </summary>
    Private mLeftOffset As Integer
    Private mTopOffset As Integer
    ''' <summary>
    ''' ZoomMessage does nothing unless this is True. Render also hides the progress bar while it is
    ''' set.
    ''' </summary>
    Private mDoZoom As Boolean

    ''' <summary>
    ''' Top-left anchor of the box. Only Render assigns it, and only when the info follows the
    ''' dominos.
    ''' </summary>
    Private posX, posY As Integer

    ''' <summary>
    ''' The deepest recursion level at which RunSimulation still lets simulated players search. The
    ''' DeepThinkingLevel property clamps it to 0..28.
    ''' </summary>
    Private mDeepThinkingLevel As Integer = 3
    ''' <summary>
    ''' Search progress from 0 to 1. Any value above 0 makes Render draw the progress bar.
    ''' </summary>
    Private mDeepThinkingPercentage As Single

    Private mStatus As StatusConstants

#End Region

#Region "Properties"


    ''' <summary>
    ''' For non-Normal game types, HasTurn compares this with the logged-in user's ID to decide
    ''' which hand can be dragged.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)
            mID = value
        End Set
    End Property

    ''' <summary>
    ''' Draws the player's info box: a shadow, the background and border, the name, the score, and
    ''' then either the blinking message or the thinking progress bar. Every position is posX/posY
    ''' plus the zoom offsets. Any exception raised while drawing is caught and dropped, so that
    ''' frame simply lacks the box.
    ''' </summary>
    Public Sub Render(ByVal g As Graphics, ByVal r As Rectangle)
        If mIsDisposing Then Exit Sub
        Try
            If mInfoFollowsDominos Then
                Dim LastID As Integer = -1
                ' Scans from the end of the hand for the last domino that is not being dragged, so
                ' the box stays anchored to a settled domino during a move.
                For i As Integer = mDominos.Count - 1 To 0 Step -1 'Find the last domino. 
                    If mDominos(i).IsMoving = False Then
                        LastID = i
                        Exit For
                    End If
                Next

                If LastID >= 0 Then
                    With mDominos(LastID)
                        ' A vertical domino puts the box 10 px to its right; a horizontal one puts
                        ' it 10 px below. Example: a vertical domino with Left 100 and Width 40
                        ' gives posX 150.
                        If .IsVertical = True Then
                            posX = .Left + .Width + 10
                            posY = .Top
                        Else
                            posX = .Left
                            posY = .Top + .Height + 10
                        End If

                    End With
                End If
            End If

            ' Keeps the box inside the target width. Example: with r.Width 800, no offset, a
            ' 100-wide box and posX 750, the check 750 + 100 > 800 holds, so posX becomes 800 - 0
            ' - 100 - 9 = 691.
            If posX + mLeftOffset + msgWidth > r.Width Then posX = r.Width - mLeftOffset - msgWidth - 9

            If mRoundedCorners = True Then
                If mDropShadow = True Then
                    ' Draws four translucent rounded layers, each shifted by i - 1 (from -1 to 2)
                    ' and enlarged by i. Because the brush is semi-transparent, the overlaps build
                    ' a soft edge.
                    For i As Integer = 0 To 3 'This value must be the same as the shadow offset
                        FillRoundedRectangle(g, posX + mLeftOffset + i - 1, posY + mTopOffset + i - 1, msgWidth + i, msgHeight + i, 20, mShadowColor)
                    Next
                End If
                FillRoundedRectangle(g, posX + mLeftOffset, posY + mTopOffset, msgWidth, msgHeight, 8, mBackColor)
                DrawRoundedRectangle(g, posX + mLeftOffset, posY + mTopOffset, msgWidth, msgHeight, 8, mForeColor)

            Else
                'Add drop shadow
                If mDropShadow = True Then
                    ' With square corners, the shadow is a single rectangle offset 6 px down and
                    ' right.
                    g.FillRectangle(mShadowColor, 6 + posX + mLeftOffset, 6 + posY + mTopOffset, msgWidth, msgHeight)
                End If

                g.FillRectangle(mBackColor, posX + mLeftOffset, posY + mTopOffset, msgWidth, msgHeight)
                g.DrawRectangle(mForeColor, posX + mLeftOffset, posY + mTopOffset, msgWidth, msgHeight)
            End If
            ' IIf returns an Object that is passed on as the Brush. The name is drawn in blue when
            ' mIsWinning is set and in black otherwise.
            g.DrawString(mName, fontName, IIf(mIsWinning, colorPointsWining, colorPointsNormal), posX + mLeftOffset + 4, posY + mTopOffset + 4)
            ' The score line sits 10 px below the name. Score reads the cached Sum of the history.
            g.DrawString("Puntos: " & Score.ToString, fontPoints, colorPointsNormal, posX + mLeftOffset + 4, posY + 10 + mTopOffset + 4)
            ' While a blink countdown is running, the message takes the place of the progress bar
            ' and is drawn only on the visible half of each blink. While zooming, neither is
            ' drawn.
            If mFlashMessageCounter > 0 Then
                If mShowFlashMessage = True Then
                    Dim sz As SizeF = g.MeasureString(mMessage, fontMessage)
                    ' Centred horizontally. Vertically it is placed at posY + 10 + half the box
                    ' height minus the text height. Example: with a 120-high box and 18-px text,
                    ' it lands 52 px below posY (plus mTopOffset).
                    g.DrawString(mMessage, fontMessage, colorMessage, posX + mLeftOffset + (msgWidth - CInt(sz.Width)) \ 2, posY + 10 + mTopOffset + (msgHeight \ 2) - sz.Height)
                End If
            ElseIf mDoZoom = False Then
                If mDeepThinkingPercentage > 0 Then
                    g.DrawRectangle(colorProgressBar, posX + mLeftOffset + 4, posY + mTopOffset + 32, msgWidth - 8, 8)
                    ' The fill is the inner width scaled by progress. Example: a 100-wide box at
                    ' 0.5 gives (100 - 8) * 0.5 = 46 px.
                    g.FillRectangle(colorMessage, posX + mLeftOffset + 4, posY + mTopOffset + 32 + 1, (msgWidth - 8) * mDeepThinkingPercentage, 6)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub


    Public Function TestHit(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Tests against posX/posY and the current size, without mLeftOffset or mTopOffset. Points
        ' outside fall through to the function's default result, False.
        If x >= posX AndAlso x <= posX + msgWidth AndAlso y >= posY AndAlso y <= posY + msgHeight Then Return True
    End Function


    Dim mPlayerType As PlayerTypes
    Public Property PlayerType() As PlayerTypes
        Get
            Return mPlayerType
        End Get
        Set(ByVal value As PlayerTypes)
            ' On a change, repaints every domino in the hand face up for Human and face down
            ' otherwise, so the hand's visibility follows the seat type.
            If mPlayerType <> value Then
                mPlayerType = value

                For Each d In mDominos
                    If mPlayerType = PlayerTypes.Human Then
                        d.PaintMode = CDomino.PaintModes.FaceUp
                    Else
                        d.PaintMode = CDomino.PaintModes.FaceDown
                    End If
                Next
            End If
        End Set
    End Property


    Dim mTestDomino As CDomino
    Public Property TestDomino() As CDomino
        Get
            Return mTestDomino
        End Get
        Set(ByVal value As CDomino)
            mTestDomino = value
        End Set
    End Property

    Public Property DeepThinkingPercentage() As Single
        Get
            Return mDeepThinkingPercentage
        End Get
        Set(ByVal value As Single)
            If mDeepThinkingPercentage < 0 Then
                mDeepThinkingPercentage = 0
            End If

            If mDeepThinkingPercentage > 1 Then
                mDeepThinkingPercentage = 1
            End If

            ' Any change triggers ForceRender so that the bar redraws. HasTurn sets 0.001 to make
            ' the bar appear at once, and Play reports count divided by the number of candidates.
            If mDeepThinkingPercentage <> value Then
                mDeepThinkingPercentage = value
                mGame.ForceRender()
            End If
        End Set
    End Property

    Public Property Status() As StatusConstants
        Get
            Return mStatus
        End Get
        Set(ByVal value As StatusConstants)
            mStatus = value
        End Set
    End Property

    ReadOnly Property IsShowingMessage() As Boolean
        Get
            ' True during the zoom in either direction and during the blinking phase between them.
            Return mFlashMessageCounter > 0 Or mDoZoom
        End Get
    End Property

    Public Property ShadowColor() As SolidBrush
        Get
            Return mShadowColor
        End Get
        Set(ByVal value As SolidBrush)
            ' The brush is replaced only when its ARGB value differs, and the old brush is
            ' disposed. When the colors match, the passed brush is not stored.
            If mShadowColor.Color.ToArgb <> value.Color.ToArgb Then
                mShadowColor.Dispose()
                mShadowColor = value
                mGame.ForceRender()
            End If
        End Set
    End Property

    Public Property Rounded() As Boolean
        Get
            Return mRoundedCorners
        End Get
        Set(ByVal value As Boolean)
            ' Changes trigger ForceRender so that Render switches between the rounded and the
            ' square drawing paths.
            If value <> mRoundedCorners Then
                mRoundedCorners = value
                mGame.ForceRender()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set once by the constructor. No other shown code changes it.
    ''' </summary>
    ReadOnly Property Position() As Integer
        Get
            Return mPosition
        End Get
    End Property

    ReadOnly Property Index() As Integer
        Get
            ' The player's identity: =, <>, Equals, GetHashCode and CopyPlayersPoints all match
            ' players by this value.
            Return mIndex
        End Get
    End Property

    Public Property DropShadow() As Boolean
        Get
            Return mDropShadow
        End Get
        Set(ByVal value As Boolean)
            ' Toggles both shadow styles in Render and forces a redraw.
            If value <> mDropShadow Then
                mDropShadow = value
                mGame.ForceRender()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Callback of tmrZoom, which has a 1 ms period. Each tick moves the width and height by 4 px
    ''' toward the target size, and the offsets by 4 px per step. When the box sits past the middle
    ''' of the form its far edge stays fixed, otherwise it shifts toward the middle. Zooming in
    ''' takes 25 width steps (100 to 200) and 15 height steps (60 to 120). Zooming out mirrors the
    ''' offset changes, returning them to 0 as long as the box stays on the same side of the form.
    ''' </summary>
    Sub ZoomMessage(ByVal state As Object)
        ' Ticks already queued still run after the timer is disposed; like Render, they stop once
        ' the player is disposing, before the game drops its form.
        If mDoZoom = True AndAlso Not mIsDisposing Then
            ' Serializes overlapping timer ticks, which can run on different pool threads, so the
            ' size and offset updates are not interleaved.
            SyncLock Me
            Select Case msgZoomDir
                Case ZoomDirections.ZoomIn
                    If msgWidth >= msgWidthZoomIn Then
                        msgWidth = msgWidthZoomIn
                    Else
                        msgWidth += 4
                        If posX > mGame.OwnerForm.Width / 2 Then
                            mLeftOffset -= 4
                        Else
                            mLeftOffset += 4
                        End If
                    End If


                    If msgHeight >= msgHeightZoomIn Then
                        msgHeight = msgHeightZoomIn
                    Else
                        msgHeight += 4
                        If posY > mGame.OwnerForm.Height / 2 Then
                            mTopOffset -= 4
                        Else
                            mTopOffset += 4
                        End If
                    End If

                    ' Both dimensions have reached the zoomed-in size, so zooming stops. The blink
                    ' phase starts with 13 ticks of the 200 ms timer, about 2.6 seconds, before
                    ' SwitchFlashState starts the zoom-out.
                    If msgWidth = msgWidthZoomIn AndAlso msgHeight = msgHeightZoomIn Then
                        mDoZoom = False
                        mFlashMessageCounter = 13
                        mShowFlashMessage = True
                    End If

                Case ZoomDirections.ZoomOut
                    If msgWidth <= msgWidthZoomOut Then
                        msgWidth = msgWidthZoomOut
                    Else
                        msgWidth -= 4
                        If posX > mGame.OwnerForm.Width / 2 Then
                            mLeftOffset += 4
                        Else
                            mLeftOffset -= 4
                        End If
                    End If

                    If msgHeight <= msgHeightZoomOut Then
                        msgHeight = msgHeightZoomOut
                    Else
                        msgHeight -= 4

                        If posY > mGame.OwnerForm.Height / 2 Then
                            mTopOffset += 4
                        Else
                            mTopOffset -= 4
                        End If
                    End If

                    ' The box is back at 100x60 and the animation cycle is over.
                    If msgWidth = msgWidthZoomOut AndAlso msgHeight = msgHeightZoomOut Then
                        mDoZoom = False
                    End If
            End Select
            End SyncLock
            ' Redraws on every active tick so the growth is visible.
            mGame.ForceRender()
        End If

    End Sub

    Public Property Message() As String
        Get
            Return mMessage
        End Get
        Set(ByVal value As String)
            ' Only a game with an owner form animates messages. The text changes only when it
            ' differs, or when no blink is running, so repeating the same message during a blink
            ' neither restarts the animation nor is stored.
            If mGame.OwnerForm IsNot Nothing Then
                If ((Me.mMessage <> value) OrElse (Me.mFlashMessageCounter = 0)) Then
                    mMessage = value
                    ' Each new message restarts from the resting size and position, whatever state
                    ' the previous animation was in.
                    mLeftOffset = 0
                    mTopOffset = 0
                    msgWidth = msgWidthZoomOut
                    msgHeight = msgHeightZoomOut
                    msgZoomDir = ZoomDirections.ZoomIn
                    mDoZoom = True
                End If
            End If
        End Set

    End Property

    Public Property IsWinning() As Boolean
        Get
            Return mIsWinning
        End Get
        Set(ByVal value As Boolean)
            mIsWinning = value
        End Set
    End Property

    Public Property WinCount() As Integer
        Get
            Return mWinCount
        End Get
        Set(ByVal value As Integer)
            mWinCount = value
        End Set
    End Property


    ''' <summary>
    ''' Removes d2 from its slot and reinserts it at d1's old index, shifting the dominos in between
    ''' by one. Example with [A,B,C,D]: d1 = A and d2 = C gives [C,A,B,D]; d1 = D and d2 = B gives
    ''' [A,C,D,B]. Positions are found with the CDomino = operator, and the list is rebuilt from
    ''' tmp.
    ''' </summary>
    Public Sub ReorderDominos(ByRef d1 As CDomino, ByRef d2 As CDomino)
        If d1 = d2 Then Exit Sub
        Dim d1Index, d2Index As Integer
        Dim tmp(mDominos.Count - 1) As CDomino
        For d1Index = 0 To mDominos.Count - 1
            ' While looking for d1, this copies the dominos before it, which keep their places in
            ' both branches below.
            If mDominos(d1Index) = d1 Then Exit For
            tmp(d1Index) = mDominos(d1Index)
        Next

        For d2Index = 0 To mDominos.Count - 1
            If mDominos(d2Index) = d2 Then Exit For
        Next
        ' d1 sits after d2. Slots d2Index to d1Index-1 take their right-hand neighbours, which
        ' moves d1 one slot left, and d2 goes to d1Index.
        If d1Index > d2Index Then
            tmp(d1Index) = mDominos(d2Index)
            For i As Integer = d2Index To d1Index - 1
                tmp(i) = mDominos(i + 1)
            Next

            For i As Integer = d1Index + 1 To mDominos.Count - 1
                tmp(i) = mDominos(i)
            Next
        Else
            ' d1 sits before d2. d2 goes to d1Index and slots d1Index+1 to d2Index take their
            ' left-hand neighbours.
            tmp(d1Index) = mDominos(d2Index)
            For i As Integer = d1Index + 1 To d2Index

                tmp(i) = mDominos(i - 1)
            Next
            For i As Integer = d2Index + 1 To mDominos.Count - 1
                tmp(i) = mDominos(i)
            Next
        End If
        mDominos.Clear()
        For Each d As CDomino In tmp
            mDominos.Add(d)
        Next

    End Sub

    Sub ShowDominos()
        'For debug only
        For Each d As CDomino In mDominos
            ' Turns the whole hand face up whatever the seat type. It forces no redraw.
            d.PaintMode = CDomino.PaintModes.FaceUp
        Next
    End Sub

    ReadOnly Property PointsInDominos() As Integer
        Get
            Dim tot As Integer
            For Each d As CDomino In mDominos
                ' Sums CDomino.Value over the hand that is still held.
                tot += d.Value
            Next
            Return tot
        End Get
    End Property

    ReadOnly Property Score() As Integer
        Get
            Return mScoringHistory.Sum
        End Get
    End Property

    ReadOnly Property ScoreNormalOnRound(Optional ByVal round As Integer = -1) As Integer
        Get
            ' -1 selects the game's current round. Bonus entries are excluded, so only ordinary
            ' points count.
            If round = -1 Then round = mGame.GameState.Round
            Dim tmp As Integer
            For Each item As ScoreData In mScoringHistory
                If item.Round = round AndAlso item.BonusType = ScoreData.BonusTypes.None Then tmp += item.Points
            Next
            Return tmp
        End Get
    End Property

    Sub AddScore(ByVal points As Integer, Optional ByVal bonusType As ScoreData.BonusTypes = ScoreData.BonusTypes.None)
        ' The entry is stamped with the current game round. ScoreHistory.Add drops it if it is
        ' worth zero.
        Dim item As New ScoreData(mGame.GameState.Round, points, bonusType)
        mScoringHistory.Add(item)
    End Sub

    Property ScoringHistory() As ScoreHistory
        Get
            Return mScoringHistory
        End Get
        Set(ByVal value As ScoreHistory)
            ' Assigning stores the given instance itself, so players can end up sharing one
            ' history (RunSimulation does this for team partners). A history with an equal Sum is
            ' not swapped in.
            If mScoringHistory.Sum <> value.Sum Then mScoringHistory = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property HasTurn() As Boolean
        Get
            Return mHasTurn
        End Get
        Set(ByVal value As Boolean)
            ' Only real changes act. A computer seat gaining the turn gets 0.001 so that the
            ' progress bar appears; every other case resets the bar to 0.
            If value <> mHasTurn Then
                mHasTurn = value
                If mHasTurn And mPlayerType = PlayerTypes.Computer Then
                    DeepThinkingPercentage = 0.001

                Else
                    DeepThinkingPercentage = 0
                End If

                For Each d In mDominos
                    ' In a Normal game only a Human hand can be dragged. In other game types only
                    ' the hand whose ID matches the logged-in user can.
                    If mGame.GameType = CGame.GameTypes.Normal Then
                        d.CanMove = mPlayerType = PlayerTypes.Human
                    Else
                        d.CanMove = (mID = mGame.LoggedUser.ID)
                    End If

                    ' The hand shows light blue while it is this player's turn and its own color
                    ' otherwise.
                    If mHasTurn = True Then
                        d.BackColor = Color.LightBlue
                    Else
                        d.BackColor = mDominosColor
                    End If
                Next
            End If

        End Set
    End Property

    Function Dominos() As List(Of CDomino)
        ' Returns the internal list itself, so any change made through it changes the hand.
        Return mDominos
    End Function

#End Region

    Public Sub AddDomino(ByRef newDomino As CDomino)
        ' Each new domino takes on the hand's current size and color, is marked as held, and gets
        ' the face matching the seat type.
        newDomino.DominoSize = mDominosSize
        newDomino.BackColor = mDominosColor

        newDomino.Status = CDomino.StatusConstants.PlayerHasIt
        If mPlayerType = PlayerTypes.Human Then
            newDomino.PaintMode = CDomino.PaintModes.FaceUp
        Else
            newDomino.PaintMode = CDomino.PaintModes.FaceDown
        End If

        mDominos.Add(newDomino)
    End Sub

    ReadOnly Property DominosWidth() As Integer
        Get
            ' Vertical orientations stand the domino on its short side. Example: size 40 gives
            ' 40x80 vertically and 80x40 horizontally.
            If mDominosOrientation = CDomino.Orientations.VerticalValue1Bottom OrElse mDominosOrientation = CDomino.Orientations.VerticalValue1Top Then
                Return mDominosSize
            Else
                Return mDominosSize * 2
            End If
        End Get
    End Property

    ReadOnly Property DominosHeight() As Integer
        Get
            If mDominosOrientation = CDomino.Orientations.VerticalValue1Bottom OrElse mDominosOrientation = CDomino.Orientations.VerticalValue1Top Then
                Return mDominosSize * 2
            Else
                Return mDominosSize
            End If
        End Get
    End Property

    Property DominosOrientation() As CDomino.Orientations
        Get
            Return mDominosOrientation
        End Get
        Set(ByVal value As CDomino.Orientations)
            ' On a change, every held domino is turned. If one throws, the loop stops and the
            ' remaining dominos keep their old orientation.
            If mDominosOrientation <> value Then
                mDominosOrientation = value
                Try
                    For Each d In mDominos
                        d.Orientation = mDominosOrientation
                    Next
                Catch
                End Try
            End If
        End Set
    End Property

    Property DominosColor() As Color
        Get
            Return mDominosColor
        End Get
        Set(ByVal value As Color)
            ' Recolors the whole hand on a change. HasTurn restores this color when the turn is
            ' lost.
            If mDominosColor <> value Then
                mDominosColor = value
                For Each d In mDominos
                    d.BackColor = mDominosColor
                Next
            End If
        End Set
    End Property

    'Property InfoFollowsDominos
    '   True  = Puts the player info next to the last domino
    '   False = player info stays where it was at the bigining
    Property InfoFollowsDominos() As Boolean
        Get
            Return mInfoFollowsDominos
        End Get
        Set(ByVal value As Boolean)
            mInfoFollowsDominos = value
        End Set
    End Property

    Property DominosSize() As Integer
        Get
            Return mDominosSize
        End Get
        Set(ByVal value As Integer)
            ' Resizes the whole hand on a change. New dominos get the size through AddDomino.
            If mDominosSize <> value Then
                mDominosSize = value
                For Each d In mDominos
                    d.DominoSize = mDominosSize
                Next
            End If
        End Set
    End Property

    Sub PlayDomino(ByRef domino As CDomino)

        For Each d In mDominos
            ' The method returns right after Remove, so the For Each never continues over the
            ' modified list, which List would reject. If no domino matches, nothing changes.
            If d = domino Then
                domino.Status = CDomino.StatusConstants.IsPlayed
                domino.PaintMode = CDomino.PaintModes.FaceUp
                mDominos.Remove(d)
                Return
            End If
        Next
    End Sub

    Function DominoID2Domino(ByVal dominoID As Integer) As CDomino

        For Each d In mDominos
            ' Returns the first held domino with this ID, or Nothing when none matches.
            If d.ID = dominoID Then Return d
        Next
        Return Nothing
    End Function

    Function HasDomino(ByVal Value1 As Integer, ByVal Value2 As Integer) As Boolean
        For Each d In mDominos
            ' The order matters: (3,5) does not match a domino stored as (5,3).
            If d.Value1 = Value1 AndAlso d.Value2 = Value2 Then Return True
        Next
        Return False
    End Function

    Function HasDomino(ByVal Domino As CDomino) As Boolean
        For Each d In mDominos
            ' Matches with the CDomino = operator rather than by reference.
            If d = Domino Then Return True
        Next
        Return False
    End Function

    ReadOnly Property IsRoomOwner() As Boolean
        Get
            Return mIsRoomOwner
        End Get
    End Property


    'New
    Sub New(ByRef parent As CGame, ByVal index As Integer, ByVal isRoomOwner As Boolean, ByVal position As Integer)
        ' Fonts, brushes, timers and the back-color handler are created only when the game has an
        ' owner form. Dispose and the Message setter test the same condition before using them.
        mGame = parent
        mIndex = index
        mInfoFollowsDominos = True
        mIsRoomOwner = isRoomOwner
        mPosition = position
        mDominos = New List(Of CDomino)
        If mGame.OwnerForm IsNot Nothing Then
            AddHandler mGame.BackColorChanged, AddressOf ResetShadowColor
            mDominosColor = Color.White
            mBackColor = New SolidBrush(Color.Cornsilk)
            mForeColor = New Pen(Color.Black)
            fontName = New Font("Tahoma", 8, FontStyle.Bold)
            fontPoints = New Font("Tahoma", 8, FontStyle.Regular)
            fontMessage = New Font("Tahoma", 11, FontStyle.Bold)
            colorPointsNormal = New SolidBrush(Color.Black)
            colorPointsWining = New SolidBrush(Color.Blue)
            colorMessage = New SolidBrush(Color.Red)
            colorProgressBar = New Pen(Color.Red)

            ' The blink timer starts at once with a 200 ms period. Its ticks do nothing while the
            ' blink counter is 0.
            tmrSwitchFlashState = New System.Threading.Timer(New TimerCallback(AddressOf SwitchFlashState), Nothing, 0, msgWidthZoomIn)
            ' Ticks every millisecond but acts only while mDoZoom is set.
            tmrZoom = New System.Threading.Timer(New TimerCallback(AddressOf ZoomMessage), Nothing, 0, 1)
            mRoundedCorners = True
            mDropShadow = True
            ' Builds the first shadow brush from the game's back color. Later color changes arrive
            ' through the BackColorChanged handler above.
            ResetShadowColor()
        End If
    End Sub

    Private Sub ResetShadowColor()
        ' Disposes the previous brush before replacing it, because this player owns it.
        If Not mShadowColor Is Nothing Then mShadowColor.Dispose()
        ' Alpha 80 makes the shadow see-through. The RGB comes from the game's back color passed
        ' through RGBHSL.ModifyBrightness with 0.7.
        mShadowColor = New SolidBrush(Color.FromArgb(80, RGBHSL.ModifyBrightness(mGame.BackColor, 0.7)))
    End Sub

    Property DeepThinkingLevel() As Integer
        Get
            Return mDeepThinkingLevel
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values are clamped rather than rejected. Example: 35 becomes 28 and -2
            ' becomes 0.
            If value < 0 Then value = 0
            If value > 28 Then value = 28

            mDeepThinkingLevel = value

        End Set
    End Property

    ''' <summary>
    ''' Turns a chosen domino into a move. It finds the hand's own instance equal to forceDomino,
    ''' copies the clone's Points and ScoreSide onto it, and then picks an end. The left end is
    ''' tested first, so a domino that fits both ends goes left here; Play(ogs) later overrides
    ''' Insert from ScoreSide. The opening domino uses Insert False.
    ''' </summary>
    Private Function Play(ByRef forceDomino As CDomino) As CGame.PlayedDominoDef
        Dim result As New CGame.PlayedDominoDef

        For Each d In mDominos
            If d = forceDomino Then
                result.Domino = d
                result.Domino.Points = forceDomino.Points
                result.Domino.ScoreSide = forceDomino.ScoreSide
                Exit For
            End If
        Next

        If mGame.GameState.PlayedDominos.Count = 0 Then 'Is the first domino in the game?
            result.Insert = False

        Else

            If forceDomino.Value1 = mGame.GameState.ValidMoveLeft OrElse forceDomino.Value2 = mGame.GameState.ValidMoveLeft Then
                result.Insert = True
                result.Domino.ScoreSide = CGame.PlaySides.Left
            ElseIf forceDomino.Value1 = mGame.GameState.ValidMoveRight OrElse forceDomino.Value2 = mGame.GameState.ValidMoveRight Then
                result.Insert = False
                result.Domino.ScoreSide = CGame.PlaySides.Right
            End If
        End If
        ' Records on the game state which value this domino will expose, before the caller adds it
        ' to the board.
        mGame.GameState.SetGivenValue(result.Domino) 'Domino is ready to be played
        Return result
    End Function

    ''' <summary>
    ''' The move search. Each domino that fits an open end is cloned and given heuristic Points:
    ''' hand synergy, team end control, lone values and double bonuses. Each candidate is then
    ''' played out in copied games through RunSimulation, whose simulated players call this method
    ''' again one level deeper. The candidate with the highest Points is returned through the
    ''' private Play. The hand's own dominos only receive Points and a red highlight, and only for a
    ''' human seat at the top level.
    ''' </summary>
    Public Function Play(ByRef ogs As CGameState, Optional ByVal recursionLevel As Integer = 0) As CGame.PlayedDominoDef
        Dim moveDominos As New List(Of CDomino)
        Dim myPlayerIndex As Integer = mGame.GameState.CurrentPlayerIndex
        Dim playerTeamIndex As Integer = mGame.GameState.TeamPlayerIndex
        Dim bestDifference As Integer = 0
        Dim bestPlay As New CGame.PlayedDominoDef
        ' Remembers the hand color so that the red evaluation highlight can be undone. It reads
        ' mDominos(0), so the hand must not be empty.
        Dim handBackColor As Color = mDominos(0).BackColor

        Dim gsPLeft, gsPRight As CGame

        Dim ngsPLeft, ngsPRight As CGameState

        Dim gsTest As CGame
        Dim ngsTest As CGameState

        Dim scoreLeft, scoreRight As SimulationStatusResults


        ' Taken from the ogs passed in, before level 0 swaps ogs for the live state. It switches
        ' on the visual feedback.
        Dim IamPlaying As Boolean = ogs.CurrentPlayer.PlayerType = PlayerTypes.Human


        ' Only the top-level call clears the abort flag and works on the live game state. Deeper
        ' calls keep the copied state they were given.
        If recursionLevel = 0 Then
            mAbortThinking = False
            ogs = mGame.GameState
        End If

        If ogs.IsFirstTurn Then
            moveDominos.Add(SelectBestFirstDomino(ogs).Clone(Nothing))
        Else
            Dim countPlayedDominos As Integer = mGame.GameState.PlayedDominos.Count

            For Each d In mDominos

                d.Points = 0
                d.ScoreSide = CGame.PlaySides.Undefined
                d.PreferredScoreSide = CGame.PlaySides.Undefined
                ' Counts dominos on the live game's board, not on ogs. Only dominos that fit an
                ' open end become candidates, starting from their synergy with the rest of the
                ' hand.
                If countPlayedDominos = 0 OrElse IsDominoValid4Move(d) Then


                    d.Points = ogs.CurrentPlayer.CountCompatibleDominos(d)
                    ' In team mode, each board end is examined. An end played by this seat or its
                    ' partner rewards candidates that keep it open; an end played by an opponent
                    ' rewards matching it with Value1 and penalizes otherwise. Each case adjusts
                    ' Points by 2 and sets PreferredScoreSide.
                    If ogs.TeamMode = True Then
                        For Each p In ogs.PlayedDominos
                            If p.Key = ogs.PlayedDominoLeft OrElse p.Key = ogs.PlayedDominoRight Then
                                If p.Value.Index = myPlayerIndex OrElse p.Value.Index = ogs.TeamPlayerIndex(myPlayerIndex) Then 'Is the actual player or is team?
                                    If p.Key.GivenValue = d.Value1 Then
                                        If d.Value2 = ogs.PlayedDominoLeft.GivenValue Then
                                            d.Points += 2
                                            d.PreferredScoreSide = CGame.PlaySides.Right
                                        ElseIf d.Value2 = ogs.PlayedDominoRight.GivenValue Then
                                            d.Points += 2
                                            d.PreferredScoreSide = CGame.PlaySides.Left
                                        Else
                                            d.Points -= 2
                                            d.PreferredScoreSide = CGame.PlaySides.Left
                                        End If
                                    ElseIf p.Key.GivenValue = d.Value2 Then
                                        If d.Value1 = ogs.PlayedDominoRight.GivenValue Then
                                            d.Points += 2
                                            d.PreferredScoreSide = CGame.PlaySides.Right
                                        Else
                                            d.Points -= 2
                                            d.PreferredScoreSide = CGame.PlaySides.Left
                                        End If
                                    End If
                                Else 'Compatible with the enemy
                                    If p.Key.GivenValue = d.Value1 Then
                                        d.Points += 2
                                        d.PreferredScoreSide = CGame.PlaySides.Left
                                    Else
                                        d.Points -= 2
                                        d.PreferredScoreSide = CGame.PlaySides.Right
                                    End If
                                End If
                            End If
                        Next

                        ' Adds the synergy of the end the domino would leave on the other side.
                        ' Example: preferring Left adds the hand's compatibility with a domino
                        ' made of Value2 and the right end's value.
                        Select Case d.PreferredScoreSide
                            Case CGame.PlaySides.Left
                                d.Points += ogs.CurrentPlayer.CountCompatibleDominos(New CDomino(d.Value2, ogs.PlayedDominoRight.GivenValue))

                            Case CGame.PlaySides.Right
                                d.Points += ogs.CurrentPlayer.CountCompatibleDominos(New CDomino(d.Value1, ogs.PlayedDominoLeft.GivenValue))

                        End Select

                    End If
                    ' For a non-double d, CountCompatibleDominos returns 0 when d is the only held
                    ' domino with that value (-1 + 1), so each such lonely value costs 1 point.
                    If mDominos.Count > 1 Then
                        If ogs.CurrentPlayer.CountCompatibleDominos(New CDomino(d.Value1, d.Value1)) = 0 Then d.Points -= 1
                        If ogs.CurrentPlayer.CountCompatibleDominos(New CDomino(d.Value2, d.Value2)) = 0 Then d.Points -= 1
                        If ogs.CurrentPlayer.CountPlayedDominos(d.PlayedValue) = 6 Then d.Points -= 3 'Compatble with only one value
                    End If

                    ' Doubles get a bonus of the number of played dominos showing their value,
                    ' plus 6.
                    If d.IsDouble Then d.Points += ogs.CountValueOfPlayed(d.Value1) + 6

                    ' Clones are scored and simulated so the live hand objects stay untouched.
                    ' They are disposed at the end.
                    moveDominos.Add(d.Clone(Nothing))

                Else
                    d.Points = 0
                End If
            Next
        End If

        ' Raised before simulating and passed on to RunSimulation, which hands it to nested Play
        ' calls. That keeps the recursion bounded by mDeepThinkingLevel.
        recursionLevel += 1


        ' A single candidate that fits only one end needs no search. It is played at once and the
        ' progress bar jumps to 100 %.
        If moveDominos.Count = 1 AndAlso CanPlayBothSides(ogs, moveDominos(0)) = False Then 'Score is not important
            DeepThinkingPercentage = 1
            bestPlay = Play(moveDominos(0))

        ElseIf moveDominos.Count >= 1 Then


            Dim count As Integer = 0

            For Each d In moveDominos


                If mAbortThinking Then Exit For

                count += 1

                ' At the top level of a human seat, the hand domino being evaluated turns red. It
                ' is restored near the end of the loop.
                If IamPlaying AndAlso recursionLevel = 1 Then
                    Dim tmp As CDomino = CDomino.GetDominoFromList(mDominos, d)
                    tmp.BackColor = Color.Red
                End If

                ' Each candidate gets its own copy of the live game, built as a computer game, and
                ' its heuristic Points are credited to this seat there.
                gsTest = New CGame(mGame.GameState, PlayerTypes.Computer)
                ngsTest = gsTest.GameState



                ngsTest.Players(myPlayerIndex).AddScore(d.Points, CPlayer.ScoreData.BonusTypes.None)

                ' The two-sided case: more than one domino on the board, d is not a double, the
                ' ends differ, and d fits both. Left and right are then simulated in separate
                ' copies.
                If ngsTest.PlayedDominos.Count > 1 AndAlso d.IsDouble = False AndAlso ngsTest.ValidMoveLeft <> ngsTest.ValidMoveRight AndAlso CanPlayBothSides(ngsTest, d) Then
                    gsPLeft = New CGame(gsTest.GameState, PlayerTypes.Computer)
                    ngsPLeft = gsPLeft.GameState

                    gsPRight = New CGame(gsTest.GameState, PlayerTypes.Computer)
                    ngsPRight = gsPRight.GameState

                    scoreLeft = RunSimulation(ngsPLeft, d, recursionLevel, ogs, myPlayerIndex, CGame.PlaySides.Left)
                    scoreRight = RunSimulation(ngsPRight, d, recursionLevel, ogs, myPlayerIndex, CGame.PlaySides.Right)
                    ' A simulated win on a side adds 10 points to this seat in that side's copy,
                    ' tilting the comparison below toward it.
                    If scoreLeft = SimulationStatusResults.Win Then ngsPLeft.Players(myPlayerIndex).AddScore(10, ScoreData.BonusTypes.None)
                    If scoreRight = SimulationStatusResults.Win Then ngsPRight.Players(myPlayerIndex).AddScore(10, ScoreData.BonusTypes.None)

                    ' Prepares d on the test copy through the private Play. AddPlayedDomino then
                    ' places it on the chosen side.
                    ngsTest.CurrentPlayer.Play(d)

                    ' Both sides lose. Left is chosen if this seat scores more there. Otherwise
                    ' right is chosen if the next player scores more on the left, and left in all
                    ' other cases. When right is chosen, its state replaces ngsPLeft for the rest
                    ' of the loop.
                    If scoreLeft = scoreRight AndAlso scoreLeft = SimulationStatusResults.Lose Then
                        If ngsPLeft.Players(myPlayerIndex).Score > ngsPRight.Players(myPlayerIndex).Score Then
                            ngsTest.AddPlayedDomino(d, True, True)
                            d.ScoreSide = CGame.PlaySides.Left
                        ElseIf ngsPLeft.NextPlayer(myPlayerIndex).Score > ngsPRight.NextPlayer(myPlayerIndex).Score Then
                            ngsTest.AddPlayedDomino(d, False, True)
                            d.ScoreSide = CGame.PlaySides.Right
                            ngsPLeft.Dispose()
                            ngsPLeft = ngsPRight
                        Else
                            ngsTest.AddPlayedDomino(d, True, True)
                            d.ScoreSide = CGame.PlaySides.Left
                        End If
                    Else
                        ' Otherwise the side where this seat scores more wins, and ties go right.
                        ' When right wins, scoreLeft and ngsPLeft are repointed so the checks
                        ' below read the chosen side.
                        If ngsPLeft.Players(myPlayerIndex).Score > ngsPRight.Players(myPlayerIndex).Score Then
                            ngsTest.AddPlayedDomino(d, True, True)
                            d.ScoreSide = CGame.PlaySides.Left
                            d.Points += ngsTest.CountValueOfPlayed(d.Value1)
                        Else
                            ngsTest.AddPlayedDomino(d, False, True)
                            d.ScoreSide = CGame.PlaySides.Right
                            d.Points += ngsTest.CountValueOfPlayed(d.Value2)
                            scoreLeft = scoreRight
                            ngsPLeft.Dispose()
                            ngsPLeft = ngsPRight
                        End If

                    End If
                Else 'play just in one side
                    ' d fits only one end, or is a double, so one copy is simulated and the side
                    ' is left to the private Play.
                    gsPLeft = New CGame(gsTest.GameState, PlayerTypes.Computer)
                    ngsPLeft = gsPLeft.GameState

                    scoreLeft = RunSimulation(ngsPLeft, d, recursionLevel, ogs, myPlayerIndex, CGame.PlaySides.Undefined)


                    Dim PlayedOk As CGame.PlayedDominoDef = ngsTest.CurrentPlayer.Play(d)
                    If PlayedOk.Insert = True Then
                        ngsTest.AddPlayedDomino(d, True, True)
                        d.ScoreSide = CGame.PlaySides.Left
                        d.PreferredScoreSide = CGame.PlaySides.Left
                        ' Adds the number of played dominos showing the exposed value, plus this
                        ' seat's simulated score.
                        d.Points += ngsTest.CountValueOfPlayed(d.Value1) + ngsPLeft.Players(myPlayerIndex).Score
                    Else
                        ngsTest.AddPlayedDomino(d, False, True)
                        d.ScoreSide = CGame.PlaySides.Right
                        d.PreferredScoreSide = CGame.PlaySides.Right
                        d.Points += ngsTest.CountValueOfPlayed(d.Value2) + ngsPLeft.Players(myPlayerIndex).Score
                    End If

                    ' A simulated loss costs the next player's score change between the simulation
                    ' and the test copy.
                    If scoreLeft = SimulationStatusResults.Lose Then
                        Dim diffScore As Integer = Math.Abs(ngsPLeft.NextPlayer(myPlayerIndex).Score - gsTest.GameState.NextPlayer(myPlayerIndex).Score)
                        d.Points -= diffScore
                    End If
                End If

                ' Halves the score, plus a penalty, when the chosen side differs from the
                ' preferred side. Example: 10 becomes 10 - 11 = -1, and 20 becomes 20 - 16 = 4.
                ' The one-sided branch sets both sides equal, so it is never hit there.
                If d.ScoreSide <> d.PreferredScoreSide Then d.Points -= (d.Points + 12) \ 2

                ' Moves the simulated scores into the test copy so the ending checks below compare
                ' outcomes against ogs.
                CopyPlayersPoints(ngsPLeft, ngsTest)

                ' The simulated game ended. If this seat gained at least as much as the next
                ' player, the hand and team leftovers at the chosen end are credited as winning
                ' points.
                If scoreLeft <> SimulationStatusResults.Normal Then 'A player has won the game so check if has won some points
                    Dim diffThis As Integer = ngsTest.Players(myPlayerIndex).Score - ogs.Players(myPlayerIndex).Score
                    If diffThis >= ngsTest.NextPlayer(myPlayerIndex).Score - ogs.NextPlayer(myPlayerIndex).Score Then 'Win the game  

                        If d.ScoreSide = CGame.PlaySides.Left Then
                            ngsTest.Players(myPlayerIndex).AddScore(CountCompatibleDominos(ngsTest.ValidMoveLeft))
                            If ogs.TeamMode = True Then 'Win in team mode
                                If ngsTest.PlayedDominos.Count > 5 Then
                                    ngsTest.Players(myPlayerIndex).AddScore(ngsTest.Players(playerTeamIndex).CountCompatibleDominos(ngsTest.ValidMoveLeft))
                                End If
                                ngsTest.Players(myPlayerIndex).AddScore(CountCompatibleDominosPlayedByTeam(ngsTest, ngsTest.ValidMoveLeft))

                            End If
                        Else
                            ngsTest.Players(myPlayerIndex).AddScore(CountCompatibleDominos(ngsTest.ValidMoveRight))
                            If ngsTest.PlayedDominos.Count > 5 AndAlso ogs.TeamMode = True Then ngsTest.Players(myPlayerIndex).AddScore(ngsTest.Players(playerTeamIndex).CountCompatibleDominos(ngsTest.ValidMoveRight))
                            ngsTest.Players(myPlayerIndex).AddScore(CountCompatibleDominosPlayedByTeam(ngsTest, ngsTest.ValidMoveRight))
                        End If

                        ' bestDifference only rises, so a candidate earns this bonus only when it
                        ' beats every earlier one. The order of moveDominos therefore affects the
                        ' result.
                        If diffThis > bestDifference Then
                            bestDifference = diffThis
                            d.Points += bestDifference
                        End If
                    Else 'win some points
                        ' Otherwise the gains are compared as if an all-pass settled the round,
                        ' and the opponent's advantage is subtracted when it is larger.
                        Dim allPassScore As Integer = ogs.Players(myPlayerIndex).Score - ogs.NextPlayer(myPlayerIndex).Score 'The difference if there is an all pass
                        Dim diffThisAllPass As Integer = ngsTest.Players(myPlayerIndex).Score - ogs.Players(myPlayerIndex).Score + allPassScore 'The score asuming won an all pass
                        Dim diffEnemy As Integer = ngsTest.NextPlayer(myPlayerIndex).Score - ogs.NextPlayer(myPlayerIndex).Score + allPassScore 'The score asuming won an all past
                        If diffThisAllPass < diffEnemy Then
                            d.Points -= diffEnemy
                        End If
                    End If
                End If

                If recursionLevel = 1 Then
                    ' Progress is the share of candidates evaluated. Example: the 2nd of 4 gives
                    ' 0.5.
                    DeepThinkingPercentage = (count / moveDominos.Count)

                    If IamPlaying = True Then
                        ' Writes the candidate's final score and side back onto the hand domino
                        ' and removes the red highlight.
                        With CDomino.GetDominoFromList(mDominos, d)
                            .Points = d.Points
                            .ScoreSide = d.ScoreSide
                            .BackColor = handBackColor
                        End With

                    End If
                End If

                ' The copies are disposed every iteration. gsPLeft and gsPRight keep references
                ' from earlier iterations, so IsDisposed prevents disposing them twice.
                gsTest.Dispose()

                If Not gsPLeft Is Nothing Then
                    If Not gsPLeft.IsDisposed Then gsPLeft.Dispose()
                End If
                If Not gsPRight Is Nothing Then
                    If Not gsPRight.IsDisposed Then gsPRight.Dispose()
                End If

            Next
        End If
        ' Restores the caller's level, which the top-level check below relies on.
        recursionLevel -= 1

        If moveDominos.Count > 0 Then
            If bestPlay.Domino Is Nothing Then
                ' An ascending sort puts the highest Points last. If no move results, PlayRandom
                ' is the fallback.
                moveDominos.Sort(AddressOf CompareDominosByScore)

                Dim bestDomino As CDomino = moveDominos(moveDominos.Count - 1)
                bestPlay = Play(bestDomino)
                ' The side is decided from the winning clone's ScoreSide, overriding the private
                ' Play's own left-first choice.
                bestPlay.Insert = bestDomino.ScoreSide = CGame.PlaySides.Left
                If bestPlay.Domino Is Nothing Then bestPlay = PlayRandom()

            End If

            If IamPlaying AndAlso recursionLevel = 0 Then
                ' Blinks the chosen domino red six times, blocking for about 700 ms.
                FlashDomino(bestPlay.Domino, handBackColor, Color.Red)
            End If

        End If

        ' Only the clones are disposed. bestPlay holds the hand's own instance, which the private
        ' Play looked up.
        For Each d In moveDominos
            d.Dispose()
        Next

        Return bestPlay
    End Function

    ''' <summary>
    ''' A fallback move. The opening move takes the current player's first double, or else a random
    ''' hand index from 0 to 6 (6 * Rnd() rounded). Later moves flip a coin to decide whether each
    ''' domino is tested against the left or the right end first, and the first fit is taken. If
    ''' nothing fits, Domino stays Nothing.
    ''' </summary>
    Function PlayRandom() As CGame.PlayedDominoDef
        Dim PlayerPlayDomino As CGame.PlayedDominoDef
        DeepThinkingPercentage = 1

        If mGame.GameState.PlayedDominos.Count = 0 Then
            For Each d As CDomino In mGame.GameState.CurrentPlayer.Dominos
                If d.IsDouble = True Then
                    PlayerPlayDomino.Domino = d
                    PlayerPlayDomino.Insert = False
                    Exit For
                End If
            Next


            If PlayerPlayDomino.Domino Is Nothing Then
                PlayerPlayDomino.Domino = mDominos(6 * Rnd())
                PlayerPlayDomino.Insert = False
            End If
        Else
            Dim tmp As Integer = 100 * Rnd()
            If tmp >= 50 Then
                For Each d As CDomino In mDominos
                    If d.Value1 = mGame.GameState.ValidMoveLeft OrElse d.Value2 = mGame.GameState.ValidMoveLeft Then
                        PlayerPlayDomino.Domino = d
                        PlayerPlayDomino.Insert = True
                        Exit For
                    ElseIf d.Value1 = mGame.GameState.ValidMoveRight OrElse d.Value2 = mGame.GameState.ValidMoveRight Then
                        PlayerPlayDomino.Domino = d
                        PlayerPlayDomino.Insert = False
                        Exit For
                    End If
                Next

            Else
                For Each d As CDomino In mDominos
                    If d.Value1 = mGame.GameState.ValidMoveRight OrElse d.Value2 = mGame.GameState.ValidMoveRight Then
                        PlayerPlayDomino.Domino = d
                        PlayerPlayDomino.Insert = False
                        Exit For
                    ElseIf d.Value1 = mGame.GameState.ValidMoveLeft OrElse d.Value2 = mGame.GameState.ValidMoveLeft Then
                        PlayerPlayDomino.Domino = d
                        PlayerPlayDomino.Insert = True
                        Exit For
                    End If
                Next
            End If

        End If
        Return PlayerPlayDomino
    End Function

    Function CountCompatibleDominosPlayedByTeam(ByVal gs As CGameState, ByVal value As Integer) As Integer

        ' Counts 2 for each played domino of this seat's partner whose exposed value, when played,
        ' equals value.
        Dim tIndex As Integer = gs.TeamPlayerIndex(mIndex)
        Dim total As Integer = 0
        For Each p In gs.PlayedDominos
            If p.Value.Index = tIndex AndAlso p.Key.ExposedValueWhenPlayed = value Then total += 2
        Next

        Return total
    End Function

    Function CountCompatibleDominos(ByRef value As Integer) As Integer

        ' 2 points per held domino carrying value, minus 1. Example: two matches give 3, and none
        ' gives -1.
        Dim count As Integer = -1 'The last domino is not counted

        For Each d In mDominos
            If d.Value1 = value OrElse d.Value2 = value Then count += 2
        Next
        Return count
    End Function

    'Count how many dominos are compatible with the given domino d, adding extra points if compatible with more than one domino
    Function CountCompatibleDominos(ByRef dTest As CDomino) As Integer

        ' Each further match is worth one more than the last, and doubles add 1. Example for (3,4)
        ' against a hand of (3,1), (4,4) and (2,2): -1 + 1 = 0, then + 2 + 1 = 3, so the result is
        ' 3.
        Dim count As Integer = -1 'The last domino is not counted
        Dim mult As Single = 1

        For Each d In mDominos
            If d.Value1 = dTest.Value1 OrElse d.Value1 = dTest.Value2 OrElse d.Value2 = dTest.Value1 OrElse d.Value2 = dTest.Value2 Then
                count += mult
                mult += 1
                If d.IsDouble Then count += 1
            End If
        Next
        Return count
    End Function

    Function CountPlayedDominos(ByRef value As Integer) As Integer
        Dim count As Integer

        ' Counts the dominos on the live board with value on either half.
        For Each d In mGame.GameState.PlayedDominos
            If d.Key.Value1 = value OrElse d.Key.Value2 = value Then count += 1
        Next
        Return count
    End Function

    Private Function CompareDominosByScore(ByVal d1 As CDomino, ByVal d2 As CDomino) As Integer
        ' Ascending order by Points, which Play relies on when it takes the last element.
        Return d1.Points.CompareTo(d2.Points)
    End Function

    ''' <summary>
    ''' RunSimulation starts at Lose. Normal marks a search cut short before the game ended.
    ''' </summary>
    Private Enum SimulationStatusResults
        Win
        Lose
        Normal
    End Enum

    Private Shared Sub CopyPlayersPoints(ByVal fromGS As CGameState, ByVal toGS As CGameState)
        For Each p In fromGS.Players
            ' Players are matched by Index. The histories are shared by reference, and the setter
            ' skips any that have the same Sum.
            toGS.Players(p.Index).ScoringHistory = p.ScoringHistory
        Next
    End Sub

    ''' <summary>
    ''' On the first game (every score 0), only the double six is chosen, and Nothing is returned
    ''' when it is not held. Later games maximize WeightValue plus hand compatibility, measured on
    ''' this player's own hand. Because bestEvaluate starts at 0, the domino must score above 0 to
    ''' be chosen.
    ''' </summary>
    Private Function SelectBestFirstDomino(ByVal ogs As CGameState) As CDomino
        Dim IsFirstGame As Boolean = True
        Dim selectedDomino As CDomino = Nothing

        For Each p In ogs.Players
            If p.Score <> 0 Then
                IsFirstGame = False
                Exit For
            End If
        Next

        If IsFirstGame Then
            For Each d In ogs.CurrentPlayer.Dominos()
                If d.Is(6, 6) Then
                    selectedDomino = d
                    Exit For
                End If
            Next
        Else
            Dim evaluate As Integer
            Dim bestEvaluate As Integer
            For Each d In ogs.CurrentPlayer.Dominos()
                If d.IsDouble Then
                    evaluate = d.WeightValue + CountCompatibleDominos(d.Value1)
                Else
                    evaluate = d.WeightValue + CountCompatibleDominos(d.Value1) + CountCompatibleDominos(d.Value2)
                End If
                If evaluate > bestEvaluate Then
                    bestEvaluate = evaluate
                    selectedDomino = d
                End If

            Next
        End If

        Return selectedDomino
    End Function

    Private Shared Function CanPlayBothSides(ByRef gs As CGameState, ByRef d As CDomino) As Boolean
        ' Example: with ends 2 and 5, (5,2) fits both and returns True, while (2,2) returns False.
        ' Equal ends always give False.
        Return gs.ValidMoveLeft <> gs.ValidMoveRight AndAlso (gs.ValidMoveLeft = d.Value1 Or gs.ValidMoveLeft = d.Value2) And (gs.ValidMoveRight = d.Value1 Or gs.ValidMoveRight = d.Value2)
    End Function

    ''' <summary>
    ''' Plays a copied game forward. The first pass plays vd, forcing the side unless playSide is
    ''' Undefined. Later passes let the copy's current player choose through Play(gs, recursion),
    ''' which is the recursive step. The loop ends on a game-ending turn state, on the depth limit,
    ''' or on the early cut-off.
    ''' </summary>
    Private Function RunSimulation(ByRef gs As CGameState, ByRef vd As CDomino, ByRef recursion As Integer, ByRef ogs As CGameState, ByVal myIndex As Integer, ByVal playSide As CGame.PlaySides) As SimulationStatusResults

        Dim firstPass As Boolean = True
        Dim simulationStatus As SimulationStatusResults = SimulationStatusResults.Lose
        Dim PlayerPlayDomino As CGame.PlayedDominoDef
        While True
            If mAbortThinking Then Exit Function

            If firstPass Then
                firstPass = False
                PlayerPlayDomino = gs.CurrentPlayer.Play(vd)
                Select Case playSide
                    Case CGame.PlaySides.Left
                        PlayerPlayDomino.Insert = True
                    Case CGame.PlaySides.Right
                        PlayerPlayDomino.Insert = False
                End Select

            ElseIf recursion <= mDeepThinkingLevel Then
                PlayerPlayDomino = gs.CurrentPlayer.Play(gs, recursion)
            Else
                Exit While
            End If

            ' Nothing means the current player passes, so the turn simply moves on.
            If Not PlayerPlayDomino.Domino Is Nothing Then
                gs.AddPlayedDomino(PlayerPlayDomino.Domino, PlayerPlayDomino.Insert, True)
                Select Case gs.CheckTurnState(True)
                    Case CGame.TurnStates.WinCapicua
                        gs.AddPlayersPoints(gs.CurrentPlayerIndex)
                        gs.CurrentPlayer.AddScore(gs.CapicuaPoints, ScoreData.BonusTypes.Capicua)
                        If gs.TeamMode = True Then
                            ' In team mode, the partner is given the winner's history instance, so
                            ' both report the same score.
                            gs.TeamPlayer.ScoringHistory = gs.CurrentPlayer.ScoringHistory

                            If gs.CurrentPlayerIndex = myIndex OrElse gs.CurrentPlayerIndex = gs.TeamPlayerIndex(myIndex) Then
                                simulationStatus = SimulationStatusResults.Win
                            End If
                        ElseIf gs.CurrentPlayerIndex = myIndex Then
                            simulationStatus = SimulationStatusResults.Win
                        End If
                        Exit While

                    Case CGame.TurnStates.WinNormal, CGame.TurnStates.ClosedAndWon, CGame.TurnStates.WinDouble
                        gs.AddPlayersPoints(gs.CurrentPlayerIndex)
                        If gs.TeamMode = True Then
                            gs.TeamPlayer.ScoringHistory = gs.CurrentPlayer.ScoringHistory

                            If gs.CurrentPlayerIndex = myIndex OrElse gs.CurrentPlayerIndex = gs.TeamPlayerIndex(myIndex) Then
                                simulationStatus = SimulationStatusResults.Win
                            End If
                        ElseIf gs.CurrentPlayerIndex = myIndex Then
                            simulationStatus = SimulationStatusResults.Win
                        End If
                        Exit While

                    ' A closed game counts as a loss for the side of the current player.
                    Case CGame.TurnStates.ClosedAndLoose
                        If gs.TeamMode = True Then
                            If gs.CurrentPlayerIndex = myIndex OrElse gs.CurrentPlayerIndex = gs.TeamPlayerIndex(myIndex) Then
                                simulationStatus = SimulationStatusResults.Lose
                            Else
                                simulationStatus = SimulationStatusResults.Win
                            End If
                        ElseIf gs.CurrentPlayerIndex = myIndex Then
                            simulationStatus = SimulationStatusResults.Lose
                        Else
                            simulationStatus = SimulationStatusResults.Win
                        End If
                        Exit While

                    ' Pass bonuses are credited (to the team as well), and the loop continues
                    ' without changing CurrentPlayerIndex.
                    Case CGame.TurnStates.AllPass
                        gs.CurrentPlayer.AddScore(gs.AllPassPoints, ScoreData.BonusTypes.AllPass)
                        If gs.TeamMode = True Then gs.TeamPlayer.AddScore(gs.AllPassPoints, ScoreData.BonusTypes.AllPass)
                    Case CGame.TurnStates.OpeningPass
                        gs.CurrentPlayer.AddScore(gs.OpeningPassPoints, ScoreData.BonusTypes.OpeningPass)
                        If gs.TeamMode = True Then gs.TeamPlayer.AddScore(gs.OpeningPassPoints, ScoreData.BonusTypes.OpeningPass)

                    Case CGame.TurnStates.Normal
                        gs.CurrentPlayerIndex = gs.NextPlayerIndex
                        ' Cuts the search short early in a game at shallow depths. Example: at
                        ' depth 3 with 5 dominos played, the result is Normal.
                        If gs.PlayedDominos.Count < 9 AndAlso mDeepThinkingLevel < 4 Then
                            simulationStatus = SimulationStatusResults.Normal

                            Exit While
                        End If

                End Select

            Else
                gs.CurrentPlayerIndex = gs.NextPlayerIndex
            End If

        End While
        Return simulationStatus
    End Function


    ''' <summary>
    ''' Blocks the calling thread for about 700 ms, alternating the colors every 50 ms and ending on
    ''' c1.
    ''' </summary>
    Private Sub FlashDomino(ByVal d As CDomino, ByVal c1 As Color, ByVal c2 As Color)
        Dim handDomino As CDomino = CDomino.GetDominoFromList(mDominos, d)

        Thread.Sleep(100)
        For z As Integer = 0 To 5
            Thread.Sleep(50)
            handDomino.BackColor = c2
            Thread.Sleep(50)
            handDomino.BackColor = c1
        Next
    End Sub

    Function sDominos() As String

        Dim tmp As String = ""
        For Each d As CDomino In mDominos
            tmp &= d.ToString & " -- "
        Next
        ' Removes the trailing " -- " (4 characters). Example: "a -- b -- " becomes "a -- b".
        If tmp <> "" Then tmp = tmp.Substring(0, tmp.Length - 4)

        Return tmp
    End Function

    Private Function IsDominoValid4Move(ByRef d As CDomino) As Boolean
        'Verify if the given domino is valid to move.
        If d.Value1 = mGame.GameState.ValidMoveRight OrElse d.Value2 = mGame.GameState.ValidMoveRight OrElse d.Value1 = mGame.GameState.ValidMoveLeft OrElse d.Value2 = mGame.GameState.ValidMoveLeft Then
            Return True
        End If
    End Function



    ''' <summary>
    ''' Callback of the 200 ms blink timer. Each tick toggles visibility and counts down. When the
    ''' count reaches 0, the zoom-out starts, so 13 ticks give about 2.6 s of blinking.
    ''' </summary>
    Private Sub SwitchFlashState(ByVal state As Object)

        If mFlashMessageCounter > 0 Then
            mShowFlashMessage = Not mShowFlashMessage
            mGame.ForceRender()

            If mFlashMessageCounter > 0 Then
                mFlashMessageCounter -= 1
                If mFlashMessageCounter = 0 Then
                    msgZoomDir = ZoomDirections.ZoomOut
                    mDoZoom = True
                End If
            End If

        End If

    End Sub

    Public Sub AbortThinking()
        ' The search stops between candidates and at the next RunSimulation pass. Play then picks
        ' among the scores gathered so far.
        mAbortThinking = True
    End Sub

    Shared Function GetPlayerFromList(ByVal srcList As List(Of CPlayer), ByVal Player As CPlayer) As CPlayer

        For Each p In srcList
            ' Returns the list element whose Index matches, which may be a different instance from
            ' Player.
            If p = Player Then
                Return p
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Delegates to the = operator, so equality is by Index, matching GetHashCode.
        Return DirectCast(obj, CPlayer) = Me
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return mIndex.GetHashCode()
    End Function

    Public Shared Operator =(ByVal TestPlayer1 As CPlayer, ByVal TestPlayer2 As CPlayer) As Boolean
        ' Two different instances at the same seat, such as players in copied game states, compare
        ' equal.
        Return TestPlayer1.Index = TestPlayer2.Index
    End Operator

    Public Shared Operator <>(ByVal TestPlayer1 As CPlayer, ByVal TestPlayer2 As CPlayer) As Boolean
        Return Not TestPlayer1 = TestPlayer2
    End Operator

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' mIsDisposing is set first so that Render and queued timer ticks stop. The timers and
        ' shadow brush exist only when a form was present, and the fonts and brushes are released
        ' under the same OwnerForm test. disposedValue is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                mIsDisposing = True
                If Not tmrZoom Is Nothing Then
                    tmrZoom.Dispose()
                    tmrSwitchFlashState.Dispose()
                    mShadowColor.Dispose()
                End If

                ' The hand's dominos are not disposed here, only detached from this player.
                mDominos.Clear()
                mDominos = Nothing

                If mGame.OwnerForm IsNot Nothing Then
                    RemoveHandler mGame.BackColorChanged, AddressOf ResetShadowColor
                    fontName.Dispose()
                    fontPoints.Dispose()
                    fontMessage.Dispose()
                    colorPointsNormal.Dispose()
                    colorPointsWining.Dispose()
                    colorMessage.Dispose()
                    colorProgressBar.Dispose()
                    mBackColor.Dispose()
                    mForeColor.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Suppresses finalization because every release happens in Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
