''' <summary>
''' Checks how the TimeView's time scale follows its settings, using a Host fixture that owns the
''' view and records prompts and raised events. Each test builds a fresh Host in a Using block, so
''' settings never carry from one test into the next. Scroll widths are read from the ItemViewPort
''' panel's AutoScrollMinSize. At the Hour interval the expected numbers equal hours in range ×
''' ticks per interval × tick width. The last test compares screen captures of the TimeBar control
''' to see a caption replaced.
''' </summary>
Public Class ScaleTests

    <Fact> Public Sub IntervalSetsTheDateIntervalAndTheThreeTimeFormats()
        Dim Expected = {
            (TimeView.TimeInterval.Second, DateInterval.Second, "mm:ss", "ss", "MM/dd/yyyy hh:mm:ss"),
            (TimeView.TimeInterval.Minute, DateInterval.Minute, "hh:mm", "mm", "MM/dd/yyyy hh:mm"),
            (TimeView.TimeInterval.Hour, DateInterval.Hour, "MM/dd", "hh", "MM/dd/yyyy hh:mm"),
            (TimeView.TimeInterval.Day, DateInterval.Day, "MM/dd", "dd", "MM/dd/yyyy hh:mm"),
            (TimeView.TimeInterval.Week, DateInterval.WeekOfYear, "MM/dd", "MM/dd", "MM/dd/yy hh:mm"),
            (TimeView.TimeInterval.Month, DateInterval.Month, "MM/dd", "MMM", "MM/dd/yyyy hh:mm"),
            (TimeView.TimeInterval.Quarter, DateInterval.Quarter, "MM/dd", "MMM", "MM/dd/yyyy hh:mm"),
            (TimeView.TimeInterval.Year, DateInterval.Year, "MM/yy", "yyyy", "MM/dd/yyyy hh:mm")}
        Using H As New Host
            For Each E In Expected
                H.View.Interval = E.Item1
                ' Comparing one tuple checks that a single Interval setting updates the date
                ' interval and all three formats together.
                Assert.Equal((E.Item2, E.Item3, E.Item4, E.Item5), (H.View.DateInterval, H.View.TimeFormat, H.View.IntervalTimeFormat, H.View.ToolTipTimeFormat))
            Next
            H.View.Interval = TimeView.TimeInterval.Day
            ' At Day, the one-day default range is a single interval: 1 × 4 default ticks × 25
            ' pixels = 100.
            Assert.Equal(100, CType(H.View.Controls("ItemViewPort"), Panel).AutoScrollMinSize.Width)
        End Using
    End Sub

    <Fact> Public Sub StartAndEndTimeSetTheScrollWidth()
        Using H As New Host
            Dim V As TimeView = H.View
            Dim Port As Panel = CType(V.Controls("ItemViewPort"), Panel)
            ' The default range is the day from midnight of 1/1/2001 at Hour: 24 × 4 × 25 = 2400,
            ' and extending the end to 1/3 doubles it.
            Assert.Equal(2400, Port.AutoScrollMinSize.Width)
            V.EndTime = #1/3/2001#
            Assert.Equal(4800, Port.AutoScrollMinSize.Width)
            V.StartTime = #1/2/2001 12:00:00 PM#
            ' Moving the start to noon on 1/2 leaves 12 hours: 12 × 4 × 25 = 1200. The start label
            ' uses the Hour TimeFormat MM/dd.
            Assert.Equal(1200, Port.AutoScrollMinSize.Width)
            Assert.Equal("01/02", V.Controls("RowViewPort").Controls("lblStart").Text)
            V.IntervalTicks = 2
            ' Halving the ticks per interval halves the width: 12 × 2 × 25 = 600.
            Assert.Equal(600, Port.AutoScrollMinSize.Width)
        End Using
    End Sub

    <Fact> Public Sub TooSmallTickWidthsAndTickCountsAreRefusedWithAMessage()
        Using H As New Host
            Dim V As TimeView = H.View
            V.IntervalTickWidth = 4
            Assert.Equal(25, V.IntervalTickWidth)
            ' A refused width keeps the default 25 and is reported through a prompt that the Host
            ' records.
            Assert.Contains("may not be less than 5", H.Prompts.Last())
            V.IntervalTicks = 0
            Assert.Equal(4, V.IntervalTicks)
            Assert.Contains("may not be less than one", H.Prompts.Last())

            V.IntervalTickWidth = 5
            ' At 5 pixels per tick an hour is 20 pixels, so the bar from two hours in to three
            ' starts at 40 and is 20 wide.
            Assert.Equal(5 * 4 * 24, CType(V.Controls("ItemViewPort"), Panel).AutoScrollMinSize.Width)
            V.AddRow("a", "A")
            V.AddItem("a", "x", Host.At(2), Host.At(3))
            Assert.Equal({40, 20}, {H.Bar("x").Left, H.Bar("x").Width})
        End Using
    End Sub

    <Fact> Public Sub DisplayIntervalTimeCanReplaceACaption()
        Using H As New Host
            Dim V As TimeView = H.View
            Dim Scale As Control = V.Controls("TimeBar")
            ' The capture copies from the screen, so the view must be shown; Refresh and DoEvents
            ' let the repaint finish first.
            Dim Shot = Function() As Bitmap
                           Scale.Refresh()
                           Application.DoEvents()
                           Dim Image As New Bitmap(Scale.Width, Scale.Height)
                           Graphics.FromImage(Image).CopyFromScreen(Scale.PointToScreen(Point.Empty), Point.Empty, Image.Size)
                           Return Image
                       End Function
            Dim Blank As String = Nothing
            ' While Blank is Nothing the handler leaves captions as drawn; setting it to an empty
            ' string blanks every interval caption.
            AddHandler V.DisplayIntervalTime, Sub(IntervalTime As Date, ByRef Caption As String)
                                                   If Blank IsNot Nothing Then Caption = Blank
                                               End Sub
            Dim Drawn As Bitmap = Shot()
            ' The Host records each raised event with its arguments. The 01:00 interval is offered
            ' the Hour IntervalTimeFormat hh, which gives 01.
            Assert.Equal("01", H.Heard.First(Function(e) e.Key = "DisplayIntervalTime" AndAlso CDate(e.Value(0)) = Host.At(1)).Value(1))
            Blank = ""
            Dim Replaced As Bitmap = Shot()
            Dim Differ As Integer = 0
            For X As Integer = 0 To Drawn.Width - 1
                For Y As Integer = 0 To Drawn.Height - 1
                    If Drawn.GetPixel(X, Y) <> Replaced.GetPixel(X, Y) Then Differ += 1
                Next
            Next
            ' More than 20 differing pixels shows the blanked captions reached the drawing, not
            ' only the event.
            Assert.True(Differ > 20, Differ & " pixels differ")
        End Using
    End Sub

End Class
