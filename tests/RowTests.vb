Public Class RowTests

    <Fact> Public Sub AddRowAppendsAndInsertsRows()
        Using H As New Host
            Dim V As TimeView = H.View
            V.AddRow("a", "A")
            V.AddRow("c", New Button(), "tip")
            V.AddItem("c", "job", #1/1/2001 1:00:00 AM#, #1/1/2001 2:00:00 AM#)
            V.AddRow("b", "B", "", 2)
            Assert.Equal(3, V.RowCount)
            Assert.Equal(2, V.RowNo("b"))
            Assert.Equal(3, V.RowNo("c"))
            Assert.Equal(3, V.ItemRowNo("job"))
            Assert.Equal("c", V.ItemRowKey("job"))
            Assert.IsType(Of Button)(V.RowControl("c"))
        End Using
    End Sub

End Class
