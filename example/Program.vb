''' <summary>
''' Hosts a TimeView with three rows and a few bars, and writes each item event it raises to
''' standard output with the bar's keys and times.
''' </summary>
Module Program

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to whichever TimeView is assigned
    ''' here; Main assigns it once, before the form runs.
    ''' </summary>
    Private WithEvents View As TimeView

    ''' <summary>
    ''' Windows Forms expects its UI thread to be a single-threaded apartment, for example for drag
    ''' and drop and the clipboard.
    ''' </summary>
    <STAThread()> Sub Main()
        Dim Host As New Form
        Host.Text = "FenriNia example"
        Host.Size = New Drawing.Size(800, 300)
        View = New TimeView
        View.Dock = DockStyle.Fill
        Host.Controls.Add(View)

        ' Rows come first because AddItem looks up the row by key and refuses one it cannot find.
        View.AddRow("crew", "Crew")
        View.AddRow("room", "Room")
        View.AddRow("van", "Van")
        ' Shift (01:00 to 04:00) and Break (05:00 to 06:00) share the crew row without
        ' overlapping.
        View.AddItem("crew", "shift", #1/1/2001 1:00:00 AM#, #1/1/2001 4:00:00 AM#, "Shift")
        View.AddItem("room", "meeting", #1/1/2001 2:30:00 AM#, #1/1/2001 5:00:00 AM#, "Meeting")
        View.AddItem("van", "trip", #1/1/2001 5:00:00 AM#, #1/1/2001 7:00:00 AM#, "Trip")
        View.AddItem("crew", "break", #1/1/2001 5:00:00 AM#, #1/1/2001 6:00:00 AM#, "Break")

        ' Blocks until the form closes, and every handler below runs on this thread.
        Application.Run(Host)
    End Sub

    Private Sub Report(ByVal EventName As String, ByVal sender As Object)
        ' Senders that are not TimeBars, such as a plain control added as an item, are skipped.
        Dim Bar As TimeBar = TryCast(sender, TimeBar)
        If Bar Is Nothing Then Return
        ' HH gives a 24-hour clock, so 5:00 PM prints as 17:00:00.
        Console.WriteLine(EventName & ": " & Bar.ItemKey & " row " & Bar.RowKey & ", " & _
                          Bar.StartTime.ToString("yyyy-MM-dd HH:mm:ss") & " to " & Bar.EndTime.ToString("yyyy-MM-dd HH:mm:ss"))
    End Sub

    Private Sub View_ItemAfterMovement(ByVal sender As Object, ByVal e As EventArgs) Handles View.ItemAfterMovement
        Report("ItemAfterMovement", sender)
    End Sub

    Private Sub View_ItemAfterAdjustment(ByVal sender As Object, ByVal e As EventArgs) Handles View.ItemAfterAdjustment
        Report("ItemAfterAdjustment", sender)
    End Sub

    Private Sub View_ItemAfterAdjustmentLock(ByVal sender As Object, ByVal e As EventArgs) Handles View.ItemAfterAdjustmentLock
        Report("ItemAfterAdjustmentLock", sender)
    End Sub

    Private Sub View_ItemAfterMovementLock(ByVal sender As Object, ByVal e As EventArgs) Handles View.ItemAfterMovementLock
        Report("ItemAfterMovementLock", sender)
    End Sub

    Private Sub View_ItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles View.ItemClick
        Report("ItemClick", sender)
    End Sub

End Module
