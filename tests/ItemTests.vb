''' <summary>
''' Checks item management on a fresh Host for each test: AddItem with a caption, with a ready
''' TimeBar and with any control, its refusals and their ErrorMsg texts, removal and clearing, and
''' lookups by key and by control. Positions follow the view's default scale, where one hour after 1
''' Jan 2001 00:00 is 100 pixels and each row is 20 pixels high, so the second row has a Top of 20.
''' </summary>
Public Class ItemTests

    <Fact> Public Sub AddItemPlacesBarsAndControlsByTimeAndRow()
        Using H As New Host
            Dim V As TimeView = H.View
            V.AddRow("a", "A")
            V.AddRow("b", "B")
            Assert.True(V.AddItem("b", "made", Host.At(2.5), Host.At(4), "Made", "tip"))
            Dim Made As TimeBar = H.Bar("made")
            ' 2.5 hours gives Left 250, a length of 1.5 hours gives Width 150, and the second row
            ' gives Top 20.
            Assert.Equal({250, 150, 20}, {Made.Left, Made.Width, Made.Top})
            Assert.Equal("Made", Made.Text)

            ' A prebuilt TimeBar carries its own keys and times, and AddItem places it from them.
            Dim Own As New TimeBar With {.RowKey = "a", .ItemKey = "own", .StartTime = Host.At(1), .EndTime = Host.At(1.5)}
            Assert.True(V.AddItem(Own))
            ' Starting at one hour gives 100, half an hour long gives 50, and the first row gives
            ' 0.
            Assert.Equal({100, 50, 0}, {Own.Left, Own.Width, Own.Top})

            Dim Other As New Button
            Assert.True(V.AddItem("b", "other", Host.At(5), Host.At(7), Other))
            ' A plain control is placed like a bar: 5 hours gives 500 and 2 hours long gives 200.
            Assert.Equal({500, 200, 20}, {Other.Left, Other.Width, Other.Top})
            Assert.Same(Other, V.ItemControl("other"))
        End Using
    End Sub

    <Fact> Public Sub AddItemRefusesMissingAndUnknownKeys()
        Using H As New Host
            Dim V As TimeView = H.View
            V.AddRow("a", "A")
            V.AddItem("a", "taken", Host.At(1), Host.At(2))
            ' Each refusal is checked through both the caption and the control overloads: both
            ' return False and set the same ErrorMsg.
            Dim Refused = Sub(RowKey As String, ItemKey As String, Message As String)
                              Assert.False(V.AddItem(RowKey, ItemKey, Host.At(3), Host.At(4)))
                              Assert.Equal(Message, V.ErrorMsg)
                              Assert.False(V.AddItem(RowKey, ItemKey, Host.At(3), Host.At(4), New Label()))
                              Assert.Equal(Message, V.ErrorMsg)
                          End Sub
            Refused("a", "", "AddItem: No ItemKey or Name values specified.")
            Refused("a", "taken", "AddItem: Duplicate ItemKey value specified.")
            Refused("", "new", "AddItem: No RowKey specified.")
            Refused("z", "new", "AddItem: Specified RowKey does not exist.")
            ' After eight refusals only the bar "taken" exists.
            Assert.Single(V.ItemControls)
        End Using
    End Sub

    <Fact> Public Sub RemoveItemAndClearItemsLeaveTheRows()
        Using H As New Host
            Dim V As TimeView = H.View
            V.AddRow("a", "A")
            V.AddItem("a", "x", Host.At(1), Host.At(2))
            V.AddItem("a", "y", Host.At(3), Host.At(4))
            V.AddItem("a", "z", Host.At(5), Host.At(6), New Button())
            Assert.True(V.RemoveItem("x"))
            ' RemoveItem also takes the item's control itself, here a Button.
            Assert.True(V.RemoveItem(V.ItemControl("z")))
            ' An unknown key returns False.
            Assert.False(V.RemoveItem("unknown"))
            Assert.Equal({False, True, False}, {V.ItemKeyExists("x"), V.ItemKeyExists("y"), V.ItemKeyExists("z")})
            Assert.Single(V.ItemControls)

            V.ClearItems()
            Assert.False(V.ItemKeyExists("y"))
            Assert.Empty(V.ItemControls)
            ' ClearItems leaves the rows in place.
            Assert.True(V.RowKeyExists("a"))
        End Using
    End Sub

    <Fact> Public Sub ItemLookupsAnswerByKeyAndControl()
        Using H As New Host
            Dim V As TimeView = H.View
            V.AddRow("a", "A")
            V.AddRow("b", "B")
            Dim Ctrl As New Button
            V.AddItem("b", "x", Host.At(1), Host.At(2), Ctrl)
            Assert.True(V.ItemKeyExists("x"))
            Assert.Same(Ctrl, V.ItemControl("x"))
            Assert.Null(V.ItemControl("y"))
            ' Row numbers count from 1; an unknown key gives row 0, and an empty key gives an
            ' empty row key.
            Assert.Equal({2, 2, 0}, {V.ItemRowNo(Ctrl), V.ItemRowNo("x"), V.ItemRowNo("y")})
            Assert.Equal({"b", "b", ""}, {V.ItemRowKey(Ctrl), V.ItemRowKey("x"), V.ItemRowKey("")})
        End Using
    End Sub

End Class
