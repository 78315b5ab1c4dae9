' Shows a drawing's layouts as rows in a grid on a palette and keeps that grid and the drawing in
' step in both directions. Events from mNotifier (layout added, modified, erased, made current,
' document switched) update single rows, and ManualUpdate rebuilds the whole grid. Selecting a
' row, editing a cell, deleting, adding, dragging rows or using the filter menu writes back to the
' drawing through transactions and LayoutManager. A shared Freeze counter suppresses the
' SelectionChanged write-back while the code changes the grid itself. Row 0 always holds the Model
' layout, so most loops skip it.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.DataGridView
Imports Bricscad.ApplicationServices
Imports Bricscad.PlottingServices
Imports Bricscad.Windows
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports Teigha
Imports Teigha.DatabaseServices
Imports JTBW_AutoCAD

Partial Public Class ucLayouts

    ''' <summary>
    ''' Win32 call that stops a window from painting; passing IntPtr.Zero lets painting resume.
    ''' repaint locks the main window with it while it hides and re-shows the palette.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="LockWindowUpdate")>
    Public Shared Function LockWindowUpdate(hWndLock As IntPtr) As Boolean
    End Function

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub ClearVariables()
        ' nFreeze starts at 1, so the control counts as frozen until this runs or one extra Freeze
        ' = False is applied. Balanced True/False pairs leave the count where it was.
        nFreeze = 0
    End Sub

#Region "Fields / Properties"
    Private editCellStyle As DataGridViewCellStyle
    Private bwCellStyle As DataGridViewCellStyle
    Private CellStyleNormale As DataGridViewCellStyle
    ''' <summary>
    ''' Nesting counter behind the Freeze property. A value above zero means selection and notifier
    ''' events must not be written back to the drawing.
    ''' </summary>
    Private nFreeze As Int32 = 1
    Private WithEvents mNotifier As LayoutsChangeNotifier = New LayoutsChangeNotifier()
    ''' <summary>
    ''' The palette set hosting this control. Its StateChanged event freezes or rebuilds the grid,
    ''' and KeepFocus is set from it while editing.
    ''' </summary>
    Private WithEvents mParent As PaletteSet = Commands.ps
    Private ignoreStateEvents As Boolean
    Private closeDelayTimer As Timer = New Timer
    Private updatingRowsHeight As Boolean
    Private editingCell As DataGridViewCell
    ''' <summary>
    ''' Holds sFilterDefaultName, sFilterVisibleName or the text of a comma-separated name-pattern
    ''' filter. isShownByFilter tests it in that order.
    ''' </summary>
    Private sCurFilter As String = sFilterDefaultName
    ''' <summary>
    ''' 0 sorts by tab order, 1 sorts by name A to Z, and 2 sorts by name Z to A.
    ''' LayoutGridView_SortCompare and mnuFilterRedraw both read it.
    ''' </summary>
    Private nSortMode As Byte = 0
    ''' <summary>
    ''' The last selected non-Model row, shown with a thick bottom divider that works as the drag
    ''' handle.
    ''' </summary>
    Private moveRow As DataGridViewRow = Nothing
    ''' <summary>
    ''' Mouse position when a drag starts. While it is set, a drag is in progress and expandAllRows
    ''' leaves row heights alone.
    ''' </summary>
    Private dragYpos As MouseEventArgs
    Private CanDrag As Boolean
    ''' <summary>
    ''' Rows that were selected and visible when the cursor reached the drag handle, kept in grid
    ''' order. The drag re-selects them and later moves them as one block.
    ''' </summary>
    Private selectionWhileDrag As New Collection

    Public Property Freeze As Boolean
        Get
            ' The count is only ever raised or lowered by one per assignment. Example: from 0,
            ' True, True, False, False gives 1, 2, 1, 0, and Freeze reads False only at the end.
            Return nFreeze > 0
        End Get
        Set(value As Boolean)
            If value Then
                ' The notifier is told to freeze on every True assignment. On a False assignment
                ' it is restarted only while the count is still positive.
                FreezeChangeNotifier(True)
            Else
                If nFreeze > 0 Then
                    FreezeChangeNotifier(False)
                End If
            End If
            nFreeze += IIf(value, 1, -1)
            ' Clamp so that extra False assignments cannot push the count below zero.
            If nFreeze < 0 Then nFreeze = 0
        End Set
    End Property
#End Region

#Region "Methods"
    Private Sub FreezeChangeNotifier(Freeze As Boolean)
        If Freeze Then
            Me.mNotifier.Freeze()
        Else
            Me.mNotifier.Start()
        End If
    End Sub

    ''' <summary>
    ''' Showing the palette rebuilds the grid and releases one freeze level; any other state adds
    ''' one. repaint sets ignoreStateEvents so that its own hide and show do not trigger this.
    ''' </summary>
    Private Sub mParent_StateChanged(sender As Object, e As PaletteSetStateEventArgs) _
            Handles mParent.StateChanged
        If Not ignoreStateEvents Then
            If e.NewState = StateEventIndex.Show Then
                ManualUpdate(Nothing, Nothing)
                Freeze = False
            Else
                Freeze = True
            End If
        End If
    End Sub

    Private Sub mNotifier_CurrentLayoutChanged() Handles mNotifier.CurrentLayoutChanged
        If InEditMode() Then
            ' Leaving edit mode without ResetSelection keeps the grid selection from overwriting
            ' the layout the drawing just switched to.
            toggleEditMode(False)
        End If
        If Not Freeze Then
            MakeRowCurrent()
        End If
    End Sub

    Private Sub mNotifier_AreChanging() Handles mNotifier.AreChanging
    End Sub

    Private Sub mNotifier_ChangesDone() Handles mNotifier.ChangesDone
        Me.Enabled = True
        If Not InEditMode() Then
            ' Sorting is skipped while editing, because a re-sort would move rows under the cell
            ' being edited.
            SortRows()
            Me.Focus()
        End If
    End Sub

    Private Sub mNotifier_DocActivate(d As Document) Handles mNotifier.DocActivate
        If d Is Nothing Then
            ' With no active document there is nothing to list, so the palette is closed.
            Commands.ps.Close()
        Else
            Me.Visible = True
            ManualUpdate(Nothing, Nothing)
        End If
    End Sub

    Private Sub mNotifier_AddedOrModified(ByVal SenderLT As Teigha.DatabaseServices.Layout) Handles mNotifier.Added

        ' RowByLayout never matches row 0, so a Model layout is never looked up here.
        Dim myGridRow As DataGridViewRow = RowByLayout(SenderLT)
        If myGridRow Is Nothing Then
            ' è un layout nuovo e creo anche la riga
            Dim fixedRowIndex = LayoutGridView.Rows.Add()
            myGridRow = LayoutGridView.Rows(fixedRowIndex)
            myGridRow.Tag = SenderLT.ObjectId
            myGridRow.Resizable = DataGridViewTriState.[False]
            updateStatusBar()
        End If
        UpdateLayoutGridRow(SenderLT, myGridRow)
    End Sub

    Private Sub mNotifier_ObjectErased(idDeleted As ObjectId) Handles mNotifier.ObjectErased
        Dim myGridRow As DataGridViewRow = RowByLayoutObjectId(idDeleted)
        If Not myGridRow Is Nothing Then
            ' Removing a selected row raises SelectionChanged; freezing stops that from changing
            ' the drawing's current layout.
            Freeze = True
            LayoutGridView.Rows.Remove(myGridRow)
            updateStatusBar()
            Freeze = False
        End If
    End Sub

    Private Sub mNotifier_Modified(SenderLT As Teigha.DatabaseServices.Layout) Handles mNotifier.Modified
        Dim myGridRow As DataGridViewRow = RowByLayout(SenderLT)
        If Not myGridRow Is Nothing Then
            UpdateLayoutGridRow(SenderLT, myGridRow)
        End If

    End Sub

    Private Sub cmdActivate_Click(sender As Object, e As EventArgs) Handles cmdActivate.Click
        ' The button is hidden only when the returned value equals Commands.sVersion.
        If Commands.JTBW_License.EnterActivationKey(sSEMPTY, 0L) = Commands.sVersion Then
            cmdActivate.Visible = False
        End If
    End Sub
    Private Sub closeDelayTimer_Tick()
        Me.Enabled = True
        closeDelayTimer.Enabled = False
        Me.Focus()
    End Sub

    Private Sub ucLayouts_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' protezione pulsante "Attiva"
        If Not Commands.bJTBWActive Then
            ' The activation button is shown only when the control is inactive and Licensed does
            ' not return Commands.sVersion.
            If Commands.JTBW_License.Licensed(False, False, True) <> Commands.sVersion Then
                cmdActivate.Visible = True
            End If
        End If
        mnuFilterRedraw()
        ' Each style is cloned from the grid default, so changes to it do not touch the grid's own
        ' DefaultCellStyle.
        bwCellStyle = LayoutGridView.DefaultCellStyle.Clone()

        ' Set the background color of the style to purple. 
        bwCellStyle.BackColor = Color.FromArgb(147, 112, 219)

        ' Set the selection background color of the style to a darker purple. 
        bwCellStyle.SelectionBackColor = Color.FromArgb(97, 62, 169)

        ' editCellStyle (white) is used in edit mode and CellStyleNormale (button face) outside
        ' it; toggleEditMode swaps between them.
        editCellStyle = LayoutGridView.DefaultCellStyle.Clone()
        CellStyleNormale = LayoutGridView.DefaultCellStyle.Clone()

        editCellStyle.BackColor = Color.White
        CellStyleNormale.BackColor = Color.FromKnownColor(KnownColor.ButtonFace)
        CellStyleNormale.ForeColor = Color.Black

    End Sub

    Private Sub LayoutGridView_DoubleClick(sender As Object, e As EventArgs) _
    Handles LayoutGridView.DoubleClick
        ' The property setter switches modes only when needed; BeginEdit(True) then opens the
        ' current cell with its text selected.
        If Not InEditMode() Then
            InEditMode = True
        End If
        LayoutGridView.BeginEdit(True)
    End Sub

    Private Sub LayoutGridView_SelectionChanged(sender As Object, e As EventArgs) Handles LayoutGridView.SelectionChanged
        ' Outside edit mode, a single selection means "make this the current layout". In edit mode
        ' the grid allows multi-selection, so nothing is pushed.
        If Not Freeze AndAlso Not InEditMode() Then
            UpdateCurrentLayoutFromGrid(Nothing, Nothing)
        End If
    End Sub
    Private Sub LayoutGridView_Resize(sender As Object, e As EventArgs) Handles LayoutGridView.Resize
        ' The single name column fills the grid minus 10 pixels, and the palette width is saved
        ' for the next session.
        LayoutGridView.Columns(0).Width = LayoutGridView.Width - 10
        My.Settings.FormWidth = Commands.ps.Size.Width
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Full rebuild. Rows are cleared first, so EnumLayouts only adds rows for every entry in the
    ''' layout dictionary.
    ''' </summary>
    Private Sub ManualUpdate(sender As Object, e As EventArgs)
        Freeze = True
        LayoutGridView.Rows.Clear()
        InEditMode = False
        If ThisDocument() Is Nothing Then
            Freeze = False
            Exit Sub
        End If

        EnumLayouts()
        SortRows()
        ' After SortRows, the layout with TabOrder 0 (Model) is at index 0. It is frozen so it
        ' stays in view when scrolling, and a 2-pixel divider separates it from the paper layouts.
        LayoutGridView.Rows(0).Frozen = True
        LayoutGridView.Rows(0).DividerHeight = 2

        MakeRowCurrent()
        Freeze = False
        ' The filter runs after the freeze is released. RunFilter may call ManualUpdate again if a
        ' row's layout can no longer be opened.
        RunFilter()
    End Sub

    Private Sub SortRows()
        ' The sort direction passed here is overridden by LayoutGridView_SortCompare, which sets
        ' every result itself.
        LayoutGridView.Sort(LayoutGridView.Columns(LayoutName.Name), System.ComponentModel.ListSortDirection.Ascending)
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Reconciles the grid with the drawing. Existing rows are refreshed or queued for removal if
    ''' their layout is erased. Then every dictionary layout whose ObjectId string is not already
    ''' keyed in layoutsWithoutRows gets a new row.
    ''' </summary>
    Private Sub EnumLayouts()
#Enable Warning IDE1006 ' Stili di denominazione
        Dim layoutRowsToDelete As New Collection
        Dim layoutsWithoutRows As New Collection

        Using myTr As Transaction = NewTrans(Nothing)
            ' Suppresses LayoutGridView_RowHeightChanged while rows are added, so each new row
            ' does not rescale the font and every row height.
            updatingRowsHeight = True
            For Each myGridRow As DataGridViewRow In LayoutGridView.Rows
                If myGridRow.Index <> 0 Then

                    Dim layoutId As ObjectId = myGridRow.Tag
                    Dim lay As Layout = myTr.GetObject(layoutId, OpenMode.ForRead)

                    ' la riga è per un layout che non esiste più
                    If lay.IsErased Then
                        layoutRowsToDelete.Add(myGridRow)
                    Else
                        UpdateLayoutGridRow(lay, myGridRow)
                        ' This collection is keyed by ObjectId string and holds the layouts that
                        ' already have a row. The dictionary loop below adds rows only for the
                        ' layouts it lacks.
                        layoutsWithoutRows.Add(lay, lay.ObjectId.ToString)
                    End If
                End If
            Next
            ' Rows are removed after the loop, because removing them while the For Each walks Rows
            ' would change the collection being enumerated.
            For Each gridRow As DataGridViewRow In layoutRowsToDelete
                LayoutGridView.Rows.Remove(gridRow)
            Next
            Dim thisLayoutIndex As Int32 = 0
            Dim currentLayoutDictionary As DBDictionary = myTr.GetObject(ThisDatabase().LayoutDictionaryId, OpenMode.ForRead)

            For Each entry As DBDictionaryEntry In currentLayoutDictionary  ' tutti i layout presenti in ThisDatabase che non sono in un riga sono nuovi da aggiungere
                Dim layoutId As ObjectId = entry.Value
                Dim lay As Layout = myTr.GetObject(layoutId, OpenMode.ForRead)
                If Not layoutsWithoutRows.Contains(lay.ObjectId.ToString) Then
                    thisLayoutIndex = LayoutGridView.Rows.Add()
                    Dim myGridRow As DataGridViewRow = LayoutGridView.Rows(thisLayoutIndex)
                    myGridRow.Resizable = DataGridViewTriState.[False]
                    updatingRowsHeight = True
                    UpdateLayoutGridRow(lay, myGridRow)
                End If
            Next
        End Using
        updatingRowsHeight = False
        ' Setting row 0's height after the flag is cleared lets RowHeightChanged apply the saved
        ' height to the font and to all rows.
        LayoutGridView.Rows(0).Height = My.Settings.RowHeight
        updateStatusBar()
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Writes the layout's id and name into the row and applies the normal style. The Model row
    ''' gets a black and white style, becomes read-only and is the only row the user can resize.
    ''' </summary>
    Private Sub UpdateLayoutGridRow(theLayout As Layout, gridRow As DataGridViewRow)
#Enable Warning IDE1006 ' Stili di denominazione
        ' Static, so one style object is built on the first call and shared by every later Model
        ' row.
        Static curLayoutCellStyle As DataGridViewCellStyle
        If curLayoutCellStyle Is Nothing Then
            curLayoutCellStyle = New DataGridViewCellStyle
            curLayoutCellStyle.BackColor = Color.Black
            curLayoutCellStyle.ForeColor = Color.White
        End If
        gridRow.Tag = theLayout.ObjectId
        gridRow.Cells(LayoutName.Name).Value = theLayout.LayoutName
        gridRow.DefaultCellStyle = CellStyleNormale
        If theLayout.LayoutName = sModelName Then
            gridRow.Resizable = DataGridViewTriState.[True]
            ' Read-only also keeps cmdDelete from acting on this row, because it skips rows with
            ' ReadOnly set.
            gridRow.ReadOnly = True
            gridRow.DefaultCellStyle = curLayoutCellStyle
        Else

            ' Rows that fail the filter are hidden only by RunFilter.
            If isShownByFilter(theLayout) Then
                SetRowVisible(gridRow, True)
            End If
        End If
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Selects the row whose Tag equals CurrentLayoutId. Freeze keeps the resulting
    ''' SelectionChanged from setting the current layout again.
    ''' </summary>
    Private Sub MakeRowCurrent()
#Enable Warning IDE1006 ' Stili di denominazione

        Freeze = True
        ' selezione della riga sulla griglia

        Dim currId As ObjectId = CurrentLayoutId
        For Each thisRow As DataGridViewRow In LayoutGridView.Rows
            If CType(thisRow.Tag, ObjectId) = currId Then
                thisRow.Selected = True
                Try
                    LayoutGridView.CurrentCell = thisRow.Cells(0)
                Catch ex As Exception
                    ' Making a hidden row's cell current throws, so the current cell is cleared
                    ' instead while the row stays selected.
                    LayoutGridView.CurrentCell = Nothing ' se non è visibile   
                End Try
                Exit For
            End If
        Next
        Freeze = False
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Linear search by ObjectId that skips row 0. It returns Nothing when no row matches, and
    ''' callers must check for that.
    ''' </summary>
    Private Function RowByLayout(laLayout As Layout) As Object
#Enable Warning IDE1006 ' Stili di denominazione
        For Each thisRow As DataGridViewRow In LayoutGridView.Rows
            If thisRow.Index <> 0 AndAlso CType(thisRow.Tag, ObjectId) = laLayout.ObjectId Then
                Return thisRow
            End If
        Next
        Return Nothing
    End Function
#Disable Warning IDE1006 ' Stili di denominazione
    Private Function RowByLayoutObjectId(idDeleted As ObjectId) As Object
#Enable Warning IDE1006 ' Stili di denominazione
        For Each thisRow As DataGridViewRow In LayoutGridView.Rows
            If thisRow.Index <> 0 AndAlso CType(thisRow.Tag, ObjectId) = idDeleted Then
                Return thisRow
            End If
        Next
        Return Nothing
    End Function

#Disable Warning IDE1006 ' Stili di denominazione
    Private Sub LayoutGridView_SortCompare(sender As Object, e As DataGridViewSortCompareEventArgs) _
            Handles LayoutGridView.SortCompare
#Enable Warning IDE1006 ' Stili di denominazione

        ' Rows are compared through the layouts in their Tags, so each comparison opens both
        ' layouts in a short transaction.
        Dim id1 As ObjectId = LayoutGridView.Rows(e.RowIndex1).Tag
        Dim id2 As ObjectId = LayoutGridView.Rows(e.RowIndex2).Tag
        Using myTr As Transaction = NewTrans(Nothing)
            Dim myLayout1 As Layout = myTr.GetObject(id1, OpenMode.ForRead)
            Dim myLayout2 As Layout = myTr.GetObject(id2, OpenMode.ForRead)
            ' TabOrder 0 always sorts first, which keeps Model at row 0 in every sort mode.
            If myLayout1.TabOrder = 0 Then
                e.SortResult = -1
            ElseIf myLayout2.TabOrder = 0 Then
                e.SortResult = 1

            ElseIf nSortMode = 0 Then
                ' Tab orders that are equal give -1 rather than 0.
                e.SortResult = IIf(myLayout1.TabOrder > myLayout2.TabOrder, 1, -1)

            ElseIf nSortMode = 1 Then
                ' Case-insensitive comparison; mode 2 swaps the operands to reverse it. Example:
                ' "b" and "A" compare as "B" against "A", giving 1 in mode 1 and -1 in mode 2.
                e.SortResult = StrComp(e.CellValue1.ToString().ToUpper(), e.CellValue2.ToString().ToUpper())
            Else
                e.SortResult = StrComp(e.CellValue2.ToString().ToUpper(), e.CellValue1.ToString().ToUpper())
            End If
            e.Handled = True
        End Using

    End Sub

    ''' <summary>
    ''' Edit mode is stored in the grid's EditMode, so after the first assignment InEditMode
    ''' already reports the new state. Leaving edit mode can push the grid selection to the drawing
    ''' before single selection returns.
    ''' </summary>
    Private Sub toggleEditMode(Optional ResetSelection As Boolean = True)
        ' EditMode is changed first, so that InEditMode already reads False for the calls made in
        ' the Try block.
        If InEditMode() Then
            cmdEdit.Text = sEdit
            LayoutGridView.EditMode = DataGridViewEditMode.EditProgrammatically
            Try
                ' Freeze keeps the selection changes below from each re-entering
                ' UpdateCurrentLayoutFromGrid through SelectionChanged.
                Freeze = True
                If ResetSelection Then
                    UpdateCurrentLayoutFromGrid(Nothing, Nothing)
                End If
                LayoutGridView.MultiSelect = False
                ' Once multi-selection is off, the row of the drawing's current layout is selected
                ' again.
                MakeRowCurrent()

                Freeze = False
            Catch ex As Exception
            End Try
            LayoutGridView.BackgroundColor = Color.FromKnownColor(KnownColor.ButtonFace)
            LayoutGridView.DefaultCellStyle = CellStyleNormale
        Else
            cmdEdit.Text = sDone
            LayoutGridView.MultiSelect = True
            LayoutGridView.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            LayoutGridView.BackgroundColor = Color.FromKnownColor(KnownColor.ButtonFace)
            LayoutGridView.DefaultCellStyle = editCellStyle

        End If
        ' While editing, the palette keeps keyboard focus so typing goes into the cell rather than
        ' the main window.
        mParent.KeepFocus = InEditMode()
        mnuFilterRedraw()
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    Private Property InEditMode As Boolean
#Enable Warning IDE1006 ' Stili di denominazione
        Get
            ' Edit mode is not stored in a field; it is read from the grid's EditMode, which
            ' toggleEditMode switches.
            Return LayoutGridView.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        End Get
        Set(value As Boolean)
            ' Xor makes the call only when the requested state differs from the current one, so
            ' assigning the same value twice toggles nothing.
            If (value Xor Me.InEditMode) Then
                toggleEditMode(True)
            End If
        End Set
    End Property

    Private Sub cmdEdit_Click(sender As Object, e As EventArgs) Handles cmdEdit.Click
        InEditMode = Not InEditMode()
    End Sub

    Private Sub LayoutGridView_KeyDown(sender As Object, e As KeyEventArgs) Handles LayoutGridView.KeyDown
        ' Edit Layout 
        If e.KeyCode = Keys.F5 Then
            ' F5 rebuilds the grid; Exit Sub skips the other key checks.
            ManualUpdate(Nothing, Nothing)
            Exit Sub
        ElseIf e.KeyCode = Keys.F2 Then
            InEditMode = True
            LayoutGridView.BeginEdit(True)
        ElseIf e.KeyCode = Keys.Escape Then
            InEditMode = False
        ElseIf InEditMode() Then
            If e.KeyCode = Keys.Insert Then
                InEditMode = True
                cmdAdd.PerformClick()
            End If
        End If

    End Sub

    Private Sub LayoutGridView_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) _
            Handles LayoutGridView.CellBeginEdit
        InEditMode = True
    End Sub

    Private Sub LayoutGridView_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) _
            Handles LayoutGridView.CellValidating

        ' Runs only for a real edit. Freeze also blocks re-entry, because the rename and the
        ' repaint raise further grid events.
        If LayoutGridView.IsCurrentCellInEditMode AndAlso Not Freeze Then
            Freeze = True
            Using myTr As Transaction = NewTrans(Nothing)
                Dim layoutId As ObjectId = LayoutGridView.Rows(e.RowIndex).Tag
                Dim myLayout As Layout = myTr.GetObject(layoutId, OpenMode.ForWrite)
                Dim tx As String = e.FormattedValue.ToString().Trim()
                Try
                    ' Renaming goes through LayoutManager; the transaction only supplies the old
                    ' name and is committed when the rename succeeds.
                    LayoutManager.Current.RenameLayout(myLayout.LayoutName, tx)
                    myTr.Commit()
                Catch ex As Exception
                    ' After a failed rename, a one-shot CellValidated handler puts the stored name
                    ' back into the cell once validation has finished.
                    AddHandler LayoutGridView.CellValidated, AddressOf LayoutGridView_CellValidated

                    Dim lDictLay As DBDictionary = myTr.GetObject(ThisDatabase().LayoutDictionaryId, OpenMode.ForRead)
                    ' An empty name gets message 2. A name that the layout dictionary indexer
                    ' finds gets message 3. Any other failure, where the lookup throws, falls back
                    ' to message 2.
                    If tx = sSEMPTY Then
                        MsgBox(sModErr1 + tx + sErr2, MsgBoxStyle.OkOnly, sFenrotorWarning)
                    Else
                        Try
                            Dim takenId = lDictLay(tx)
                            MsgBox(sModErr1 + tx + sErr3, MsgBoxStyle.OkOnly, sFenrotorWarning)
                        Catch ex2 As Exception
                            MsgBox(sModErr1 + tx + sErr2, MsgBoxStyle.OkOnly, sFenrotorWarning)
                        End Try
                    End If
                End Try
            End Using

            repaint()
            Freeze = False
        End If
    End Sub

    Private Sub LayoutGridView_CellValidated(sender As Object, e As DataGridViewCellEventArgs)
        ' The handler removes itself first, so it runs only once for each failed rename that
        ' attached it.
        RemoveHandler LayoutGridView.CellValidated, AddressOf LayoutGridView_CellValidated
        Using myTr As Transaction = NewTrans(Nothing)
            Dim layoutId As ObjectId = LayoutGridView.Rows(e.RowIndex).Tag
            Dim myLayout As Layout = myTr.GetObject(layoutId, OpenMode.ForWrite)
            Freeze = True
            ' The cell is set from the layout still stored in the drawing, which reverses the
            ' rejected text.
            LayoutGridView(e.ColumnIndex, e.RowIndex).Value = myLayout.LayoutName
            Freeze = False
        End Using
    End Sub

#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Makes the grid's current row the drawing's current layout and echoes the name on the command
    ''' line. Failures, such as a row whose layout can no longer be opened, are ignored.
    ''' </summary>
    Private Sub UpdateCurrentLayoutFromGrid(sender As Object, e As EventArgs)
#Enable Warning IDE1006 ' Stili di denominazione
        Freeze = True
        Using myTr As Transaction = NewTrans(Nothing)
            If LayoutGridView.CurrentRow IsNot Nothing Then
                Dim layoutId As ObjectId = LayoutGridView.CurrentRow.Tag
                Try
                    Dim myLayout As Layout = myTr.GetObject(layoutId, OpenMode.ForWrite)
                    LayoutManager.Current.CurrentLayout = myLayout.LayoutName
                    ThisEditor().WriteMessage(sCurLay + myLayout.LayoutName + sDotCrlf)
                    myTr.Commit()
                    ' Focus is given back to the grid after the layout switch.
                    LayoutGridView.Focus()
                Catch ex As Exception

                End Try
            End If
        End Using
        Freeze = False
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click
        Freeze = True
        Using myTr As Transaction = NewTrans(Nothing)
            Dim Myrow As DataGridViewRow
            Dim myLay As Layout
            Dim rowsToDel As New Collection

            Dim mustWarnUser As Boolean
            Dim warningmsg As String = sSEMPTY

            For Each Myrow In LayoutGridView.SelectedRows
                ' Only rows that are visible, selected and editable are considered, so a hidden or
                ' Model row is never deleted.
                If Myrow.Visible And Myrow.Selected And Myrow.ReadOnly = False Then
                    Try
                        myLay = myTr.GetObject(Myrow.Tag, OpenMode.ForWrite)
                    Catch ex As Exception
                        myLay = Nothing
                    End Try
                    ' A row whose layout cannot be opened is only dropped from the grid.
                    If myLay Is Nothing Then
                        rowsToDel.Add(Myrow)
                    ElseIf LayoutManager.Current.LayoutCount = 2 Then
                        mustWarnUser = True
                        warningmsg += sErasErr1 + myLay.LayoutName
                    Else
                        Try
                            LayoutManager.Current.DeleteLayout(myLay.LayoutName)
                            ThisEditor().WriteMessage(sDeletedLayout + myLay.LayoutName + sDotCrlf)
                            rowsToDel.Add(Myrow)
                        Catch ex As Exception   ' layout non cancellabile: impronta, plot in corso etc)
                            mustWarnUser = True
                            warningmsg += sErasErr1 + myLay.LayoutName
                        End Try
                    End If
                End If
            Next
            ' The transaction is committed only when at least one row was removed; otherwise it is
            ' disposed without committing.
            If rowsToDel.Count > 0 Then

                For Each Myrow In rowsToDel
                    LayoutGridView.Rows.Remove(Myrow)
                Next
                myTr.Commit()
            End If
            If mustWarnUser Then
                MsgBox(sDeleteRefused + warningmsg, MsgBoxStyle.OkOnly, sFenrotorWarning)
            End If
        End Using

        repaint()
        Freeze = False

    End Sub


    ''' <summary>
    ''' Adds a numbered copy of the current layout. The trailing number is split off at a space or
    ''' hyphen and incremented until an unused name is found. Example: from "Sheet-3", "Sheet-4" is
    ''' tried, and "Sheet-5" if that exists, provided "Sheet-" matches sEndsWithHyphen or
    ''' sEndsWithSpace.
    ''' </summary>
    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click

        ' The new layout takes the next free number after the current layout's name. Model, or any
        ' layout with TabOrder 0, counts as having no source, so a blank layout named from
        ' sLayNameNone is created.
        Dim myRow As DataGridViewRow
        Dim myLayout As Layout
        Dim newLayoutName As String
        Dim newTabOrder As Int32
        Dim ancestorLay As Layout = Nothing
        Dim lastSibling As Layout = Nothing
        Dim myNumber As Int32

        InEditMode = False

        ' No more layouts are added once the drawing has 256.
        If LayoutManager.Current.LayoutCount = 256 Then
            MsgBox(sAddErr1, MsgBoxStyle.OkOnly, sFenrotorWarning)
            Exit Sub
        End If

        Freeze = True
        Dim myBLM As LayoutManager = LayoutManager.Current
        ' The document is locked because the palette writes to the database from outside a
        ' command.
        Using myDlck As DocumentLock = ThisDocument().LockDocument()

            Using myTr As Transaction = NewTrans(Nothing)

                Try
                    ancestorLay = myTr.GetObject(myBLM.GetLayoutId(myBLM.CurrentLayout), OpenMode.ForRead)

                    If ancestorLay.TabOrder = 0 Then
                        ancestorLay = Nothing
                    End If

                Catch ex As Exception

                End Try

                If ancestorLay Is Nothing Then
                    newLayoutName = sLayNameNone
                Else
                    newLayoutName = ancestorLay.LayoutName
                End If

                ' The name is split at spaces and hyphens. Example: "Sheet-3" gives "Sheet" and
                ' "3", and "Plan A 2" gives "Plan", "A" and "2". Only the last part is tested for
                ' a number.
                Dim ar2() As String = newLayoutName.Split(New [Char]() {" "c, "-"c})
                lastSibling = ancestorLay

                If ar2.Length = 1 Then
                    ' A name that is just a number, like "7", sets ar2 to Nothing. Candidates then
                    ' become "8", "9" and so on, with no separator.
                    If IsNumeric(newLayoutName) Then
                        lastSibling = ancestorLay
                        myNumber = Val(newLayoutName)
                        ar2 = Nothing
                    End If
                Else
                    If IsNumeric(ar2(ar2.Length - 1)) Then
                        myNumber = Val(ar2(ar2.Length - 1))
                        lastSibling = ancestorLay
                        ' The number is cut from the end of the name, keeping the separator.
                        ' Example: "Sheet-3" becomes "Sheet-" with myNumber 3.
                        newLayoutName = newLayoutName.Remove(newLayoutName.Length - ar2(ar2.Length - 1).Length)

                    End If
                End If

                If Not newLayoutName Like sEndsWithHyphen _
                        AndAlso Not newLayoutName Like sEndsWithSpace Then
                    ' A name that matches neither end pattern gets sNumberSeparator before the
                    ' number is added.
                    newLayoutName += sNumberSeparator
                End If
                Do While True
                    myNumber += 1

                    Try
                        Dim idalter As ObjectId
                        If ar2 Is Nothing Then
                            idalter = myBLM.GetLayoutId(myNumber.ToString)
                        Else
                            idalter = myBLM.GetLayoutId(newLayoutName & myNumber)
                        End If
                        ' A null id means no layout has that name, so the loop stops at the first
                        ' free number. A lookup that throws also ends the loop.
                        If idalter.IsNull Then
                            Exit Do
                        End If
                        ' lastSibling moves on to each existing numbered sibling, so the copy is
                        ' placed after the whole run, not right after the source.
                        lastSibling = TryCast(myTr.GetObject(idalter, OpenMode.ForRead), Layout)
                    Catch ex As Exception
                        Exit Do
                    End Try
                Loop

                If ar2 Is Nothing Then
                    newLayoutName = myNumber.ToString
                Else
                    newLayoutName &= myNumber
                End If

                If ancestorLay Is Nothing Then
                    ' Without a source, a blank layout is created and keeps the tab order that
                    ' CreateLayout gave it.
                    newTabOrder = CType(myTr.GetObject(myBLM.CreateLayout(newLayoutName), OpenMode.ForRead), Layout).TabOrder

                Else
                    If lastSibling Is Nothing Then
                        ' A new layout goes right after the last numbered sibling found, or after
                        ' the source. Example: source at tab 2 and "Sheet-4" at tab 3 give tab 4.
                        newTabOrder = ancestorLay.TabOrder + 1
                    Else
                        newTabOrder = lastSibling.TabOrder + 1

                    End If
                    myBLM.CloneLayout(ancestorLay.LayoutName, newLayoutName, newTabOrder)
                End If
                myLayout = myTr.GetObject(myBLM.GetLayoutId(newLayoutName), OpenMode.ForRead)
                myLayout.UpgradeOpen()
                ' The tab order is written again on the new layout so it does not rely on the
                ' value that CreateLayout or CloneLayout left.
                myLayout.TabOrder = newTabOrder

                If Not ancestorLay Is Nothing Then
                    Dim cDocData As DBDictionary = New AcadDrawing(ThisDatabase(), myTr).Layouts(OpenMode.ForRead)

                    For Each kvp As System.Collections.DictionaryEntry In cDocData

                        Dim loId As ObjectId = kvp.Value
                        Dim myTempLayout As Layout = myTr.GetObject(loId, OpenMode.ForRead)
                        ' Every other layout at or after the new tab order moves up by one.
                        ' Example: with the new layout at 4, layouts that were at 4 and 5 become 5
                        ' and 6.
                        If myTempLayout <> myLayout Then
                            If myTempLayout.TabOrder >= newTabOrder Then
                                myTempLayout.UpgradeOpen()
                                myTempLayout.TabOrder += 1
                            End If

                        End If
                    Next
                End If
                With LayoutGridView
                    If lastSibling Is Nothing Then
                        myNumber = .Rows.Add()
                        myRow = .Rows(myNumber)
                    Else
                        ' Rows are inserted after the sibling's row. RowByLayout never returns row
                        ' 0, and lastSibling here always has a non-zero tab order.
                        Dim sourceRow As DataGridViewRow = RowByLayout(lastSibling)
                        .Rows.Insert(sourceRow.Index + 1)
                        myRow = .Rows(sourceRow.Index + 1)
                    End If
                End With
                myRow.Resizable = DataGridViewTriState.[False]
                UpdateLayoutGridRow(myLayout, myRow)
                ' The new row becomes the only selected row and the current cell, matching the
                ' current layout set below.
                LayoutGridView.ClearSelection()
                myRow.Selected = True
                LayoutGridView.CurrentCell = myRow.Cells(0)

                myTr.Commit()

            End Using
            ' The current layout is switched after the commit, so the new layout exists in the
            ' database when it is selected.
            myBLM.CurrentLayout = newLayoutName
            ThisEditor().WriteMessage(sNewLayout + newLayoutName + sDotCrlf)
        End Using

        repaint()
        Freeze = False
    End Sub

    ''' <summary>
    ''' Hiding and re-showing the palette forces it to redraw. LockWindowUpdate stops the main
    ''' window from painting in between. While ignoreStateEvents is set, StateChanged
    ''' ignores the hide and show, which would otherwise freeze the grid and rebuild it.
    ''' </summary>
    Private Sub repaint()
        LockWindowUpdate(BricscadApp.MainWindow.Handle)
        ignoreStateEvents = True
        ' The first toggle hides or shows the palette; the second, in the Try block, restores its
        ' visibility.
        Commands.ps.Visible = Not Commands.ps.Visible

        Try
            Commands.ps.Visible = Not Commands.ps.Visible
        Catch ex As Exception

        End Try
        ignoreStateEvents = False
        ' Painting is unlocked and the status line recounted after the palette has been restored.
        LockWindowUpdate(IntPtr.Zero)
        updateStatusBar()
    End Sub

    Private Sub updateStatusBar()
        ' INFORMAZIONI IN FONDO
        Dim counter As Int32 = 0
        For Each myRow As DataGridViewRow In LayoutGridView.Rows
            If Not myRow.Visible Then
                counter += 1
            End If
        Next
        ' One is subtracted for the Model row. Example: 6 rows with 1 hidden show 4 layouts and 1
        ' hidden.
        lbStatus.Text = CStr(LayoutGridView.RowCount - 1 - counter) + sLayoutsMid + CStr(counter) + sHidden
    End Sub


#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Rebuilds the context menu. String tags mark the two built-in filters, untagged items are
    ''' saved name filters, and Integer tags are commands (0 new filter, 1 to 3 sort modes, 5
    ''' refresh, 7 save order, 8 help, -1 separators). It then checks the item matching sCurFilter.
    ''' </summary>
    Private Sub mnuFilterRedraw()
#Enable Warning IDE1006 ' Stili di denominazione

#Disable Warning IDE1006 ' Stili di denominazione
        Dim myMenu As ContextMenuStrip = mnuFilter
#Enable Warning IDE1006 ' Stili di denominazione

        Dim newItem As System.Windows.Forms.ToolStripMenuItem
        myMenu.Items.Clear()

        ' creazione tasto "Tutti"
        newItem = myMenu.Items.Add(sFilterNameAll)
        newItem.Tag = sFilterDefaultName

        ' creazione tasto "Visibili"
        If Commands.bJTBWActive Then
            newItem = myMenu.Items.Add(sFilterNameVis)
            newItem.Tag = sFilterVisibleName
        End If

        Dim Myfilter As String
        ' rilettura filtri personalizzati
        For Each Myfilter In My.Settings.NameFilters.Split(New [Char]() {";"c})
            Myfilter = Myfilter.Trim
            If Myfilter <> sSEMPTY Then
                myMenu.Items.Add(Myfilter.Trim())
            End If
        Next

        Dim s As ToolStripSeparator
        ' aggiunta del primo SEParatore dopo la voce più in alto
        If mnuFilter.Items.Count > 2 Then
            s = New ToolStripSeparator
            myMenu.Items.Add(s)
            s.Tag = -1
        End If

        newItem = myMenu.Items.Add(sNewFilterItem)
        newItem.Tag = 0

        s = New ToolStripSeparator
        myMenu.Items.Add(s)
        s.Tag = -1

        newItem = myMenu.Items.Add(sSortByOrder)
        newItem.Tag = 1
        If nSortMode = 0 Then newItem.Checked = True

        newItem = myMenu.Items.Add(sSortByName)
        newItem.Tag = 2
        If nSortMode = 1 Then newItem.Checked = True

        newItem = myMenu.Items.Add(sSortReverse)
        newItem.Tag = 3
        If nSortMode = 2 Then newItem.Checked = True

        s = New ToolStripSeparator
        myMenu.Items.Add(s)
        s.Tag = -1

        newItem = myMenu.Items.Add(sAggiorna)
        newItem.ShortcutKeys = Keys.F5
        newItem.Tag = 5

        newItem = myMenu.Items.Add(sSaveTabOrder)
        newItem.Tag = 7

        newItem = myMenu.Items.Add(sHelp)
        newItem.Tag = 8

        For Each c As ToolStripItem In myMenu.Items
            ' Only filter items are checked; command items with Integer tags are skipped.
            If TypeName(c.Tag) <> "Integer" Then
                ' Built-in filters match by Tag, and saved filters, which have no Tag, match by
                ' their text.
                If c.Tag = sCurFilter OrElse c.Text = sCurFilter Then
                    newItem = c
                    newItem.CheckOnClick = True
                    newItem.Checked = True
                    Exit For
                End If
            End If

        Next
    End Sub

    Private Sub mnuFilter_Click(sender As Object, e As ToolStripItemClickedEventArgs) _
            Handles mnuFilter.ItemClicked
        ' A boxed Int32 tag reports as "Integer", which marks a command item rather than a filter.
        If TypeName(e.ClickedItem.Tag) = "Integer" Then

            Select Case e.ClickedItem.Tag

                Case 0 'nuovo Filtro
                    Dim cFilterInput As String
                    ' The input box is pre-filled with the current pattern. When the Visible
                    ' filter is active, the default name is used instead.
                    cFilterInput = InputBox(sNewFilter + sFiltInput, sFenrotorWarning,
                                            IIf(sCurFilter = sFilterVisibleName, sFilterDefaultName, sCurFilter),
                                            -1, -1)

                    If cFilterInput = sSEMPTY Then
                        Exit Sub
                    End If
                    ' The entered text becomes the active filter, is stored among the saved
                    ' filters and is applied at once.
                    sCurFilter = cFilterInput

                    BuildFilterFromMenu()
                    RunFilter()
                Case 1  'ordine nello spazio carta
                    nSortMode = 0
                    SortRows()
                Case 2      'ordine alfabetico
                    nSortMode = 1
                    SortRows()
                Case 3      'ordine alfabetico inverso
                    nSortMode = 2
                    SortRows()

                Case 4      ' inverte stato EditMode
                    InEditMode = Not InEditMode()

                Case 5
                    ManualUpdate(Nothing, Nothing)

                Case 7

                    SaveToTabOrders()
                Case 8
                    Try
                        System.Diagnostics.Process.Start(
                        IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath) + sManual)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, My.Application.Info.ProductName)

                    End Try
            End Select
        Else
            If e.ClickedItem.Tag = sFilterDefaultName Then
                sCurFilter = sFilterDefaultName
            ElseIf e.ClickedItem.Tag = sFilterVisibleName Then
                sCurFilter = sFilterVisibleName
            Else
                ' Saved filter items have no Tag. Comparing Nothing with sSEMPTY is true in VB, so
                ' their text becomes the filter.
                sCurFilter = IIf(e.ClickedItem.Tag = sSEMPTY, e.ClickedItem.Text, e.ClickedItem.Tag)
            End If
            RunFilter()
        End If
        ' The menu is rebuilt after every click so the check marks follow sCurFilter and
        ' nSortMode.
        mnuFilterRedraw()
    End Sub

#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Rewrites the saved filter list with sCurFilter included once. A case-insensitive match keeps
    ''' its place but takes the current spelling; otherwise the filter is added at the end.
    ''' </summary>
    Private Sub BuildFilterFromMenu()
#Enable Warning IDE1006 ' Stili di denominazione
        Dim c As String
        Dim r As String = sSEMPTY
        Dim bNewFilterAlreadyExists As Boolean

        For Each c In My.Settings.NameFilters.Split(New [Char]() {";"c})

            c = c.Trim
            If c <> sSEMPTY Then
                If c.ToUpper = sCurFilter.ToUpper Then
                    r &= sSeparator + sCurFilter
                    bNewFilterAlreadyExists = True
                Else
                    r &= sSeparator + c
                End If
            End If

        Next
        If bNewFilterAlreadyExists = False Then
            r &= sSeparator + sCurFilter
        End If
        ' The list is built with a separator before every entry, including the first, before
        ' cEliminaIlPrimo is applied.
        r = cEliminaIlPrimo(r, 1)
        My.Settings.NameFilters = r


    End Sub

    Private Sub mnuFilter_KeyDown(sender As Object, e As KeyEventArgs) Handles mnuFilter.KeyDown
        If e.KeyCode = Keys.Delete Then
            For Each myMenuItem As ToolStripItem In mnuFilter.Items
                If myMenuItem.Selected Then
                    Dim theObj As ToolStripMenuItem
                    ' Only saved filters, which have no Tag, can be deleted; built-in and command
                    ' items are left alone.
                    If TypeName(myMenuItem.Tag) <> "Integer" AndAlso myMenuItem.Tag = sSEMPTY Then
                        Try
                            theObj = myMenuItem
                            Dim Myfilter As String
                            Dim s As String = My.Settings.NameFilters
                            Dim ar() As String = s.Split(New [Char]() {";"c})
                            s = sSEMPTY

                            For Each Myfilter In ar
                                ' Entries are trimmed before being compared with the item text,
                                ' but entries that are kept go back with their original spacing.
                                If Myfilter.Trim <> theObj.Text Then
                                    s += sSeparator + Myfilter
                                End If
                            Next
                            s = cEliminaIlPrimo(s, 1)
                            My.Settings.NameFilters = s

                            mnuFilter.Items.Remove(theObj)
                            Exit For
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hides every row whose layout fails the current filter. Row 0 is skipped, so Model stays
    ''' shown.
    ''' </summary>
    Public Sub RunFilter()
        Dim myLayout As Layout
        Using myTr As Transaction = NewTrans(Nothing)
            For Each LayoutGridrow As DataGridViewRow In LayoutGridView.Rows
                If LayoutGridrow.Index <> 0 Then
                    Try
                        myLayout = myTr.GetObject(LayoutGridrow.Tag, OpenMode.ForRead)
                        LayoutGridrow.Visible = isShownByFilter(myLayout)

                    Catch ex As Exception
                        ' A row whose layout cannot be opened means the grid is out of date. A
                        ' full rebuild replaces this pass, and it runs RunFilter again itself.
                        ManualUpdate(Nothing, Nothing)
                        Exit Sub
                    End Try
                End If
            Next
            updateStatusBar()
        End Using
    End Sub

#Disable Warning IDE1006 ' Stili di denominazione
    Private Function isShownByFilter(myLayout As Layout, Optional ThisRow As Object = Nothing) As Boolean
#Enable Warning IDE1006 ' Stili di denominazione

        If sCurFilter = sFilterDefaultName Then
            Return True
        Else
            If sCurFilter = sFilterVisibleName Then
                ' The Visible filter also sets the row's visibility directly, in addition to
                ' returning the result.
                Dim bLayoutIsOn As Boolean = isLayoutVisible(myLayout)
                SetRowVisible(RowByLayout(myLayout), bLayoutIsOn)
                Return bLayoutIsOn
            Else

                ' Any comma-separated pattern may match, and both sides are upper-cased, so
                ' matching ignores case. Example: "a*, ?1" shows "Arch" and "B1" but not "Plan".
                Dim ar() As String = sCurFilter.Split(New Char() {","c})

                Dim cur As String
                For Each cur In ar
                    cur = cur.Trim()
                    cur = cur.ToUpper()
                    If myLayout.LayoutName.ToUpper() Like cur Then
                        Return True
                    End If
                Next
                Return False
            End If
        End If
    End Function

#Disable Warning IDE1006 ' Stili di denominazione
    Private Function RowUnderMouseToClient(sender As DataGridView, thisPoint As Point) As DataGridViewRow
#Enable Warning IDE1006 ' Stili di denominazione
        ' Drag coordinates are in screen space and must be converted to client coordinates before
        ' the hit test. A RowIndex below 0 (header or empty area) gives Nothing.
        thisPoint = sender.PointToClient(thisPoint)
        Dim rI = sender.HitTest(thisPoint.X, thisPoint.Y).RowIndex
        If rI >= 0 Then
            Return sender.Rows(rI)
        Else
            Return Nothing
        End If
    End Function

    Private Sub expandAllRows(sender As Object, e As EventArgs) Handles LayoutGridView.SelectionChanged
        ' Skipped while a drag is in progress. Otherwise every row is reset to row 0's height with
        ' no divider, and the last selected non-Model row gets a 7-pixel divider as its drag
        ' handle.
        If dragYpos Is Nothing Then
            moveRow = Nothing
            updatingRowsHeight = True
            For Each Mcr As DataGridViewRow In LayoutGridView.Rows
                If Mcr.Selected AndAlso Mcr.Index > 0 Then
                    moveRow = Mcr
                End If
                Mcr.DividerHeight = 0
                Mcr.Height = LayoutGridView.Rows(0).Height
            Next
            If moveRow IsNot Nothing Then
                moveRow.DividerHeight = 7
                ' The divider height is added to the row, so the text area keeps the same height
                ' as the other rows.
                moveRow.Height += moveRow.DividerHeight
            End If
            updatingRowsHeight = False
        End If
    End Sub

#Disable Warning IDE1006 ' Stili di denominazione
    Private Sub BeginDrag(sender As Object, e As MouseEventArgs) Handles LayoutGridView.MouseMove
#Enable Warning IDE1006 ' Stili di denominazione

        ' Set by MouseDown on the handle. The first move after that starts the drag: the captured
        ' rows are selected again and the first selected row is passed as drag data.
        If CanDrag Then
            CanDrag = False
            dragYpos = e

            For Each layoutRow As DataGridViewRow In selectionWhileDrag
                layoutRow.Selected = True
            Next
            LayoutGridView.DoDragDrop(LayoutGridView.SelectedRows.Item(0), DragDropEffects.Move)

        Else

            Dim catchedRow As DataGridViewRow
            If moveRow IsNot Nothing Then
                catchedRow = Nothing
                Dim Hti As DataGridView.HitTestInfo = LayoutGridView.HitTest(e.X, e.Y)
                If Hti.RowIndex > 0 Then catchedRow = LayoutGridView.Rows(Hti.RowIndex)

                If catchedRow IsNot Nothing AndAlso catchedRow Is moveRow Then
                    ' The pointer is on the handle when it lies inside the divider band at the
                    ' bottom of moveRow. Example: height 27, RowY 100, divider 7: Y 122 gives 5,
                    ' which is under 7 and shows the move cursor, while Y 110 gives 17 and does
                    ' not.
                    If catchedRow.Height + Hti.RowY - e.Y < catchedRow.DividerHeight Then
                        LayoutGridView.Cursor = Cursors.SizeAll
                    Else
                        LayoutGridView.Cursor = Cursors.Default
                    End If
                Else
                    LayoutGridView.Cursor = Cursors.Default
                End If
                ' The captured selection is rebuilt on every move and stays filled only while the
                ' move cursor is showing.
                selectionWhileDrag.Clear()
                If LayoutGridView.Cursor = Cursors.SizeAll Then
                    For Each ltr As DataGridViewRow In LayoutGridView.Rows
                        If ltr.Selected And ltr.Visible Then
                            selectionWhileDrag.Add(ltr)
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    Private Sub LayoutGridView_MouseDown(sender As Object, e As MouseEventArgs) Handles LayoutGridView.MouseDown
        If LayoutGridView.Cursor = Cursors.SizeAll Then
            ' Only a left press while the move cursor shows arms the drag.
            If e.Button = MouseButtons.Left Then
                CanDrag = True
            End If
        End If
    End Sub
    Private Sub LayoutGridView_MouseUp(sender As Object, e As MouseEventArgs) Handles LayoutGridView.MouseUp
        CanDrag = False
        ' Releasing the mouse clears the drag state.
        dragYpos = Nothing
    End Sub

    Private Sub LayoutGridView_DragEnter(sender As Object, e As DragEventArgs) Handles LayoutGridView.DragEnter
        e.Effect = DragDropEffects.Move
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    Private Sub LayoutGridView_DragDrop(sender As Object, e As DragEventArgs) Handles LayoutGridView.DragDrop

#Enable Warning IDE1006 ' Stili di denominazione
        Freeze = True
        Dim mc As DataGridView = LayoutGridView
        Dim rowToMove As DataGridViewRow
        Dim newRow As DataGridViewRow
        Dim toRowIndex As Int32 = -1

        ' Remove and insert row if the drop location is 
        ' in the grid and not over header.
        rowToMove = RowUnderMouseToClient(LayoutGridView, New Point(e.X, e.Y))
        If rowToMove Is Nothing Then
            ' A drop outside any row is placed after row 0 when it lands above the drag start, and
            ' at the end of the grid otherwise.
            If mc.PointToClient(New Point(e.X, e.Y)).Y < dragYpos.Y Then
                rowToMove = mc.Rows(0)
                toRowIndex = 0
            Else
                rowToMove = mc.Rows(mc.Rows.Count - 1)
                toRowIndex = -1
            End If
        Else
            ' A drop onto a row that is itself being moved changes nothing and jumps to the
            ' cleanup.
            If rowToMove.Selected Then GoTo 1
            toRowIndex = rowToMove.Index
        End If

        Dim sampleRow As DataGridViewRow = rowToMove
        For Each layRow As DataGridViewRow In selectionWhileDrag
            ' Clones are filled in with the Tag and name before insertion. Each clone is inserted
            ' after the previous one, so the block keeps its order below the target row.
            newRow = layRow.Clone()
            newRow.Tag = layRow.Tag
            newRow.Cells(0).Value = layRow.Cells(0).Value


            If toRowIndex = -1 Then
                mc.Rows.Add(newRow)
            Else
                mc.Rows.Insert(toRowIndex + 1, newRow)
                toRowIndex = toRowIndex + 1
            End If
            newRow.Selected = True
        Next
        ' The original rows are removed only after all clones are in place, so the target index
        ' stays valid while inserting.
        For Each layRow As DataGridViewRow In selectionWhileDrag
            mc.Rows.Remove(layRow)
        Next
        Dim topRow As Int32 = sampleRow.Index
        ' The scroll anchor is the first unfrozen visible row from the target onward. If none
        ' exists, only the cleanup runs.
        Do While True
            If Not sampleRow.Frozen AndAlso sampleRow.Visible Then
                Exit Do
            End If
            Try
                sampleRow = mc.Rows(sampleRow.Index + 1)
            Catch ex As Exception
                GoTo 1
            End Try
        Loop
        topRow = sampleRow.Index
        ' bottomRow is moved to the end of the moved block, then back by one screen of rows, and
        ' is never above topRow. The grid scrolls only when the first displayed row lies outside
        ' that range.
        Dim bottomRow As Integer = ExtendRangeBySignedVisibleCount(LayoutGridView, topRow, selectionWhileDrag.Count + 1)

        If bottomRow = -1 Then
            bottomRow = mc.Rows.Count - 1
        End If
        bottomRow = ExtendRangeBySignedVisibleCount(LayoutGridView, bottomRow, -mc.DisplayedRowCount(False))
        ' se sta tutto nella griglia
        If bottomRow = -1 Then
            bottomRow = topRow
        ElseIf bottomRow > topRow Then
            bottomRow = topRow
        End If

        If mc.FirstDisplayedScrollingRowIndex < bottomRow OrElse mc.FirstDisplayedScrollingRowIndex > topRow Then
            mc.FirstDisplayedScrollingRowIndex = topRow
        End If
        ' The new row order becomes the layout tab order in the drawing.
        SaveToTabOrders()
1:
        dragYpos = Nothing
        expandAllRows(Nothing, Nothing)
        Freeze = False
    End Sub

#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Steps from index towards the sign of signedCount and returns the row where that many visible
    ''' rows have been counted. It returns -1 if it runs past either end, or index itself when the
    ''' count is 0. Example: from 3 with count 2, row 4 hidden and rows 5 and 6 visible, it returns
    ''' 6.
    ''' </summary>
    Private Function ExtendRangeBySignedVisibleCount(GridView As DataGridView, index As Integer, signedCount As Integer) As Integer
#Enable Warning IDE1006 ' Stili di denominazione
        Dim actualVisibleRows As Int32 = 0
        Dim Sense As Int32

        If signedCount < 0 Then
            Sense = -1
        Else
            Sense = 1
        End If
        If signedCount = 0 Then
            Return index
        End If
        Do While True
            index = index + Sense
            If index = -1 Then
                Return -1
            End If
            If index >= GridView.Rows.Count Then
                Return -1
            End If
            If GridView.Rows(index).Visible Then

                actualVisibleRows += Sense
                If actualVisibleRows = signedCount Then
                    Return index
                End If
            End If
        Loop
    End Function

    ''' <summary>
    ''' Writes each row's grid index as its layout's tab order, so the palette order becomes the tab
    ''' order. Hidden rows also count, and Model at row 0 is not written.
    ''' </summary>
    Public Sub SaveToTabOrders()

        Using myTr As Transaction = NewTrans(Nothing)
            For Each LayoutGridrow As DataGridViewRow In LayoutGridView.Rows
                If LayoutGridrow.Index <> 0 Then
                    Dim layoutId As ObjectId = LayoutGridrow.Tag
                    Dim myLay As Layout = myTr.GetObject(layoutId, OpenMode.ForWrite)
                    myLay.TabOrder = LayoutGridrow.Index
                End If
            Next
            myTr.Commit()
        End Using
        repaint()
    End Sub

    Private Sub LayoutGridView_RowHeightChanged(sender As Object, e As DataGridViewRowEventArgs) _
            Handles LayoutGridView.RowHeightChanged
        ' Setting each row's height raises this event again. The flag makes those nested calls
        ' return at once.
        If Not updatingRowsHeight Then
            updatingRowsHeight = True
            ' The font is scaled to 60 percent of the row height, capped at the status label's
            ' font size. Example: a 20-pixel row gives 12, and with an 8.25 status font, 8.25 is
            ' used.
            Dim fH As Single = Math.Min(e.Row.Height * 0.6, lbStatus.Font.Size)
            Dim F0 As Font = LayoutGridView.DefaultCellStyle.Font
            Dim F2 As Font = New System.Drawing.Font(F0.Name, fH, F0.Style, F0.Unit)
            LayoutGridView.DefaultCellStyle.Font = F2
            bwCellStyle.Font = F2
            For Each Mcr As DataGridViewRow In LayoutGridView.Rows
                ' Every row takes the resized row's height plus its own divider, so the drag
                ' handle row stays taller by its divider.
                Mcr.Height = e.Row.Height + Mcr.DividerHeight
            Next

            ' The height is saved in settings, and EnumLayouts applies it to row 0 on the next
            ' rebuild.
            My.Settings.RowHeight = e.Row.Height
            My.Settings.Save()
            updatingRowsHeight = False
        End If
    End Sub
#Disable Warning IDE1006 ' Stili di denominazione
    Private Sub CancelEdit(sender As Object, e As EventArgs)
#Enable Warning IDE1006 ' Stili di denominazione
        If LayoutGridView.IsCurrentCellInEditMode Then
            LayoutGridView.CancelEdit()
            ' The handler detaches itself after cancelling, so it acts only once for each time it
            ' is attached.
            RemoveHandler Me.MouseLeave, AddressOf CancelEdit

        End If
    End Sub

    Private Sub ucLayouts_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, LayoutGridView.KeyDown, cmdActivate.KeyDown
        If e.KeyCode = Keys.F1 Then
            ' F1 opens the manual for the grid, the control and the activation button.
            System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath + sManual)
        End If
    End Sub

    Private Sub ucLayouts_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave, LayoutGridView.MouseLeave

        ' When the pointer leaves the palette or grid, keyboard focus goes back to the main
        ' application window.
        BricscadApp.MainWindow.Focus()
    End Sub
#End Region

End Class
