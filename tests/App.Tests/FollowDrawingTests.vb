Imports Teigha.DatabaseServices
Imports HostApp = Bricscad.ApplicationServices.Application

''' <summary>
''' Checks that changes made in the host (through LayoutManager, transactions and the document
''' manager) reach the grid without any action on the palette.
''' </summary>
Public Class FollowDrawingTests
    Inherits PaletteTest

    <Fact>
    Public Sub HostChangesShowInThePalette()
        Open("Sheet-1", "Sheet-2", "Detail")
        Dim manager = LayoutManager.Current

        manager.CurrentLayout = "Sheet-2"
        ' Making a layout current in the host moves the grid's current row to it.
        Assert.Equal("Sheet-2", Grid.CurrentRow.Cells(0).Value)

        manager.CreateLayout("Annex")
        manager.RenameLayout("Sheet-1", "Cover")
        manager.DeleteLayout("Detail")
        Assert.Equal({"Model", "Cover", "Sheet-2", "Annex"}, Rows())

        ' Tab orders written straight onto the Layout objects re-sort the grid once the
        ' transaction commits: Annex (1), then Sheet-2, then Cover (5).
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            CType(tr.GetObject(manager.GetLayoutId("Annex"), OpenMode.ForWrite), Layout).TabOrder = 1
            CType(tr.GetObject(manager.GetLayoutId("Cover"), OpenMode.ForWrite), Layout).TabOrder = 5
            tr.Commit()
        End Using
        Assert.Equal({"Model", "Annex", "Sheet-2", "Cover"}, Rows())
        ' The count leaves out Model, so three paper layouts are reported.
        Assert.Equal("3 layouts, 0 hidden", Palette.lbStatus.Text)
    End Sub

    <Fact>
    Public Sub HiddenPaletteIsFrozenAndRebuiltWhenShown()
        Open("Sheet-1", "Sheet-2")
        ' While hidden, the palette ignores host changes. Showing it again rebuilds the list from
        ' the drawing.
        Commands.ps.Visible = False
        LayoutManager.Current.CreateLayout("Annex")
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Rows())

        Commands.ps.Visible = True
        Assert.Equal({"Model", "Sheet-1", "Sheet-2", "Annex"}, Rows())
    End Sub

    <Fact>
    Public Sub PaletteFollowsTheActiveDrawingAndClosesWithTheLast()
        Open("Sheet-1", "Sheet-2")
        ' The added drawing becomes active, and the palette switches to its layouts.
        Dim second = HostApp.DocumentManager.Add("Plan", "Section")
        Assert.Equal({"Model", "Plan", "Section"}, Rows())

        HostApp.DocumentManager.MdiActiveDocument = Doc
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Rows())

        second.CloseAndDiscard()
        Assert.True(Commands.ps.Visible)
        Doc.CloseAndDiscard()
        ' Closing the last open drawing hides the palette. Closing any earlier one does not.
        Assert.False(Commands.ps.Visible)
    End Sub
End Class
