' Stand-in for the .NET Framework behaviour of DataGridView.Sort(column, direction) under Mono, whose
' own version compares the cells' text and never raises SortCompare. Applied with Lib.Harmony when the
' host stand-in starts: each pair of rows is put to SortCompare, and the grid then takes that order.
Imports System.ComponentModel
Imports System.Reflection
Imports HarmonyLib

Public Module MonoSortPatch
    Private ReadOnly onSortCompare As MethodInfo = AccessTools.Method(GetType(DataGridView), "OnSortCompare")
    Private ReadOnly sortRows As MethodInfo = AccessTools.Method(GetType(DataGridViewRowCollection), "Sort", {GetType(IComparer)})

    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim sort = AccessTools.Method(GetType(DataGridView), "Sort", {GetType(DataGridViewColumn), GetType(ListSortDirection)})
        Call New Harmony("stubs.monosortpatch").Patch(sort, New HarmonyMethod(GetType(MonoSortPatch), NameOf(Prefix)))
    End Sub

    ''' <summary>Row indexes are those of the untouched grid while SortCompare is asked.</summary>
    Public Function Prefix(__instance As DataGridView, dataGridViewColumn As DataGridViewColumn, direction As ListSortDirection) As Boolean
        Dim grid = __instance
        If grid.DataSource IsNot Nothing OrElse Not grid.EndEdit() Then Return True
        Dim col = dataGridViewColumn.Index
        Dim order = Enumerable.Range(0, grid.Rows.Count).ToList()
        order.Sort(Function(i, j)
                       If i = j Then Return 0
                       Dim v1 = grid.Rows(i).Cells(col).Value, v2 = grid.Rows(j).Cells(col).Value
                       Dim e As New DataGridViewSortCompareEventArgs(dataGridViewColumn, v1, v2, i, j)
                       onSortCompare.Invoke(grid, {e})
                       Dim result = If(e.Handled, e.SortResult, Comparer.Default.Compare(v1, v2))
                       Return If(direction = ListSortDirection.Descending, -result, result)
                   End Function)
        Dim rank As New Dictionary(Of DataGridViewRow, Integer)
        For position = 0 To order.Count - 1
            rank(grid.Rows(order(position))) = position
        Next
        sortRows.Invoke(grid.Rows, {New RankComparer(rank)})
        grid.Invalidate()
        Return False
    End Function

    Private Class RankComparer
        Implements IComparer
        Private ReadOnly rank As Dictionary(Of DataGridViewRow, Integer)
        Public Sub New(rank As Dictionary(Of DataGridViewRow, Integer))
            Me.rank = rank
        End Sub
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return rank(x).CompareTo(rank(y))
        End Function
    End Class
End Module
