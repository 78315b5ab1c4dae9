Imports Teigha.DatabaseServices
Imports Settings = My.MySettings

''' <summary>
''' Tests for the grid's context menu: name filters saved in settings, the viewport filter, sorting,
''' refresh, saving tab order, and help.
''' </summary>
Public Class MenuTests
    Inherits PaletteTest

    <Fact>
    Public Sub NameFilterIsAppliedSavedListedPickedAgainAndRemoved()
        Open("Sheet-1", "Plan", "Detail", "Section")

        ' The second argument is typed into the InputBox. The patterns ignore case, so SHEET*
        ' matches Sheet-1 and D* matches Detail. Model stays listed, while Plan and Section are
        ' hidden.
        Dim asked = Answering(Sub() ClickMenu("New filter..."), "SHEET*, D*")
        Assert.Contains("Comma-separated name patterns", asked.Single())
        Assert.Equal({"Model", "Sheet-1", "Detail"}, Rows())
        Assert.Equal("2 layouts, 2 hidden", Palette.lbStatus.Text)
        Assert.Equal("SHEET*, D*", Settings.Default.NameFilters)
        ' A saved filter becomes a menu item of its own, so it can be picked again.
        Assert.Contains("SHEET*, D*", MenuItems())

        ' "All" shows every layout but keeps the saved filter in the menu.
        ClickMenu("All")
        Assert.Equal({"Model", "Sheet-1", "Plan", "Detail", "Section"}, Rows())
        ClickMenu("SHEET*, D*")
        Assert.Equal({"Model", "Sheet-1", "Detail"}, Rows())

        ' The menu is shown first so that Select can highlight an item. Delete then acts on the
        ' highlighted item.
        Palette.mnuFilter.Show(Grid, 10, 10)
        Palette.mnuFilter.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "SHEET*, D*").Select()
        Raise(Palette.mnuFilter, "OnKeyDown", New KeyEventArgs(Keys.Delete))
        Palette.mnuFilter.Close()
        Assert.DoesNotContain("SHEET*, D*", MenuItems())
        ' Removing the only saved filter leaves the setting empty.
        Assert.Equal("", Settings.Default.NameFilters)
    End Sub

    <Fact>
    Public Sub EmptyFilterInputOrDeleteOnACommandChangesNothing()
        Open("Sheet-1", "Plan")
        ' Empty input adds no filter and changes neither the list nor the settings.
        Answering(Sub() ClickMenu("New filter..."), "")
        Assert.Equal({"Model", "Sheet-1", "Plan"}, Rows())
        Assert.Equal("", Settings.Default.NameFilters)

        Dim before = MenuItems()
        Palette.mnuFilter.Show(Grid, 10, 10)
        Palette.mnuFilter.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Sort by name").Select()
        ' Delete on a command item rather than a saved filter leaves the menu as it was.
        Raise(Palette.mnuFilter, "OnKeyDown", New KeyEventArgs(Keys.Delete))
        Palette.mnuFilter.Close()
        Assert.Equal(before, MenuItems())
    End Sub

    <Fact>
    Public Sub VisibleFilterShowsLayoutsWithAViewportOn()
        ' The "Visible" item depends on this shared flag. Finally resets it, so later tests and
        ' the Reopen below see it off.
        Commands.bJTBWActive = True
        Try
            Open("Sheet-1", "Plan", "Detail")
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                ' Plan's first viewport is switched off, so the Visible filter drops Plan.
                CType(tr.GetObject(Layout("Plan").GetViewports()(0), OpenMode.ForWrite), Viewport).On = False
            End Using

            ClickMenu("Visible")
            Assert.Equal({"Model", "Sheet-1", "Detail"}, Rows())
        Finally
            Commands.bJTBWActive = False
        End Try
        Reopen()
        Assert.DoesNotContain("Visible", MenuItems())
    End Sub

    <Fact>
    Public Sub SortsKeepModelFirst()
        Open("beta", "Delta", "alpha")
        ClickMenu("Sort by name")
        ' Name sorting ignores case, so Delta comes after beta. Model is held first in every
        ' order.
        Assert.Equal({"Model", "alpha", "beta", "Delta"}, Rows())
        ClickMenu("Sort by name, reversed")
        Assert.Equal({"Model", "Delta", "beta", "alpha"}, Rows())
        ClickMenu("Sort by tab order")
        ' Tab order restores the order the layouts were created in.
        Assert.Equal({"Model", "beta", "Delta", "alpha"}, Rows())
    End Sub

    <Fact>
    Public Sub F5AndRefreshRebuildTheList()
        Open("Sheet-1", "Sheet-2")
        ' Row 2 is removed from the grid only. F5 rebuilds the list from the drawing, which still
        ' has it.
        Grid.Rows.RemoveAt(2)
        Press(Keys.F5)
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Rows())
        Grid.Rows.RemoveAt(2)
        ClickMenu("Refresh")
        Assert.Equal({"Model", "Sheet-1", "Sheet-2"}, Rows())
    End Sub

    <Fact>
    Public Sub SaveTabOrderWritesTheGridOrderIntoTheDrawing()
        Open("Sheet-3", "Sheet-1", "Sheet-2")
        ClickMenu("Sort by name")
        ' The grid's sorted order is written back as the drawing's tab order.
        ClickMenu("Save tab order")
        Assert.Equal({"Model", "Sheet-1", "Sheet-2", "Sheet-3"}, Tabs())
    End Sub

    <Fact>
    Public Sub F1AndHelpOpenTheManual()
        Dim bin = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "opener" & Guid.NewGuid().ToString("N")))
        Dim log = IO.Path.Combine(bin.FullName, "opened")
        IO.File.WriteAllText(IO.Path.Combine(bin.FullName, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> " & log & vbLf)
        Process.Start("chmod", "+x " & IO.Path.Combine(bin.FullName, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", bin.FullName & ":" & Environment.GetEnvironmentVariable("PATH"))
        Open("Sheet-1")

        ' An empty result means neither F1 nor Help raised a dialog.
        Assert.Empty(Answering(Sub()
                                   Press(Keys.F1)
                                   ClickMenu("Help")
                               End Sub))

        Dim opened As String() = {}
        ' The opener runs as a separate process, so the log is polled up to 100 times at 50 ms,
        ' about 5 seconds, until both openings are written.
        For i = 1 To 100
            If IO.File.Exists(log) Then opened = IO.File.ReadAllLines(log)
            If opened.Length = 2 Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal(2, opened.Length)
        Assert.All(opened, Sub(path)
                               ' Both openings point at a manual file that really exists.
                               Assert.EndsWith("LayoutsManual.txt", path)
                               Assert.True(IO.File.Exists(path), path)
                           End Sub)
    End Sub
End Class
