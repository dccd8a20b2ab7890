''' <summary>
''' Checks row management on a fresh Host for each test: adding rows with text or any control,
''' inserting at a 1-based position, refusing duplicate keys, removing rows by key, control or
''' number together with their items, and lookups. An item's row number follows its row whenever
''' rows above it are inserted or removed.
''' </summary>
Public Class RowTests

    <Fact> Public Sub AddRowAppendsInsertsAndRefusesADuplicateKey()
        Using H As New Host
            Dim V As TimeView = H.View
            Assert.True(V.AddRow("a", "A"))
            ' A control can serve as a row's header in place of text.
            Assert.True(V.AddRow("c", New Button(), "tip"))
            V.AddItem("c", "job", Host.At(1), Host.At(2))
            ' Inserting at position 2 pushes c, and its item job, down to row 3.
            Assert.True(V.AddRow("b", "B", "", 2))
            Assert.Equal(3, V.RowCount)
            Assert.Equal({1, 2, 3}, {V.RowNo("a"), V.RowNo("b"), V.RowNo("c")})
            Assert.Equal(3, V.ItemRowNo("job"))
            Assert.Equal("B", V.RowControl("b").Text)

            ' A duplicate key is refused and the existing row keeps its text.
            Assert.False(V.AddRow("b", "Again"))
            Assert.Equal("AddRow: Duplicate row key value specified.", V.ErrorMsg)
            Assert.Equal("B", V.RowControl("b").Text)
            Assert.Equal(3, V.RowCount)

            ' A taller row height does not change row numbers, and with three 200-pixel rows a
            ' vertical scroll to 1000 now gives a Y above 0.
            V.RowHeight = 200
            Assert.Equal({2, 3, 3}, {V.RowNo("b"), V.RowNo("c"), V.ItemRowNo("job")})
            V.ItemScrollPosition = New Point(0, 1000)
            Assert.True(V.ItemScrollPosition.Y > 0)
        End Using
    End Sub

    <Fact> Public Sub RemoveRowTakesItsItemsAndMovesLowerRowsUp()
        Using H As New Host
            Dim V As TimeView = H.View
            For Each K As String In {"a", "b", "c", "d"}
                V.AddRow(K, K.ToUpper())
                V.AddItem(K, "item " & K, Host.At(1), Host.At(2))
            Next
            Assert.True(V.RemoveRow("b"))
            Assert.False(V.RowKeyExists("b"))
            Assert.False(V.ItemKeyExists("item b"))
            Assert.Equal({2, 2}, {V.RowNo("c"), V.ItemRowNo("item c")})

            Assert.True(V.RemoveRow(V.RowControl("a")))
            Assert.Equal({1, 1}, {V.RowNo("c"), V.ItemRowNo("item c")})
            ' After b and a are gone the rows are c and d, so number 2 is d.
            V.RemoveRow(2)
            Assert.False(V.RowKeyExists("d"))
            Assert.False(V.ItemKeyExists("item d"))
            Assert.Equal(1, V.RowCount)
            ' An unknown key still returns True and removes nothing.
            Assert.True(V.RemoveRow("missing"))
            Assert.Equal(1, V.RowCount)

            ' Clearing the rows also removes every item.
            V.ClearRows()
            Assert.Equal(0, V.RowCount)
            Assert.False(V.RowKeyExists("c"))
            Assert.False(V.ItemKeyExists("item c"))
            Assert.Empty(V.ItemControls)
        End Using
    End Sub

    <Fact> Public Sub RowLookupsAnswerByKeyControlNumberAndCoordinate()
        Using H As New Host
            Dim V As TimeView = H.View
            Dim Ctrl As New Button
            V.AddRow("a", "A")
            V.AddRow("b", Ctrl)
            ' Inserting at 4 with only two rows leaves row 3 empty: it has no control and an empty
            ' key.
            V.AddRow("e", "E", "", 4)
            Assert.Equal(4, V.RowCount)
            Assert.True(V.RowKeyExists("b"))
            Assert.False(V.RowKeyExists("x"))
            Assert.Same(Ctrl, V.RowControl("b"))
            Assert.Same(Ctrl, V.RowControl(2))
            Assert.Null(V.RowControl("x"))
            Assert.Null(V.RowControl(3))
            ' At 20 pixels a row, y 39 is the last pixel of row 2, and both y -1 and an unknown
            ' key give 0.
            Assert.Equal({2, 2, 4, 0, 0}, {V.RowNo(Ctrl), V.RowNo(39), V.RowNo("e"), V.RowNo(-1), V.RowNo("x")})
            Assert.Equal({"b", "e", "", ""}, {V.RowKey(Ctrl), V.RowKey(4), V.RowKey(3), V.RowKey(New Button())})
        End Using
    End Sub

End Class
