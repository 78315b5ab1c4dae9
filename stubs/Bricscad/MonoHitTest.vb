' Stand-in for the .NET Framework result of DataGridView.HitTest under Mono, whose HitTestInfo gives the
' point's own Y as RowY (and X as ColumnX) where .NET gives the top of the row (and the left of the
' column). Applied with Lib.Harmony when the host stand-in starts.
Imports System.Reflection
Imports HarmonyLib

Public Module MonoHitTest
    Private ReadOnly rowY As FieldInfo = AccessTools.Field(GetType(DataGridView.HitTestInfo), "rowY")
    Private ReadOnly columnX As FieldInfo = AccessTools.Field(GetType(DataGridView.HitTestInfo), "columnX")

    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Call New Harmony("stubs.monohittest").Patch(AccessTools.Method(GetType(DataGridView), "HitTest"), postfix:=New HarmonyMethod(GetType(MonoHitTest), NameOf(HitTested)))
    End Sub

    Public Sub HitTested(__instance As DataGridView, __result As DataGridView.HitTestInfo)
        If __result.RowIndex >= 0 Then rowY.SetValue(__result, __instance.GetRowDisplayRectangle(__result.RowIndex, False).Y)
        If __result.ColumnIndex >= 0 Then columnX.SetValue(__result, __instance.GetColumnDisplayRectangle(__result.ColumnIndex, False).X)
    End Sub
End Module
