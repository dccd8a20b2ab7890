''' <summary>
''' Moving a bar by dragging its caption. Each test has rows a, b and c, bar x in a from 01:00 to
''' 02:00 and bar y in b from 03:00 to 04:00; an hour is 100 pixels and a row 20.
''' </summary>
Public Class MoveTests

    Private Shared Function Setup(ByVal H As Host) As TimeBar
        For Each K As String In {"a", "b", "c"}
            H.View.AddRow(K, K.ToUpper())
        Next
        H.View.AddItem("a", "x", Host.At(1), Host.At(2))
        H.View.AddItem("b", "y", Host.At(3), Host.At(4))
        Return H.Bar("x")
    End Function

    <Fact> Public Sub DraggingTheCaptionMovesTheBarInTimeAndRow()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            ' 50 pixels right and 20 down is half an hour later and one row lower.
            Host.Drag(Host.Part(X, "MsgBar"), 50, 20)
            Assert.Equal({Host.At(1.5), Host.At(2.5)}, {X.StartTime, X.EndTime})
            Assert.Equal("b", X.RowKey)
            Assert.Equal({150, 20}, {X.Left, X.Top})
            ' StartTimeMax and EndTimeMin now equal the new start and end times.
            Assert.Equal({Host.At(1.5), Host.At(2.5)}, {X.StartTimeMax, X.EndTimeMin})
            ' ItemBeforeMovement is raised during the drag, before MouseUp, and ItemAfterMovement
            ' only after it.
            Assert.Equal({"ItemMouseDown", "ItemBeforeMovement", "ItemMouseUp", "ItemAfterMovement"}, H.Raised())
            Assert.Same(X, H.Args("ItemAfterMovement")(0))
        End Using
    End Sub

    <Fact> Public Sub ABarStaysWhenItsMoveIsCancelledLockedOrNotEditable()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            ' Checks that the times, the pixel position and the row are all unchanged after a
            ' drag.
            Dim Stays = Sub()
                            Host.Drag(Host.Part(X, "MsgBar"), 50, 20)
                            Assert.Equal({Host.At(1), Host.At(2)}, {X.StartTime, X.EndTime})
                            Assert.Equal({100, 0}, {X.Left, X.Top})
                            Assert.Equal("a", X.RowKey)
                        End Sub
            ' Three ways to block a move are tried in turn: cancelling the Before event, a
            ' movement lock, and AllowEditing off.
            H.Cancels.Add("ItemBeforeMovement")
            Stays()
            H.Cancels.Clear()
            X.MovementLock = "Locked"
            Stays()
            X.MovementLock = ""
            H.View.AllowEditing = False
            Stays()
            Assert.DoesNotContain("ItemAfterMovement", H.Raised())
            ' Only two of the three blocked drags got as far as raising ItemBeforeMovement.
            Assert.Equal(2, H.Raised("ItemBeforeMovement").Count)
        End Using
    End Sub

    <Fact> Public Sub ADropOntoAnotherBarIsPutBackUnlessConflictsAreAllowed()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            ' 250 pixels right and one row down would put x at 03:30 to 04:30 in row b,
            ' overlapping y's 03:00 to 04:00, so it is put back.
            Host.Drag(Host.Part(X, "MsgBar"), 250, 20)
            Assert.Equal({100, 0}, {X.Left, X.Top})
            Assert.Equal({Host.At(1), Host.At(2)}, {X.StartTime, X.EndTime})
            Assert.Equal("a", X.RowKey)
            Assert.DoesNotContain("ItemAfterMovement", H.Raised())

            ' Turning on AllowConflicts for x lets the same drop land on top of y.
            X.AllowConflicts = True
            Host.Drag(Host.Part(X, "MsgBar"), 250, 20)
            Assert.Equal({Host.At(3.5), Host.At(4.5)}, {X.StartTime, X.EndTime})
            Assert.Equal("b", X.RowKey)
        End Using
    End Sub

    <Fact> Public Sub SnapToRowSnapsDuringTheDragAndEveryDropSnaps()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            Dim Caption As Control = Host.Part(X, "MsgBar")
            ' The drag is raised step by step so the bar can be checked in the middle of it.
            Host.Mouse(Caption, "MouseDown", MouseButtons.Left, 5, 5)
            Host.Mouse(Caption, "MouseMove", MouseButtons.Left, 5, 17)
            ' Without snapping, Top follows the pointer during the drag: 17 minus 5 is 12.
            Assert.Equal(12, X.Top)
            Host.Mouse(Caption, "MouseUp", MouseButtons.Left, 5, 17)
            ' The drop snaps Top 12 to 20, the top of row b.
            Assert.Equal(20, X.Top)
            Assert.Equal("b", X.RowKey)

            H.View.SnapToRow = True
            Host.Mouse(Caption, "MouseDown", MouseButtons.Left, 5, 5)
            Host.Mouse(Caption, "MouseMove", MouseButtons.Left, 5, 17)
            ' With SnapToRow, Top 20 plus 12 is already snapped to 40 during the drag, which is
            ' row c.
            Assert.Equal(40, X.Top)
            Host.Mouse(Caption, "MouseUp", MouseButtons.Left, 5, 17)
            Assert.Equal("c", X.RowKey)
        End Using
    End Sub

    <Fact> Public Sub AllowMovementLimitsTheAxes()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            ' Horizontal only: the 40 pixels down are ignored while the time still moves.
            X.AllowMovement = TimeBar.BarMovement.Horizontal
            Host.Drag(Host.Part(X, "MsgBar"), 50, 40)
            Assert.Equal(Host.At(1.5), X.StartTime)
            Assert.Equal("a", X.RowKey)

            ' Vertical only: the time stays at 01:30 and the 40 pixels move the bar from row a to
            ' row c.
            X.AllowMovement = TimeBar.BarMovement.Vertical
            Host.Drag(Host.Part(X, "MsgBar"), 50, 40)
            Assert.Equal(Host.At(1.5), X.StartTime)
            Assert.Equal("c", X.RowKey)

            X.AllowMovement = TimeBar.BarMovement.None
            Host.Drag(Host.Part(X, "MsgBar"), 50, -40)
            Assert.Equal(Host.At(1.5), X.StartTime)
            Assert.Equal("c", X.RowKey)
            ' Only the two drags that moved the bar raised ItemBeforeMovement.
            Assert.Equal(2, H.Raised("ItemBeforeMovement").Count)
        End Using
    End Sub

End Class
