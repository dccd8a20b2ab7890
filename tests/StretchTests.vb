''' <summary>
''' Stretching a bar by its handles. Bar x is Host.OneBar's, from 01:00 to 03:00; an hour is 100 pixels.
''' </summary>
Public Class StretchTests

    <Fact> Public Sub HandlesStretchTheStartAndTheEnd()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            ' Fifty pixels is half an hour, so the start moves to 00:30 and the bar widens to 250
            ' while its end stays.
            Host.Drag(Host.Part(X, "LeftHandle"), -50, 0)
            Assert.Equal({Host.At(0.5), Host.At(3)}, {X.StartTime, X.EndTime})
            Assert.Equal({50, 250}, {X.Left, X.Width})
            Host.Drag(Host.Part(X, "RightHandle"), 50, 0)
            Assert.Equal({Host.At(0.5), Host.At(3.5)}, {X.StartTime, X.EndTime})
            ' Each drag raises one before event and one after event, in that order.
            Assert.Equal({"ItemBeforeAdjustment", "ItemAfterAdjustment", "ItemBeforeAdjustment", "ItemAfterAdjustment"}, H.Raised("Adjustment"))
        End Using
    End Sub

    <Fact> Public Sub StartTimeMaxAndEndTimeMinHoldTheHandles()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            Assert.True(X.AllowAdjustmentBounds)
            ' With bounds on, these inward drags change nothing, leaving 01:00 to 03:00.
            Host.Drag(Host.Part(X, "LeftHandle"), 50, 0)
            Host.Drag(Host.Part(X, "RightHandle"), -50, 0)
            Assert.Equal({Host.At(1), Host.At(3)}, {X.StartTime, X.EndTime})

            X.AllowAdjustmentBounds = False
            Assert.False(X.AllowAdjustmentBounds)
            X.StartTimeMax = Host.At(1.25)
            ' The drag would reach 01:30, but StartTimeMax holds it at 01:15. The right handle
            ' moves a full hour to 02:00.
            Host.Drag(Host.Part(X, "LeftHandle"), 50, 0)
            Host.Drag(Host.Part(X, "RightHandle"), -100, 0)
            Assert.Equal({Host.At(1.25), Host.At(2)}, {X.StartTime, X.EndTime})

            X.AllowAdjustmentBounds = True
            Assert.True(X.AllowAdjustmentBounds)
            ' Turning bounds back on leaves EndTimeMin at the bar's current end, 02:00.
            Assert.Equal({Host.At(1.25), Host.At(2)}, {X.StartTimeMax, X.EndTimeMin})
        End Using
    End Sub

    <Fact> Public Sub AHandleStaysWhenItsStretchIsCancelledLockedOrNotAllowed()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            Dim Stays = Sub()
                            Host.Drag(Host.Part(X, "RightHandle"), 50, 0)
                            Assert.Equal(Host.At(3), X.EndTime)
                            Assert.Equal(200, X.Width)
                        End Sub
            ' Cancelling in the before event must stop the stretch.
            H.Cancels.Add("ItemBeforeAdjustment")
            Stays()
            H.Cancels.Clear()
            X.AdjustmentLock = "Locked"
            Stays()
            X.AdjustmentLock = ""
            X.AllowAdjustment = TimeBar.BarAdjustment.StartTime
            Stays()
            Assert.DoesNotContain("ItemAfterAdjustment", H.Raised())
            ' No stretch completes. Two before events from three drags means either the lock or
            ' the StartTime-only setting refuses before the event is raised.
            Assert.Equal(2, H.Raised("ItemBeforeAdjustment").Count)
        End Using
    End Sub

End Class
