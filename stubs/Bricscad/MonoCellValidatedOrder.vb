' Stand-in for the .NET Framework order of a DataGridView's CommitEdit under Mono, which raises
' CellValidated before it stores the edited value, so a handler that sets the cell's value there is
' overwritten. Applied with Lib.Harmony when the host stand-in starts: CellValidated is raised once the
' value is stored, as on .NET Framework.
Imports System.Reflection
Imports HarmonyLib

Public Module MonoCellValidatedOrder
    Private ReadOnly onCellValidated As MethodInfo = AccessTools.Method(GetType(DataGridView), "OnCellValidated")
    Private ReadOnly deferred As New Stack(Of DataGridViewCellEventArgs)

    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim patcher As New Harmony("stubs.monocellvalidatedorder")
        Dim commit = AccessTools.Method(GetType(DataGridView), "CommitEdit", {GetType(DataGridViewDataErrorContexts)})
        patcher.Patch(commit, New HarmonyMethod(GetType(MonoCellValidatedOrder), NameOf(CommitStarts)), New HarmonyMethod(GetType(MonoCellValidatedOrder), NameOf(CommitEnds)))
        patcher.Patch(onCellValidated, New HarmonyMethod(GetType(MonoCellValidatedOrder), NameOf(Validated)))
    End Sub

    Public Sub CommitStarts()
        deferred.Push(Nothing)
    End Sub

    ''' <summary>Inside CommitEdit, CellValidated waits until the value is stored.</summary>
    Public Function Validated(e As DataGridViewCellEventArgs) As Boolean
        If deferred.Count = 0 Then Return True
        deferred.Pop()
        deferred.Push(e)
        Return False
    End Function

    Public Sub CommitEnds(__instance As DataGridView)
        Dim e = deferred.Pop()
        If e IsNot Nothing Then onCellValidated.Invoke(__instance, {e})
    End Sub
End Module
