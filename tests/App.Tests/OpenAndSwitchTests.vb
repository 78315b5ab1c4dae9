Imports Teigha.DatabaseServices

''' <summary>
''' Tests for the list as first opened, and for switching layouts by selecting rows.
''' </summary>
Public Class OpenAndSwitchTests
    Inherits PaletteTest

    <Fact>
    Public Sub OpeningListsModelFirstThenTheLayoutsInTabOrder()
        Open("Sheet-2", "Detail", "Sheet-1")
        LayoutManager.Current.CurrentLayout = "Detail"
        ' Reopen builds a fresh palette after the current layout is changed, so it must open on
        ' Detail by itself.
        Reopen()

        ' Rows follow tab order, not name order.
        Assert.Equal({"Model", "Sheet-2", "Detail", "Sheet-1"}, Rows())
        Assert.True(Grid.Rows(0).Frozen)
        Assert.Equal(Drawing.Color.Black, Grid.Rows(0).DefaultCellStyle.BackColor)
        Assert.Equal("3 layouts, 0 hidden", Palette.lbStatus.Text)
        Assert.Equal("Detail", Grid.CurrentRow.Cells(0).Value)
    End Sub

    <Fact>
    Public Sub SelectingARowMakesItsLayoutCurrent()
        Open("Sheet-1", "Sheet-2", "Detail")

        SelectRow("Detail")

        Assert.Equal("Detail", LayoutManager.Current.CurrentLayout)
        ' Output captures the console, where selecting a row reports the new current layout.
        Assert.Contains("Current layout: Detail.", Output.ToString())
    End Sub
End Class
