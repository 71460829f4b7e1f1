Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Windows.Forms

<System.Diagnostics.DebuggerDisplay("ToString = {ToString}")> Partial Public Class CDomino
	Implements IDisposable

#Region "Enumerators"

	''' <summary>
	''' Represents the orientation of the domino
	''' </summary>
	''' <remarks></remarks>
	Public Enum Orientations As Integer
		VerticalValue1Top = 0
		VerticalValue1Bottom = 1
		HorizontalValue1Left = 2
		HorizontalValue1Right = 3
	End Enum

	Public Enum PaintModes As Integer
		FaceDown = 0
		FaceUp = 1
	End Enum

	Public Enum StatusConstants As Integer
		IsAvailable = 0
		PlayerHasIt = 1
		IsPlayed = 2
	End Enum

	Public Enum ZOrders
		Top
		Bottom
	End Enum

#End Region

#Region "Events"

	Public Event Moving()

#End Region

	Private mVal1 As Integer
	Private mVal2 As Integer
	Private mPaintMode As PaintModes
	Private mOrientation As Orientations
	Private mStatus As StatusConstants
	Private mSize As Integer
	Private mMouseIsDown As Boolean
	Private mOrigin As Point
	Private mCanMove As Boolean

	'animation related vars
	Private mQueLocation As Point
	Private mNewLocation As Point
	Private doAnim As Boolean
	Private AnimateThread As Thread
	Private AnimateEvent As AutoResetEvent

	Private mDefOrientation As Orientations

	Private mDropShadow As Boolean
	Private mRounded As Boolean
	Private mShadowColor As SolidBrush
	Private mDominoImageNew As Image
	Private mDominoImage As Image
	Private mDominoShadowImage As Image
	Private mIsDrawingDomino As Boolean
	Private mIsRendering As Boolean
	Private mBackColor As Color = Color.White
	Private mForeColor As Color = Color.Black
	Private mBackImage As Image
	Private mLeft As Integer
	Private mTop As Integer
	Private mWidth As Integer
	Private mHeight As Integer
	Private mIsMoving As Boolean
	Private mDirection As CGame.Directions
	Private mPoints As Integer
	Private mScoreSide As CGame.PlaySides
	Private mColorDomino As Boolean
	Private mExposedValueWhenPlayed As Integer
	Private mIndex As Integer
	Private mMoveStep As Integer
	Private mID As Integer
	Private mHighlight As Boolean
	Private mGivenValue As Integer
	Private mPreferredScoreSide As CGame.PlaySides

	Private mGame As CGame
	Private mZOrder As ZOrders

	Public Sub New(ByVal value1 As Integer, ByVal value2 As Integer)

		mVal1 = value1
		mVal2 = value2
		mMoveStep = 6
		mStatus = StatusConstants.IsAvailable
	End Sub

	Public Sub New(ByVal value1 As Integer, ByVal value2 As Integer, ByRef parent As CGame)
		Me.New(value1, value2)
		mGame = parent
		' The tile redraws whenever the board colour changes, because its shadow colour depends on
		' it.
		AddHandler mGame.BoardBackColorChanged, AddressOf DrawDomino
		mDirection = CGame.Directions.Invalid
		mRounded = True
		mDropShadow = True
		' The size is still zero here, so DrawDomino returns early. Drawing begins once a size is
		' set.
		Me.Orientation = Orientations.VerticalValue1Bottom
		mZOrder = ZOrders.Top

		' The animation thread exists only when the game has an owner form. Without it, slides
		' have no thread to run them.
		If parent.OwnerForm Is Nothing = False Then
			AnimateEvent = New AutoResetEvent(False)
			doAnim = True
			AnimateThread = New Thread(AddressOf AnimateSub)

			AnimateThread.SetApartmentState(ApartmentState.MTA)
			AnimateThread.Name = "AnimateThread"
			AnimateThread.Start()
		End If

	End Sub

	''' <summary>
	''' Gets or sets the step value for animation
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property MoveStep() As Integer
		Get
			Return mMoveStep
		End Get
		Set(ByVal value As Integer)
			mMoveStep = value
		End Set
	End Property

	Public Property GivenValue() As Integer
		Get
			Return mGivenValue
		End Get
		Set(ByVal value As Integer)
			mGivenValue = value
		End Set
	End Property

	Public ReadOnly Property PlayedValue() As Integer
		Get
			' Returns the end left open after matching GivenValue. For example, 3:5 given 5
			' returns 3. A double returns its own value, and a GivenValue matching neither end
			' returns Value1.
			If mGivenValue = mVal1 Then Return mVal2
			Return mVal1
		End Get
	End Property

	Public Property PreferredScoreSide() As CGame.PlaySides
		Get
			Return mPreferredScoreSide
		End Get
		Set(ByVal value As CGame.PlaySides)
			mPreferredScoreSide = value
		End Set
	End Property

	Public Property Points() As Integer
		Get
			Return mPoints
		End Get
		Set(ByVal value As Integer)
			mPoints = value
		End Set
	End Property

	Public Property ScoreSide() As CGame.PlaySides
		Get
			Return mScoreSide
		End Get
		Set(ByVal value As CGame.PlaySides)
			mScoreSide = value
		End Set
	End Property

	Public Property ID() As Integer
		Get
			Return mID
		End Get
		Set(ByVal value As Integer)
			mID = value

		End Set
	End Property

	Public Property Index() As Integer
		Get
			Return mIndex
		End Get
		Set(ByVal value As Integer)
			mIndex = value
		End Set
	End Property

	Public Property BackImage() As Image
		Get
			Return mBackImage
		End Get
		Set(ByVal value As Image)
			mBackImage = value
			DrawDomino()
		End Set
	End Property

	Public Property ExposedValueWhenPlayed() As Integer
		Get
			Return mExposedValueWhenPlayed
		End Get
		Set(ByVal value As Integer)
			mExposedValueWhenPlayed = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets whether or not the values/domino should be colored
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property ColorDomino() As Boolean
		Get
			Return mColorDomino
		End Get
		Set(ByVal value As Boolean)
			mColorDomino = value
			DrawDomino()
		End Set
	End Property

	''' <summary>
	''' Gets or sets the direction of play
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Direction() As CGame.Directions
		Get
			Return mDirection
		End Get
		Set(ByVal value As CGame.Directions)
			mDirection = value
		End Set
	End Property

	''' <summary>
	''' Sets the shadow color  depending on the backcolor of the board
	''' </summary>
	''' <remarks></remarks>
	Private Sub SetShadowColor()

		If mShadowColor Is Nothing = False Then mShadowColor.Dispose()

		If mRounded Then

			Dim bc As Color = mGame.BackColor

			' A tile already on the board sits on the board colour rather than the form colour, so
			' its shadow is taken from that colour instead.
			For Each kvp As KeyValuePair(Of CDomino, CPlayer) In mGame.GameState.PlayedDominos
				If kvp.Key = Me Then
					bc = mGame.BoardBackColor
					Exit For
				End If
			Next

			' Rounded tiles get a translucent shadow (alpha 80) at half the brightness of the
			' colour behind them. Square tiles get an opaque shadow at 0.8 of their own back
			' colour.
			mShadowColor = New SolidBrush(Color.FromArgb(80, RGBHSL.ModifyBrightness(bc, 0.5)))

		Else
			mShadowColor = New SolidBrush(RGBHSL.ModifyBrightness(mBackColor, 0.8))
		End If

	End Sub

	''' <summary>
	''' gets or sets whether or not the domino should be drawn with rounded corners
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Rounded() As Boolean
		Get
			Return mRounded
		End Get
		Set(ByVal value As Boolean)
			mRounded = value
			DrawDomino()
			RaiseEvent Moving()
		End Set
	End Property

	Public Property Highlight() As Boolean
		Get
			Return mHighlight
		End Get
		Set(ByVal value As Boolean)
			mHighlight = value
			RaiseEvent Moving()
		End Set
	End Property

	''' <summary>
	''' gets or sets whether or not the domino should be drawn with a dropshadow
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property DropShadow() As Boolean
		Get
			Return mDropShadow
		End Get
		Set(ByVal value As Boolean)
			mDropShadow = value
			DrawDomino()
			RaiseEvent Moving()
		End Set
	End Property

	''' <summary>
	''' Gets or sets the zOrder of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property ZOrder() As ZOrders
		Get
			Return mZOrder
		End Get
		Set(ByVal value As ZOrders)
			mZOrder = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the location of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Location() As Point
		Get
			Return New Point(mLeft, mTop)
		End Get
		Set(ByVal value As Point)
			' Unlike Left and Top, this setter raises no Moving event and does not redraw.
			If mLeft <> value.X OrElse mTop <> value.Y Then
				mLeft = value.X
				mTop = value.Y

			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets the size of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Size() As Size
		Get
			Return New Size(mWidth, mHeight)
		End Get
		Set(ByVal value As Size)
			If mWidth <> value.Width OrElse mHeight <> value.Height Then
				mWidth = value.Width
				mHeight = value.Height
				DrawDomino()
				RaiseEvent Moving()

			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets the backcolor of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property BackColor() As Color
		Get
			Return mBackColor
		End Get
		Set(ByVal value As Color)
			If mBackColor.ToString <> value.ToString Then
				mBackColor = value
				DrawDomino()
				RaiseEvent Moving()
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets the left point of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Left() As Integer
		Get
			Return mLeft
		End Get
		Set(ByVal value As Integer)
			If mLeft <> value Then
				mLeft = value
				RaiseEvent Moving()
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets the top point of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Top() As Integer
		Get
			Return mTop
		End Get
		Set(ByVal value As Integer)
			If mTop <> value Then
				mTop = value
				RaiseEvent Moving()
			End If
		End Set
	End Property

	''' <summary>
	''' Gets the boundry for the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Bounds() As Rectangle
		Get
			Return New Rectangle(mLeft, mTop, mWidth, mHeight)
		End Get
	End Property

	''' <summary>
	''' Gets the width of the domino - never changes
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Width() As Integer
		Get
			Return mWidth
		End Get
	End Property

	''' <summary>
	''' Gets the height of the domino - never changes
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Height() As Integer
		Get
			Return mHeight
		End Get
	End Property

	''' <summary>
	''' Gets the width of the domino - if the domino is horizontal,
	''' will return height - else will return width
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property RealWidth() As Integer
		Get
			If Me.IsVertical Then Return mWidth
			Return mHeight
		End Get
	End Property

	''' <summary>
	''' Gets the height of the domino - if the domino is horizontal,
	''' will return width - else will return height
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property RealHeight() As Integer
		Get
			If Me.IsVertical Then Return mHeight
			Return mWidth
		End Get
	End Property

	''' <summary>
	''' Background animaiton thread
	''' </summary>
	''' <remarks></remarks>
	Private Sub AnimateSub()

		Dim hCount As Integer
		Dim vCount As Integer

		While doAnim AndAlso AnimateThread.ThreadState = ThreadState.Running

			' Blocks with no timeout until NewLocation changes or Dispose signals. The
			' AutoResetEvent lets one signal start one slide.
			AnimateEvent.WaitOne(-1, False)

			' The inner loop runs until both coordinates equal NewLocation, raising Moving after
			' every step. A NewLocation change during a slide is picked up on the next pass.
			Do

				' Each pass moves a fraction of the remaining distance, so the slide eases out.
				' For example, with a gap of 60 and MoveStep 6 the tile moves 10, then 8 (50 \ 6),
				' and so on. Once the gap is MoveStep or less it snaps onto the target. MoveStep
				' must stay above zero because it divides the gap.
				hCount = Math.Abs(mLeft - mNewLocation.X)
				vCount = Math.Abs(mTop - mNewLocation.Y)

				'do horizontal movement
				If hCount <= mMoveStep Then
					mLeft = mNewLocation.X
				Else
					If mLeft < mNewLocation.X Then mLeft += (hCount \ mMoveStep)
					If mLeft > mNewLocation.X Then mLeft -= (hCount \ mMoveStep)
				End If

				'do vertical movement
				If vCount <= mMoveStep Then
					mTop = mNewLocation.Y
				Else
					If mTop < mNewLocation.Y Then mTop += (vCount \ mMoveStep)
					If mTop > mNewLocation.Y Then mTop -= (vCount \ mMoveStep)
				End If

				RaiseEvent Moving()
				Thread.Sleep(2)

			Loop While mLeft <> mNewLocation.X OrElse mTop <> NewLocation.Y

		End While

	End Sub

	''' <summary>
	''' gets whether or not the domino is moving
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property IsMoving() As Boolean
		Get
			Return mIsMoving
		End Get
	End Property

	''' <summary>
	''' Rotates the domino clockwise
	''' </summary>
	''' <remarks></remarks>
	Public Sub RotateLeft()

		'doubles need to do rounded left to go around the corners
		If IsDouble Then
			If IsHorizontal Then
				Orientation = Orientations.VerticalValue1Top
			Else
				Orientation = Orientations.HorizontalValue1Left
			End If
			Return
		End If

		Select Case mOrientation
			Case Orientations.HorizontalValue1Left
				Orientation = Orientations.VerticalValue1Bottom
			Case Orientations.HorizontalValue1Right : Orientation = Orientations.VerticalValue1Top
			Case Orientations.VerticalValue1Bottom : Orientation = Orientations.HorizontalValue1Right
			Case Orientations.VerticalValue1Top : Orientation = Orientations.HorizontalValue1Left
		End Select
	End Sub

	''' <summary>
	''' Rotates the domino counterclockwise
	''' </summary>
	''' <remarks></remarks>
	Public Sub RotateRight()

		'doubles need to do rounded left to go around the corners
		If IsDouble Then
			If IsHorizontal Then
				Orientation = Orientations.VerticalValue1Top
			Else
				Orientation = Orientations.HorizontalValue1Left
			End If
			Return
		End If

		Select Case mOrientation

			Case Orientations.HorizontalValue1Left : Orientation = Orientations.VerticalValue1Top
			Case Orientations.HorizontalValue1Right : Orientation = Orientations.VerticalValue1Bottom
			Case Orientations.VerticalValue1Bottom : Orientation = Orientations.HorizontalValue1Left
			Case Orientations.VerticalValue1Top : Orientation = Orientations.HorizontalValue1Right
		End Select
	End Sub

	''' <summary>
	''' Gets or sets the default orientation -
	''' the domino will immediately change to this orientation
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property DefaultOrientation() As Orientations
		Get
			Return mDefOrientation
		End Get
		Set(ByVal value As Orientations)
			mDefOrientation = value
			Orientation = mDefOrientation
		End Set
	End Property

	''' <summary>
	''' fastest way to stand the domino back up
	''' </summary>
	''' <remarks></remarks>
	Public Sub ResetOrientation()
		Me.Orientation = mDefOrientation
	End Sub

	''' <summary>
	''' Gets whether or not the domino is horizontal
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property IsHorizontal() As Boolean
		Get
			Return (mOrientation = Orientations.HorizontalValue1Left OrElse mOrientation = Orientations.HorizontalValue1Right)
		End Get
	End Property

	''' <summary>
	''' Gets whether or not the domino is vertical
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property IsVertical() As Boolean
		Get
			Return (mOrientation = Orientations.VerticalValue1Bottom OrElse mOrientation = Orientations.VerticalValue1Top)
		End Get
	End Property

	''' <summary>
	''' Get the right side of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Right() As Integer
		Get
			' Uses the current width, so on a horizontal tile this is the long side.
			Return mLeft + mWidth
		End Get
	End Property

	''' <summary>
	''' Get the bottom of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Bottom() As Integer
		Get
			Return mTop + mHeight
		End Get
	End Property

	''' <summary>
	''' Gets or sets the orientation of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Orientation() As Orientations
		Get
			Return mOrientation
		End Get
		Set(ByVal value As Orientations)
			If value <> mOrientation Then
				' Switching between vertical and horizontal swaps width and height. Moving within
				' the same axis keeps the size and only changes which end shows Value1.
				If (IsVertical AndAlso (value = Orientations.HorizontalValue1Left OrElse value = Orientations.HorizontalValue1Right)) OrElse
				  (Not IsVertical AndAlso (value = Orientations.VerticalValue1Top OrElse value = Orientations.VerticalValue1Bottom)) Then
					Me.Size = New Size(Height, Width)
				End If
				' DominoSize always tracks the short side.
				mSize = Math.Min(Width, Height)
				mOrientation = value
				DrawDomino()
				RaiseEvent Moving()
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets whether or not the domino can be moved by the mouse
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property CanMove() As Boolean
		Get
			Return mCanMove
		End Get
		Set(ByVal value As Boolean)
			mCanMove = value
		End Set
	End Property

	''' <summary>
	''' Gets the size of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property DominoSize() As Integer
		Get
			Return mSize
		End Get
		Set(ByVal value As Integer)
			' Tiles are kept at a 1:2 ratio along their long axis. For example, size 30 gives
			' 30x60 when vertical and 60x30 when horizontal.
			If mSize <> value Then
				mSize = value
				If Me.IsVertical Then
					Me.Size = New Size(mSize, mSize * 2)
				Else
					Me.Size = New Size(mSize * 2, mSize)
				End If

			End If
		End Set
	End Property

	''' <summary>
	''' Gets whether or not the domino is face up or face down
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property PaintMode() As PaintModes
		Get
			Return mPaintMode
		End Get
		Set(ByVal value As PaintModes)
			If mPaintMode <> value Then
				mPaintMode = value
				DrawDomino()
				RaiseEvent Moving()
			End If
		End Set
	End Property

	''' <summary>
	''' gets first domino value
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Value1() As Integer
		Get
			Return mVal1
		End Get
	End Property

	''' <summary>
	''' gets the second domino value
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Value2() As Integer
		Get
			Return mVal2
		End Get
	End Property

	''' <summary>
	''' gets the total value of both sides of the domno
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Value() As Integer
		Get
			Return mVal1 + mVal2
		End Get
	End Property

	''' <summary>
	''' if the value is a double, adds 12 to make it higher for weighting purposes
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property WeightValue() As Integer
		Get
			' A double scores 12 more. For example, 4:4 weighs 20 while 6:5 weighs 11.
			If IsDouble Then
				Return mVal1 + mVal2 + 12
			Else
				Return mVal1 + mVal2
			End If
		End Get
	End Property

	''' <summary>
	''' Gets or sets the "new" that the domino should be sliding to
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property NewLocation() As Point
		Get
			Return mNewLocation
		End Get
		Set(ByVal value As Point)
			' Setting the same point again does not signal the slide.
			If mNewLocation.X <> value.X OrElse mNewLocation.Y <> value.Y Then
				mNewLocation = value
				If Not AnimateEvent Is Nothing Then
					AnimateEvent.Set()
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets the location where the domino lives
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property QueLocation() As Point
		Get
			Return mQueLocation
		End Get
		Set(ByVal value As Point)
			mQueLocation = value
		End Set
	End Property

	''' <summary>
	''' Immediately sets the domino back to its "que" (simplifies drag n drop)
	''' </summary>
	''' <remarks></remarks>
	Public Sub SetQueLocation()
		NewLocation = mQueLocation
	End Sub

	''' <summary>
	''' Gets or sets the Status of the domino. 
	''' </summary>
	''' <value>{DominoEngine.CDomino.StatusConstants}</value>
	''' <returns></returns>
	''' <remarks>
	''' Addes flexibility so anyone can expand on what the domino really represents.  
	''' Ex: for a domino played in TN, no longer playable, Status would be set to Spinner
	''' so the domino can be identified as a spinner while IsPlayed remained True.
	''' </remarks>
	Public Property Status() As StatusConstants
		Get
			Return mStatus
		End Get
		Set(ByVal value As StatusConstants)
			mStatus = value
		End Set
	End Property

	''' <summary>
	''' For string representation of the domino
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks>x/y</remarks>
	Public ReadOnly Property ToString() As String
		Get
			' Value1 comes first, for example 3:5.
			Return mVal1.ToString & ":" & mVal2.ToString
		End Get
	End Property

	''' <summary>
	''' Returns if the domino matches the value passed - in any order - x:y or y:x
	''' </summary>
	''' <param name="value1">first value</param>
	''' <param name="value2">second value</param>
	''' <returns>true/false</returns>
	''' <remarks>Works only if order doesn't matter</remarks>
	Public Function [Is](value1 As Integer, value2 As Integer) As Boolean

		' Order matters here, so 2:5 does not match 5:2.
		If value1 <> mVal1 OrElse value2 <> mVal2 Then Return False
		Return True

	End Function

	''' <summary>
	''' Is Domino a double or the same value on both sides (0:0, 1:1, etc.)
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property IsDouble() As Boolean
		Get
			Return (mVal1 = mVal2)
		End Get
	End Property

	''' <summary>
	''' Draws the domino's face, shadow and then flips if needed.
	''' </summary>
	''' <remarks></remarks>
	Private Sub DrawDomino()
		If mGame Is Nothing Then Return

		'always draw a "vertical" domino that will be rotated if 
		'the actual orientation is horizontal
		Dim x As Integer = Math.Min(mWidth, mHeight)
		Dim y As Integer = Math.Max(mWidth, mHeight)

		If x = 0 OrElse y = 0 Then Return

		' Waits until Render has taken the previous image and any earlier draw has finished, so
		' mDominoImageNew is not replaced while it is being copied.
		While mIsRendering Or mIsDrawingDomino
			Application.DoEvents()
		End While

		mIsDrawingDomino = True

		If Not mDominoImageNew Is Nothing Then mDominoImageNew.Dispose()

		' One extra pixel on each axis leaves room for the outline drawn at the full x and y
		' extent.
		mDominoImageNew = New Bitmap(Math.Min(mWidth, mHeight) + 1, Math.Max(mWidth, mHeight) + 1, Imaging.PixelFormat.Format32bppArgb)

		Dim DomPen As Pen = Pens.Black
		Dim g As Graphics = Graphics.FromImage(mDominoImageNew)

		With g

			'reset graphics state
			.ResetTransform()
			.SmoothingMode = SmoothingMode.AntiAlias

			Using backColorBrush As SolidBrush = New SolidBrush(mBackColor)

				If mRounded Then
					FillRoundedRectangle(g, 0, 0, x, y, 8, backColorBrush)
				Else
					.FillRectangle(backColorBrush, 0, 0, x, y)
				End If

				If mMouseIsDown Then
					Dim p As Pen = New Pen(Color.Blue)
					If mRounded Then
						DrawRoundedRectangle(g, 0, 0, x, y, 8, p)
						DrawRoundedRectangle(g, 1, 1, x - 2, y - 2, 8, p)
					Else
						.DrawRectangle(p, 0, 0, x, y)
						.DrawRectangle(p, 1, 1, x - 2, y - 2)
					End If
					p.Dispose()
				Else
					If mRounded Then
						DrawRoundedRectangle(g, 0, 0, x, y, 8, DomPen)
					Else
						.DrawRectangle(DomPen, 0, 0, x, y)
					End If
				End If

			End Using

			Select Case mPaintMode
				Case PaintModes.FaceUp

					' The divider sits at half height, which is also the top offset passed for
					' Value2's pips.
					.DrawLine(DomPen, 0, y \ 2, x, y \ 2)

					If mColorDomino Then
						DrawValue(g, mVal1, x, y, 0, GetDotColor(mVal1))
						DrawValue(g, mVal2, x, y, y \ 2, GetDotColor(mVal2))
					Else
						DrawValue(g, mVal1, x, y, 0, mForeColor)
						DrawValue(g, mVal2, x, y, y \ 2, mForeColor)
					End If

				Case PaintModes.FaceDown

					If mBackImage Is Nothing = False Then
						' The back image is turned a quarter turn, scaled to 6 less than the tile
						' width, and given a height that keeps the turned image's proportions. For
						' example, a 200x100 image on a 30-wide tile is drawn 24 wide and 48 high.
						Dim aspectRatio As Double = mBackImage.Width / mBackImage.Height
						Dim newLength As Double = Math.Min(x, y) - 6
						Dim bit As Image = mBackImage.Clone
						Call RotateImage(bit, 90, Color.Transparent)
						g.DrawImage(bit, 0.0F, 0.0F, CSng(newLength), CSng(newLength * aspectRatio))
						bit.Dispose()
					End If
			End Select

		End With

		' Rotating the upright image places Value1 where the orientation name says. Rotate270
		' turns the top to the left, Rotate90 turns it to the right, and Rotate180 puts it at the
		' bottom. VerticalValue1Top already matches.
		Select Case mOrientation
			Case Orientations.HorizontalValue1Left : mDominoImageNew.RotateFlip(RotateFlipType.Rotate270FlipNone)
			Case Orientations.HorizontalValue1Right : mDominoImageNew.RotateFlip(RotateFlipType.Rotate90FlipNone)
			Case Orientations.VerticalValue1Bottom : mDominoImageNew.RotateFlip(RotateFlipType.Rotate180FlipNone)
			Case Orientations.VerticalValue1Top
		End Select

		DrawDominoShadow()
		g.Dispose()
		mIsDrawingDomino = False

	End Sub

	''' <summary>
	''' Values outside 1 to 6 fall through and return the default Color.
	''' </summary>
	Private Shared Function GetDotColor(ByVal val As Integer) As Color
		Select Case val
			Case 1 : Return Color.Magenta
			Case 2 : Return Color.DarkBlue
			Case 3 : Return Color.Red
			Case 4 : Return Color.Maroon
			Case 5 : Return Color.Blue
			Case 6 : Return Color.Green
		End Select
	End Function

	''' <summary>
	''' Draws the shadow for the domino
	''' </summary>
	''' <remarks></remarks>
	Private Sub DrawDominoShadow()

		If mDropShadow Then

			Dim x As Integer = Math.Min(mWidth, mHeight)
			Dim y As Integer = Math.Max(mWidth, mHeight)

			If Not mDominoShadowImage Is Nothing Then mDominoShadowImage.Dispose()

			' Twelve extra pixels on each axis leave room for the offset shadow layers.
			mDominoShadowImage = New Bitmap(x + 1 + 12, y + 1 + 12, Imaging.PixelFormat.Format32bppArgb)

			Dim g As Graphics = Graphics.FromImage(mDominoShadowImage)
			g.SmoothingMode = SmoothingMode.HighQuality

			SetShadowColor()

			If mRounded Then
				Dim cnt As Integer
				' Four overlapping translucent fills, each one pixel larger, make the shadow
				' darker towards its middle.
				For cnt = 0 To 3
					FillRoundedRectangle(g, 1, 1, x + cnt, y + cnt, 12, mShadowColor)
				Next
			Else
				With g
					For cnt As Integer = 1 To 4
						.FillRectangle(mShadowColor, cnt, cnt, x, y)
					Next

					Dim p As Pen = New Pen(Color.Black)
					.DrawLine(p, x, 0, x + 4, 4)
					.DrawLine(p, 0, y, 4, y + 4)
					.DrawLine(p, x, y, x + 4, y + 4)
					.DrawLine(p, x + 4, 4, x + 4, y + 4)
					.DrawLine(p, 4, y + 4, x + 4, y + 4)
					p.Dispose()

				End With
			End If

			g.Dispose()

			' Rotate90FlipX mirrors the image across its diagonal. This swaps width and height but
			' keeps the shadow offset towards the bottom right for horizontal tiles.
			If IsHorizontal Then mDominoShadowImage.RotateFlip(RotateFlipType.Rotate90FlipX)

		End If

	End Sub

	''' <summary>
	''' Renders the Domino with the passed in graphics.  this is done so
	''' the Game object can handless the rendering
	''' </summary>
	''' <param name="g">{System.Drawing.Graphics}</param>
	''' <remarks></remarks>
	Public Sub Render(ByVal g As Graphics)

		Dim drawHighlight As Boolean = True

		' Nothing is painted while a redraw is in progress. Otherwise a pending image is moved
		' into mDominoImage first and cleared, so each new drawing is taken only once.
		If Not mIsDrawingDomino Then
			mIsRendering = True

			If Not mDominoImageNew Is Nothing Then
				If Not mDominoImage Is Nothing Then mDominoImage.Dispose()
				mDominoImage = mDominoImageNew.Clone
				mDominoImageNew.Dispose()
				mDominoImageNew = Nothing
			End If

			' The shadow image must exist whenever DropShadow is on. It is drawn first so the tile
			' face covers it.
			If mDropShadow Then g.DrawImage(mDominoShadowImage, mLeft, mTop)
			g.DrawImage(mDominoImage, mLeft, mTop)

			If mIsMoving AndAlso mGame.GameState.PlayedDominos.Count > 0 Then

				'Get dist to top center of board
				Dim xLeft As Integer = mGame.GameState.PlayedDominoLeft.NewLocation.X + mGame.GameState.PlayedDominoLeft.Width \ 2 - Left - Width \ 2
				Dim yLeft As Integer = mGame.GameState.PlayedDominoLeft.NewLocation.Y - Top
				Dim xRight As Integer = mGame.GameState.PlayedDominoRight.NewLocation.X + mGame.GameState.PlayedDominoRight.Width \ 2 - Left - Width \ 2
				Dim yRight As Integer = mGame.GameState.PlayedDominoRight.NewLocation.Y - Top

				Dim distLeft As Integer = CInt(Math.Sqrt(Math.Pow(xLeft, 2) + Math.Pow(yLeft, 2)))
				Dim distRight As Integer = CInt(Math.Sqrt(Math.Pow(xRight, 2) + Math.Pow(yRight, 2)))

				Dim DominoToPaint As CDomino = Nothing

				If distLeft < distRight Then
					If mGame.GameState.ValidMoveLeft = Value1 OrElse mGame.GameState.ValidMoveLeft = Value2 Then

						DominoToPaint = mGame.GameState.PlayedDominoLeft
					End If
				ElseIf distRight <= distLeft Then
					If mGame.GameState.ValidMoveRight = Value1 OrElse mGame.GameState.ValidMoveRight = Value2 Then

						DominoToPaint = mGame.GameState.PlayedDominoRight
					End If
				End If

				If DominoToPaint Is Nothing = False AndAlso (drawHighlight Or mHighlight) Then
					Using p As Pen = New Pen(Brushes.Red, 3)
						If mRounded Then
							DrawRoundedRectangle(g, DominoToPaint.Bounds.X, DominoToPaint.Bounds.Y, DominoToPaint.Bounds.Width, DominoToPaint.Bounds.Height, 12, p)
						Else
							g.DrawRectangle(p, DominoToPaint.Bounds)
						End If
					End Using
				End If

			End If

			mIsRendering = False
		End If

	End Sub

	''' <summary>
	''' draws the number on the domino face
	''' </summary>
	''' <param name="g"></param>
	''' <param name="v"></param>
	''' <param name="w"></param>
	''' <param name="h"></param>
	''' <param name="t"></param>
	''' <param name="dotColor"></param>
	''' <remarks></remarks>
	Private Sub DrawValue(ByVal g As Graphics, ByVal v As Integer, ByVal w As Integer, ByVal h As Integer, ByVal t As Integer, ByVal dotColor As Color)

		' Pip layout for one half, where h is the full tile height. For example, h = 100 gives
		' margin 4, dot diameter 12 and radius 6. A single pip is centred at t + 25, a quarter of
		' the height.
		Dim margin As Integer = h \ 24
		Dim dotDiam As Integer = h \ 8
		Dim rad As Integer = dotDiam \ 2
		Dim drawBrush As SolidBrush = New SolidBrush(dotColor)

		With g

			' Higher counts reuse lower ones: 3 is 1 plus 2, 5 is 1 plus 4, and 6 is 4 plus the
			' middle pair. 0 and values above 6 draw no pips.
			Select Case v
				Case 0
				Case 1 : .FillEllipse(drawBrush, w \ 2 - rad, t + h \ 4 - rad, dotDiam, dotDiam)
				Case 2
					.FillEllipse(drawBrush, margin, t + margin, dotDiam, dotDiam)
					.FillEllipse(drawBrush, w - margin - dotDiam, t + h \ 2 - margin - dotDiam, dotDiam, dotDiam)
				Case 3
					DrawValue(g, 1, w, h, t, dotColor)
					DrawValue(g, 2, w, h, t, dotColor)
				Case 4
					DrawValue(g, 2, w, h, t, dotColor)
					.FillEllipse(drawBrush, w - margin - dotDiam, t + margin, dotDiam, dotDiam)
					.FillEllipse(drawBrush, margin, t + h \ 2 - margin - dotDiam, dotDiam, dotDiam)
				Case 5
					DrawValue(g, 1, w, h, t, dotColor)
					DrawValue(g, 4, w, h, t, dotColor)
				Case 6
					DrawValue(g, 4, w, h, t, dotColor)
					.FillEllipse(drawBrush, margin, t + h \ 4 - rad, dotDiam, dotDiam)
					.FillEllipse(drawBrush, w - margin - dotDiam, t + h \ 4 - rad, dotDiam, dotDiam)
			End Select
		End With
		drawBrush.Dispose()

	End Sub

	''' <summary>
	''' Detaches dom from any mouse events
	''' </summary>
	''' <remarks></remarks>
	Public Sub Detach()

		' Simulates a left-button release at the tile's own position to end any drag in progress.
		If mMouseIsDown Then MouseUp(New MouseEventArgs(MouseButtons.Left, 0, mLeft, mTop, 0))

	End Sub

	''' <summary>
	''' Picks the domino up: keeps where it was grabbed, and marks it held and moving
	''' </summary>
	''' <param name="e">Mouse position on the owner form</param>
	''' <remarks></remarks>
	Public Sub MouseDown(ByVal e As MouseEventArgs)
		mOrigin = New Point(e.X - mLeft, e.Y - mTop)
		mMouseIsDown = True
		mIsMoving = True
		DrawDomino()
		RaiseEvent Moving()
	End Sub

	''' <summary>
	''' Drags the held domino with the mouse, keeping the grab offset
	''' </summary>
	''' <param name="e">Mouse position on the owner form</param>
	''' <remarks></remarks>
	Public Sub MouseMove(ByVal e As MouseEventArgs)
		If Not mMouseIsDown Then Exit Sub
		Left = e.X - mOrigin.X
		Top = e.Y - mOrigin.Y
	End Sub

	''' <summary>
	''' Drops the domino and lets it slide to its NewLocation, which may be the one it already had
	''' </summary>
	''' <param name="e">Mouse position on the owner form</param>
	''' <remarks></remarks>
	Public Sub MouseUp(ByVal e As MouseEventArgs)
		mMouseIsDown = False
		mIsMoving = False
		DrawDomino()
		RaiseEvent Moving()
		AnimateEvent.Set()
	End Sub

	''' <summary>
	''' Determines if a position contains the domino
	''' </summary>
	''' <param name="x">position x</param>
	''' <param name="y">position y</param>
	''' <returns>TRUE/FALSE if domino is / is NOT at position</returns>
	''' <remarks></remarks>
	Public Function Hit(ByVal x As Integer, ByVal y As Integer) As Boolean

		' The edges are inclusive, so a point exactly on the right or bottom edge is a hit.
		If x < mLeft OrElse x > mLeft + mWidth OrElse y < mTop OrElse y > mTop + mHeight Then Return False
		Return True
	End Function

	''' <summary>
	''' Clones and returns a domino
	''' </summary>
	''' <param name="parent">[CGame = Nothing]</param>
	''' <returns>cloned CDomino</returns>
	''' <remarks></remarks>
	Public Function Clone(Optional ByRef parent As CGame = Nothing) As CDomino

		Dim returnDom As CDomino
		If parent Is Nothing Then
			' Only the values, Status, Points and ID are copied. Position, size, orientation and
			' drawing settings start at their defaults.
			returnDom = New CDomino(mVal1, mVal2)
		Else
			' Passing a parent subscribes the copy to the board colour event and may start its own
			' animation thread, so the copy needs its own Dispose.
			returnDom = New CDomino(mVal1, mVal2, parent)
		End If

		returnDom.Status = mStatus
		returnDom.Points = mPoints
		returnDom.ID = mID

		Return returnDom

	End Function

	Public Overrides Function GetHashCode() As Integer
		Return (mVal1 * 7 + mVal2).GetHashCode()
	End Function

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		' Delegates to the value comparison, so Equals matches the = operator.
		Return CType(obj, CDomino) = Me
	End Function

	''' <summary>
	''' Compares two dominoes.  For determining if the domino being tested
	''' for in a list is the same one in the list. (I'd think Equals used to
	''' do that, but actually is useful if you have 6:6 in a list twice and are
	''' looking for the 6:6 in the 2nd spot)
	''' </summary>
	''' <param name="testDomino1">First Domino to compare</param>
	''' <param name="testDomino2">Second domino to compare</param>
	''' <returns>True/False if the dominoes are the same</returns>
	''' <remarks></remarks>
	Shared Operator =(ByVal testDomino1 As CDomino, ByVal testDomino2 As CDomino) As Boolean

		'return false if either is nothing
		If testDomino1 Is Nothing Or testDomino2 Is Nothing Then Return False

		'or value1 or value2 are
		If testDomino1.Value1 <> testDomino2.Value1 OrElse testDomino1.Value2 <> testDomino2.Value2 Then
			Return False
		End If

		'note this does NOT compare all properties, particularly the IsPlayed flag
		'IsPlayed IS NOT CHECKED
		Return True

	End Operator

	''' <summary>
	''' Opposite of Equal operator.  Automatically deals with calling
	''' the checking from the = operator
	''' </summary>
	''' <param name="testDomino1">First Domino to test</param>
	''' <param name="testDomino2">Second domino to test</param>
	''' <returns>True/False if dominoes are different/equal</returns>
	''' <remarks></remarks>
	Shared Operator <>(ByVal testDomino1 As CDomino, ByVal testDomino2 As CDomino) As Boolean

		' It follows that Nothing <> Nothing is True.
		Return Not testDomino1 = testDomino2
	End Operator

	''' <summary>
	''' Returns the first matching domino found in the list. Returns 
	''' Nothing if domino is not found.
	''' </summary>
	''' <param name="srcList">DominoList that has dominoes to search for</param>
	''' <param name="domino">Domino to look for in the list passed</param>
	''' <returns>Found Domino or Nothing if not found</returns>
	''' <remarks></remarks>
	Public Shared Function GetDominoFromList(ByRef srcList As List(Of CDomino), ByVal domino As CDomino) As CDomino
		' With duplicates in the list, the first value-equal tile is returned, not necessarily the
		' same instance.
		For Each tmp As CDomino In srcList
			If tmp = domino Then
				Return tmp
			End If
		Next

		Return Nothing
	End Function

	''' <summary>
	''' disposes of shadow color
	''' </summary>
	''' <remarks></remarks>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Clearing doAnim before signalling means the woken thread exits its outer loop after
		' finishing the current slide. The thread only ends that way, because it otherwise waits
		' forever.
		If doAnim Then
			'end animate thread
			doAnim = False

			'release the wait handle
			AnimateEvent.Set()

			'close the wait handle
			AnimateEvent.Close()
		End If

		If mShadowColor Is Nothing = False Then mShadowColor.Dispose()
		If mDominoImage Is Nothing = False Then mDominoImage.Dispose()
		If mDominoImageNew Is Nothing = False Then mDominoImageNew.Dispose()
		If mDominoShadowImage Is Nothing = False Then mDominoShadowImage.Dispose()

		If Not mGame Is Nothing Then RemoveHandler mGame.BoardBackColorChanged, AddressOf DrawDomino
		mGame = Nothing

		GC.SuppressFinalize(Me)
	End Sub
End Class
