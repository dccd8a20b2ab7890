''' <summary>
''' Events that reach the host: drag and drop onto the panels, clicks and mouse events from rows,
''' items and the time scale, and scrolling.
''' </summary>
Public Class EventTests

    ''' <summary>Raises a drag event on a panel with the pointer at a point of that panel.</summary>
    Private Shared Sub DragOnto(ByVal Panel As Control, ByVal Kind As String, ByVal At As Point)
        ' DragEventArgs carries screen coordinates, so the point on the panel is converted before
        ' it is raised.
        Dim Screen As Point = Panel.PointToScreen(At)
        Dim Args As EventArgs = New DragEventArgs(New DataObject("text"), 0, Screen.X, Screen.Y, DragDropEffects.Copy, DragDropEffects.Copy)
        ' DragLeave carries no position, only plain EventArgs.
        If Kind = "DragLeave" Then Args = EventArgs.Empty
        Host.Raise(Panel, Kind, Args)
    End Sub

    <Fact> Public Sub DragsOntoTheItemPanelCarryTheRowAndTimeUnderThePointer()
        Using H As New Host
            ' Item drops are switched on before any drag is raised.
            H.View.ItemAllowDrop = True
            Dim Items As Control = H.View.Controls("ItemViewPort").Controls("ItemView")
            For Each Kind As String In {"DragEnter", "DragOver", "DragDrop", "DragLeave"}
                ' At 100 pixels an hour and 20 pixels a row, x 150 is 1.5 hours and y 25 falls in
                ' the second row (20 to 39), though no rows have been added.
                DragOnto(Items, Kind, New Point(150, 25))
            Next
            Assert.Equal({"ItemDragEnter", "ItemDragOver", "ItemDragDrop", "ItemDragLeave"}, H.Raised("Drag"))
            For Each Kind As String In {"ItemDragEnter", "ItemDragOver", "ItemDragDrop"}
                ' Only the first two arguments, row number and time, are compared; DragLeave has
                ' no point to report.
                Assert.Equal({CObj(2), Host.At(1.5)}, H.Args(Kind).Take(2))
            Next
        End Using
    End Sub

    <Fact> Public Sub DragsOntoTheRowPanelCarryTheRowUnderThePointer()
        Using H As New Host
            H.View.RowAllowDrop = True
            Dim Rows As Control = H.View.Controls("RowViewPort").Controls("RowView")
            For Each Kind As String In {"DragEnter", "DragOver", "DragDrop", "DragLeave"}
                ' y 45 falls in the third row band, 40 to 59.
                DragOnto(Rows, Kind, New Point(10, 45))
            Next
            Assert.Equal({"RowDragEnter", "RowDragOver", "RowDragDrop", "RowDragLeave"}, H.Raised("Drag"))
            For Each Kind As String In {"RowDragEnter", "RowDragOver", "RowDragDrop"}
                Assert.Equal(3, H.Args(Kind)(0))
            Next
        End Using
    End Sub

    <Fact> Public Sub ItemClicksAndMouseEventsComeFromBarsAndControlItems()
        Using H As New Host
            H.View.AddRow("a", "A")
            H.View.AddItem("a", "x", Host.At(1), Host.At(2))
            Dim Other As New Button
            H.View.AddItem("a", "other", Host.At(3), Host.At(4), Other)
            Dim X As TimeBar = H.Bar("x")
            ' MsgBar is the caption control inside the bar.
            Dim Caption As Control = Host.Part(X, "MsgBar")

            Host.ClickOn(Caption)
            Host.ClickOn(X)
            Host.ClickOn(Other)
            ' A click on the caption is reported with the bar as sender, just like a click on the
            ' bar itself, while a plain control item reports itself.
            Assert.Equal({X, X, Other}, H.Heard.Where(Function(e) e.Key = "ItemClick").Select(Function(e) e.Value(0)))
            For Each Kind As String In {"MouseDown", "MouseMove", "MouseUp"}
                Host.Mouse(Caption, Kind, MouseButtons.None, 3, 4)
                Assert.Same(X, H.Args("Item" & Kind)(0))
                ' The caption's X is moved into the bar's coordinates: 3 plus the caption's Left
                ' plus one more pixel.
                Assert.Equal(3 + Caption.Left + 1, CType(H.Args("Item" & Kind)(1), MouseEventArgs).X)
                Host.Mouse(Other, Kind, MouseButtons.None, 3, 4)
                Assert.Same(Other, H.Args("Item" & Kind)(0))
            Next
        End Using
    End Sub

    <Fact> Public Sub RowScaleAndScrollEventsReachTheHost()
        Using H As New Host
            H.View.AddRow("a", "A")
            Dim Row As Control = H.View.RowControl("a")
            Host.ClickOn(Row)
            For Each Kind As String In {"MouseDown", "MouseMove", "MouseUp"}
                Host.Mouse(Row, Kind, MouseButtons.Left, 3, 4)
            Next
            ' The view's own control named TimeBar is the time scale, and its click is reported as
            ' TimeBarClick.
            Host.ClickOn(H.View.Controls("TimeBar"))
            Host.ClickOn(H.View.Controls("RowViewPort").Controls("lblStart"))
            ' RowMouseMove is kept, because Raised() leaves out only ItemMouseMove, Scrolled and
            ' DisplayIntervalTime.
            Assert.Equal({"RowClick", "RowMouseDown", "RowMouseMove", "RowMouseUp", "TimeBarClick", "StartBoxClick"}, H.Raised())
            Assert.Same(Row, H.Args("RowMouseUp")(0))

            ' 300 pixels to the right is three hours, which becomes the new ItemViewStartTime.
            H.View.ItemScrollPosition = New Point(300, 0)
            ' Scrolled is asserted only after this repaint, and it carries the offset negated,
            ' (-300, 0).
            H.View.Controls("ItemViewPort").Controls("ItemView").Refresh()
            Assert.Equal({CObj(-300), CObj(0)}, H.Args("Scrolled"))
            Assert.Equal(Host.At(3), H.View.ItemViewStartTime)
        End Using
    End Sub

    <Fact> Public Sub WithoutAKeyTheViewWorksBehindThePurchasePrompt()
        ' The purchase prompt shows on only some loads, so up to 200 hosts are built, returning at
        ' the first that shows it and failing if none does.
        For Load As Integer = 1 To 200
            Using H As New Host
                If H.Prompts.Any(Function(p) p.Contains("has not been purchased")) Then
                    ' Whatever string is set is read back unchanged.
                    H.View.ProductKey = "not a key"
                    Assert.Equal("not a key", H.View.ProductKey)
                    Assert.True(H.View.AddRow("a", "A"))
                    Assert.True(H.View.AddItem("a", "x", Host.At(1), Host.At(2)))
                    ' Dragging 50 pixels still moves the bar by half an hour.
                    Host.Drag(Host.Part(H.Bar("x"), "MsgBar"), 50, 0)
                    Assert.Equal(Host.At(1.5), H.Bar("x").StartTime)
                    Return
                End If
            End Using
        Next
        Assert.True(False, "The purchase prompt never showed in 200 loads.")
    End Sub

End Class
