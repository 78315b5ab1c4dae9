Imports Teigha.DatabaseServices
Imports Settings = My.MySettings

''' <summary>
''' Tests for edit mode, which covers renaming, adding, deleting and drag-reordering layouts, and
''' for the row-height and width settings. Each test checks the drawing's tab order (Tabs) and the
''' grid (Rows) separately, so a change must reach both.
''' </summary>
Public Class EditTests
    Inherits PaletteTest

    ''' <summary>
    ''' Needs edit mode to be on already, because EditingControl only exists while a cell is being
    ''' edited. The callers press F2 first. EndEdit commits the typed text as if the user had
    ''' pressed Enter.
    ''' </summary>
    Private Sub Rename(name As String, newName As String)
        SelectRow(name)
        Grid.BeginEdit(True)
        Grid.EditingControl.Text = newName
        Grid.EndEdit()
    End Sub

    <Fact>
    Public Sub EditLinkF2AndDoubleClickEnterEditModeEscapeLeavesIt()
        Open("Sheet-1", "Sheet-2")
        ' Raise invokes the link's protected OnClick through reflection, which is the same handler
        ' a mouse click reaches.
        Raise(Palette.cmdEdit, "OnClick", EventArgs.Empty)
        Assert.Equal("Done", Palette.cmdEdit.Text)
        Assert.True(Grid.MultiSelect)
        ' A white cell background marks edit mode, alongside the "Done" caption and multi-row
        ' selection.
        Assert.Equal(Drawing.Color.White, Grid.DefaultCellStyle.BackColor)

        Press(Keys.Escape)
        Assert.Equal("Edit", Palette.cmdEdit.Text)
        Assert.False(Grid.MultiSelect)

        Press(Keys.F2)
        Assert.Equal("Done", Palette.cmdEdit.Text)
        Raise(Palette.cmdEdit, "OnClick", EventArgs.Empty)
        Assert.Equal("Edit", Palette.cmdEdit.Text)

        ' A double-click on the grid is the third way into edit mode, after the link and F2.
        Raise(Grid, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal("Done", Palette.cmdEdit.Text)
    End Sub

    <Fact>
    Public Sub RenameAppliesTheTrimmedName()
        Open("Sheet-1", "Sheet-2")
        Press(Keys.F2)
        Rename("Sheet-2", "Cover")
        Assert.Equal({"Model", "Sheet-1", "Cover"}, Tabs())
        Assert.Equal({"Model", "Sheet-1", "Cover"}, Rows())
        ' Leading and trailing spaces are dropped, so "  Plan " is stored as "Plan".
        Rename("Cover", "  Plan ")
        Assert.Equal({"Model", "Sheet-1", "Plan"}, Tabs())
    End Sub

    <Fact>
    Public Sub RenameToAnEmptyOrInvalidNameShowsTheErrorAndRestoresTheCell()
        Open("Sheet-1", "Sheet-2")
        Press(Keys.F2)
        ' " " trims to an empty name, so the message quotes "". Answering collects each dialog's
        ' text and closes it with OK.
        Assert.Equal({"The layout name """" is not valid."}, Answering(Sub() Rename("Sheet-2", " ")))
        Assert.Equal({"The layout name ""A<B"" is not valid."}, Answering(Sub() Rename("Sheet-2", "A<B")))
        ' After the refusal, the grid cell shows the old name again rather than the rejected text.
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Rows())
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Tabs())
    End Sub

    <Fact>
    Public Sub RenameToANameInUseSaysItAlreadyExists()
        Open("Sheet-1", "Sheet-2")
        Press(Keys.F2)
        ' The name check ignores case, so "sheet-1" collides with "Sheet-1". The message repeats
        ' the name as it was typed.
        Assert.Equal({"The layout name ""sheet-1"" already exists."}, Answering(Sub() Rename("Sheet-2", "sheet-1")))
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Tabs())
    End Sub

    <Fact>
    Public Sub AddPlacesANumberedCopyAfterItsSiblings()
        Open("Sheet-1", "Sheet-2", "Sheet-3", "Detail")
        Palette.cmdAdd.PerformClick()
        ' The new layout takes the next free number in the Sheet-n series and sits right after
        ' Sheet-3. Detail is pushed one place to the right.
        Assert.Equal({"Model", "Sheet-1", "Sheet-2", "Sheet-3", "Sheet-4", "Detail"}, Tabs())
        Assert.Equal(Tabs(), Rows())
        Assert.Equal("Sheet-4", LayoutManager.Current.CurrentLayout)
        ' Detail is sixth in tab order, counting Model, so its TabOrder becomes 5.
        Assert.Equal(5, Layout("Detail").TabOrder)

        Press(Keys.F2)
        ' Insert adds a layout in edit mode. Sheet-4 is now current, so the copy is numbered 5 and
        ' placed after it.
        Press(Keys.Insert)
        Assert.Equal({"Model", "Sheet-1", "Sheet-2", "Sheet-3", "Sheet-4", "Sheet-5", "Detail"}, Tabs())
        Assert.Equal(Tabs(), Rows())
    End Sub

    <Fact>
    Public Sub AddWithModelCurrentCreatesANewLayout()
        Open("Sheet-1")
        ' With Model current there is no paper layout to copy, so the new one starts a Layout-n
        ' series instead.
        LayoutManager.Current.CurrentLayout = "Model"
        Palette.cmdAdd.PerformClick()
        Assert.Equal({"Model", "Sheet-1", "Layout-1"}, Tabs())
        Assert.Equal(Tabs(), Rows())
        Assert.Equal("Layout-1", LayoutManager.Current.CurrentLayout)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedLayouts()
        Open("Sheet-1", "Sheet-2", "Sheet-3", "Sheet-4")
        Press(Keys.F2)
        SelectRow("Sheet-2")
        ' Row 3 is Sheet-3, because Model is row 0. MultiSelect is on in edit mode, so this adds
        ' to Sheet-2 rather than replacing it.
        Grid.Rows(3).Selected = True
        Palette.cmdDelete.PerformClick()
        Assert.Equal({"Model", "Sheet-1", "Sheet-4"}, Tabs())
        Assert.Equal(Tabs(), Rows())
    End Sub

    <Fact>
    Public Sub DeletingTheLastPaperLayoutIsRefused()
        Open("Sheet-1", "Sheet-2")
        Press(Keys.F2)
        SelectRow("Sheet-1")
        ' Both paper layouts are selected, but only one can go. Tabs then keeps Model plus one
        ' survivor, and the single message names that survivor.
        Grid.Rows(2).Selected = True
        Dim shown = Answering(Sub() Palette.cmdDelete.PerformClick())
        Assert.Equal(2, Tabs().Length)
        Assert.Contains(Tabs()(1), shown.Single())
        Assert.Equal(Tabs(), Rows())
    End Sub

    ''' <summary>
    ''' Shared because the Harmony prefix is a shared method with no test instance. DragByHandle
    ''' sets it in screen coordinates before the drag starts.
    ''' </summary>
    Private Shared dropAt As Drawing.Point

    ''' <summary>
    ''' The shared constructor runs once, before the first test in this class. It patches
    ''' Control.DoDragDrop for every control in the process, with Dropping as a Harmony prefix.
    ''' </summary>
    Shared Sub New()
        Call New HarmonyLib.Harmony("tests.drop").Patch(HarmonyLib.AccessTools.Method(GetType(Control), "DoDragDrop"),
                                                        New HarmonyLib.HarmonyMethod(GetType(EditTests), NameOf(Dropping)))
    End Sub

    ''' <summary>
    ''' Stands for the windowing system's drag loop, which needs a real pointer: DoDragDrop delivers
    ''' the drop at dropAt and returns.
    ''' </summary>
    Public Shared Function Dropping(__instance As Control) As Boolean
        Raise(__instance, "OnDragDrop", New DragEventArgs(Nothing, 0, dropAt.X, dropAt.Y, DragDropEffects.Move, DragDropEffects.Move))
        ' A Harmony prefix that returns False skips the original DoDragDrop, so its drag loop
        ' never runs.
        Return False
    End Function

    ''' <summary>Hovers over the row's handle, presses and moves: the drag drops at this client point.</summary>
    Private Sub DragByHandle(row As Integer, drop As Drawing.Point)
        ' The handle is taken from the row's display rectangle. The mouse events sit at x = 20,
        ' two and three pixels above the row's bottom edge.
        Dim handle = Grid.GetRowDisplayRectangle(row, False)
        dropAt = Grid.PointToScreen(drop)
        Raise(Grid, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 20, handle.Bottom - 3, 0))
        Raise(Grid, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, handle.Bottom - 3, 0))
        ' Moving with the left button held, one pixel after the press, is what makes the palette
        ' start the drag. This ends in the patched DoDragDrop.
        Raise(Grid, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 20, handle.Bottom - 2, 0))
    End Sub

    <Fact>
    Public Sub DraggingRowsByTheHandleReordersTheDrawing()
        Open("Sheet-1", "Sheet-2", "Sheet-3", "Sheet-4")
        Press(Keys.F2)
        SelectRow("Sheet-1")
        Grid.Rows(2).Selected = True
        ' Rows 1 and 2 (Sheet-1, Sheet-2) are dragged down onto Sheet-4's row. They land after it
        ' and keep their relative order.
        DragByHandle(2, New Drawing.Point(20, Grid.GetRowDisplayRectangle(4, False).Top + 5))
        Assert.Equal({"Model", "Sheet-3", "Sheet-4", "Sheet-1", "Sheet-2"}, Rows())
        ' Equal Tabs shows the drop also rewrote the drawing's tab order, not just the grid.
        Assert.Equal(Rows(), Tabs())

        ' Dropped beside the rows, above where the drag began: right after Model.
        Grid.ClearSelection()
        SelectRow("Sheet-4")
        ' Sheet-4 now sits in row 2, so row 2's handle drags it. The drop point is 4 pixels inside
        ' the grid's right edge, over row 1 (Sheet-3).
        DragByHandle(2, New Drawing.Point(Grid.Width - 4, Grid.GetRowDisplayRectangle(1, False).Top + 5))
        Assert.Equal({"Model", "Sheet-4", "Sheet-3", "Sheet-1", "Sheet-2"}, Rows())
        Assert.Equal(Rows(), Tabs())
    End Sub

    <Fact>
    Public Sub RowHeightAndWidthAreAppliedSavedAndUsedNextTime()
        Open("Sheet-1", "Sheet-2")
        ' Resizing one row resizes all of them. Each row's height is 12 plus its divider height.
        Grid.Rows(0).Height = 12
        Assert.All(Grid.Rows.Cast(Of DataGridViewRow), Sub(r) Assert.Equal(12 + r.DividerHeight, r.Height))
        ' A 12-pixel row gives a 7.2-point font, compared to two decimal places.
        Assert.Equal(7.2F, Grid.DefaultCellStyle.Font.Size, 2)
        Commands.ps.Size = New Drawing.Size(260, 450)
        Assert.Equal(12, Settings.Default.RowHeight)
        Assert.Equal(260, Settings.Default.FormWidth)

        ' The constructor resets settings only when a test starts, so the values saved above
        ' survive Reopen and size the new palette.
        Reopen()
        Assert.Equal(12, Grid.Rows(0).Height)
        Assert.Equal(260, Commands.ps.Size.Width)
    End Sub

    <Fact>
    Public Sub ActivateStaysWhenTheLicenceRefuses()
        Open("Sheet-1")
        ' The licence refuses in this environment, so the button stays visible after the click.
        Assert.True(Palette.cmdActivate.Visible)
        Palette.cmdActivate.PerformClick()
        Assert.True(Palette.cmdActivate.Visible)
    End Sub
End Class
