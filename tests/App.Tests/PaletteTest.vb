Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports HostApp = Bricscad.ApplicationServices.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the palette as the host does (its command, run by the host stand-in) on a drawing that the
''' test makes, and reads results back from the drawing and the grid.
''' </summary>
Public MustInherit Class PaletteTest
    Protected Palette As ucLayouts
    Protected Doc As Document
    Protected ReadOnly Output As New IO.StringWriter

    Public Sub New()
        Global.My.MySettings.Default.Reset()
        Console.SetOut(Output)
    End Sub

    Protected ReadOnly Property Grid As DataGridView
        Get
            Return Palette.LayoutGridView
        End Get
    End Property

    ''' <summary>A new drawing holding Model and these layouts, then the palette's command.</summary>
    Protected Sub Open(ParamArray layouts() As String)
        Dim docs = HostApp.DocumentManager
        Do While docs.Count > 0
            docs.MdiActiveDocument.CloseAndDiscard()
        Loop
        Doc = docs.Add(layouts)
        Reopen()
    End Sub

    ''' <summary>Runs the command again with a new palette, as on the next start.</summary>
    Protected Sub Reopen()
        Commands.ps?.Close()
        Commands.ps = Nothing
        Program.RunCommands(GetType(Commands).Assembly)
        Palette = System.Windows.Forms.Application.OpenForms.Cast(Of Form).Last(Function(f) f.Visible AndAlso TypeOf f.Controls(0) Is ucLayouts).Controls(0)
    End Sub

    ''' <summary>The grid's visible rows, top to bottom.</summary>
    Protected Function Rows() As String()
        Return Grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible).Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
    End Function

    ''' <summary>The drawing's layouts in tab order.</summary>
    Protected Function Tabs() As String()
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            Dim dict As DBDictionary = tr.GetObject(Doc.Database.LayoutDictionaryId, OpenMode.ForRead)
            Dim layouts As New List(Of Layout)
            For Each entry As DBDictionaryEntry In dict
                layouts.Add(tr.GetObject(entry.Value, OpenMode.ForRead))
            Next
            Return layouts.OrderBy(Function(l) l.TabOrder).Select(Function(l) l.LayoutName).ToArray()
        End Using
    End Function

    Protected Function Layout(name As String) As Layout
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            Return tr.GetObject(LayoutManager.Current.GetLayoutId(name), OpenMode.ForRead)
        End Using
    End Function

    Protected Sub SelectRow(name As String)
        Dim row = Grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = name)
        Grid.CurrentCell = row.Cells(0)
    End Sub

    Protected Shared Sub Raise(target As Object, method As String, e As EventArgs)
        Dim t = target.GetType()
        Do Until t.GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly) IsNot Nothing
            t = t.BaseType
        Loop
        t.GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Invoke(target, {e})
    End Sub

    ''' <summary>A key pressed on the grid.</summary>
    Protected Sub Press(key As Keys)
        Raise(Grid, "OnKeyDown", New KeyEventArgs(key))
    End Sub

    ''' <summary>A click on the context menu's item with this caption.</summary>
    Protected Sub ClickMenu(caption As String)
        Dim item = Palette.mnuFilter.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = caption)
        Raise(Palette.mnuFilter, "OnItemClicked", New ToolStripItemClickedEventArgs(item))
    End Sub

    Protected Function MenuItems() As String()
        Return Palette.mnuFilter.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>
    ''' Runs action; each modal dialog it opens (MsgBox, InputBox) is read, given input when it asks
    ''' for text, and closed with OK. Returns the texts the dialogs showed.
    ''' </summary>
    Protected Function Answering(action As Action, Optional input As String = "") As List(Of String)
        Dim seen As New List(Of String)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
                                       Dim message = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If message IsNot Nothing Then
                                           seen.Add(message.GetValue(f))
                                       Else
                                           seen.Add(f.Controls.OfType(Of Label).First().Text)
                                           f.Controls.OfType(Of TextBox).First().Text = input
                                       End If
                                       f.DialogResult = DialogResult.OK
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return seen
    End Function
End Class
