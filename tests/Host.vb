Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A shown form hosting a TimeView, joined as a program joins it. A timer on the form answers each
''' dialog the view opens, as a user would: an InputBox gets the next queued answer (Nothing, or an
''' empty queue, cancels it) and a message box gets No where it offers No, else OK. Each dialog's
''' caption, text and default answer are kept in Prompts. Every event the view raises is kept in
''' Heard with its arguments; a CancelEventArgs event named in Cancels is cancelled.
''' </summary>
Friend Class Host
    Inherits Form

    Public ReadOnly View As New TimeView
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Prompts As New List(Of String)
    Public ReadOnly Heard As New List(Of KeyValuePair(Of String, Object()))
    Public ReadOnly Cancels As New List(Of String)
    ''' <summary>An answer that confirms an InputBox without typing, keeping its default.</summary>
    Public Const KeepDefault As String = vbNullChar
    Private ReadOnly Answered As New List(Of Form)
    Private WithEvents Watch As New Timer

    <DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(ByVal Name As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Opens one plain X connection before Windows Forms opens its own and holds it while the tests
    ''' run: Xvfb resets each time its last client leaves, and a connection opened during the reset
    ''' fails, so Mono's Windows Forms would now and then find no display.
    ''' </summary>
    Shared Sub New()
        XOpenDisplay(IntPtr.Zero)
    End Sub

    Public Sub New()
        Size = New Size(800, 300)
        View.Dock = DockStyle.Fill
        Controls.Add(View)
        For Each Ev As EventInfo In GetType(TimeView).GetEvents(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Dim Params As ParameterExpression() = Ev.EventHandlerType.GetMethod("Invoke").GetParameters().Select(Function(p) Expression.Parameter(p.ParameterType, p.Name)).ToArray()
            Dim Body As Expression = Expression.Call(Expression.Constant(Me), GetType(Host).GetMethod("Record", BindingFlags.NonPublic Or BindingFlags.Instance), _
                Expression.Constant(Ev.Name), Expression.NewArrayInit(GetType(Object), Params.Select(Function(p) Expression.Convert(p, GetType(Object)))))
            Ev.AddEventHandler(View, Expression.Lambda(Ev.EventHandlerType, Body, Params).Compile())
        Next
        Watch.Interval = 20
        Watch.Start()
        Show()
        Application.DoEvents()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Watch.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub Record(ByVal Name As String, ByVal Args As Object())
        Heard.Add(New KeyValuePair(Of String, Object())(Name, Args))
        Dim Cancel As ComponentModel.CancelEventArgs = Args.OfType(Of ComponentModel.CancelEventArgs)().FirstOrDefault()
        If Cancel IsNot Nothing AndAlso Cancels.Contains(Name) Then Cancel.Cancel = True
    End Sub

    ''' <summary>
    ''' The names of the events raised so far that contain Part, in order, leaving out those that
    ''' painting and pointer moves raise.
    ''' </summary>
    Public Function Raised(Optional ByVal Part As String = "") As List(Of String)
        Dim Noise As String() = {"ItemMouseMove", "Scrolled", "DisplayIntervalTime"}
        Return Heard.Select(Function(e) e.Key).Where(Function(n) n.Contains(Part) And Not Noise.Contains(n)).ToList()
    End Function

    ''' <summary>The arguments of the last event raised under this name.</summary>
    Public Function Args(ByVal Name As String) As Object()
        Return Heard.Last(Function(e) e.Key = Name).Value
    End Function

    Public Function Bar(ByVal ItemKey As String) As TimeBar
        Return CType(View.ItemControl(ItemKey), TimeBar)
    End Function

    ''' <summary>Adds row a and in it bar x from 01:00 to 03:00.</summary>
    Public Function OneBar() As TimeBar
        View.AddRow("a", "A")
        View.AddItem("a", "x", At(1), At(3))
        Return Bar("x")
    End Function

    ''' <summary>Hours after the view's default StartTime, 1 Jan 2001 00:00.</summary>
    Public Shared Function At(ByVal Hours As Double) As Date
        Return #1/1/2001#.AddHours(Hours)
    End Function

    Private Sub Watch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watch.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf Dialog Is Host OrElse Answered.Contains(Dialog) Then Continue For
            Answered.Add(Dialog)
            Dim Text As String = Dialog.Text
            Dim Message As FieldInfo = Dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If Message IsNot Nothing Then Text &= ": " & CStr(Message.GetValue(Dialog))
            Dim Box As TextBox = Dialog.Controls.OfType(Of TextBox)().FirstOrDefault()
            Dim Choice As String = "OK"
            If Box IsNot Nothing Then
                Text &= ": " & Dialog.Controls.OfType(Of Label)().First().Text
                Dim Answer As String = Nothing
                If Answers.Count > 0 Then Answer = Answers.Dequeue()
                Text &= " [" & Box.Text & "]"
                If Answer Is Nothing Then
                    Choice = "Cancel"
                ElseIf Answer <> KeepDefault Then
                    Box.Text = Answer
                End If
            ElseIf Dialog.Controls.OfType(Of Button)().Any(Function(b) b.Text = "No") Then
                Choice = "No"
            End If
            Prompts.Add(Text)
            Dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = Choice).PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' Raises an event (Click, MouseDown, DragDrop, ...) on a control through its own protected
    ''' handler, as the message loop does for a real pointer.
    ''' </summary>
    Public Shared Sub Raise(ByVal Target As Control, ByVal Kind As String, ByVal Args As EventArgs)
        GetType(Control).GetMethod("On" & Kind, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, New Object() {Args})
    End Sub

    Public Shared Sub Mouse(ByVal Target As Control, ByVal Kind As String, ByVal Button As MouseButtons, ByVal X As Integer, ByVal Y As Integer)
        Raise(Target, Kind, New MouseEventArgs(Button, 1, X, Y, 0))
    End Sub

    ''' <summary>
    ''' Presses the left button at (5, 5) on a control, moves the pointer by DX and DY, and releases
    ''' it there.
    ''' </summary>
    Public Shared Sub Drag(ByVal Target As Control, ByVal DX As Integer, ByVal DY As Integer)
        Mouse(Target, "MouseDown", MouseButtons.Left, 5, 5)
        Mouse(Target, "MouseMove", MouseButtons.Left, 5 + DX, 5 + DY)
        Mouse(Target, "MouseUp", MouseButtons.Left, 5 + DX, 5 + DY)
    End Sub

    ''' <summary>
    ''' Right-clicks a control, which asks a TimeBar part to lock or unlock.
    ''' </summary>
    Public Shared Sub RightClick(ByVal Target As Control)
        Mouse(Target, "MouseDown", MouseButtons.Right, 5, 5)
        Mouse(Target, "MouseUp", MouseButtons.Right, 5, 5)
    End Sub

    Public Shared Function Part(ByVal Bar As TimeBar, ByVal Name As String) As Control
        Return Bar.Controls(Name)
    End Function

    Public Shared Sub ClickOn(ByVal Target As Control)
        Raise(Target, "Click", EventArgs.Empty)
    End Sub

End Class
