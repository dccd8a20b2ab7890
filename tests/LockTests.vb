''' <summary>
''' Locking and unlocking a bar by right clicks: on a handle for its times, on its caption for its
''' row. Bar x is Host.OneBar's.
''' </summary>
Public Class LockTests

    ''' <summary>
    ''' With passwords off, a right click locks with the text "Locked" and asks for nothing.
    ''' </summary>
    <Fact> Public Sub RightClicksLockAndUnlockWithoutPasswords()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            H.View.AllowLockPassword = False
            Host.RightClick(Host.Part(X, "LeftHandle"))
            Assert.Equal("Locked", X.AdjustmentLock)
            ' Both handles show the one adjustment lock, so locking through the left handle checks
            ' the right one as well.
            Assert.True(CType(Host.Part(X, "RightHandle"), CheckBox).Checked)
            Host.RightClick(Host.Part(X, "RightHandle"))
            Assert.Equal("", X.AdjustmentLock)
            Assert.False(CType(Host.Part(X, "LeftHandle"), CheckBox).Checked)

            ' A right click on the caption toggles the movement lock, and the pin state follows
            ' it: Down while locked, Up once unlocked.
            Host.RightClick(Host.Part(X, "MsgBar"))
            Assert.Equal("Locked", X.MovementLock)
            Assert.Equal(TimeBar.BarPinState.Down, X.PinState)
            Host.RightClick(Host.Part(X, "MsgBar"))
            Assert.Equal("", X.MovementLock)
            Assert.Equal(TimeBar.BarPinState.Up, X.PinState)
            ' Each toggle raises its Before event and then its After event; Raised("Lock") matches
            ' any event name containing "Lock".
            Assert.Equal({"ItemBeforeAdjustmentLock", "ItemAfterAdjustmentLock", "ItemBeforeAdjustmentLock", "ItemAfterAdjustmentLock",
                          "ItemBeforeMovementLock", "ItemAfterMovementLock", "ItemBeforeMovementLock", "ItemAfterMovementLock"}, H.Raised("Lock"))
            Assert.Empty(H.Prompts.Where(Function(p) p.Contains("password")))
        End Using
    End Sub

    <Fact> Public Sub APasswordLocksAndIsAskedForAgainUntilItMatches()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            ' Passwords are left on here, so the answer typed into the prompt becomes the lock
            ' text.
            H.Answers.Enqueue("secret")
            Host.RightClick(Host.Part(X, "LeftHandle"))
            Assert.Equal("secret", X.AdjustmentLock)
            Assert.Contains("To lock this bar's times", H.Prompts.Last())

            ' A wrong password brings the prompt back with "Invalid password entered", and
            ' cancelling it leaves the lock as it was.
            H.Answers.Enqueue("wrong")
            H.Answers.Enqueue(Nothing)
            Host.RightClick(Host.Part(X, "LeftHandle"))
            Assert.Equal("secret", X.AdjustmentLock)
            Assert.Contains("Invalid password entered", H.Prompts.Last())

            ' A wrong answer and then the right one unlock at the second try, and either handle
            ' will do.
            H.Answers.Enqueue("wrong")
            H.Answers.Enqueue("secret")
            Host.RightClick(Host.Part(X, "RightHandle"))
            Assert.Equal("", X.AdjustmentLock)
            ' Only locking and unlocking count here; the failed attempt raised no After event.
            Assert.Equal(2, H.Raised("ItemAfterAdjustmentLock").Count)

            ' Cancelling the lock prompt leaves MovementLock empty (& "" also covers Nothing) and
            ' raises only the Before event.
            H.Answers.Enqueue(Nothing)
            Host.RightClick(Host.Part(X, "MsgBar"))
            Assert.Equal("", X.MovementLock & "")
            Assert.Contains("To lock this bar's row", H.Prompts.Last())
            Assert.Equal({"ItemBeforeMovementLock"}, H.Raised("MovementLock"))
        End Using
    End Sub

    <Fact> Public Sub AllowOverrideOffersTheOldPasswordOnUnlock()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            X.MovementLock = "secret"
            ' KeepDefault confirms whatever the box holds.
            H.Answers.Enqueue(Host.KeepDefault)
            Host.RightClick(Host.Part(X, "MsgBar"))
            ' Without AllowOverride the box opens empty, and confirming it empty does not unlock.
            Assert.EndsWith("[]", H.Prompts.Last())
            Assert.Equal("secret", X.MovementLock)

            H.View.AllowOverride = True
            H.Answers.Enqueue(Host.KeepDefault)
            Host.RightClick(Host.Part(X, "MsgBar"))
            ' With AllowOverride the box opens holding the current password, so confirming it
            ' unlocks.
            Assert.EndsWith("[secret]", H.Prompts.Last())
            Assert.Equal("", X.MovementLock)
            Assert.Single(H.Raised("ItemAfterMovementLock"))
        End Using
    End Sub

    <Fact> Public Sub LockingCanBeCancelledAndLimitedByAllowLocking()
        Using H As New Host
            Dim X As TimeBar = H.OneBar()
            H.View.AllowLockPassword = False
            ' Cancelling the Before event stops the lock from being set.
            H.Cancels.Add("ItemBeforeAdjustmentLock")
            Host.RightClick(Host.Part(X, "LeftHandle"))
            Assert.Equal("", X.AdjustmentLock & "")
            H.Cancels.Clear()

            ' Adjustments only: a right click on the caption changes nothing; below, Movements
            ' only makes a handle do nothing.
            X.AllowLocking = TimeBar.BarLocking.Adjustments
            Host.RightClick(Host.Part(X, "MsgBar"))
            Assert.Equal("", X.MovementLock & "")
            X.AllowLocking = TimeBar.BarLocking.Movements
            Host.RightClick(Host.Part(X, "LeftHandle"))
            Assert.Equal("", X.AdjustmentLock & "")
            ' The two restricted clicks raised no lock events, so only the cancelled attempt is
            ' listed.
            Assert.Equal({"ItemBeforeAdjustmentLock"}, H.Raised("Lock"))
        End Using
    End Sub

End Class
