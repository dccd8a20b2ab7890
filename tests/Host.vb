Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A shown form hosting a TimeView, joined as a program joins it. A timer on the form answers each
''' dialog the view opens, as a user would: an InputBox gets the next queued answer (Nothing, or an
''' empty queue, cancels it) and a message box gets No where it offers No, else OK. Each dialog's
''' caption and text are kept in Prompts.
''' </summary>
Friend Class Host
    Inherits Form

    Public ReadOnly View As New TimeView
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Prompts As New List(Of String)
    Private ReadOnly Answered As New List(Of Form)
    Private WithEvents Watch As New Timer

    Public Sub New()
        Size = New Size(800, 300)
        View.Dock = DockStyle.Fill
        Controls.Add(View)
        Watch.Interval = 20
        Watch.Start()
        Show()
        Application.DoEvents()
    End Sub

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
                If Answer Is Nothing Then Choice = "Cancel" Else Box.Text = Answer
            ElseIf Dialog.Controls.OfType(Of Button)().Any(Function(b) b.Text = "No") Then
                Choice = "No"
            End If
            Prompts.Add(Text)
            Dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = Choice).PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' Raises a mouse event (MouseDown, MouseMove or MouseUp) on a control through its own
    ''' protected handler, as the message loop does for a real pointer.
    ''' </summary>
    Public Shared Sub Mouse(ByVal Target As Control, ByVal Kind As String, ByVal Button As MouseButtons, ByVal X As Integer, ByVal Y As Integer)
        Dim Args As New MouseEventArgs(Button, 1, X, Y, 0)
        GetType(Control).GetMethod("On" & Kind, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, New Object() {Args})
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

    Public Shared Sub Click(ByVal Target As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, New Object() {EventArgs.Empty})
    End Sub

End Class
