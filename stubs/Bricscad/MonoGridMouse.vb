' Stand-in for two .NET Framework behaviours of the DataGridView's mouse handling under Mono, applied
' with Lib.Harmony when the host stand-in starts. Mono's HitTest gives the point's own Y as RowY (and
' X as ColumnX) where .NET gives the top of the row (and the left of the column); and Mono's
' OnMouseMove sets its own cursor after the MouseMove handlers ran, so a cursor that a handler chose
' is lost. Here RowY and ColumnX are the row's top and the column's left, and a handler's cursor stays.
Imports System.Reflection
Imports HarmonyLib

Public Module MonoGridMouse
    Private ReadOnly rowY As FieldInfo = AccessTools.Field(GetType(DataGridView.HitTestInfo), "rowY")
    Private ReadOnly columnX As FieldInfo = AccessTools.Field(GetType(DataGridView.HitTestInfo), "columnX")
    Private cursorBefore, cursorChosen As Cursor

    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim patcher As New Harmony("stubs.monogridmouse")
        patcher.Patch(AccessTools.Method(GetType(DataGridView), "HitTest"), postfix:=New HarmonyMethod(GetType(MonoGridMouse), NameOf(HitTested)))
        patcher.Patch(AccessTools.Method(GetType(Control), "OnMouseMove"), New HarmonyMethod(GetType(MonoGridMouse), NameOf(HandlersStart)),
                      New HarmonyMethod(GetType(MonoGridMouse), NameOf(HandlersDone)))
        patcher.Patch(AccessTools.Method(GetType(DataGridView), "OnMouseMove"), postfix:=New HarmonyMethod(GetType(MonoGridMouse), NameOf(Moved)))
    End Sub

    Public Sub HitTested(__instance As DataGridView, __result As DataGridView.HitTestInfo)
        If __result.RowIndex >= 0 Then rowY.SetValue(__result, __instance.GetRowDisplayRectangle(__result.RowIndex, False).Y)
        If __result.ColumnIndex >= 0 Then columnX.SetValue(__result, __instance.GetColumnDisplayRectangle(__result.ColumnIndex, False).X)
    End Sub

    Public Sub HandlersStart(__instance As Control)
        If TypeOf __instance Is DataGridView Then cursorBefore = __instance.Cursor
    End Sub

    Public Sub HandlersDone(__instance As Control)
        If TypeOf __instance Is DataGridView Then cursorChosen = If(__instance.Cursor Is cursorBefore, Nothing, __instance.Cursor)
    End Sub

    Public Sub Moved(__instance As DataGridView)
        If cursorChosen IsNot Nothing Then __instance.Cursor = cursorChosen
    End Sub
End Module
