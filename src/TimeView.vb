' Schedule-style WinForms control: a left panel of row controls and a scrolling panel of item
' controls placed by time, under a header that labels each time interval. Rows and items are kept
' in two Hashtables keyed by strings that also become each control's Name. A control's row is
' never stored but always derived from its Top as Top ÷ row height + 1, so adding, removing or
' resizing rows works by shifting Top values. Times map to X through PreciseDateAdd and
' PreciseDateDiff, with mStartTime at X = 0 and one interval spanning mIntervalWidth pixels, even
' for months, quarters and years of unequal length. OnLoad computes the layout and tiled grid
' backgrounds, then sets mInitialized; after that, property setters redraw, the header repaints on
' every item view paint, and mouse, drag and scroll activity is forwarded as public events.
Imports System.ComponentModel

<ToolboxItem(True)> Partial Public Class TimeView
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Byte-backed scale choices for the time axis. The Interval setter maps each value to a
    ''' DateInterval used by all date arithmetic, and Week maps to DateInterval.WeekOfYear, which
    ''' the Precise date methods treat as a fixed seven days. Hour, value 3, is the designer
    ''' default.
    ''' </summary>
    Public Enum TimeInterval As Byte
        Second = 1
        Minute = 2
        Hour = 3
        Day = 4
        Week = 5
        Month = 6
        Quarter = 7
        Year = 8
    End Enum

    Private Const PurchaseWebSite As String = "http:\\www.blueharborsoftware.example/PurchaseProductKey.aspx"
    Private Const HomeWebSite As String = "http:\\www.blueharborsoftware.example"
    ''' <summary>
    ''' Character source for Key(), which picks characters from this constant by zero-based
    ''' position; editing or reordering it changes the string Key() returns.
    ''' </summary>
    Private Const Digits As String = "0123456789-"

    ''' <summary>
    ''' Each row control's Name is set to its key, and RowKey, RemoveRow and ClearRows keep this
    ''' table and the controls' Names in step, so the two must always match.
    ''' </summary>
    Private mRows As New Hashtable              'row key value and row control pairs (String:Windows.Forms.Control)
    Private mItems As New Hashtable             'item key value and item control pairs (String:Windows.Forms.Control)
    ''' <summary>
    ''' Assigned only by failing AddRow and AddItem calls and never cleared, so ErrorMsg can still
    ''' show an old message after later calls succeed.
    ''' </summary>
    Private mErrorMsg As String                 'error message

    Private AcceptDialogBox As Form             'license agreement dialog box, the user must agree to its conditions before usage

    Private mProductKey As String               'hidden, registration code shared by all controls
    ''' <summary>
    ''' Becomes True at the end of OnLoad. Setters test it so that values assigned before the
    ''' control has loaded are stored without any redrawing, and ProductKey accepts any value until
    ''' then.
    ''' </summary>
    Private mInitialized As Boolean             'indicates whether the program has been fully initialized

    ''' <summary>
    ''' Time at X = 0 of the item view; every conversion between a pixel position and a time in this
    ''' class is measured from it.
    ''' </summary>
    Private mStartTime As Date = #1/1/2001#                                                                 'time box starting time
    Private mEndTime As Date = #1/2/2001#                                                                   'time box ending time
    ''' <summary>
    ''' Derived fields recomputed by UpdateFirstInterval and DrawItemView: the first interval
    ''' boundary after the floor of mStartTime and its pixel offset. The defaults match StartTime
    ''' 1/1/2001 with Hour: the floor is midnight, the next boundary 1:00, one interval of 100
    ''' pixels in.
    ''' </summary>
    Private mFirstIntervalTime As Date = #1/1/2001 1:00:00 AM#                                              'time of the first interval
    Private mFirstIntervalXCoor As Integer = 100                                                            'X coordinate of the first interval
    ''' <summary>
    ''' Kept in step with mTimeInterval by the Interval setter; this DateInterval, not the enum, is
    ''' what the Precise date methods and DateAdd receive.
    ''' </summary>
    Private mDateInterval As DateInterval = DateInterval.Hour                                               'CLR date interval
    Private mTimeInterval As TimeInterval = TimeInterval.Hour                                               'time interval of the horizontal time bar
    Private mIntervalTickWidth As Integer = 25                                                              'width between tick marks
    Private mIntervalTicks As Integer = 4                                                                   'number of tick marks per interval
    ''' <summary>
    ''' Pixels per interval, used to convert X to fractional intervals and back. It must equal
    ''' mIntervalTicks × mIntervalTickWidth, 4 × 25 = 100 by default, and both of those setters
    ''' recompute it.
    ''' </summary>
    Private mIntervalWidth As Integer = 100                                                                 'width of each interval
    Private mTimeFormat As String = "MM/dd"                                                                 'time format used in top left corner of time bar
    Private mIntervalTimeFormat As String = "hh"                                                            'time format used for each interval in time bar
    Private mToolTipTimeFormat As String = "MM/dd/yyyy hh:mm"                                               'used to display time value when tooltip is shown

    Private mViewStartTime As Date = #1/1/2001#                                                             'left-most time in view
    Private mViewEndTime As Date                                                                            'right-most time in view
    Private mItemViewStartTime As Date                                                                      'hidden, starting time of the item view
    Private mItemViewEndTime As Date                                                                        'hidden, ending time of the item view
    Private mItemViewBackColor As Color = SystemColors.ActiveCaption                                        'item view background color
    Private mItemViewIntervalColor As Color = SystemColors.InactiveCaptionText                              'item view interval line color
    Private mItemViewIntervalLineStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Dot                     'item view interval line style
    Private mItemViewTickColor As Color = SystemColors.InactiveCaption                                      'item view tick line color
    Private mItemViewTickLineStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Dot                         'item view tick line style
    Private mItemViewRowColor As Color = SystemColors.InactiveCaption                                        'item view row line color
    Private mItemViewRowLineStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Dot                          'item view row line style

    Private mTimeBarBackColor As Color = SystemColors.ActiveCaption                                         'time bar background color
    Private mTimeBarIntervalColor As Color = SystemColors.ActiveCaptionText                                 'time bar interval line color
    Private mTimeBarTickColor As Color = SystemColors.InactiveCaptionText                                   'time bar tick mark color

    Private mItemBackColor As Color = SystemColors.Info                                                     'backcolor of item control
    Private mItemForeColor As Color = SystemColors.InfoText                                                 'forecolor of item control

    Private mRowBackColor As Color = SystemColors.ActiveCaption                                             'backcolor of row control
    Private mRowForeColor As Color = SystemColors.ActiveCaptionText                                         'forecolor of row control
    Private mRowViewBackColor As Color = SystemColors.ActiveCaption                                         'backcolor of row view
    Private mRowViewRowColor As Color = SystemColors.InactiveCaption                                        'row view row line color
    Private mRowViewRowLineStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Dot                           'row view row line style
    ''' <summary>
    ''' Row N occupies Top values from (N − 1) × mRowHeight up to N × mRowHeight − 1. Row and item
    ''' controls are made one pixel shorter than this so the row line drawn on the last pixel row
    ''' stays visible.
    ''' </summary>
    Private mRowHeight As Integer = 20                                                                      'height of row
    ''' <summary>
    ''' Counts row slots, not controls: AddRow at a number past the end raises it to that number,
    ''' leaving empty slots between, and the RowCount setter assigns it directly.
    ''' </summary>
    Private mRowCount As Integer = 0                                                                        'number of rows

    ''' <summary>
    ''' These four behaviour flags are stored and exposed by properties only; their setters trigger
    ''' no redraw.
    ''' </summary>
    Private mAllowEditing As Boolean = True                                                                 'allow edit of time bars
    Private mAllowOverride As Boolean = False                                                               'allow time bar restrictions to be overridden
    Private mSnapToRow As Boolean = False                                                                   'time bars snap to row while dragging
    Private mAllowLockPassword As Boolean = True                                                            'time bars can be locked with password

#Region " Events "

    ''' <summary>
    ''' Drag events of both panels are raised by the Drag Handlers region. Those with DragEventArgs
    ''' also get the row number under the pointer, and the item ones the time under it as well.
    ''' </summary>
    <Description("Occurs when an object is Leaveped on the items panel of this control."), Browsable(True)> _
    Public Event ItemDragLeave(ByVal sender As Object, ByVal e As EventArgs)
    <Browsable(True), Description("Occurs when an object is Leaveped on the rows panel of this control.")> _
    Public Event RowDragLeave(ByVal sender As Object, ByVal e As EventArgs)
    <Browsable(True), Description("Occurs when an object is Overped on the items panel of this control.")> _
    Public Event ItemDragOver(ByVal RowNo As Integer, ByVal OverTime As Date, ByVal sender As Object, ByVal e As DragEventArgs)
    <Description("Occurs when an object is Overped on the rows panel of this control."), Browsable(True)> _
    Public Event RowDragOver(ByVal RowNo As Integer, ByVal sender As Object, ByVal e As DragEventArgs)
    <Description("Occurs when an object is drug into the items panel of this control."), Browsable(True)> _
    Public Event ItemDragEnter(ByVal RowNo As Integer, ByVal EnterTime As Date, ByVal sender As Object, ByVal e As DragEventArgs)
    <Browsable(True), Description("Occurs when an object is drug into the rows panel of this control.")> _
    Public Event RowDragEnter(ByVal RowNo As Integer, ByVal sender As Object, ByVal e As DragEventArgs)
    <Browsable(True), Description("Occurs when an object is dropped on the items panel of this control.")> _
    Public Event ItemDragDrop(ByVal RowNo As Integer, ByVal DropTime As Date, ByVal sender As Object, ByVal e As DragEventArgs)
    <Browsable(True), Description("Occurs when an object is dropped on the rows panel of this control.")> _
    Public Event RowDragDrop(ByVal RowNo As Integer, ByVal sender As Object, ByVal e As DragEventArgs)

    <Description("Occurs when time bar is clicked."), Browsable(True)> _
    Public Event TimeBarClick(ByVal sender As Object, ByVal e As EventArgs)   'raised when the time bar is clicked
    <Description("Occurs when start time box is clicked."), Browsable(True)> _
    Public Event StartBoxClick(ByVal sender As Object, ByVal e As EventArgs)  'raised when the starting time box is clicked
    ''' <summary>
    ''' Raised from ItemView_Paint on every repaint of the item view, not only on scrolling; X and Y
    ''' are the raw AutoScrollPosition values, which are zero or negative.
    ''' </summary>
    <Description("Occurs after main view is scrolled."), Browsable(True)> _
    Public Event Scrolled(ByVal X As Integer, ByVal Y As Integer)   'raised after the horizontal views are scrolled
    ''' <summary>
    ''' Caption is ByRef: DrawTimeBar passes the formatted interval text and draws whatever the
    ''' handler leaves in it, so a handler can relabel any interval.
    ''' </summary>
    <Description("Occurs when drawing the caption for an interval."), Browsable(True)> _
    Public Event DisplayIntervalTime(ByVal IntervalTime As Date, ByRef Caption As String)   'raised when drawing time bar caption for an interval

    ''' <summary>
    ''' Before events carry CancelEventArgs and After events plain EventArgs; each is raised through
    ''' the matching Friend Raise method further down.
    ''' </summary>
    <Description("Occurs after an item changes its Movement lock."), Browsable(True)> _
    Public Event ItemAfterMovementLock(ByVal sender As Object, ByVal e As EventArgs)           'raised after an item's movement lock change
    <Browsable(True), Description("Occurs before an item changes its Movement lock.")> _
    Public Event ItemBeforeMovementLock(ByVal sender As Object, ByVal e As CancelEventArgs)    'raised before an item's movement lock change
    <Browsable(True), Description("Occurs after an item changes its adjustment lock.")> _
    Public Event ItemAfterAdjustmentLock(ByVal sender As Object, ByVal e As EventArgs)         'raised after an item's adjustment lock change
    <Description("Occurs before an item changes its adjustment lock."), Browsable(True)> _
    Public Event ItemBeforeAdjustmentLock(ByVal sender As Object, ByVal e As CancelEventArgs)  'raised before an item's adjustment lock change

    <Description("Occurs after an item finishes a movement."), Browsable(True)> _
    Public Event ItemAfterMovement(ByVal sender As Object, ByVal e As EventArgs)               'raised after an item's movement
    <Browsable(True), Description("Occurs before an item starts a movement.")> _
    Public Event ItemBeforeMovement(ByVal sender As Object, ByVal e As CancelEventArgs)        'raised before an item's movement
    <Browsable(True), Description("Occurs after an item finishes a time adjustment.")> _
    Public Event ItemAfterAdjustment(ByVal sender As Object, ByVal e As EventArgs)             'raised after an item's time adjustment
    <Description("Occurs before an item starts a time adjustment."), Browsable(True)> _
    Public Event ItemBeforeAdjustment(ByVal sender As Object, ByVal e As CancelEventArgs)      'raised before an item's time adjustment
    ''' <summary>
    ''' Item and row mouse and click events are wired by AddRow and by the plain-control AddItem
    ''' overload, with the row or item control as sender.
    ''' </summary>
    <Description("Occurs when the mouse pointer is over an item control and a mouse button is released."), Browsable(True)> _
    Public Event ItemMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)         'raised when the mouse button is released
    <Browsable(True), Description("Occurs when the mouse pointer is moved over an item control.")> _
    Public Event ItemMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)       'raised when the mouse is moved
    <Browsable(True), Description("Occurs when the mouse pointer is over an item control and a mouse button is pressed.")> _
    Public Event ItemMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)       'raised when the mouse button is pressed
    <Description("Occurs when an item control is clicked."), Browsable(True)> _
    Public Event ItemClick(ByVal sender As Object, ByVal e As EventArgs)  'raised when the item is clicked
    <Description("Occurs when the mouse pointer is over an row control and a mouse button is released."), Browsable(True)> _
    Public Event RowMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)          'raised when the mouse button is released
    <Description("Occurs when the mouse pointer is moved over a row control."), Browsable(True)> _
    Public Event RowMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)        'raised when the mouse is moved
    <Browsable(True), Description("Occurs when the mouse pointer is over an row control and a mouse button is pressed.")> _
    Public Event RowMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)        'raised when the mouse button is pressed
    <Browsable(True), Description("Occurs when an row control is clicked.")> _
    Public Event RowClick(ByVal sender As Object, ByVal e As EventArgs)  'raised when the row is clicked

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Properties assigned before OnLoad, such as by a hosting form's designer code, only store
    ''' their values because mInitialized is still False then.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()   'this call is required by the Windows Form Designer

    End Sub

#End Region

#Region " Registration Methods "

    Private Function Key() As String
        Key += CStr(Digits.Substring(9, 1))
        Key += CStr(Digits.Substring(3, 1))
        Key += CStr(Digits.Substring(9, 1))
        Key += CStr(Digits.Substring(1, 1))
        Key += CStr(Digits.Substring(10, 1))
        Key += CStr(Digits.Substring(0, 1))
        Key += CStr(Digits.Substring(8, 1))
        Key += CStr(Digits.Substring(7, 1))
        Key += CStr(Digits.Substring(8, 1))
        Key += CStr(Digits.Substring(10, 1))
        Key += CStr(Digits.Substring(6, 1))
        Key += CStr(Digits.Substring(3, 1))
        Key += CStr(Digits.Substring(2, 1))
        Key += CStr(Digits.Substring(4, 1))
        Return Key
    End Function

    ''' <summary>
    ''' Fixed two-line text, also placed at the top of the design-time label built in OnLoad.
    ''' </summary>
    <Browsable(True), CategoryAttribute("Design"), Description("Returns this controls copyright information.")> _
    Public ReadOnly Property Copyright() As String
        Get
            Copyright = _
                "Produced by Blue Harbor Software" & ControlChars.CrLf & _
                "All rights reserved"
        End Get
    End Property

    ''' <summary>
    ''' Starts a browser through late-bound COM automation by ProgID, shows it and navigates to URL;
    ''' at run time the hosting form is then minimized. Any exception, such as the COM class being
    ''' unavailable or there being no parent form, is caught and ignored, so callers get no failure
    ''' signal.
    ''' </summary>
    Private Sub OpenWebSite(ByVal URL As String)
        Dim InternetExplorer As Object
        Try
            InternetExplorer = CreateObject("InternetExplorer.Application")
            With InternetExplorer
                .Visible = True
                .Navigate2(URL)
            End With
            If Not DesignMode Then Me.ParentForm.WindowState = FormWindowState.Minimized
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setter rules in order: before OnLoad finishes, and at any time outside the designer, the
    ''' value is stored unchecked; in the designer an empty string clears the key; a value differing
    ''' from Key() is refused with an offer to open the purchase page; a matching value is stored
    ''' only if the license dialog returns Accept. A refused or declined key leaves the previous
    ''' value in place.
    ''' </summary>
    <Browsable(True), CategoryAttribute("Design"), Description("Enter the product key for this control here.")> Property ProductKey() As String
        Get
            ProductKey = mProductKey
        End Get
        Set(ByVal Code As String)
            With Me
                If Not (mInitialized) Then
                    mProductKey = Code
                ElseIf Not .DesignMode Then
                    mProductKey = Code
                ElseIf Code = "" Then
                    mProductKey = ""
                ElseIf Code <> Key() Then
                    If MsgBox("Invalid product key entered." & ControlChars.CrLf & _
                              "Would you like to purchase this control?", _
                              MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Blue Harbor Software") = MsgBoxResult.Yes Then
                        OpenWebSite(PurchaseWebSite)
                    End If
                ElseIf GetUserAgreement() Then
                    mProductKey = Code
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' Builds a 500 × 200 fixed dialog at run time, centered over the parent form, with a title
    ''' label, a read-only scrolling text box and two buttons. The buttons' DialogResult values
    ''' close the modal dialog, so the function returns True only when Accept (Yes) is pressed; Do
    ''' not accept, or closing the window, returns False. ParentForm must be set, since its
    ''' position, size and icon are read.
    ''' </summary>
    Private Function GetUserAgreement() As Boolean
        AcceptDialogBox = New Form   'instantiate license agreement dialog box
        'create license agreement text
        Dim l As Label
        Dim LicenseText As New System.Text.StringBuilder
        Dim txt As TextBox
        Dim g As Graphics = AcceptDialogBox.CreateGraphics()
        Dim b As New SolidBrush(Color.Black)
        Dim TitleFont As New Drawing.Font(FontFamily.GenericSansSerif, 16)
        Dim f As New Drawing.Font(FontFamily.GenericSansSerif, 10)
        Dim btn As Button
        Dim siz As New System.Drawing.Size(500, 200)

        AcceptDialogBox.Size = siz
        ' Centering: parent Top plus half the height left over. A parent at Top 100 with Height
        ' 600 gives 100 + (600 − 200) / 2 = 300.
        AcceptDialogBox.Top = CInt(Me.ParentForm.Top + (Me.ParentForm.Height - AcceptDialogBox.Height) / 2)
        AcceptDialogBox.Left = CInt(Me.ParentForm.Left + (Me.ParentForm.Width - AcceptDialogBox.Width) / 2)
        AcceptDialogBox.Text = "License Agreement"
        AcceptDialogBox.Icon = Me.ParentForm.Icon

        AcceptDialogBox.FormBorderStyle = FormBorderStyle.FixedDialog

        l = New Label
        l.Text = "SOFTWARE LICENSE AGREEMENT"
        l.Font = TitleFont
        l.TextAlign = ContentAlignment.TopCenter
        l.Top = 5
        l.Width = AcceptDialogBox.Width
        AcceptDialogBox.Controls.Add(l)

        txt = New TextBox
        txt.AutoSize = False
        txt.AcceptsReturn = True
        txt.Multiline = True
        txt.ScrollBars = ScrollBars.Vertical
        txt.Top = 30
        txt.Height = 100
        txt.Left = 10
        txt.Width = AcceptDialogBox.Width - 25
        txt.ReadOnly = True
        LicenseText.Append("This software license agreement, including Terms agreement set forth below, is a legal agreement between you (either an individual or an entity) and Blue Harbor Software.  By activating and/or using this software, you are agreeing to be bound by the terms of this agreement.  If you do not agree to the terms of this agreement, select the ""Do not accept"" button below..")
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append("1. This is a license agreement for your use as an application development tool." & ControlChars.CrLf)
        LicenseText.Append("2. If you are obtaining the software electronically or otherwise, and if you click on the ""Accept"" button, you are consenting to be bound by this agreement.  If you do not agree with Blue Harbor Software’s terms and conditions, do not use the software and click on the ""Do not accept"" button." & ControlChars.CrLf)
        LicenseText.Append("3. This agreement gives you, as Licensee, limited rights to use the Software described below and imposes upon you certain obligations to protect the Software from unauthorized use, reproduction, distribution or publication." & ControlChars.CrLf)
        LicenseText.Append("GRANT OF LICENSE AND RESERVATION OF OWNERSHIP" & ControlChars.CrLf)
        LicenseText.Append("4. BLUE HARBOR SOFTWARE COMPANY (" & ControlChars.Quote & "BHS" & ControlChars.Quote & ") hereby grants to you a non-exclusive, non-transferable, single-user license to use the Software for personal or commercial purposes.  BHS retains title and exclusive ownership of any and all copies of the Software and Related Materials licensed hereby.  The Software is protected by United States copyright laws and applicable international treaties and/or conventions." & ControlChars.CrLf)
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append("PERMITTED USES OF THE SOFTWARE" & ControlChars.CrLf)
        LicenseText.Append("5. You may use one copy of the Software on only one workstation at one time." & ControlChars.CrLf)
        LicenseText.Append("6. You may make a single copy the Software for backup purposes only." & ControlChars.CrLf)
        LicenseText.Append("7. You may compile the Software into your application.  If you distribute to one or more users an application containing the Software, the application must be in compiled format." & ControlChars.CrLf)
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append("USES NOT PERMITTED" & ControlChars.CrLf)
        LicenseText.Append("8. You may not, whether in whole or in part, alter, modify, decompile, disassemble, reverse engineer, sell, rent, lease, sublease, license or sublicense the Software, or any portion thereof nor obscure or remove any copyright or trademark notices." & ControlChars.CrLf)
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append("GUARANTEE" & ControlChars.CrLf)
        LicenseText.Append("9. No guarantee is offered on the Software." & ControlChars.CrLf)
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append("WARRANTY" & ControlChars.CrLf)
        LicenseText.Append("10. The Software is distributed to you " & ControlChars.Quote & "as is" & ControlChars.Quote & ".   BHS does not make any warranty in relation to the Software other than that it is the owner of the Software with the right to grant this license.  BHS DISCLAIMS ALL OTHER WARRANTIES, EITHER EXPRESS OR IMPLIED, INCLUDING BUT NOT LIMITED TO IMPLIED WARRANTIES OF MERCHANTABILITY AND FITNESS FOR A PARTICULAR PURPOSE, WITH RESPECT TO THE SOFTWARE." & ControlChars.CrLf)
        LicenseText.Append("11. BHS shall not be liable for damages, direct or indirect, special, incidental, consequential, punitive or exemplary, related to your use of the Software, even if BHS is advised of the possibility of such damage nor shall BHS be liable for any such damages incurred by any person to whom you redistribute the Software." & ControlChars.CrLf)
        LicenseText.Append("12. This agreement constitutes the sole and entire agreement between the parties, and supersedes any previous agreements, understandings and arrangements between the parties relating to the Software. " & ControlChars.CrLf)
        LicenseText.Append("13. If any portion of this agreement is deemed by any court of competent jurisdiction to be illegal or unenforceable, then the remaining provisions of this agreement shall remain in full force and effect notwithstanding." & ControlChars.CrLf)
        LicenseText.Append(ControlChars.CrLf)
        LicenseText.Append("DESCRIPTION OF SOFTWARE" & ControlChars.CrLf)
        LicenseText.Append("14. The Software referred to in this license agreement is referred to by Blue Harbor Software as the ""TimeView"", a custom control used to graphically display times)")
        txt.Text = LicenseText.ToString()
        ' Leaves the caret at the start with nothing selected, so the text does not open
        ' highlighted.
        txt.Select(0, 0)
        AcceptDialogBox.Controls.Add(txt)

        btn = New Button
        btn.Name = "btnDoNotAccept"
        btn.Width = 100
        btn.Height = 22
        btn.Left = 100
        btn.Top = 135
        btn.Text = "Do not accept"
        btn.DialogResult = DialogResult.No   'set dialog result from clicking button
        AcceptDialogBox.Controls.Add(btn)

        btn = New Button
        btn.Name = "btnAccept"
        btn.Width = 100
        btn.Height = 22
        btn.Left = 300
        btn.Top = 135
        btn.Text = "Accept"
        btn.DialogResult = DialogResult.Yes   'set dialog result from clicking button
        AcceptDialogBox.Controls.Add(btn)

        ' ShowDialog(Me) makes the dialog modal over this control's window; the comparison turns
        ' the closing button's DialogResult into the Boolean result.
        Return (AcceptDialogBox.ShowDialog(Me) = DialogResult.Yes)

    End Function

    ''' <summary>
    ''' Handler attached in OnLoad to the design-time label: with a matching key it opens the home
    ''' page, otherwise the purchase page.
    ''' </summary>
    Private Sub CopyRightLabel_Click(ByVal sender As Object, ByVal e As EventArgs)
        If (mProductKey = Key()) Then
            OpenWebSite(HomeWebSite)
        Else
            OpenWebSite(PurchaseWebSite)
        End If
    End Sub

#End Region

#Region " Row Event Raising Methods "

    ''' <summary>
    ''' Friend forwarders that AddRow attaches to each row control's Click and mouse events; the row
    ''' control arrives as sender and is passed on unchanged. Being Friend, other types in the same
    ''' assembly can call them as well.
    ''' </summary>
    Friend Sub RaiseRowClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent RowClick(sender, e)
    End Sub

    Friend Sub RaiseRowMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent RowMouseDown(sender, e)
    End Sub

    Friend Sub RaiseRowMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent RowMouseMove(sender, e)
    End Sub

    Friend Sub RaiseRowMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent RowMouseUp(sender, e)
    End Sub

#End Region

#Region " Item Event Raising Methods "

    ''' <summary>
    ''' Item counterparts of the row forwarders; AddItem attaches the Click and mouse ones to plain
    ''' item controls.
    ''' </summary>
    Friend Sub RaiseItemClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ItemClick(sender, e)
    End Sub

    Friend Sub RaiseItemMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent ItemMouseDown(sender, e)
    End Sub

    Friend Sub RaiseItemMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent ItemMouseMove(sender, e)
    End Sub

    Friend Sub RaiseItemMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent ItemMouseUp(sender, e)
    End Sub

    ''' <summary>
    ''' The args object is passed through unchanged, so once RaiseEvent returns the caller can read
    ''' whether a handler set Cancel.
    ''' </summary>
    Friend Sub RaiseItemBeforeAdjustment(ByVal sender As Object, ByVal e As CancelEventArgs)
        RaiseEvent ItemBeforeAdjustment(sender, e)
    End Sub

    Friend Sub RaiseItemAfterAdjustment(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ItemAfterAdjustment(sender, e)
    End Sub

    Friend Sub RaiseItemBeforeMovement(ByVal sender As Object, ByVal e As CancelEventArgs)
        RaiseEvent ItemBeforeMovement(sender, e)
    End Sub

    Friend Sub RaiseItemAfterMovement(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ItemAfterMovement(sender, e)
    End Sub

    Friend Sub RaiseItemBeforeAdjustmentLock(ByVal sender As Object, ByVal e As CancelEventArgs)
        RaiseEvent ItemBeforeAdjustmentLock(sender, e)
    End Sub

    Friend Sub RaiseItemAfterAdjustmentLock(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ItemAfterAdjustmentLock(sender, e)
    End Sub

    Friend Sub RaiseItemBeforeMovementLock(ByVal sender As Object, ByVal e As CancelEventArgs)
        RaiseEvent ItemBeforeMovementLock(sender, e)
    End Sub

    Friend Sub RaiseItemAfterMovementLock(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ItemAfterMovementLock(sender, e)
    End Sub

#End Region

#Region " Time Bar Event Raising Methods "

    ''' <summary>
    ''' Forwards clicks on the start box label, whose text DrawTimeBar and the StartTime setter keep
    ''' at mStartTime in mTimeFormat.
    ''' </summary>
    Private Sub lblStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblStart.Click
        RaiseEvent StartBoxClick(sender, e)
    End Sub

    Private Sub TimeBar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TimeBar.Click
        RaiseEvent TimeBarClick(sender, e)
    End Sub

#End Region

#Region " Drag Handlers "

    ''' <summary>
    ''' DragEventArgs X and Y are screen coordinates. RowView is moved up as the item view scrolls,
    ''' so its client Y is already a content coordinate and maps straight to a row number: Y 45 with
    ''' 20-pixel rows is row 3.
    ''' </summary>
    Private Sub RowView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles RowView.DragDrop
        Dim pnt As Point
        Dim RowNo As Integer

        pnt = RowView.PointToClient(New Point(e.X, e.Y))
        ' Above the top edge the Y is negative and RowNo returns 0.
        RowNo = Me.RowNo(pnt.Y)
        RaiseEvent RowDragDrop(RowNo, sender, e)
    End Sub

    ''' <summary>
    ''' ItemView is the scrolled content inside ItemViewPort, so its client X already includes the
    ''' scroll offset and is measured from mStartTime.
    ''' </summary>
    Private Sub ItemView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ItemView.DragDrop
        Dim DropTime As Date
        Dim pnt As Point
        Dim RowNo As Integer

        pnt = ItemView.PointToClient(New Point(e.X, e.Y))
        RowNo = Me.RowNo(pnt.Y)
        ' The / operator gives a Double, so the time is fractional: with Hour, 100-pixel intervals
        ' and X 250, PreciseDateAdd adds 2.5 hours, giving 02:30 on the default start.
        DropTime = PreciseDateAdd(mDateInterval, pnt.X / mIntervalWidth, mStartTime)
        RaiseEvent ItemDragDrop(RowNo, DropTime, sender, e)
    End Sub

    Private Sub RowView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles RowView.DragEnter
        Dim pnt As Point
        Dim RowNo As Integer

        pnt = RowView.PointToClient(New Point(e.X, e.Y))
        RowNo = Me.RowNo(pnt.Y)
        RaiseEvent RowDragEnter(RowNo, sender, e)
    End Sub

    ''' <summary>
    ''' Same row and time conversion as the drop handler, done on entry so handlers can set e.Effect
    ''' from the row and time under the pointer.
    ''' </summary>
    Private Sub ItemView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ItemView.DragEnter
        Dim EnterTime As Date
        Dim pnt As Point
        Dim RowNo As Integer

        pnt = ItemView.PointToClient(New Point(e.X, e.Y))
        RowNo = Me.RowNo(pnt.Y)
        EnterTime = PreciseDateAdd(mDateInterval, pnt.X / mIntervalWidth, mStartTime)
        RaiseEvent ItemDragEnter(RowNo, EnterTime, sender, e)
    End Sub

    Private Sub RowView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles RowView.DragOver
        Dim pnt As Point
        Dim RowNo As Integer

        pnt = RowView.PointToClient(New Point(e.X, e.Y))
        RowNo = Me.RowNo(pnt.Y)
        RaiseEvent RowDragOver(RowNo, sender, e)
    End Sub

    Private Sub ItemView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ItemView.DragOver
        Dim OverTime As Date
        Dim pnt As Point
        Dim RowNo As Integer

        pnt = ItemView.PointToClient(New Point(e.X, e.Y))
        RowNo = Me.RowNo(pnt.Y)
        OverTime = PreciseDateAdd(mDateInterval, pnt.X / mIntervalWidth, mStartTime)
        RaiseEvent ItemDragOver(RowNo, OverTime, sender, e)
    End Sub

    ''' <summary>
    ''' DragLeave carries no position, so no row or time is computed for either leave event.
    ''' </summary>
    Private Sub RowView_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles RowView.DragLeave
        RaiseEvent RowDragLeave(sender, e)
    End Sub

    Private Sub ItemView_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ItemView.DragLeave
        RaiseEvent ItemDragLeave(sender, e)
    End Sub

#End Region

#Region " Row Definition Methods "

    ''' <summary>
    ''' Shorter overloads default the tooltip to an empty string and the row number to mRowCount +
    ''' 1, which appends after the last slot.
    ''' </summary>
    Public Function AddRow(ByVal RowKey As String, ByVal Caption As String) As Boolean
        Return AddRow(RowKey, Caption, "")
    End Function

    Public Function AddRow(ByVal RowKey As String, ByVal Caption As String, ByVal [ToolTip] As String) As Boolean
        Return AddRow(RowKey, Caption, [ToolTip], mRowCount + 1)
    End Function

    ''' <summary>
    ''' Wraps the caption in a Label one pixel shorter than a row and as wide as RowView, anchored
    ''' left and right so it follows RowView's width. Colors are read from RowBackColor and
    ''' RowForeColor at the time of the call, so later changes to them leave existing labels as they
    ''' are.
    ''' </summary>
    Public Function AddRow(ByVal RowKey As String, ByVal Caption As String, ByVal [ToolTip] As String, ByVal RowNo As Integer) As Boolean
        Dim RowCtrl As New Label

        RowCtrl.Height = mRowHeight - 1
        RowCtrl.Width = RowView.Width
        RowCtrl.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right), AnchorStyles)
        RowCtrl.TextAlign = ContentAlignment.MiddleCenter
        RowCtrl.Text = Caption
        RowCtrl.BackColor = mRowBackColor
        RowCtrl.ForeColor = mRowForeColor
        Return AddRow(RowKey, RowCtrl, [ToolTip], RowNo)
    End Function

    Public Function AddRow(ByVal RowKey As String, ByVal ControlObject As Control) As Boolean
        Return AddRow(RowKey, ControlObject, "")
    End Function

    Public Function AddRow(ByVal RowKey As String, ByVal ControlObject As Control, ByVal [ToolTip] As String) As Boolean
        Return AddRow(RowKey, ControlObject, [ToolTip], mRowCount + 1)
    End Function

    ''' <summary>
    ''' Registers the control under RowKey, then either extends mRowCount to RowNo or, when RowNo
    ''' lands on an existing slot, shifts every row and item control at or below that slot down one
    ''' row. It then names, positions and sizes the control, attaches the event forwarders and adds
    ''' it to RowView. Only a duplicate key returns False, with ErrorMsg set. ToolTip must not be
    ''' Nothing because its Length is read; pass an empty string for none.
    ''' </summary>
    Public Function AddRow(ByVal RowKey As String, ByVal ControlObject As Control, ByVal [ToolTip] As String, ByVal RowNo As Integer) As Boolean
        Dim ctrl As Control

        If (mRows.Contains(RowKey)) Then
            mErrorMsg = "AddRow: Duplicate row key value specified."
            Return False
        End If

        mRows.Add(RowKey, ControlObject)
        ' With four slots and 20-pixel rows, RowNo 6 just sets mRowCount to 6, leaving slot 5
        ' empty; RowNo 2 moves every control with Top 20 or more to Top + 20 and counts one more
        ' slot. UpdateViewHeight runs after either branch so the scroll area covers the new count.
        If (RowNo > mRowCount) Then
            mRowCount = RowNo
        Else
            'loop thru the RowView items to reposition RowView items downwards
            For Each ctrl In RowView.Controls
                If (ctrl.Top >= (RowNo - 1) * (mRowHeight)) Then
                    ctrl.Top += mRowHeight
                End If
            Next
            'loop thru the ItemView items to reposition ItemView items downwards
            For Each ctrl In ItemView.Controls
                If (ctrl.Top >= (RowNo - 1) * (mRowHeight)) Then
                    ctrl.Top += mRowHeight
                End If
            Next

            mRowCount += 1
        End If

        'place and size item in view port
        UpdateViewHeight()
        ' Name must equal the key: RowKey and RemoveRow find the row's entry in mRows through the
        ' control's Name.
        ControlObject.Name = RowKey
        ControlObject.Top = (RowNo - 1) * mRowHeight
        ControlObject.Left = 0
        ' Height is capped one pixel under the row height, keeping the row line visible; a control
        ' already shorter keeps its height.
        ControlObject.Height = Math.Min(mRowHeight - 1, ControlObject.Height)
        If ([ToolTip].Length > 0) Then
            ToolTip1.SetToolTip(ControlObject, [ToolTip])
        End If

        'add handlers
        AddHandler ControlObject.Click, AddressOf RaiseRowClick
        ' Each handler forwards to the public Row event with this control as sender.
        AddHandler ControlObject.MouseDown, AddressOf RaiseRowMouseDown
        AddHandler ControlObject.MouseMove, AddressOf RaiseRowMouseMove
        AddHandler ControlObject.MouseUp, AddressOf RaiseRowMouseUp

        'add row to row viewer
        RowView.Controls.Add(ControlObject)
        Return True
    End Function

    ''' <summary>
    ''' An unknown key yields Nothing from the Hashtable, and the Control overload then returns True
    ''' with nothing removed.
    ''' </summary>
    Public Function RemoveRow(ByVal RowKey As String) As Boolean
        Return RemoveRow(CType(mRows.Item(RowKey), Control))
    End Function

    Public Function RemoveRow(ByVal RowCtrl As Control) As Boolean
        Dim RowNo As Integer

        'compute the row number for this row
        If (RowCtrl Is Nothing) Then Return True
        ' The row number comes from Top: Top 45 with 20-pixel rows is Int(2.25) + 1 = 3.
        RowNo = CInt(Int(RowCtrl.Top / mRowHeight) + 1)

        'remove the row
        Return CBool(Me.RemoveRow(RowNo))
    End Function

    ''' <summary>
    ''' Declared without a type, so it returns Object, and it always ends with True. It lowers
    ''' mRowCount when RowNo is within the count, then in both panels deletes controls whose Top
    ''' falls in the row's band, dropping their keys from mRows or mItems by Name, and moves
    ''' controls below the band up one row. For row 2 with 20-pixel rows, Tops 20 to 39 are deleted
    ''' and Tops 40 and up move up 20.
    ''' </summary>
    Public Function RemoveRow(ByVal RowNo As Integer)
        Dim i, k As Integer
        Dim ctrl As Control

        'delete row
        If (RowNo <= mRowCount) Then mRowCount -= 1
        UpdateViewHeight()

        'loop thru the RowView items to delete or reposition items
        k = 0
        For i = 0 To RowView.Controls.Count - 1
            ' k counts removals: each Remove shifts later controls down one index, so i − k is the
            ' next control not yet visited, and the loop bound, evaluated once at the start, still
            ' visits each control once.
            ctrl = RowView.Controls.Item(i - k)
            If (ctrl.Top >= (RowNo * mRowHeight)) Then
                ctrl.Top -= mRowHeight
            ElseIf (ctrl.Top >= ((RowNo - 1) * mRowHeight)) Then
                mRows.Remove(ctrl.Name)
                RowView.Controls.Remove(ctrl)
                k += 1
            End If
        Next

        'loop thru the ItemView items to delete or reposition items
        k = 0
        For i = 0 To ItemView.Controls.Count - 1
            ctrl = ItemView.Controls.Item(i - k)
            If (ctrl.Top >= (RowNo * mRowHeight)) Then
                ctrl.Top -= mRowHeight
            ElseIf (ctrl.Top >= ((RowNo - 1) * mRowHeight)) Then
                mItems.Remove(ctrl.Name)
                ItemView.Controls.Remove(ctrl)
                k += 1
            End If
        Next

        RemoveRow = True

    End Function

    ''' <summary>
    ''' Resets the count and empties both panels and both tables, so all items go along with the
    ''' rows; declared without a type, it returns Object with no value.
    ''' </summary>
    Public Function ClearRows()
        mRowCount = 0
        UpdateViewHeight()
        RowView.Controls.Clear()
        mRows.Clear()
        ItemView.Controls.Clear()
        mItems.Clear()
    End Function

#End Region

#Region " Row Reference Methods "

    <Description("Returns whether a row exists for a given row key.")> Public Function RowKeyExists(ByVal RowKey As String) As Boolean
        Return mRows.Contains(RowKey)
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty or unknown key.
    ''' </summary>
    <Description("Returns an object reference to a row control for a given row key.")> Public Function RowControl(ByVal RowKey As String) As Control
        If RowKey <> "" Then
            If mRows.Contains(RowKey) Then
                RowControl = CType(mRows.Item(RowKey), Control)
            End If
        End If
    End Function

    ''' <summary>
    ''' First asks RowView for the child at the left edge of the row's top pixel; when none is found
    ''' there, scans for any control whose Top lies in the row's band. Numbers below 1 or above
    ''' mRowCount return Nothing.
    ''' </summary>
    <Description("Returns an object reference to a row control for a given row number.")> Public Function RowControl(ByVal RowNo As Integer) As Control
        Dim ctrl As Control

        If (RowNo >= 1 And RowNo <= mRowCount) Then
            ctrl = RowView.GetChildAtPoint(New Point(0, (RowNo - 1) * mRowHeight))
            If (ctrl Is Nothing) Then
                For Each ctrl In RowView.Controls
                    If (ctrl.Top >= (RowNo - 1) * mRowHeight And ctrl.Top < RowNo * mRowHeight) Then
                        Return ctrl
                    End If
                Next
            Else
                Return ctrl
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Floor of Top over row height plus one; a negative Top runs no Return, so the Integer default
    ''' 0 comes back.
    ''' </summary>
    <Description("Returns the row number for a given row control.")> Public Function RowNo(ByVal RowCtrl As Control) As Integer
        If (RowCtrl.Top) >= 0 Then Return CInt(Int(RowCtrl.Top / mRowHeight) + 1)
    End Function

    ''' <summary>
    ''' Same mapping for a content Y: with 20-pixel rows, 0 to 19 is row 1 and 20 to 39 row 2; a
    ''' negative Y returns 0.
    ''' </summary>
    <Description("Returns the row number for a given Y coordinate.")> Public Function RowNo(ByVal YCoor As Integer) As Integer
        If (YCoor >= 0) Then Return CInt(Int(YCoor / mRowHeight) + 1)
    End Function

    ''' <summary>
    ''' Top is read late-bound from the Hashtable entry; an empty or unknown key returns 0.
    ''' </summary>
    <Description("Returns the row number for a given row key.")> Public Function RowNo(ByVal RowKey As String) As Integer
        If RowKey <> "" Then
            If mRows.ContainsKey(RowKey) Then
                Return CType(Int(mRows(RowKey).Top / mRowHeight) + 1, Integer)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the control's Name only when that Name is a key in mRows; otherwise, and for
    ''' Nothing, an empty string.
    ''' </summary>
    <Description("Returns the row key value for a given row control.")> Public Function RowKey(ByVal RowCtrl As Control) As String
        If Not (RowCtrl Is Nothing) Then
            If mRows.Contains(RowCtrl.Name) Then Return RowCtrl.Name
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Goes through RowControl(Integer), so an empty slot or an out-of-range number returns an
    ''' empty string.
    ''' </summary>
    <Description("Returns the row key value for a given row number.")> Public Function RowKey(ByVal RowNo As Integer) As String
        Dim ctrl As Control

        If (RowNo >= 1 And RowNo <= mRowCount) Then
            ctrl = RowControl(RowNo)
            If Not (ctrl Is Nothing) Then Return ctrl.Name
        End If
        Return ""
    End Function

    ''' <summary>
    ''' RowView moves with vertical scrolling, so these conversions are in content coordinates, the
    ''' same space as row control Top values.
    ''' </summary>
    <Description("Returns a relative row point for a given screen point.")> Public Function RowPointToClient(ByVal ScreenPoint As Drawing.Point) As Drawing.Point
        Return RowView.PointToClient(ScreenPoint)
    End Function

    <Description("Returns a relative row point for a given screen point.")> Public Function RowPointToScreen(ByVal ClientPoint As Drawing.Point) As Drawing.Point
        Return RowView.PointToScreen(ClientPoint)
    End Function


#End Region

#Region " Item Definition Methods "

    ''' <summary>
    ''' Shorter overloads default Caption and ToolTip to empty strings.
    ''' </summary>
    Public Function AddItem(ByVal RowKey As String, ByVal ItemKey As String, ByVal StartTime As Date, ByVal EndTime As Date) As Boolean
        Return AddItem(RowKey, ItemKey, StartTime, EndTime, "", "")
    End Function

    Public Function AddItem(ByVal RowKey As String, ByVal ItemKey As String, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Caption As String) As Boolean
        Return AddItem(RowKey, ItemKey, StartTime, EndTime, Caption, "")
    End Function

    ''' <summary>
    ''' Creates a TimeBar carrying both keys, the times, the caption and the current ItemBackColor
    ''' and ItemForeColor; StartTimeMax and EndTimeMin are seeded with the item's own start and end
    ''' times. Validation and registration happen in the TimeBar overload.
    ''' </summary>
    Public Function AddItem(ByVal RowKey As String, ByVal ItemKey As String, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Caption As String, ByVal [ToolTip] As String) As Boolean
        Dim ItemCore As New TimeBar
        ItemCore.RowKey = RowKey
        ItemCore.ItemKey = ItemKey
        ItemCore.StartTime = StartTime
        ItemCore.EndTime = EndTime
        ItemCore.StartTimeMax = StartTime
        ItemCore.EndTimeMin = EndTime
        ItemCore.Text = Caption
        ItemCore.BackColor = mItemBackColor
        ItemCore.ForeColor = mItemForeColor
        Return AddItem(ItemCore, [ToolTip])
    End Function

    Public Function AddItem(ByVal CtrlTimeBar As TimeBar) As Boolean
        Return AddItem(CtrlTimeBar, "")
    End Function

    ''' <summary>
    ''' Checks in order: empty ItemKey, duplicate ItemKey, empty RowKey, unknown RowKey; the first
    ''' failure sets ErrorMsg and returns False with nothing added. Unlike the plain-control
    ''' overload, this one sets no Name, position, size or event handlers here, and it puts the
    ''' tooltip on the bar's MsgBar child.
    ''' </summary>
    Public Function AddItem(ByVal CtrlTimeBar As TimeBar, ByVal [ToolTip] As String) As Boolean
        With Me
            If (CtrlTimeBar.ItemKey = "") Then
                mErrorMsg = "AddItem: No ItemKey or Name values specified."
                Return False
            End If
            If (mItems.Contains(CtrlTimeBar.ItemKey)) Then
                mErrorMsg = "AddItem: Duplicate ItemKey value specified."
                Return False
            End If
            If (CtrlTimeBar.RowKey = "") Then
                mErrorMsg = "AddItem: No RowKey specified."
                Return False
            End If
            If Not (mRows.ContainsKey(CtrlTimeBar.RowKey)) Then
                mErrorMsg = "AddItem: Specified RowKey does not exist."
                Return False
            End If

            If ([ToolTip].Length > 0) Then
                ToolTip1.SetToolTip(CtrlTimeBar.MsgBar, [ToolTip])
            End If
            mItems.Add(CtrlTimeBar.ItemKey, CtrlTimeBar)
            ItemView.Controls.Add(CtrlTimeBar)
            Return True
        End With
    End Function

    Public Function AddItem(ByVal RowKey As String, ByVal ItemKey As String, ByVal StartTime As Date, ByVal EndTime As Date, ByVal ControlObject As Control) As Boolean
        Return AddItem(RowKey, ItemKey, StartTime, EndTime, ControlObject, "")
    End Function

    ''' <summary>
    ''' Same checks as the TimeBar overload, all before the control is touched, so a refused call
    ''' leaves it unchanged. Then Top comes from the row, Left from the fractional intervals between
    ''' mStartTime and StartTime, and Width from StartTime to EndTime, each multiplied by
    ''' mIntervalWidth.
    ''' </summary>
    Public Function AddItem(ByVal RowKey As String, ByVal ItemKey As String, ByVal StartTime As Date, ByVal EndTime As Date, ByVal ControlObject As Control, ByVal [ToolTip] As String) As Boolean
        With Me
            If (ItemKey = "") Then
                mErrorMsg = "AddItem: No ItemKey or Name values specified."
                Return False
            End If
            If (mItems.Contains(ItemKey)) Then
                mErrorMsg = "AddItem: Duplicate ItemKey value specified."
                Return False
            End If
            If (RowKey = "") Then
                mErrorMsg = "AddItem: No RowKey specified."
                Return False
            End If
            If Not (mRows.ContainsKey(RowKey)) Then
                mErrorMsg = "AddItem: Specified RowKey does not exist."
                Return False
            End If

            'place and size item in view port
            ControlObject.Name = ItemKey
            ControlObject.Top = (RowNo(RowKey) - 1) * mRowHeight
            ' With Hour, 100-pixel intervals, mStartTime 00:00 and an item from 02:30 to 04:00,
            ' Left is 2.5 × 100 = 250 and Width 1.5 × 100 = 150. A start before mStartTime gives a
            ' negative Left, since PreciseDateDiff returns signed values.
            ControlObject.Left = CInt(PreciseDateDiff(mDateInterval, mStartTime, StartTime) * mIntervalWidth)
            ControlObject.Width = CInt(PreciseDateDiff(mDateInterval, StartTime, EndTime) * mIntervalWidth)
            ' Capped one pixel under the row height, as for rows.
            ControlObject.Height = Math.Min(mRowHeight - 1, ControlObject.Height)
            If ([ToolTip].Length > 0) Then
                ToolTip1.SetToolTip(ControlObject, [ToolTip])
            End If

            AddHandler ControlObject.Click, AddressOf RaiseItemClick
            AddHandler ControlObject.MouseDown, AddressOf RaiseItemMouseDown
            AddHandler ControlObject.MouseMove, AddressOf RaiseItemMouseMove
            AddHandler ControlObject.MouseUp, AddressOf RaiseItemMouseUp

            'add item to item viewer
            mItems.Add(ItemKey, ControlObject)
            ItemView.Controls.Add(ControlObject)
            Return True
        End With
    End Function

    ''' <summary>
    ''' Looks up by the control's Name, which AddItem set to its key; Nothing returns False.
    ''' </summary>
    Public Function RemoveItem(ByVal ItemCtrl As Control) As Boolean
        If Not (ItemCtrl Is Nothing) Then
            Return RemoveItem(ItemCtrl.Name)
        End If
    End Function

    ''' <summary>
    ''' Removes the control from ItemView before dropping its key; an unknown key returns False.
    ''' </summary>
    Public Function RemoveItem(ByVal ItemKey As String) As Boolean
        With Me
            If (mItems.ContainsKey(ItemKey)) Then
                ItemView.Controls.Remove(mItems(ItemKey))
                mItems.Remove(ItemKey)
                Return True
            End If
        End With
    End Function

    ''' <summary>
    ''' Empties ItemView and mItems but leaves rows and mRowCount alone.
    ''' </summary>
    Public Function ClearItems()
        With Me
            ItemView.Controls.Clear()
            mItems.Clear()
        End With
    End Function

#End Region

#Region " Item Reference Methods "

    <Description("Returns whether a item exists for a given item key.")> Public Function ItemKeyExists(ByVal ItemKey As String) As Boolean
        Return mItems.Contains(ItemKey)
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is not registered.
    ''' </summary>
    <Description("Returns an object reference to a Item control.")> Public Function ItemControl(ByVal ItemKey As String) As Control
        If mItems.Contains(ItemKey) Then
            Return CType(mItems.Item(ItemKey), Control)
        End If
    End Function

    ''' <summary>
    ''' Same Top-to-row mapping as RowNo, so items and rows share row bands; a negative Top returns
    ''' 0.
    ''' </summary>
    <Description("Returns the item's row number for a given item control.")> Public Function ItemRowNo(ByVal ItemCtrl As Control) As Integer
        If (ItemCtrl.Top) >= 0 Then Return CInt(Int(ItemCtrl.Top / mRowHeight) + 1)
    End Function

    <Description("Returns the row number for a given item key.")> Public Function ItemRowNo(ByVal ItemKey As String) As Integer
        If ItemKey <> "" Then
            If mItems.ContainsKey(ItemKey) Then
                Return CType(Int(mItems(ItemKey).Top / mRowHeight) + 1, Integer)
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps the item's Top to a row number, then to the key of the row control in that band; an
    ''' item in an empty slot gets an empty string.
    ''' </summary>
    <Description("Returns the row key value for a given item control.")> Public Function ItemRowKey(ByVal ItemCtrl As Control) As String
        If Not (ItemCtrl Is Nothing) Then Return RowKey(ItemRowNo(ItemCtrl))
        Return ""
    End Function

    <Description("Returns the row key for a given item key.")> Public Function ItemRowKey(ByVal ItemKey As String) As String
        If ItemKey <> "" Then Return RowKey(ItemRowNo(ItemKey))
        Return ""
    End Function

    ''' <summary>
    ''' The live ControlCollection of ItemView: adding or removing through it bypasses mItems.
    ''' </summary>
    <Description("An object reference to the Item control Collection."), Browsable(False)> Public ReadOnly Property ItemControls() As Control.ControlCollection
        Get
            Return ItemView.Controls
        End Get
    End Property


    ''' <summary>
    ''' ItemView is the scrolled content, so client points are content coordinates in which X = 0 is
    ''' mStartTime.
    ''' </summary>
    <Description("Returns a relative item point for a given screen point.")> Public Function ItemPointToClient(ByVal ScreenPoint As Drawing.Point) As Drawing.Point
        Return ItemView.PointToClient(ScreenPoint)
    End Function

    <Description("Returns a relative item point for a given screen point.")> Public Function ItemPointToScreen(ByVal ClientPoint As Drawing.Point) As Drawing.Point
        Return ItemView.PointToScreen(ClientPoint)
    End Function

#End Region

#Region " Overridden Methods "

    ''' <summary>
    ''' Sizes the scroll area, computes the first interval and paints both tiled backgrounds before
    ''' raising Load through the base call, then sets mInitialized so later property changes redraw.
    ''' In the designer it overlays a centered notice label whose click opens a web page; at run
    ''' time, without a matching key, it may show a purchase prompt.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        'resize and init views
        With Me

            'update the views
            UpdateViewWidth()
            UpdateViewHeight()
            UpdateFirstInterval()
            DrawRowView()
            DrawItemView()
            MyBase.OnLoad(e)
            ' Set after the base call, so Load handlers still run while setters only store values.
            mInitialized = True

            If .DesignMode Then
                Dim l As New Label
                With l
                    .Name = "CopyrightLabel"
                    .Height = 60
                    If (mProductKey = Key()) Then
                        .Width = 200
                        .Text = Copyright() & ControlChars.CrLf & "Please visit us at:" & ControlChars.CrLf & "http:\\www.blueharborsoftware.example"
                    Else
                        .Width = 260
                        .Text = Copyright() & ControlChars.CrLf & "Please purchase a product key for this control at:" & ControlChars.CrLf & "http:\\www.blueharborsoftware.example/PurchaseProductKey.aspx"
                    End If
                    ' Centered in the control: a 60-pixel label in a 300-pixel control gets Top
                    ' (300 − 60) / 2 = 120, and anchoring None keeps it centered on resize.
                    .Top = CInt((Me.Height - .Height) / 2)
                    .Left = CInt((Me.Width - .Width) / 2)
                    .BorderStyle = BorderStyle.Fixed3D
                    .Anchor = AnchorStyles.None
                    .TextAlign = ContentAlignment.MiddleCenter
                    .ForeColor = Me.ForeColor
                    .BackColor = Me.BackColor
                    Me.Controls.Add(l)
                    ' BringToFront puts the label above the panels in z-order.
                    .BringToFront()
                    AddHandler l.Click, AddressOf Me.CopyRightLabel_Click
                End With
            Else
                If (mProductKey <> Key()) Then
                    ' Rnd × 4 lies in [0, 4) and CInt rounds half to even, so the test passes for
                    ' values from 1.5 to 2.5, about one load in four. AndAlso skips the message
                    ' box whenever that test fails.
                    Randomize()
                    If (CInt(Rnd() * 4) = 2) AndAlso MsgBox("The time view control used in this application has not been purchased." & ControlChars.CrLf & "Would you like to purchase it now?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Blue Harbor Software") = MsgBoxResult.Yes Then
                        OpenWebSite(PurchaseWebSite)
                    End If
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Keeps RowView at least as tall as the viewport when the control is resized.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        UpdateViewHeight()
    End Sub

#End Region

#Region " Item View Resizing Event Handlers "

    ''' <summary>
    ''' Every item view repaint redraws the time bar, so captions follow horizontal scrolling, and
    ''' moves RowView so row labels follow vertical scrolling. AutoScrollPosition is zero or
    ''' negative: scrolled down 40 pixels, RowView.Top becomes ItemViewPort.Top − 40.
    ''' </summary>
    Private Sub ItemView_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles ItemView.Paint
        DrawTimeBar()
        RowView.Top = ItemViewPort.AutoScrollPosition.Y + ItemViewPort.Top
        RaiseEvent Scrolled(ItemViewPort.AutoScrollPosition.X, ItemViewPort.AutoScrollPosition.Y)
    End Sub

    Private Sub TimeBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles TimeBar.Paint
        DrawTimeBar()
    End Sub

    ''' <summary>
    ''' Scrollable width is the StartTime to EndTime span in fractional intervals times pixels per
    ''' interval; the defaults give 24 × 4 × 25 = 2400 pixels. The height set by UpdateViewHeight is
    ''' kept.
    ''' </summary>
    Private Sub UpdateViewWidth()
        With Me
            Dim iWidth As Integer = CInt(.PreciseDateDiff(mDateInterval, .StartTime, .EndTime) * mIntervalTicks * mIntervalTickWidth)
            .ItemViewPort.AutoScrollMinSize = New Size(iWidth, .ItemViewPort.AutoScrollMinSize.Height)
        End With
    End Sub

    ''' <summary>
    ''' Scroll height is one row height per slot; RowView gets at least the viewport height so its
    ''' tiled background fills the panel. Three 20-pixel rows in a 200-pixel viewport give a
    ''' 60-pixel scroll height and a 200-pixel RowView.
    ''' </summary>
    Private Sub UpdateViewHeight()
        With Me
            .ItemViewPort.AutoScrollMinSize = New Size(.ItemViewPort.AutoScrollMinSize.Width, mRowCount * mRowHeight)
            .RowView.Height = Math.Max(mRowCount * mRowHeight, .ItemViewPort.Height)
        End With
    End Sub

    ''' <summary>
    ''' The first boundary is one interval past the floor, so a StartTime exactly on a boundary puts
    ''' it a full interval in. With Week and StartTime 1/1/2001, a Monday, the floor is Sunday 31
    ''' Dec 2000, the first boundary 7 Jan, and X = 6/7 × 100 ≈ 86.
    ''' </summary>
    Private Sub UpdateFirstInterval()
        mFirstIntervalTime = DateAdd(mDateInterval, 1, PreciseDateFloor(mDateInterval, mStartTime))
        mFirstIntervalXCoor = CInt(PreciseDateDiff(mDateInterval, StartTime, mFirstIntervalTime) * mIntervalTicks * mIntervalTickWidth)
    End Sub

#End Region

#Region " Design Time Properties and Methods "

    <Browsable(True), Description("Describes the last error produced by this control."), CategoryAttribute("Design")> Public ReadOnly Property ErrorMsg() As String
        Get
            Return mErrorMsg
        End Get
    End Property

    <Description("Specifies whether this control's time bars can be edited."), DefaultValue(True), CategoryAttribute("Behavior"), Browsable(True)> Public Property AllowEditing() As Boolean
        Get
            AllowEditing = mAllowEditing
        End Get
        Set(ByVal Value As Boolean)
            mAllowEditing = Value
        End Set
    End Property

    <Description("Specifies whether this control's restrictions can be overridden."), DefaultValue(False), Browsable(True), CategoryAttribute("Behavior")> Public Property AllowOverride() As Boolean
        Get
            Return mAllowOverride
        End Get
        Set(ByVal Value As Boolean)
            mAllowOverride = Value
        End Set
    End Property

    <Description("Specifies whether the time bar controls snap to row while dragging."), DefaultValue(False), Browsable(True), CategoryAttribute("Behavior")> Public Property SnapToRow() As Boolean
        Get
            Return mSnapToRow
        End Get
        Set(ByVal Value As Boolean)
            mSnapToRow = Value
        End Set
    End Property

    <Description("Specifies whether the item controls are locked with a password."), DefaultValue(True), Browsable(True), CategoryAttribute("Behavior")> Public Property AllowLockPassword() As Boolean
        Get
            Return mAllowLockPassword
        End Get
        Set(ByVal Value As Boolean)
            mAllowLockPassword = Value
        End Set
    End Property

#End Region

#Region " Row Property Methods "

    ''' <summary>
    ''' Paints a bitmap RowView's width and one row tall, with a line on its last pixel row, and
    ''' sets it as RowView's background image, which repeats it down the panel so every row shows a
    ''' line. The line is skipped when its color equals the background. The old image is disposed
    ''' only after the new one is assigned, since the panel references it until then.
    ''' </summary>
    Private Sub DrawRowView()
        Dim bmp As New Bitmap(RowView.Width, mRowHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim p As Pen = New Pen(mRowViewRowColor)
        With Me
            p.DashStyle = .RowViewRowLineStyle
            g.Clear(.RowViewBackColor)
            If Not (p.Color.Equals(.RowViewBackColor)) Then
                g.DrawLine(p, 0, bmp.Height - 1, bmp.Width, bmp.Height - 1)
            End If
            g.Save()
            Dim OldBmp As Image = .RowView.BackgroundImage
            .RowView.BackgroundImage = bmp
            If Not OldBmp Is Nothing Then OldBmp.Dispose()
        End With
        p.Dispose()
        g.Dispose()
    End Sub

    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies whether the end user can adjust the vertical row width with a splitter."), DefaultValue(True)> Public Property AllowViewSplitter() As Boolean
        Get
            Return ViewSplitter.Enabled
        End Get
        Set(ByVal Value As Boolean)
            ViewSplitter.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigns the count directly without adding or removing row controls; the scroll height and
    ''' both backgrounds are refreshed once initialized.
    ''' </summary>
    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the number of rows to display."), DefaultValue(0)> Public Property RowCount() As Integer
        Get
            Return mRowCount
        End Get
        Set(ByVal Value As Integer)
            mRowCount = Value
            If mInitialized Then
                UpdateViewHeight()
                DrawRowView()
                DrawItemView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes the row panel container's width only; no redraw happens in this setter.
    ''' </summary>
    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the width of the vertical bar."), DefaultValue(50)> Public Property RowViewWidth() As Integer
        Get
            Return RowViewPort.Width
        End Get
        Set(ByVal Value As Integer)
            RowViewPort.Width = Value
        End Set
    End Property

    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the height of each row."), DefaultValue(20)> Public Property RowHeight() As Integer
        Get
            Return mRowHeight
        End Get
        Set(ByVal Value As Integer)
            ' Rows and items keep their row numbers: each Top moves to the same row at the new height.
            For Each ctrl As Control In RowView.Controls
                ctrl.Top = (RowNo(ctrl.Top) - 1) * Value
            Next
            For Each ctrl As Control In ItemView.Controls
                ctrl.Top = (RowNo(ctrl.Top) - 1) * Value
            Next
            ' Assigned after the loops because RowNo divides by mRowHeight, which must still be
            ' the old height there. Example: Top 40 at height 20 is row 3, which at height 30
            ' becomes Top 60.
            mRowHeight = Value
            If mInitialized Then
                UpdateViewHeight()
                DrawRowView()
                DrawItemView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shadows hides any inherited member of the same name. The value only colors caption labels
    ''' created later by AddRow; existing labels keep their colors.
    ''' </summary>
    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the background color for row control."), DefaultValue(GetType(System.Drawing.Color), "ActiveCaption")> Public Shadows Property RowBackColor() As Color
        Get
            Return mRowBackColor
        End Get
        Set(ByVal Val As Color)
            mRowBackColor = Val
            If mInitialized Then
                DrawRowView()
            End If
        End Set
    End Property

    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the foreground color for row control."), DefaultValue(GetType(System.Drawing.Color), "ActiveCaptionText")> Public Shadows Property RowForeColor() As Color
        Get
            Return mRowForeColor
        End Get
        Set(ByVal Val As Color)
            mRowForeColor = Val
            If mInitialized Then
                DrawRowView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' RowView.BackColor is updated at once, even before initialization; the bitmap with row lines
    ''' is repainted only after OnLoad.
    ''' </summary>
    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the background color for the vertical bar."), DefaultValue(GetType(System.Drawing.Color), "ActiveCaption")> Public Property RowViewBackColor() As Color
        Get
            Return mRowViewBackColor
        End Get
        Set(ByVal Val As Color)
            mRowViewBackColor = Val
            RowView.BackColor = mRowViewBackColor
            If mInitialized Then
                DrawRowView()
            End If
        End Set
    End Property

    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the row view's line color."), DefaultValue(GetType(System.Drawing.Color), "InactiveCaption")> Public Property RowViewRowColor() As Color
        Get
            Return mRowViewRowColor
        End Get
        Set(ByVal Val As Color)
            mRowViewRowColor = Val
            If mInitialized Then
                DrawRowView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Custom is replaced with Solid, so the stored style is never Custom. The designer default "2"
    ''' is DashStyle.Dot, matching the field's initial value.
    ''' </summary>
    <CategoryAttribute("Row View"), Browsable(True), Description("Specifies the row view's line style."), DefaultValue(GetType(System.Drawing.Drawing2D.DashStyle), "2")> Public Property RowViewRowLineStyle() As Drawing2D.DashStyle
        Get
            Return mRowViewRowLineStyle
        End Get
        Set(ByVal Val As Drawing2D.DashStyle)
            If (Val = Drawing2D.DashStyle.Custom) Then
                mRowViewRowLineStyle = Drawing2D.DashStyle.Solid
            Else
                mRowViewRowLineStyle = Val
            End If
            If mInitialized Then
                DrawRowView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wraps RowView.AllowDrop; while it is False the panel receives no drag events, so none of the
    ''' Row drag events fire.
    ''' </summary>
    <CategoryAttribute("Row View"), Browsable(True), Description("Determines if the row panel of this control will receive Drag-Drop notifications."), DefaultValue(False)> Public Property RowAllowDrop() As Boolean
        Get
            Return Me.RowView.AllowDrop
        End Get
        Set(ByVal Value As Boolean)
            Me.RowView.AllowDrop = Value
        End Set
    End Property

#End Region

#Region " Item View Property Methods "

    ''' <summary>
    ''' Builds one tile, a single interval wide and one row tall, holding the interval line, tick
    ''' lines and row line, and sets it as ItemView's background so it repeats across and down. The
    ''' tile starts at ItemView's X = 0, which is mStartTime, so its vertical lines recur every
    ''' mIntervalWidth pixels from there. It recomputes the first-interval fields itself, so callers
    ''' that skip UpdateFirstInterval still get current values.
    ''' </summary>
    Private Sub DrawItemView()
        Dim bmp As New Bitmap(mIntervalTicks * mIntervalTickWidth, mRowHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim i, x As Integer
        Dim pi As Pen = New Pen(mItemViewIntervalColor)
        Dim pt As Pen = New Pen(mItemViewTickColor)
        Dim pr As Pen = New Pen(mItemViewRowColor)
        pi.DashStyle = mItemViewIntervalLineStyle
        pt.DashStyle = mItemViewTickLineStyle
        pr.DashStyle = mItemViewRowLineStyle

        'compute the X coordinate of the first interval
        mFirstIntervalTime = DateAdd(mDateInterval, 1, PreciseDateFloor(mDateInterval, mStartTime))
        mFirstIntervalXCoor = CInt(PreciseDateDiff(mDateInterval, mStartTime, mFirstIntervalTime) * mIntervalTicks * mIntervalTickWidth)

        g.Clear(mItemViewBackColor)

        'draw interval lines
        If Not (pi.Color.Equals(mItemViewBackColor)) Then
            ' The interval line sits one pixel left of mFirstIntervalXCoor; with the defaults, X
            ' 100 gives column 99, the last one of the 100-pixel tile.
            g.DrawLine(pi, mFirstIntervalXCoor - 1, 0, mFirstIntervalXCoor - 1, mRowHeight)
        End If

        'draw tick lines
        If Not (pt.Color.Equals(mItemViewBackColor)) Then
            ' Ticks step from the first interval by mIntervalTickWidth and wrap back by one
            ' interval width to stay on the tile. Defaults: 100 becomes 125, wrapping to 25, then
            ' 50, 75 and finally 100, one past the last column, where the interval line already
            ' sits at 99.
            x = mFirstIntervalXCoor
            For i = 1 To mIntervalTicks
                x += mIntervalTickWidth
                If (x > mIntervalWidth) Then x -= mIntervalWidth
                g.DrawLine(pt, x, 0, x, mRowHeight)
            Next
        End If

        'draw row line
        If Not (pr.Color.Equals(mItemViewBackColor)) Then
            ' Row line on the last pixel row, the strip that row and item controls leave uncovered
            ' by being one pixel shorter than the row.
            g.DrawLine(pr, 0, bmp.Height - 1, bmp.Width, bmp.Height - 1)
        End If

        g.Save()
        Dim OldBmp As Image = ItemView.BackgroundImage
        ItemView.BackgroundImage = bmp
        If Not OldBmp Is Nothing Then OldBmp.Dispose()
        pi.Dispose()
        pt.Dispose()
        pr.Dispose()
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Both view times are refreshed only by DrawTimeBar, so they reflect the scroll position at
    ''' the last time bar draw.
    ''' </summary>
    <CategoryAttribute("Item View"), Browsable(True), Description("Returns the current left-most time in view.")> Public ReadOnly Property ItemViewStartTime() As Date
        Get
            Return mItemViewStartTime
        End Get
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Returns the current left-most time in view.")> Public ReadOnly Property ItemViewEndTime() As Date
        Get
            Return mItemViewEndTime
        End Get
    End Property

    ''' <summary>
    ''' AutoScrollPosition reads back as zero or negative but is set with positive values, so the
    ''' getter negates to keep one convention: scrolled 300 pixels right reads as 300 and can be
    ''' assigned back unchanged.
    ''' </summary>
    <CategoryAttribute("Item View"), Browsable(True), Description("Sets or returns the item view's scroll position."), DefaultValue(GetType(Drawing.Point), "0,0")> Public Property ItemScrollPosition() As Point
        Get
            Return New Point(-ItemViewPort.AutoScrollPosition.X, -ItemViewPort.AutoScrollPosition.Y)
        End Get
        Set(ByVal Val As Point)
            ItemViewPort.AutoScrollPosition = Val
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the background color for the item view."), DefaultValue(GetType(System.Drawing.Color), "ActiveCaption")> Public Property ItemViewBackColor() As Color
        Get
            Return mItemViewBackColor
        End Get
        Set(ByVal Val As Color)
            mItemViewBackColor = Val
            ItemView.BackColor = mItemViewBackColor
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item view's interval line color."), DefaultValue(GetType(System.Drawing.Color), "InactiveCaptionText")> Public Property ItemViewIntervalColor() As Color
        Get
            Return mItemViewIntervalColor
        End Get
        Set(ByVal Val As Color)
            mItemViewIntervalColor = Val
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same Custom-to-Solid rule as the row line style, and the same Dot default.
    ''' </summary>
    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item view's interval line style."), DefaultValue(GetType(System.Drawing.Drawing2D.DashStyle), "2")> Public Property ItemViewIntervalLineStyle() As Drawing2D.DashStyle
        Get
            Return mItemViewIntervalLineStyle
        End Get
        Set(ByVal Val As Drawing2D.DashStyle)
            If (Val = Drawing2D.DashStyle.Custom) Then
                mItemViewIntervalLineStyle = Drawing2D.DashStyle.Solid
            Else
                mItemViewIntervalLineStyle = Val
            End If
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item view's tick line color."), DefaultValue(GetType(System.Drawing.Color), "InactiveCaption")> Public Property ItemViewTickColor() As Color
        Get
            Return mItemViewTickColor
        End Get
        Set(ByVal Val As Color)
            mItemViewTickColor = Val
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item view's tick line style."), DefaultValue(GetType(System.Drawing.Drawing2D.DashStyle), "2")> Public Property ItemViewTickLineStyle() As Drawing2D.DashStyle
        Get
            Return mItemViewTickLineStyle
        End Get
        Set(ByVal Val As Drawing2D.DashStyle)
            If (Val = Drawing2D.DashStyle.Custom) Then
                mItemViewTickLineStyle = Drawing2D.DashStyle.Solid
            Else
                mItemViewTickLineStyle = Val
            End If
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item view's row line color."), DefaultValue(GetType(System.Drawing.Color), "InactiveCaption")> Public Property ItemViewRowColor() As Color
        Get
            Return mItemViewRowColor
        End Get
        Set(ByVal Val As Color)
            mItemViewRowColor = Val
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item view's row line style."), DefaultValue(GetType(System.Drawing.Drawing2D.DashStyle), "2")> Public Property ItemViewRowLineStyle() As Drawing2D.DashStyle
        Get
            Return mItemViewRowLineStyle
        End Get
        Set(ByVal Val As Drawing2D.DashStyle)
            If (Val = Drawing2D.DashStyle.Custom) Then
                mItemViewRowLineStyle = Drawing2D.DashStyle.Solid
            Else
                mItemViewRowLineStyle = Val
            End If
            If mInitialized Then
                DrawItemView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default colors for TimeBar items built by the caption AddItem overload; existing items and
    ''' plain controls are not recolored.
    ''' </summary>
    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item's default background color."), DefaultValue(GetType(System.Drawing.Color), "Info")> Public Property ItemBackColor() As Color
        Get
            Return mItemBackColor
        End Get
        Set(ByVal Val As Color)
            mItemBackColor = Val
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Specifies the item's default foreground color."), DefaultValue(GetType(System.Drawing.Color), "InfoText")> Public Property ItemForeColor() As Color
        Get
            Return mItemForeColor
        End Get
        Set(ByVal Val As Color)
            mItemForeColor = Val
        End Set
    End Property

    <CategoryAttribute("Item View"), Browsable(True), Description("Determines if the item panel of this control will receive Drag-Drop notifications."), DefaultValue(False)> Public Property ItemAllowDrop() As Boolean
        Get
            Return Me.ItemView.AllowDrop
        End Get
        Set(ByVal Value As Boolean)
            Me.ItemView.AllowDrop = Value
        End Set
    End Property

#End Region

#Region " Item Placement Methods "

    ''' <summary>
    ''' Returns the Name of the first other control in ItemView whose rectangle overlaps ItemCtrl,
    ''' or Nothing when none does. Controls are told apart by Name, so any with ItemCtrl's Name is
    ''' skipped. The test is strict, so touching edges do not count: Left 100 Width 50 against a
    ''' control at Left 150 is free. Rows count too, since Top and Height are compared.
    ''' </summary>
    Public Function CheckVacancy(ByVal ItemCtrl As Control) As String
        Dim ctrl As Control, i As Integer

        With Me
            For i = 0 To .ItemView.Controls.Count - 1
                ctrl = .ItemView.Controls(i)
                If ctrl.Name <> ItemCtrl.Name Then
                    If ItemCtrl.Top + ItemCtrl.Height > ctrl.Top And _
                       ItemCtrl.Top < ctrl.Top + ctrl.Height And _
                       ItemCtrl.Left + ItemCtrl.Width > ctrl.Left And _
                       ItemCtrl.Left < ctrl.Left + ctrl.Width Then
                        Return ctrl.Name
                    End If
                End If
            Next

        End With
    End Function

#End Region

#Region " Time Bar Property Methods "

    ''' <summary>
    ''' Draws the header directly on TimeBar through CreateGraphics: clears it, refreshes the start
    ''' box, draws a caption at each interval boundary in view and tick marks between them, and
    ''' stores the visible start and end times. It runs from both paint handlers and from setters,
    ''' recomputing everything from the current fields each time.
    ''' </summary>
    Private Sub DrawTimeBar()
        Dim g As Graphics = TimeBar.CreateGraphics()
        Dim x As Integer, iC As Integer
        Dim inc As Integer
        Dim p As Pen = New Pen(mTimeBarTickColor)
        Dim br As SolidBrush = New SolidBrush(mTimeBarIntervalColor)
        Dim re As New Drawing.RectangleF(0, 2, mIntervalTickWidth * 2, 12)
        Dim sf As New Drawing.StringFormat
        Dim sCaption As String
        Dim iStartInterval, iEndInterval As Integer
        Dim Time As Date
        Dim iTickHeight As Integer
        sf.Alignment = Drawing.StringAlignment.Center

        With Me

            'compute the item view's starting and ending times
            mItemViewStartTime = PreciseDateAdd(mDateInterval, -ItemViewPort.AutoScrollPosition.X / mIntervalWidth, mStartTime)
            ' Scrolled 250 pixels at 100 pixels per interval with Hour, the view starts 2.5 hours
            ' after mStartTime; the end adds the viewport width in intervals to that start.
            mItemViewEndTime = PreciseDateAdd(mDateInterval, ItemViewPort.Width / mIntervalWidth, mItemViewStartTime)

            'clear the timebar
            g.Clear(mTimeBarBackColor)

            'indicate clear start time in start box
            lblStart.Text = mStartTime.ToString(mTimeFormat)
            ToolTip1.SetToolTip(lblStart, mStartTime.ToString(mToolTipTimeFormat))

            'draw caption at each interval
            iStartInterval = CType(Math.Floor(-ItemViewPort.AutoScrollPosition.X / mIntervalWidth), Integer)
            ' Boundary indexes that can show: from the floor of the scroll in intervals to enough
            ' intervals to cover the viewport, plus one so a caption straddling the right edge is
            ' drawn. Scrolled 250 in a 430-pixel viewport: 2 to 2 + 5 + 1 = 8.
            iEndInterval = CType(iStartInterval + Math.Ceiling(ItemViewPort.Width / mIntervalWidth) + 1, Integer)
            For iC = iStartInterval To iEndInterval
                ' Boundary iC sits at mFirstIntervalXCoor + iC × mIntervalWidth in content space;
                ' adding the negative scroll gives its visible position. Defaults scrolled 250: iC
                ' 2 lands at 100 + 200 − 250 = 50, captioned 03:00.
                x = mFirstIntervalXCoor + iC * mIntervalWidth + ItemViewPort.AutoScrollPosition.X
                Time = DateAdd(mDateInterval, iC, mFirstIntervalTime)
                ' The caption box is two ticks wide and starts one tick left of the boundary, so
                ' center alignment centers the text on the boundary.
                re.X = x - mIntervalTickWidth
                sCaption = Time.ToString(mIntervalTimeFormat)
                RaiseEvent DisplayIntervalTime(Time, sCaption)
                g.DrawString(sCaption, Font, br, re, sf)
            Next

            'draw tick marks
            For inc = 1 To mIntervalTicks - 1
                ' Tick heights: with an odd tick count every tick is 3 pixels; with an even count
                ' odd-numbered ticks are 3, the middle one 7 and the other even ones 5. For 4
                ' ticks that is 3, 7, 3; for 8 it is 3, 5, 3, 7, 3, 5, 3.
                If (mIntervalTicks Mod 2 <> 0) Then
                    iTickHeight = 3
                ElseIf (inc Mod 2 <> 0) Then
                    iTickHeight = 3
                ElseIf (inc = mIntervalTicks / 2) Then
                    iTickHeight = 7
                Else
                    iTickHeight = 5
                End If

                'draw each tick mark across item view width
                For iC = iStartInterval To iEndInterval
                    ' Ticks are counted leftward from each boundary; all share the bottom at y =
                    ' 16 and rise by their height.
                    x = mFirstIntervalXCoor - (inc * mIntervalTickWidth) + (iC * mIntervalWidth) + ItemViewPort.AutoScrollPosition.X
                    g.DrawLine(p, x, 16 - iTickHeight, x, 16) 'draw a tick mark
                Next
            Next
        End With
        sf.Dispose()
        br.Dispose()
        p.Dispose()
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The start box text is updated at once; scroll width, first interval and both drawings follow
    ''' only after OnLoad. This setter does not reposition existing row or item controls.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the starting time of the view."), DefaultValue(GetType(System.DateTime), "1/1/01"), RefreshProperties(RefreshProperties.All)> Public Property StartTime() As Date
        Get
            Return mStartTime
        End Get
        Set(ByVal Val As Date)
            mStartTime = Val
            lblStart.Text = mStartTime.ToString(mTimeFormat)
            If mInitialized Then
                UpdateViewWidth()
                UpdateFirstInterval()
                DrawTimeBar()
                DrawItemView()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the scroll width depends on EndTime, so nothing is redrawn.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the ending time of the view."), DefaultValue(GetType(System.DateTime), "1/2/01")> Public Property EndTime() As Date
        Get
            Return mEndTime
        End Get
        Set(ByVal Val As Date)
            mEndTime = Val
            If mInitialized Then
                UpdateViewWidth()
            End If
        End Set
    End Property

    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies date interval of the horizontal time bar."), RefreshProperties(RefreshProperties.All)> ReadOnly Public Property DateInterval() As DateInterval
        Get
            Return mDateInterval
        End Get
    End Property

    ''' <summary>
    ''' Sets the DateInterval and replaces all three format strings with presets for the scale,
    ''' overwriting any custom TimeFormat, IntervalTimeFormat or ToolTipTimeFormat, so set those
    ''' after Interval. Width, first interval and drawings are then refreshed once initialized.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies time interval of the horizontal time bar."), RefreshProperties(RefreshProperties.All), DefaultValue(GetType(TimeInterval), "3")> Public Property Interval() As TimeInterval
        Get
            Return mTimeInterval
        End Get
        Set(ByVal Val As TimeInterval)
            mTimeInterval = Val
            Select Case mTimeInterval
                Case TimeInterval.Second
                    mDateInterval = DateInterval.Second
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm:ss"
                    mTimeFormat = "mm:ss"
                    mIntervalTimeFormat = "ss"

                Case TimeInterval.Minute
                    mDateInterval = DateInterval.Minute
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm"
                    mTimeFormat = "hh:mm"
                    mIntervalTimeFormat = "mm"

                Case TimeInterval.Hour
                    mDateInterval = DateInterval.Hour
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm"
                    mTimeFormat = "MM/dd"
                    mIntervalTimeFormat = "hh"

                Case TimeInterval.Day
                    mDateInterval = DateInterval.Day
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm"
                    mTimeFormat = "MM/dd"
                    mIntervalTimeFormat = "dd"

                Case TimeInterval.Week
                    mDateInterval = DateInterval.WeekOfYear
                    mToolTipTimeFormat = "MM/dd/yy hh:mm"
                    mTimeFormat = "MM/dd"
                    mIntervalTimeFormat = "MM/dd"

                Case TimeInterval.Month
                    mDateInterval = DateInterval.Month
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm"
                    mTimeFormat = "MM/dd"
                    mIntervalTimeFormat = "MMM"

                Case TimeInterval.Quarter
                    mDateInterval = DateInterval.Quarter
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm"
                    mTimeFormat = "MM/dd"
                    mIntervalTimeFormat = "MMM"

                Case TimeInterval.Year
                    mDateInterval = DateInterval.Year
                    mToolTipTimeFormat = "MM/dd/yyyy hh:mm"
                    mTimeFormat = "MM/yy"
                    mIntervalTimeFormat = "yyyy"
            End Select

            If mInitialized Then
                UpdateViewWidth()
                UpdateFirstInterval()
                DrawTimeBar()
                DrawItemView()
            End If
        End Set
    End Property

    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the distance between tick marks."), DefaultValue(25)> Public Property IntervalTickWidth() As Integer
        Get
            Return mIntervalTickWidth
        End Get
        Set(ByVal Val As Integer)
            ' Values under 5 are refused with a message box, leaving both the tick width and the
            ' interval width unchanged.
            If Val >= 5 Then
                mIntervalTickWidth = Val
                mIntervalWidth = mIntervalTicks * mIntervalTickWidth
                If mInitialized Then
                    UpdateViewWidth()
                    UpdateFirstInterval()
                    DrawTimeBar()
                    DrawItemView()
                End If
            Else
                MsgBox("The distance between tick marks may not be less than 5.", MsgBoxStyle.OKOnly Or MsgBoxStyle.Exclamation)
            End If
        End Set
    End Property

    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the number of tick marks per time interval."), DefaultValue(4)> Public Property IntervalTicks() As Integer
        Get
            Return mIntervalTicks
        End Get
        Set(ByVal Val As Integer)
            ' Values under 1 are refused with a message box; otherwise the interval width is
            ' recomputed from the new tick count.
            If Val >= 1 Then
                mIntervalTicks = Val
                mIntervalWidth = mIntervalTicks * mIntervalTickWidth
                If mInitialized Then
                    UpdateViewWidth()
                    DrawTimeBar()
                    DrawItemView()
                End If
            Else
                MsgBox("The interval ticks may not be less than one.", MsgBoxStyle.OKOnly Or MsgBoxStyle.Exclamation)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Format strings go straight to Date.ToString; only the time bar is redrawn.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the time format displayed in the upper left corner."), DefaultValue("MM/dd")> Public Property TimeFormat() As String
        Get
            Return mTimeFormat
        End Get
        Set(ByVal Val As String)
            mTimeFormat = Val
            If mInitialized Then
                DrawTimeBar()
            End If
        End Set
    End Property

    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the tool tip time format displayed in the upper left corner."), DefaultValue("MM/dd/yyyy hh:mm")> Public Property ToolTipTimeFormat() As String
        Get
            Return mToolTipTimeFormat
        End Get
        Set(ByVal Val As String)
            mToolTipTimeFormat = Val
            If mInitialized Then
                DrawTimeBar()
            End If
        End Set
    End Property

    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the time format of each interval."), DefaultValue("hh")> Public Property IntervalTimeFormat() As String
        Get
            Return mIntervalTimeFormat
        End Get
        Set(ByVal Val As String)
            mIntervalTimeFormat = Val
            If mInitialized Then
                DrawTimeBar()
            End If
        End Set
    End Property

    ''' <summary>
    ''' TimeBar.BackColor is set immediately; DrawTimeBar also clears with this color on every draw.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the background color for the horizontal time bar."), DefaultValue(GetType(System.Drawing.Color), "ActiveCaption")> Public Property TimeBarBackColor() As Color
        Get
            Return mTimeBarBackColor
        End Get
        Set(ByVal Val As Color)
            mTimeBarBackColor = Val
            TimeBar.BackColor = mTimeBarBackColor
            If mInitialized Then
                DrawTimeBar()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used as the brush color for the interval captions in DrawTimeBar.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the horizontal time bar's interval line color."), DefaultValue(GetType(System.Drawing.Color), "ActiveCaptionText")> Public Property TimeBarIntervalColor() As Color
        Get
            Return mTimeBarIntervalColor
        End Get
        Set(ByVal Val As Color)
            mTimeBarIntervalColor = Val
            If mInitialized Then
                DrawTimeBar()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pen color for the tick marks in DrawTimeBar.
    ''' </summary>
    <CategoryAttribute("Horizontal Time Bar"), Browsable(True), Description("Specifies the horizontal time bar's tick line color."), DefaultValue(GetType(System.Drawing.Color), "InactiveCaptionText")> Public Property TimeBarTickColor() As Color
        Get
            Return mTimeBarTickColor
        End Get
        Set(ByVal Val As Color)
            mTimeBarTickColor = Val
            If mInitialized Then
                DrawTimeBar()
            End If
        End Set
    End Property

#End Region

#Region " Date Calculation Methods "

    ''' <summary>
    ''' Adds a fractional, possibly negative, number of intervals. Second through WeekOfYear have
    ''' fixed lengths and convert straight to seconds. Month, Quarter and Year vary, so each first
    ''' spends the share of the current period up to its boundary, then adds whole periods, then
    ''' converts the rest with the length of the period reached.
    ''' </summary>
    Public Function PreciseDateAdd(ByVal Interval As DateInterval, ByVal Number As Double, ByVal DateValue As System.DateTime) As System.DateTime
        Dim fraction As Double
        Dim periodSeconds, elapsedSeconds As Int32

        Select Case Interval
            Case DateInterval.Second
                PreciseDateAdd = DateAdd(DateInterval.Second, Number, DateValue)

            Case DateInterval.Minute
                PreciseDateAdd = DateAdd(DateInterval.Second, Number * 60, DateValue)

            Case DateInterval.Hour
                PreciseDateAdd = DateAdd(DateInterval.Second, Number * 3600, DateValue)

            Case DateInterval.Day
                PreciseDateAdd = DateAdd(DateInterval.Second, Number * 86400, DateValue)

            Case DateInterval.WeekOfYear
                PreciseDateAdd = DateAdd(DateInterval.Second, Number * 604800, DateValue)

            Case DateInterval.Month
                ' periodSeconds is the length of DateValue's month and elapsedSeconds the time
                ' since that month began. Both fit in Int32, because 31 days is 2,678,400 seconds.
                periodSeconds = DateTime.DaysInMonth(DateValue.Year, DateValue.Month) * 86400
                elapsedSeconds = ((DateValue.Day - 1) * 86400) + _
                    (DateValue.Hour * 3600) + _
                    (DateValue.Minute * 60) + _
                    DateValue.Second
                ' fraction is the share of the month from DateValue to its end or, going back,
                ' minus the share since its start. 1 Jan 2001 00:00 + 0.5: 31 days is 2,678,400
                ' seconds, fraction 1, so 0.5 stays inside and adds 1,339,200 seconds, giving 16
                ' Jan 12:00. Backward, 16 Jan 00:00 − 0.25 has fraction ≈ −0.4839 and subtracts
                ' 669,600 seconds, giving 8 Jan 06:00.
                fraction = IIf(Number < 0, -elapsedSeconds, periodSeconds - elapsedSeconds) / periodSeconds
                ' Strict >: a Number exactly reaching the boundary is handled by the within-period
                ' branch.
                If Math.Abs(Number) > Math.Abs(fraction) Then
                    ' minimums of one month
                    PreciseDateAdd = DateAdd(DateInterval.Second, CInt(fraction * periodSeconds), DateValue)
                    Number -= fraction
                Else
                    ' less than one month
                    PreciseDateAdd = DateAdd(DateInterval.Second, CInt(Number * periodSeconds), DateValue)
                    Return PreciseDateAdd
                End If

                ' Adds the whole periods left after reaching the month start. Math.Floor leaves a
                ' remainder from 0 to 1, also backwards, so it lies in the month reached. Example:
                ' 16 Jan 2001 + 1.5 first reaches 1 Feb with 0.9839 left, which stays in February;
                ' 1 Mar - 0.5 steps back to 1 Feb with 0.5 left.
                PreciseDateAdd = DateAdd(DateInterval.Month, Math.Floor(Number), PreciseDateAdd)
                Number -= Math.Floor(Number)   ' remove the whole month
                ' add remaining month part in seconds
                periodSeconds = DateTime.DaysInMonth(PreciseDateAdd.Year, _
                   PreciseDateAdd.Month) * 86400
                ' The leftover fraction is converted using the length of the month now reached.
                ' Continuing the example: 0.9839 × 28 days is 2,380,181 seconds, so the result is
                ' 28 Feb 2001 13:09:41.
                PreciseDateAdd = DateAdd(DateInterval.Second, CInt(Number * periodSeconds), PreciseDateAdd)

            Case DateInterval.Quarter
                Dim month1, month2, month3, quarter As Int32
                quarter = DatePart(DateInterval.Quarter, DateValue)

                month1 = DateTime.DaysInMonth(DateValue.Year, ((quarter - 1) * 3) + 1) * 86400
                month2 = DateTime.DaysInMonth(DateValue.Year, ((quarter - 1) * 3) + 2) * 86400
                month3 = DateTime.DaysInMonth(DateValue.Year, ((quarter - 1) * 3) + 3) * 86400
                periodSeconds = month1 + month2 + month3

                elapsedSeconds = ((DateValue.Day - 1) * 86400) + _
                        (DateValue.Hour * 3600) + _
                        (DateValue.Minute * 60) + _
                        DateValue.Second
                ' Adds the full months already passed in the quarter. For 15 May 2001, April's 30
                ' days plus 14 gives 44 of 91 days elapsed; adding 0.25 quarter stays inside and
                ' moves 22.75 days, to 6 Jun 18:00.
                Select Case DateValue.Month
                    Case 2, 5, 8, 11 : elapsedSeconds += month1
                    Case 3, 6, 9, 12 : elapsedSeconds += month1 + month2
                End Select

                fraction = IIf(Number < 0, -elapsedSeconds, periodSeconds - elapsedSeconds) / periodSeconds
                If Math.Abs(Number) > Math.Abs(fraction) Then
                    ' to the end of the quarter
                    PreciseDateAdd = DateAdd(DateInterval.Second, CInt(fraction * periodSeconds), DateValue)
                    Number -= fraction
                Else
                    ' within the quarter
                    PreciseDateAdd = DateAdd(DateInterval.Second, CInt(Number * periodSeconds), DateValue)
                    Return PreciseDateAdd
                End If

                ' Whole quarters are added after moving to the quarter start. The leftover
                ' fraction, from 0 to 1 after Math.Floor, is scaled by the length of the quarter
                ' reached.
                PreciseDateAdd = DateAdd(DateInterval.Quarter, Math.Floor(Number), PreciseDateAdd)
                Number -= Math.Floor(Number)
                quarter = DatePart(DateInterval.Quarter, PreciseDateAdd)

                month1 = DateTime.DaysInMonth(PreciseDateAdd.Year, ((quarter - 1) * 3) + 1) * 86400
                month2 = DateTime.DaysInMonth(PreciseDateAdd.Year, ((quarter - 1) * 3) + 2) * 86400
                month3 = DateTime.DaysInMonth(PreciseDateAdd.Year, ((quarter - 1) * 3) + 3) * 86400
                periodSeconds = month1 + month2 + month3
                PreciseDateAdd = DateAdd(DateInterval.Second, CInt(Number * periodSeconds), PreciseDateAdd)

            Case DateInterval.Year
                ' Year length in seconds, at most 31,622,400, fits Int32. For 1 Jul 2001 + 0.5:
                ' 181 days elapsed, fraction 184/365 ≈ 0.5041, so 0.5 stays inside and adds 182.5
                ' days, giving 30 Dec 12:00.
                periodSeconds = IIf(DateTime.IsLeapYear(DateValue.Year), 366, 365) * 86400
                elapsedSeconds = ((DateValue.DayOfYear - 1) * 86400) + _
                      (DateValue.Hour * 3600) + _
                      (DateValue.Minute * 60) + _
                       DateValue.Second
                fraction = IIf(Number < 0, -elapsedSeconds, periodSeconds - elapsedSeconds) / periodSeconds
                If Math.Abs(Number) > Math.Abs(fraction) Then
                    ' more than one year
                    PreciseDateAdd = DateAdd(DateInterval.Second, CInt(fraction * periodSeconds), DateValue)
                    Number -= fraction
                Else
                    ' within one year
                    PreciseDateAdd = DateAdd(DateInterval.Second, CInt(Number * periodSeconds), DateValue)
                    Return PreciseDateAdd
                End If

                ' Whole years are added after reaching 1 January. The leftover fraction
                ' is scaled by the new year's length, so it changes when that year is a leap year.
                PreciseDateAdd = DateAdd(DateInterval.Year, Math.Floor(Number), PreciseDateAdd)
                Number -= Math.Floor(Number)
                periodSeconds = IIf(DateTime.IsLeapYear(PreciseDateAdd.Year), 366, 365) * 86400
                PreciseDateAdd = DateAdd(DateInterval.Second, CInt(Number * periodSeconds), PreciseDateAdd)
        End Select
    End Function

    ''' <summary>
    ''' Returns the signed number of intervals from Date1 to Date2. The dates are ordered so Time1 ≤
    ''' Time2, the result is built as non-negative and the sign restored at the end. Fixed intervals
    ''' divide the seconds between the dates by the interval length; variable ones add the
    ''' unfinished share of Time1's period, the whole boundaries between, and the elapsed share of
    ''' Time2's period.
    ''' </summary>
    Public Function PreciseDateDiff(ByVal Interval As DateInterval, _
        ByVal Date1 As System.DateTime, _
        ByVal Date2 As System.DateTime) As Double

        Dim Time1, Time2 As Date
        Dim neg As Boolean = (System.DateTime.Compare(Date1, Date2) > 0)

        If neg Then
            Time1 = Date2 : Time2 = Date1
        Else
            Time1 = Date1 : Time2 = Date2
        End If

        Select Case Interval
            Case DateInterval.Second
                PreciseDateDiff = DateDiff(DateInterval.Second, Time1, Time2)

            Case DateInterval.Minute
                PreciseDateDiff = DateDiff(DateInterval.Second, Time1, Time2) / 60

            Case DateInterval.Hour
                PreciseDateDiff = DateDiff(DateInterval.Second, Time1, Time2) / 3600

            Case DateInterval.Day
                PreciseDateDiff = DateDiff(DateInterval.Second, Time1, Time2) / 86400

            Case DateInterval.WeekOfYear
                PreciseDateDiff = DateDiff(DateInterval.Second, Time1, Time2) / 604800

            Case DateInterval.Month
                Dim periodSeconds, elapsedSeconds As Int32
                periodSeconds = DateTime.DaysInMonth(Time1.Year, Time1.Month) * 86400
                elapsedSeconds = ((Time1.Day - 1) * 86400) + _
                        (Time1.Hour * 3600) + _
                        (Time1.Minute * 60) + _
                        Time1.Second
                ' Remaining share of Time1's month plus month boundaries crossed minus one plus
                ' elapsed share of Time2's month. 16 Jan to 15 Feb 2001: 16/31 ≈ 0.5161 + 0 +
                ' 14/28 gives ≈ 1.0161. Within one month the −1 cancels the full remainder: 1 Jan
                ' to 16 Jan 12:00 gives 1 − 1 + 0.5 = 0.5.
                PreciseDateDiff = (periodSeconds - elapsedSeconds) / periodSeconds
                PreciseDateDiff += (DateDiff(DateInterval.Month, Time1, Time2) - 1)
                periodSeconds = DateTime.DaysInMonth(Time2.Year, Time2.Month) * 86400
                elapsedSeconds = ((Time2.Day - 1) * 86400) + _
                      (Time2.Hour * 3600) + _
                      (Time2.Minute * 60) + _
                       Time2.Second
                PreciseDateDiff += (elapsedSeconds / periodSeconds)

            Case DateInterval.Quarter
                Dim month1, month2, month3, quarter, periodSeconds, elapsedSeconds As Int32
                quarter = DatePart(DateInterval.Quarter, Time1)

                month1 = DateTime.DaysInMonth(Time1.Year, ((quarter - 1) * 3) + 1) * 86400
                month2 = DateTime.DaysInMonth(Time1.Year, ((quarter - 1) * 3) + 2) * 86400
                month3 = DateTime.DaysInMonth(Time1.Year, ((quarter - 1) * 3) + 3) * 86400
                periodSeconds = month1 + month2 + month3
                elapsedSeconds = ((Time1.Day - 1) * 86400) + _
                        (Time1.Hour * 3600) + _
                        (Time1.Minute * 60) + _
                        Time1.Second
                Select Case Time1.Month
                    Case 2, 5, 8, 11 : elapsedSeconds += month1
                    Case 3, 6, 9, 12 : elapsedSeconds += month1 + month2
                End Select
                ' Same three-part sum per quarter; the Select blocks add the quarter's earlier
                ' months to each elapsed time, as in PreciseDateAdd.
                PreciseDateDiff = (periodSeconds - elapsedSeconds) / periodSeconds
                PreciseDateDiff += (DateDiff(DateInterval.Quarter, Time1, Time2) - 1)
                quarter = DatePart(DateInterval.Quarter, Time2)

                month1 = DateTime.DaysInMonth(Time2.Year, ((quarter - 1) * 3) + 1) * 86400
                month2 = DateTime.DaysInMonth(Time2.Year, ((quarter - 1) * 3) + 2) * 86400
                month3 = DateTime.DaysInMonth(Time2.Year, ((quarter - 1) * 3) + 3) * 86400
                periodSeconds = month1 + month2 + month3
                elapsedSeconds = ((Time2.Day - 1) * 86400) + _
                      (Time2.Hour * 3600) + _
                      (Time2.Minute * 60) + _
                       Time2.Second
                Select Case Time2.Month
                    Case 2, 5, 8, 11 : elapsedSeconds += month1
                    Case 3, 6, 9, 12 : elapsedSeconds += month1 + month2
                End Select

                PreciseDateDiff += elapsedSeconds / periodSeconds

            Case DateInterval.Year
                Dim periodSeconds, elapsedSeconds As Int32
                periodSeconds = IIf(DateTime.IsLeapYear(Time1.Year), 366, 365) * 86400
                elapsedSeconds = ((Time1.DayOfYear - 1) * 86400) + _
                         (Time1.Hour * 3600) + _
                         (Time1.Minute * 60) + _
                         Time1.Second
                ' 1 Jul 2001 to 1 Jan 2002: 184/365 + (1 − 1) + 0 ≈ 0.5041 years.
                PreciseDateDiff = (periodSeconds - elapsedSeconds) / periodSeconds
                PreciseDateDiff += (DateDiff(DateInterval.Year, Time1, Time2) - 1)
                periodSeconds = IIf(DateTime.IsLeapYear(Time2.Year), 366, 365) * 86400
                elapsedSeconds = ((Time2.DayOfYear - 1) * 86400) + _
                         (Time2.Hour * 3600) + _
                         (Time2.Minute * 60) + _
                         Time2.Second

                PreciseDateDiff += elapsedSeconds / periodSeconds
        End Select

        ' For unswapped input the function falls through and returns the value accumulated in its
        ' own name; equal dates give 0.
        If neg Then Return (-PreciseDateDiff)
    End Function

    ''' <summary>
    ''' Moves DateValue back to the start of its interval by subtracting whole seconds, days or
    ''' months; milliseconds are untouched, so a value with a fractional second keeps it. WeekOfYear
    ''' floors to Sunday, since DayOfWeek counts Sunday as 0: Wednesday 3 Jan 2001 10:15 gives
    ''' Sunday 31 Dec 2000 00:00.
    ''' </summary>
    Public Function PreciseDateFloor(ByVal Interval As DateInterval, ByVal DateValue As System.DateTime) As System.DateTime
        Select Case Interval
            Case DateInterval.Second
                Return DateValue

            Case DateInterval.Minute
                Return DateValue.AddSeconds(-DateValue.Second)

            Case DateInterval.Hour
                Return DateValue.AddSeconds(-DateValue.Minute * 60 - DateValue.Second)

            Case DateInterval.Day
                Return DateValue.AddSeconds(-DateValue.Hour * 3600 - DateValue.Minute * 60 - DateValue.Second)

            Case DateInterval.WeekOfYear
                Return DateValue.AddSeconds(-DateValue.DayOfWeek * 86400 - DateValue.Hour * 3600 - DateValue.Minute * 60 - DateValue.Second)

            Case DateInterval.Month
                Return DateValue.AddSeconds(-(DateValue.Day - 1) * 86400 - DateValue.Hour * 3600 - DateValue.Minute * 60 - DateValue.Second)

            Case DateInterval.Quarter
                ' Floors to the month's first day, then steps back one or two months to the
                ' quarter's first month: 20 Aug becomes 1 Aug, then 1 Jul.
                PreciseDateFloor = DateValue.AddSeconds(-(DateValue.Day - 1) * 86400 - DateValue.Hour * 3600 - DateValue.Minute * 60 - DateValue.Second)
                Select Case DateValue.Month
                    Case 2, 5, 8, 11 : PreciseDateFloor = PreciseDateFloor.AddMonths(-1)
                    Case 3, 6, 9, 12 : PreciseDateFloor = PreciseDateFloor.AddMonths(-2)
                End Select

            Case DateInterval.Year
                Return DateValue.AddSeconds(-(DateValue.DayOfYear - 1) * 86400 - DateValue.Hour * 3600 - DateValue.Minute * 60 - DateValue.Second)

        End Select
    End Function

    ''' <summary>
    ''' A value already on a boundary comes back unchanged; any other moves to the next boundary.
    ''' With Hour, 00:30 gives 01:00 and 01:00 stays 01:00. The step uses DateAdd, so a WeekOfYear
    ''' step is seven days.
    ''' </summary>
    Public Function PreciseDateCeiling(ByVal Interval As DateInterval, ByVal DateValue As System.DateTime) As System.DateTime
        PreciseDateCeiling = PreciseDateFloor(Interval, DateValue)
        If PreciseDateCeiling <> DateValue Then PreciseDateCeiling = DateAdd(Interval, 1, PreciseDateCeiling)
    End Function

#End Region

End Class
