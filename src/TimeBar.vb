' A bar that shows one timed item inside a TimeView, placed by turning its start and end dates
' into pixels and turning pixels back into dates when a drag ends. Refresh is the hub: it derives
' position, size, the inner MsgBar span, handle checks, cursors and the pin image from the fields,
' and most property setters call it once the bar has a parent view. Mouse-down on LeftHandle,
' RightHandle or MsgBar records a grab point in mRemXCoor/mRemYCoor, and mouse-move resizes or
' moves the control in pixels. Mouse-up asks the view for a vacancy check, then either commits new
' dates or beeps, and always ends with Refresh so the layout matches the stored dates.
' Right-clicks toggle adjustment or movement locks, where an empty string means unlocked and any
' other string is the lock; drags and lock changes raise cancellable before-events and
' after-events on the owning view.
<System.ComponentModel.ToolboxItem(False)> Partial Public Class TimeBar

	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
        ' LoadPatterns must run before the next assignment, because the shared pattern fields are
        ' Nothing until the first TimeBar builds them.
        LoadPatterns()
		'Setting BackgroundImage here does not work in the designer which is why its done in code
		Me.BackgroundImage = PatternSmallDots
	End Sub
			
	''' <summary>
	''' One CancelEventArgs instance is reused for every before-event, and each raise resets Cancel
	''' to False first so a veto from an earlier event does not carry over.
	''' </summary>
	Dim eCancelArgs As New ComponentModel.CancelEventArgs
	Dim eArgs As New EventArgs
	''' <summary>
	''' Owning view, set in ParentChanged; Refresh and every mouse handler dereference it, which is
	''' why property setters only call Refresh once it is set.
	''' </summary>
	Dim mTimeView As TimeView
	''' <summary>
	''' Grab X of an active drag in the pressed control's coordinates; -1 means no horizontal drag
	''' or resize is in progress, and the move and up handlers do nothing while it is -1.
	''' </summary>
	Private mRemXCoor As Integer = -1
	''' <summary>
	''' Vertical grab point used only by MsgBar drags; -1 means vertical movement is not active.
	''' </summary>
	Private mRemYCoor As Integer = -1
	
	''' <summary>
	''' Which edges the user may drag: StartTime shows the left handle, EndTime the right one, Both
	''' shows the two.
	''' </summary>
	Public Enum BarAdjustment As Byte
		None
		StartTime
		EndTime
		Both
	End Enum

	''' <summary>
	''' Directions a MsgBar drag may move the bar; None also removes the pin image in Refresh.
	''' </summary>
	Public Enum BarMovement As Byte
		None
		Horizontal
		Vertical
		Both
	End Enum

	''' <summary>
	''' Which lock kinds a right-click may toggle, and whether a set lock is shown as a checked
	''' handle or a pressed pin.
	''' </summary>
	Public Enum BarLocking As Byte
		None
		Adjustments
		Movements
		Both
	End Enum

	''' <summary>
	''' Selects one of the shared tiles for BackgroundImage; None clears it.
	''' </summary>
	Public Enum BarPattern As Byte
		None
		Solid
		LeftHatch
		RightHatch
		CrossHatch
		LargeDots
		SmallDots
	End Enum

	''' <summary>
	''' Pin image on MsgBar as Refresh sets it: Up when movable and unlocked, Down when
	''' movement-locked, None when movement is not allowed.
	''' </summary>
	Public Enum BarPinState As Byte
		None
		Up
		Down
	End Enum
	    
    ''' <summary>
    ''' Tiles shared by every TimeBar instance and assigned by reference to each bar's
    ''' BackgroundImage.
    ''' </summary>
    Private Shared PatternSolid, PatternLeftHatch, PatternRightHatch, PatternCrossHatch, PatternLargeDots, PatternSmallDots As Image
    Private Sub LoadPatterns()
        ' Builds the tiles only on the first call; later instances see PatternSolid set and skip
        ' the work. One 5x5 bitmap is cleared and redrawn for each pattern and cloned after each
        ' drawing, so each tile is an independent copy of that stage.
        If PatternSolid Is Nothing Then
            Dim PatternBitmap As Bitmap
            Dim PatternGraphics As Graphics
            Dim GridPen As Pen = New Pen(Color.LightGray)
            Dim GridPen2 As Pen = New Pen(Color.White)

            PatternBitmap = New Bitmap(5, 5)
            PatternGraphics = Graphics.FromImage(PatternBitmap)

            PatternGraphics.Clear(Color.White)
            PatternGraphics.Save()
            PatternSolid = CType(PatternBitmap.Clone, Image)

            PatternGraphics.Clear(Color.White)
            ' Light gray diagonal from bottom-left to top-right; since every pixel on it has x + y
            ' = 4, repeating the 5x5 tile joins the pieces into continuous stripes.
            PatternGraphics.DrawLine(GridPen, 0, 4, 4, 0)
            PatternGraphics.Save()
            PatternLeftHatch = CType(PatternBitmap.Clone, Image)

            PatternGraphics.Clear(Color.White)
            PatternGraphics.DrawLine(GridPen, 0, 0, 4, 4)
            PatternGraphics.Save()
            PatternRightHatch = CType(PatternBitmap.Clone, Image)

            PatternGraphics.Clear(Color.White)
            PatternGraphics.DrawLine(GridPen, 0, 4, 4, 0)
            PatternGraphics.DrawLine(GridPen, 0, 0, 4, 4)
            PatternGraphics.Save()
            PatternCrossHatch = CType(PatternBitmap.Clone, Image)

            PatternGraphics.Clear(Color.White)
            PatternGraphics.DrawLine(GridPen, 2, 1, 2, 3)
            PatternGraphics.DrawLine(GridPen, 1, 2, 3, 2)
            PatternGraphics.Save()
            PatternLargeDots = CType(PatternBitmap.Clone, Image)

            PatternGraphics.Clear(Color.White)
            ' Two short gray strokes, then a white stroke painted over column 2 rows 0 to 2; only
            ' the top-left 4x4 is kept, in 32-bit ARGB, so this tile repeats every 4 pixels
            ' instead of 5.
            PatternGraphics.DrawLine(GridPen, 1, 2, 2, 2)
            PatternGraphics.DrawLine(GridPen, 2, 0, 3, 0)
            PatternGraphics.DrawLine(GridPen2, 2, 0, 2, 2)
            PatternGraphics.Save()
            PatternSmallDots = PatternBitmap.Clone(New Rectangle(0, 0, 4, 4), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        End If
    End Sub
	
	''' <summary>
	''' Expects the bar to sit three container levels below the TimeView and converts
	''' Parent.Parent.Parent to it, then lays the bar out against that view. When the bar is removed
	''' (Parent Nothing), mTimeView keeps pointing at the old view.
	''' </summary>
	Private Sub TimeBar_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        If Not Me.Parent Is Nothing Then
            mTimeView = Me.Parent.Parent.Parent
            Me.Refresh()
        End If
    End Sub
	
	''' <summary>
	''' Entering raises the bar above its siblings and bolds its text, and Leave restores the
	''' regular style; the Focus calls in the mouse-down handlers trigger this because focusing a
	''' child enters the bar.
	''' </summary>
	Private Sub TimeBar_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Enter
		Me.BringToFront()
		Dim ItemFont As New Font(Me.Font, FontStyle.Bold)
		Me.Font = ItemFont
	End Sub
	
	Private Sub TimeBar_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Leave		
		Dim ItemFont As New Font(Me.Font, FontStyle.Regular)
		Me.Font = ItemFont
    End Sub
    
    ''' <summary>
    ''' Derives the layout from dates and the view's scale: pixels = intervals between two dates
    ''' (PreciseDateDiff) times IntervalTicks times IntervalTickWidth. For example 2.5 intervals, 4
    ''' ticks per interval and 10 px per tick give Left = 100, and a 1-interval bar is 40 px wide.
    ''' </summary>
    Public Overrides Sub Refresh()
        Me.Left = mTimeView.PreciseDateDiff(mTimeView.DateInterval, mTimeView.StartTime, mStartTime) * mTimeView.IntervalTicks * mTimeView.IntervalTickWidth
        Me.Width = mTimeView.PreciseDateDiff(mTimeView.DateInterval, mStartTime, mEndTime) * mTimeView.IntervalTicks * mTimeView.IntervalTickWidth
        ' Leaves a 1-pixel gap between bars in adjacent rows.
        Me.Height = mTimeView.RowHeight - 1

        ' A Date compared with Nothing tests for the default value, so two unset bounds mean
        ' MsgBar covers the whole bar and shows the pattern. With a bound, MsgBar runs from
        ' StartTimeMax (or the left edge) to EndTimeMin (or the right edge) and gets no background
        ' image of its own. Example at 40 px per interval: StartTimeMax 1 and EndTimeMin 3
        ' intervals after the start give MsgBar.Left 40 and Width 120 - 40 = 80.
        If mStartTimeMax = Nothing And mEndTimeMin = Nothing Then
            MsgBar.Left = 0
            MsgBar.Width = Me.Width
            MsgBar.BackgroundImage = Me.BackgroundImage
        Else
            If mStartTimeMax = Nothing Then
                MsgBar.Left = 0
            Else
                MsgBar.Left = mTimeView.PreciseDateDiff(mTimeView.DateInterval, mStartTime, mStartTimeMax) * mTimeView.IntervalTicks * mTimeView.IntervalTickWidth
            End If
            If mEndTimeMin = Nothing Then
                MsgBar.Width = Me.Width - MsgBar.Left
            Else
                MsgBar.Width = mTimeView.PreciseDateDiff(mTimeView.DateInterval, mStartTime, mEndTimeMin) * mTimeView.IntervalTicks * mTimeView.IntervalTickWidth - MsgBar.Left
            End If
            MsgBar.BackgroundImage = Nothing
        End If
		
		' RowNo is treated as 1-based: row 3 with RowHeight 20 sits at Top 40.
		Me.Top = (mTimeView.RowNo(mRowKey) - 1) * mTimeView.RowHeight
		
		' Checked mirrors a set adjustment lock, but only while adjustment locking is allowed. A
		' Nothing lock compares equal to an empty string in VB, so it counts as unlocked.
		If mAllowAdjustment = BarAdjustment.StartTime Or mAllowAdjustment = BarAdjustment.Both Then
			LeftHandle.Visible = True
            If (mAllowLocking = BarLocking.Adjustments Or mAllowLocking = BarLocking.Both) And mAdjustmentLock <> "" Then
                If Not LeftHandle.Checked Then
                    LeftHandle.Checked = True
                End If
            Else
                If LeftHandle.Checked = True Then
                    LeftHandle.Checked = False
                End If
            End If
            ' The first Case whose expression is True wins. A set lock shows the default cursor
            ' even when editing is allowed.
            Select Case True
                Case mAdjustmentLock <> ""
                    LeftHandle.Cursor = Cursors.Default
                Case mTimeView.AllowEditing
                    LeftHandle.Cursor = Cursors.SizeWE
                Case Else
                    LeftHandle.Cursor = Cursors.No
            End Select
        Else
            ' A hidden handle is also unchecked and given the default cursor, so no lock state
            ' stays on it.
            LeftHandle.Visible = False
            LeftHandle.Checked = False
            LeftHandle.Cursor = Cursors.Default
        End If
		
		' Same rules as the left handle, applied to the end edge.
		If mAllowAdjustment = BarAdjustment.EndTime Or mAllowAdjustment = BarAdjustment.Both Then
			RightHandle.Visible = True
            If (mAllowLocking = BarLocking.Adjustments Or mAllowLocking = BarLocking.Both) And mAdjustmentLock <> "" Then
                If Not RightHandle.Checked Then
                    RightHandle.Checked = True
                End If
            Else
                If RightHandle.Checked = True Then
                    RightHandle.Checked = False
                End If
            End If
            Select Case True
                Case mAdjustmentLock <> ""
                    RightHandle.Cursor = Cursors.Default
                Case mTimeView.AllowEditing
                    RightHandle.Cursor = Cursors.SizeWE
                Case Else
                    RightHandle.Cursor = Cursors.No
            End Select
        Else
            RightHandle.Visible = False
            RightHandle.Checked = False
            RightHandle.Cursor = Cursors.Default
        End If
        ' When movement is off, the pin is removed, and the MsgBar cursor is reset only if a pin
        ' was still showing.
        If mAllowMovement = BarMovement.None Then
            If PinState <> TimeBar.BarPinState.None Then
                PinState = TimeBar.BarPinState.None
                MsgBar.Cursor = Cursors.Default
            End If
        Else
            ' A set movement lock that locking rules allow to show gives a pressed pin, otherwise
            ' an upright one. PinState is only assigned on change, because each assignment redraws
            ' and replaces the pin bitmap.
            If (mAllowLocking = BarLocking.Movements Or mAllowLocking = BarLocking.Both) And mMovementLock <> "" Then
                If PinState <> TimeBar.BarPinState.Down Then
                    PinState = TimeBar.BarPinState.Down
                End If
            Else
                If PinState <> TimeBar.BarPinState.Up Then
                    PinState = TimeBar.BarPinState.Up
                End If
            End If
            ' As with the handles, a set lock wins over every other case; otherwise the cursor
            ' shows the allowed drag directions when the view allows editing, and No when it does
            ' not.
            Select Case True
                Case mMovementLock <> ""
                    MsgBar.Cursor = Cursors.Default
                Case mTimeView.AllowEditing And mAllowMovement = BarMovement.Both
                    MsgBar.Cursor = Cursors.SizeAll
                Case mTimeView.AllowEditing And mAllowMovement = BarMovement.Horizontal
                    MsgBar.Cursor = Cursors.SizeWE
                Case mTimeView.AllowEditing And mAllowMovement = BarMovement.Vertical
                    MsgBar.Cursor = Cursors.SizeNS
                Case Else
                    MsgBar.Cursor = Cursors.No
            End Select
        End If
    End Sub
	
	''' <summary>
	''' Key of the row that holds the bar; Refresh turns it into a row number through the view.
	''' </summary>
	Private mRowKey As String
    Public Property RowKey() As String
        Get
            Return mRowKey
        End Get
        Set(ByVal Value As String)
            mRowKey = Value
            If Not mTimeView Is Nothing Then Me.Refresh()
        End Set
    End Property
	
	''' <summary>
	''' Kept as the control's Name rather than in a field of its own.
	''' </summary>
	Public Property ItemKey() As String
		Get
			Return MyBase.Name
		End Get
		Set(ByVal Value As String)
			MyBase.Name = Value
		End Set
	End Property
	
	''' <summary>
	''' The text lives on MsgBar, so it appears within MsgBar's span rather than across the handles.
	''' </summary>
	Public Overrides Property Text() As String
		Get
			Return MsgBar.Text
		End Get
		Set(Value As String)
			MsgBar.Text = Value
		End Set
	End Property
	
	''' <summary>
	''' Start and end dates drive the position. Setters lay the bar out again once a view is
	''' attached, while drags change pixels first and write these dates back on mouse-up.
	''' </summary>
	Private mStartTime As Date
	Public Property StartTime() As Date
		Get
			Return mStartTime
		End Get
		Set(ByVal Value As Date)
			mStartTime = Value
			If Not mTimeView Is Nothing Then Me.Refresh()
		End Set
	End Property
	
	Private mEndTime As Date
	Public Property EndTime() As Date
		Get
			Return mEndTime
		End Get
		Set(ByVal Value As Date)
			mEndTime = Value
			If Not mTimeView Is Nothing Then Me.Refresh()
		End Set
	End Property
	
	''' <summary>
	''' True when either bound is set. Setting True seeds each unset bound from the current start or
	''' end, so MsgBar at first covers exactly the bar; False clears both so MsgBar spans the whole
	''' bar again.
	''' </summary>
	Public Property AllowAdjustmentBounds() As Boolean
		Get
            Return Not (mStartTimeMax = Nothing And mEndTimeMin = Nothing)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                If mStartTimeMax = Nothing Then mStartTimeMax = mStartTime
                If mEndTimeMin = Nothing Then mEndTimeMin = mEndTime
            Else
                mStartTimeMax = Nothing
                mEndTimeMin = Nothing
            End If
            If Not mTimeView Is Nothing Then Me.Refresh()
        End Set
    End Property
	
	''' <summary>
	''' Latest start the left-handle drag may reach; MsgBar's left edge is drawn at this date and
	''' the drag clamps to it.
	''' </summary>
	Private mStartTimeMax As Date
	Public Property StartTimeMax() As Date
		Get
			Return mStartTimeMax        
		End Get
        Set(ByVal Value As Date)
            mStartTimeMax = Value
            If Not mTimeView Is Nothing Then Me.Refresh()
        End Set
	End Property
	
	''' <summary>
	''' Earliest end the right-handle drag may reach; MsgBar's right edge is drawn at this date and
	''' the drag clamps to it.
	''' </summary>
	Private mEndTimeMin As Date
	Public Property EndTimeMin() As Date
		Get
			Return mEndTimeMin        
		End Get
        Set(ByVal Value As Date)
            mEndTimeMin = Value
            If Not mTimeView Is Nothing Then Me.Refresh()
        End Set
	End Property
	
	''' <summary>
	''' Empty or Nothing means unlocked; any other text is the lock, either the password typed when
	''' locking or the fixed "Locked" marker when passwords are off.
	''' </summary>
	Private mAdjustmentLock As String
	Public Property AdjustmentLock() As String
		Get
			Return mAdjustmentLock
		End Get
        Set(ByVal Value As String)
            mAdjustmentLock = Value
            If Not mTimeView Is Nothing Then Me.Refresh()
        End Set
	End Property
	
	''' <summary>
	''' Same convention as AdjustmentLock, applied to moving the bar.
	''' </summary>
	Private mMovementLock As String
	Public Property MovementLock() As String
		Get
			Return mMovementLock
		End Get
        Set(ByVal Value As String)
            mMovementLock = Value
            If Not mTimeView Is Nothing Then Me.Refresh()
        End Set
	End Property
	
	Private mAllowAdjustment As BarAdjustment = BarAdjustment.Both
	''' <summary>
	''' The permission setters do not call Refresh, so handles and cursors update only on the next
	''' Refresh.
	''' </summary>
	Public Property AllowAdjustment() As BarAdjustment
		Get
			Return mAllowAdjustment
		End Get
		Set(ByVal Value As BarAdjustment)
			mAllowAdjustment = Value
		End Set
	End Property
	
	Private mAllowMovement As BarMovement = BarMovement.Both
	Public Property AllowMovement() As BarMovement
		Get
			Return mAllowMovement
		End Get
		Set(ByVal Value As BarMovement)
			mAllowMovement = Value
		End Set
	End Property
	
	Private mAllowLocking As BarLocking = BarLocking.Both
	Public Property AllowLocking() As BarLocking
		Get
			Return mAllowLocking
		End Get
		Set(ByVal Value As BarLocking)
			mAllowLocking = Value
		End Set
	End Property
	
	Private mAllowConflicts As Boolean = False
	''' <summary>
	''' When False, each drag end asks the view's CheckVacancy and rejects the change if it returns
	''' any text.
	''' </summary>
	Public Property AllowConflicts() As Boolean
		Get
			Return mAllowConflicts
		End Get
		Set(ByVal Value As Boolean)
			mAllowConflicts = Value
		End Set
	End Property
	
	''' <summary>
	''' The default matches the tile the constructor assigns.
	''' </summary>
	Private mBackgroundPattern As BarPattern = BarPattern.SmallDots
	Public Property BackgroundPattern() As BarPattern
		Get
			Return mBackgroundPattern
		End Get
		Set(ByVal Value As BarPattern)
			mBackgroundPattern = Value
			' Maps the enum onto the shared tiles; a value outside the enum leaves BackgroundImage
			' unchanged.
			Select Case mBackgroundPattern
                Case BarPattern.None : Me.BackgroundImage = Nothing 
                Case BarPattern.Solid : Me.BackgroundImage = PatternSolid
                Case BarPattern.LeftHatch : Me.BackgroundImage = PatternLeftHatch
                Case BarPattern.RightHatch : Me.BackgroundImage = PatternRightHatch
                Case BarPattern.CrossHatch : Me.BackgroundImage = PatternCrossHatch
                Case BarPattern.LargeDots : Me.BackgroundImage = PatternLargeDots
                Case BarPattern.SmallDots : Me.BackgroundImage = PatternSmallDots
            End Select
			If Not mTimeView Is Nothing Then Me.Refresh()
		End Set
	End Property
	
	Private mPinState As BarPinState = BarPinState.None
	''' <summary>
	''' Setting this always rebuilds the pin bitmap in MsgBar's current ForeColor, even for the same
	''' value, and disposes the previous image only after MsgBar holds the new one.
	''' </summary>
	Public Property PinState() As BarPinState
		Get
			Return mPinState
		End Get
		Set(ByVal Value As BarPinState)
			mPinState = Value
			Dim OldImage As Image = MsgBar.Image
			Select Case mPinState
                Case BarPinState.None
                    MsgBar.Image = Nothing
                Case BarPinState.Up
                    ' Upright pin on a 15x7 transparent bitmap; the pen and Graphics are disposed
                    ' before the bitmap is handed to MsgBar, which keeps it.
                    Dim PinMapPen As New Pen(MsgBar.ForeColor)
                    Dim PinMapBitmap As New Bitmap(15, 7)
                    Dim PinMapGraphics As Graphics = Graphics.FromImage(PinMapBitmap)
                    PinMapGraphics.Clear(Color.Transparent)
                    PinMapGraphics.DrawLine(PinMapPen, 8, 2, 8, 3)
                    PinMapGraphics.DrawLine(PinMapPen, 4, 1, 8, 1)
                    PinMapGraphics.DrawLine(PinMapPen, 4, 4, 8, 4)
                    PinMapGraphics.DrawLine(PinMapPen, 4, 5, 8, 5)
                    PinMapGraphics.DrawLine(PinMapPen, 3, 0, 3, 6)
                    PinMapGraphics.DrawLine(PinMapPen, 0, 3, 2, 3)
                    PinMapGraphics.Save()
                    PinMapGraphics.Dispose()
                    PinMapPen.Dispose()
                    MsgBar.Image = PinMapBitmap
                Case BarPinState.Down
                    ' Pressed pin on a taller 15x9 bitmap, with the same pen and disposal steps.
                    Dim PinMapPen As New Pen(MsgBar.ForeColor)
                    Dim PinMapBitmap As New Bitmap(15, 9)
                    Dim PinMapGraphics As Graphics = Graphics.FromImage(PinMapBitmap)
                    PinMapGraphics.Clear(Color.Transparent)
                    PinMapGraphics.DrawLine(PinMapPen, 2, 0, 3, 0)
                    PinMapGraphics.DrawLine(PinMapPen, 1, 0, 1, 4)
                    PinMapGraphics.DrawLine(PinMapPen, 4, 0, 4, 4)
                    PinMapGraphics.DrawLine(PinMapPen, 5, 0, 5, 4)
                    PinMapGraphics.DrawLine(PinMapPen, 0, 5, 6, 5)
                    PinMapGraphics.DrawLine(PinMapPen, 3, 6, 3, 8)
                    PinMapGraphics.Save()
                    PinMapGraphics.Dispose()
                    PinMapPen.Dispose()
                    MsgBar.Image = PinMapBitmap
            End Select
			If Not OldImage Is Nothing Then OldImage.Dispose()
		End Set
	End Property
	
	''' <summary>
	''' Lock True asks to lock, False to unlock. Nothing happens unless the view allows editing, the
	''' bar allows some adjustment and adjustment locking is allowed; the cancellable before-event
	''' then gets a veto.
	''' </summary>
	Public Sub HandleAdjustmentLock(ByVal Lock As Boolean)
        If mTimeView.AllowEditing And mAllowAdjustment <> BarAdjustment.None And (mAllowLocking = BarLocking.Adjustments Or mAllowLocking = BarLocking.Both) Then
            eCancelArgs.Cancel = False
            mTimeView.RaiseItemBeforeAdjustmentLock(Me, eCancelArgs)
            ' Proceeds only when the request changes the state: locking needs an empty lock and
            ' unlocking a set one, so a repeated request is ignored.
            If Not eCancelArgs.Cancel And Lock = (mAdjustmentLock = "") Then
                Dim sPrompt As String
                Dim sOldPass As String = mAdjustmentLock
                Dim sNewPass As String = mAdjustmentLock
                ' With passwords, the typed text becomes the lock; cancelling the box returns an
                ' empty string, which leaves the bar unlocked.
                If mTimeView.AllowLockPassword Then
                    If Lock Then
                        sPrompt = "To lock this bar's times , please enter a password below:" & vbCrLf & vbCrLf & "Note: This password will be required later for unlocking."
                        sNewPass = InputBox(sPrompt, , "Password")
                    Else
                        sPrompt = "To unlock this bar's times, please enter a password below:"
                        ' AllowOverride prefills the current password so the user only has to
                        ' confirm it.
                        Dim sDefault As String = "" : If mTimeView.AllowOverride Then sDefault = sOldPass
                        sDefault = InputBox(sPrompt, , sDefault)
                        ' Prompts again until the typed text matches the lock or the answer is
                        ' empty; only a match clears sNewPass, so an empty answer keeps the lock.
                        Do Until sDefault = ""
                            If sDefault = sOldPass Then
                                sNewPass = ""
                                Exit Do
                            Else
                                sDefault = InputBox("Invalid password entered..." & vbCrLf & vbCrLf & sPrompt, , sDefault)
                            End If
                        Loop
                    End If
                Else
                    ' Without passwords, a fixed marker stands for the lock.
                    If Lock Then
                        sNewPass = "Locked"
                    Else
                        sNewPass = ""
                    End If
                End If
                ' The after-event fires only when the lock value really changed.
                If Not sNewPass = sOldPass Then
                    mAdjustmentLock = sNewPass
                    mTimeView.RaiseItemAfterAdjustmentLock(Me, eArgs)
                End If
            End If
            ' Refresh runs even when the request was vetoed or changed nothing, so the handle and
            ' cursor state is derived again from the lock.
            Me.Refresh()
        End If
    End Sub
	
	''' <summary>
	''' Same flow as HandleAdjustmentLock, guarded by the movement permissions and storing the
	''' result in mMovementLock.
	''' </summary>
	Public Sub HandleMovementLock(ByVal Lock As Boolean)
        If mTimeView.AllowEditing And mAllowMovement <> BarMovement.None And (mAllowLocking = BarLocking.Movements Or mAllowLocking = BarLocking.Both) Then
            eCancelArgs.Cancel = False
            mTimeView.RaiseItemBeforeMovementLock(Me, eCancelArgs)
            If Not eCancelArgs.Cancel And Lock = (mMovementLock = "") Then
                Dim sPrompt As String
                Dim sOldPass As String = mMovementLock
                Dim sNewPass As String = mMovementLock
                If mTimeView.AllowLockPassword Then
                    If Lock Then
                        sPrompt = "To lock this bar's row, please enter a password below:" & vbCrLf & vbCrLf & "Note: This password will be required later for unlocking."
                        sNewPass = InputBox(sPrompt, , "Password")
                    Else
                        sPrompt = "To unlock this bar's row, please enter a password below:"
                        Dim sDefault As String = "" : If mTimeView.AllowOverride Then sDefault = sOldPass
                        sDefault = InputBox(sPrompt, , sDefault)
                        Do Until sDefault = ""
                            If sDefault = sOldPass Then
                                sNewPass = ""
                                Exit Do
                            Else
                                sDefault = InputBox("Invalid password entered..." & vbCrLf & vbCrLf & sPrompt, , sDefault)
                            End If
                        Loop
                    End If
                Else
                    If Lock Then
                        sNewPass = "Locked"
                    Else
                        sNewPass = ""
                    End If
                End If
                If Not sNewPass = sOldPass Then
                    mMovementLock = sNewPass
                    mTimeView.RaiseItemAfterMovementLock(Me, eArgs)
                End If
            End If
            Me.Refresh()
        End If
    End Sub
	
	''' <summary>
	''' The left button starts a start-edge resize by recording the grab X, unless editing is off,
	''' the edge is not adjustable, the before-event is cancelled or an adjustment lock is set; the
	''' right button toggles the adjustment lock. mRemXCoor is reset first so a refused press cannot
	''' continue an earlier drag.
	''' </summary>
	Private Sub LeftHandle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LeftHandle.MouseDown
		LeftHandle.Focus()
		mRemXCoor = -1
		
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If mTimeView.AllowEditing And (mAllowAdjustment = BarAdjustment.StartTime Or mAllowAdjustment = BarAdjustment.Both) Then
                    eCancelArgs.Cancel = False
                    mTimeView.RaiseItemBeforeAdjustment(Me, eCancelArgs)
                    If Not eCancelArgs.Cancel And mAdjustmentLock = "" Then
                        mRemXCoor = e.X
                    End If
                End If
            Case Windows.Forms.MouseButtons.Right
                HandleAdjustmentLock(mAdjustmentLock = "")
        End Select
    End Sub
	
	''' <summary>
	''' XDiff is how far the mouse moved from the grab point; a positive value moves the start edge
	''' right and shrinks the bar.
	''' </summary>
	Private Sub LeftHandle_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LeftHandle.MouseMove
		If Not mRemXCoor = -1 Then
			Dim XDiff As Integer = e.X - mRemXCoor
			' With StartTimeMax set, the start edge stops at MsgBar's left edge, and in every case
			' at least LeftHandle's width of bar remains. Example: Width 100, handle 6, no bound,
			' XDiff 120 is clamped to 94, leaving a 6-pixel bar.
			If Not mStartTimeMax = Nothing Then
                XDiff = Math.Min(XDiff, MsgBar.Left)
            End If
            XDiff = Math.Min(XDiff, Me.Width - LeftHandle.Width)
            MsgBar.Visible = False
            Me.SetBounds(Me.Location.X + XDiff, Me.Location.Y, Me.Size.Width - XDiff, Me.Size.Height)
            ' The control moved right by XDiff, so MsgBar shifts left by the same amount to stay
            ' at the same spot on screen.
            MsgBar.Left -= XDiff
            MsgBar.Visible = True
        End If
    End Sub
	
	''' <summary>
	''' On release the vacancy check runs against the dragged bounds before any date changes; a
	''' non-empty reply beeps, otherwise the new Left becomes the start date, e.g. Left 100 with 4
	''' ticks of 10 px is 2.5 intervals after the view's StartTime.
	''' </summary>
	Private Sub LeftHandle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LeftHandle.MouseUp
		If Not mRemXCoor = -1 Then
			mRemXCoor = -1
            Dim sCheckVacancy As String
            ' When conflicts are allowed the check is skipped and sCheckVacancy stays Nothing,
            ' which VB compares equal to an empty string, so the change is accepted.
            If Not mAllowConflicts Then
                sCheckVacancy = mTimeView.CheckVacancy(Me)
            End If
            If Not sCheckVacancy = "" Then
                Beep()
            Else
                mStartTime = mTimeView.PreciseDateAdd(mTimeView.DateInterval, Me.Left / (mTimeView.IntervalTickWidth * mTimeView.IntervalTicks), mTimeView.StartTime)
                mTimeView.RaiseItemAfterAdjustment(Me, eArgs)
            End If
            ' Runs in both branches: after a rejection it restores the layout from the old dates,
            ' and after acceptance it recomputes MsgBar from the bounds, which did not move with
            ' the edge.
            Me.Refresh()
        End If
    End Sub
	
	''' <summary>
	''' Mirror of the left handle for the end edge, gated on EndTime or Both.
	''' </summary>
	Private Sub RightHandle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RightHandle.MouseDown
		RightHandle.Focus()
		mRemXCoor = -1
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If mTimeView.AllowEditing And (mAllowAdjustment = BarAdjustment.EndTime Or mAllowAdjustment = BarAdjustment.Both) Then
                    eCancelArgs.Cancel = False
                    mTimeView.RaiseItemBeforeAdjustment(Me, eCancelArgs)
                    If Not eCancelArgs.Cancel And mAdjustmentLock = "" Then
                        mRemXCoor = e.X
                    End If
                End If
            Case Windows.Forms.MouseButtons.Right
                HandleAdjustmentLock(mAdjustmentLock = "")
        End Select
    End Sub
	
	''' <summary>
	''' Here a negative XDiff shrinks the bar from the right. The lower clamps keep the right edge
	''' at or past MsgBar's right edge when EndTimeMin is set, and keep at least LeftHandle's width.
	''' Example: Width 100 with MsgBar at 10 and width 70 gives a limit of 80 - 100 = -20, so a drag
	''' of -30 becomes -20.
	''' </summary>
	Private Sub RightHandle_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RightHandle.MouseMove
		If Not mRemXCoor = -1 Then
			Dim XDiff As Integer = e.X - mRemXCoor
			If Not mEndTimeMin = Nothing Then
                XDiff = Math.Max(XDiff, MsgBar.Width + MsgBar.Left - Me.Width)
            End If
            XDiff = Math.Max(XDiff, LeftHandle.Width - Me.Width)
            MsgBar.Visible = False
            Me.Width += XDiff
            MsgBar.Visible = True
        End If
    End Sub
	
	''' <summary>
	''' Only the end date changes, taken from the right edge Left + Width; e.g. Left 100 and Width
	''' 60 at 40 px per interval give 4 intervals after the view's start.
	''' </summary>
	Private Sub RightHandle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RightHandle.MouseUp
		If Not mRemXCoor = -1 Then
			mRemXCoor = -1
            Dim sCheckVacancy As String
            If Not mAllowConflicts Then
                sCheckVacancy = mTimeView.CheckVacancy(Me)
            End If
            If Not sCheckVacancy = "" Then
                Beep()
            Else
                mEndTime = mTimeView.PreciseDateAdd(mTimeView.DateInterval, (Me.Left + Me.Width) / (mTimeView.IntervalTickWidth * mTimeView.IntervalTicks), mTimeView.StartTime)
                mTimeView.RaiseItemAfterAdjustment(Me, eArgs)
            End If
            Me.Refresh()
        End If
    End Sub
	
	Private Sub MsgBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MsgBar.MouseDown
		' Forwards the press to the view with coordinates moved from MsgBar into bar coordinates,
		' plus one pixel, before acting on it.
		Dim BarMouseArgs As New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, e.X + MsgBar.Left + 1, e.Y + MsgBar.Top + 1, e.Delta)
		mTimeView.RaiseItemMouseDown(Me, BarMouseArgs)
		' Focusing a child raises Enter on the bar, which brings it to the front.
		LeftHandle.Focus()
		mRemXCoor = -1
		mRemYCoor = -1
        ' The left button records the X grab point, the Y grab point or both according to the
        ' allowed directions, unless editing is off, the before-event is cancelled or a movement
        ' lock is set; the right button toggles the movement lock.
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If mTimeView.AllowEditing And mAllowMovement <> BarMovement.None Then
                    eCancelArgs.Cancel = False
                    mTimeView.RaiseItemBeforeMovement(Me, eCancelArgs)
                    If Not eCancelArgs.Cancel And mMovementLock = "" Then
                        If mAllowMovement = BarMovement.Horizontal Or mAllowMovement = BarMovement.Both Then
                            mRemXCoor = e.X
                        End If
                        If mAllowMovement = BarMovement.Vertical Or mAllowMovement = BarMovement.Both Then
                            mRemYCoor = e.Y
                        End If
                    End If
                End If
            Case Windows.Forms.MouseButtons.Right
                HandleMovementLock(mMovementLock = "")
        End Select
    End Sub
	
	Private Sub MsgBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MsgBar.MouseMove
		Dim BarMouseArgs As New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, e.X + MsgBar.Left + 1, e.Y + MsgBar.Top + 1, e.Delta)
		mTimeView.RaiseItemMouseMove(Me, BarMouseArgs)
		' MsgBar moves with the control, so e minus the grab point is the offset since the last
		' move and the bar follows the cursor step by step.
		If Not mRemXCoor = -1 Or Not mRemYCoor = -1 Then
			Dim NewLoc As Point = Me.Location
			If mRemXCoor <> -1 Then
				NewLoc.X += (e.X - mRemXCoor)
			End If
			' The vertical position is kept between the first and last row, and with SnapToRow
			' rounded to a row boundary. Math.Round rounds halves to even: with RowHeight 20, Y 47
			' gives 40, Y 50 gives 40 and Y 70 gives 80.
			If mRemYCoor <> -1 Then
				NewLoc.Y += (e.Y - mRemYCoor)
				NewLoc.Y = Math.Max(NewLoc.Y, 0)
                NewLoc.Y = Math.Min(NewLoc.Y, (mTimeView.RowCount - 1) * mTimeView.RowHeight)
                If mTimeView.SnapToRow Then
                    NewLoc.Y = Math.Round(NewLoc.Y / mTimeView.RowHeight, 0) * mTimeView.RowHeight
                End If
            End If
			Me.Location = NewLoc
		End If
	End Sub
	
	Private Sub MsgBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MsgBar.MouseUp
		Dim BarMouseArgs As New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, e.X + MsgBar.Left + 1, e.Y + MsgBar.Top + 1, e.Delta)
		mTimeView.RaiseItemMouseUp(Me, BarMouseArgs)
		If Not mRemXCoor = -1 Or Not mRemYCoor = -1 Then
			mRemXCoor = -1
			mRemYCoor = -1
			' This row snap applies whether or not SnapToRow is set, so a committed move always
			' lands on a row boundary.
			Me.Top = Math.Round(Me.Top / mTimeView.RowHeight, 0) * mTimeView.RowHeight
			Dim sCheckVacancy As String
            If Not mAllowConflicts Then
                sCheckVacancy = mTimeView.CheckVacancy(Me)
            End If
            If Not sCheckVacancy = "" Then
				Beep()
			Else
                ' Both dates come from the same moved Left, so the duration is kept as far as the
                ' pixel layout allows.
                mStartTime = mTimeView.PreciseDateAdd(mTimeView.DateInterval, Me.Left / (mTimeView.IntervalTickWidth * mTimeView.IntervalTicks), mTimeView.StartTime)
                mEndTime = mTimeView.PreciseDateAdd(mTimeView.DateInterval, (Me.Left + Me.Width) / (mTimeView.IntervalTickWidth * mTimeView.IntervalTicks), mTimeView.StartTime)
                ' Set bounds are rebuilt from MsgBar's absolute position so they shift with the
                ' bar; unset bounds stay unset.
                If Not mStartTimeMax = Nothing Then
                    mStartTimeMax = mTimeView.PreciseDateAdd(mTimeView.DateInterval, (Me.Left + MsgBar.Left) / (mTimeView.IntervalTickWidth * mTimeView.IntervalTicks), mTimeView.StartTime)
                End If
                If Not mEndTimeMin = Nothing Then
                    mEndTimeMin = mTimeView.PreciseDateAdd(mTimeView.DateInterval, (Me.Left + MsgBar.Left + MsgBar.Width) / (mTimeView.IntervalTickWidth * mTimeView.IntervalTicks), mTimeView.StartTime)
                End If
                ' The row key is asked from the view for the bar as it is placed now.
                mRowKey = mTimeView.ItemRowKey(Me)
                mTimeView.RaiseItemAfterMovement(Me, eArgs)
            End If
            Me.Refresh()
        End If
    End Sub
	
	''' <summary>
	''' Clicks on MsgBar and on the bar itself both reach the view as ItemClick.
	''' </summary>
	Private Sub MsgBar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MsgBar.Click
		mTimeView.RaiseItemClick(Me, e)
	End Sub
	
	Private Sub TimeBar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
		mTimeView.RaiseItemClick(Me, e)
	End Sub
	
	''' <summary>
	''' Events on the bar's own surface are already in bar coordinates, so they are forwarded
	''' unchanged.
	''' </summary>
	Private Sub TimeBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
		mTimeView.RaiseItemMouseDown(Me, e)
	End Sub
	
	Private Sub TimeBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
		mTimeView.RaiseItemMouseMove(Me, e)
	End Sub
	
	Private Sub TimeBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
		mTimeView.RaiseItemMouseUp(Me, e)
	End Sub
	
End Class
