''' <summary>
''' Stretching a bar by its handles. Bar x runs from 01:00 to 03:00 in row a; an hour is 100 pixels.
''' </summary>
Public Class StretchTests

    Private Shared Function Setup(ByVal H As Host) As TimeBar
        H.View.AddRow("a", "A")
        H.View.AddItem("a", "x", Host.At(1), Host.At(3))
        Return H.Bar("x")
    End Function

    <Fact> Public Sub HandlesStretchTheStartAndTheEnd()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            Host.Drag(Host.Part(X, "LeftHandle"), -50, 0)
            Assert.Equal({Host.At(0.5), Host.At(3)}, {X.StartTime, X.EndTime})
            Assert.Equal({50, 250}, {X.Left, X.Width})
            Host.Drag(Host.Part(X, "RightHandle"), 50, 0)
            Assert.Equal({Host.At(0.5), Host.At(3.5)}, {X.StartTime, X.EndTime})
            Assert.Equal({"ItemBeforeAdjustment", "ItemAfterAdjustment", "ItemBeforeAdjustment", "ItemAfterAdjustment"}, H.Raised("Adjustment"))
        End Using
    End Sub

    <Fact> Public Sub StartTimeMaxAndEndTimeMinHoldTheHandles()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            Assert.True(X.AllowAdjustmentBounds)
            Host.Drag(Host.Part(X, "LeftHandle"), 50, 0)
            Host.Drag(Host.Part(X, "RightHandle"), -50, 0)
            Assert.Equal({Host.At(1), Host.At(3)}, {X.StartTime, X.EndTime})

            X.AllowAdjustmentBounds = False
            Assert.False(X.AllowAdjustmentBounds)
            X.StartTimeMax = Host.At(1.25)
            Host.Drag(Host.Part(X, "LeftHandle"), 50, 0)
            Host.Drag(Host.Part(X, "RightHandle"), -100, 0)
            Assert.Equal({Host.At(1.25), Host.At(2)}, {X.StartTime, X.EndTime})

            X.AllowAdjustmentBounds = True
            Assert.True(X.AllowAdjustmentBounds)
            Assert.Equal({Host.At(1.25), Host.At(2)}, {X.StartTimeMax, X.EndTimeMin})
        End Using
    End Sub

    <Fact> Public Sub AHandleStaysWhenItsStretchIsCancelledLockedOrNotAllowed()
        Using H As New Host
            Dim X As TimeBar = Setup(H)
            Dim Stays = Sub()
                            Host.Drag(Host.Part(X, "RightHandle"), 50, 0)
                            Assert.Equal(Host.At(3), X.EndTime)
                            Assert.Equal(200, X.Width)
                        End Sub
            H.Cancels.Add("ItemBeforeAdjustment")
            Stays()
            H.Cancels.Clear()
            X.AdjustmentLock = "Locked"
            Stays()
            X.AdjustmentLock = ""
            X.AllowAdjustment = TimeBar.BarAdjustment.StartTime
            Stays()
            Assert.DoesNotContain("ItemAfterAdjustment", H.Raised())
            Assert.Equal(2, H.Raised("ItemBeforeAdjustment").Count)
        End Using
    End Sub

End Class
