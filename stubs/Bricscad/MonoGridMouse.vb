' Stand-in for five .NET Framework behaviours of the DataGridView's mouse handling under Mono, applied
' with Lib.Harmony when the host stand-in starts. Mono's HitTest gives the point's own Y as RowY (and
' X as ColumnX) where .NET gives the top of the row (and the left of the column); Mono's OnMouseMove
' sets its own cursor after the MouseMove handlers ran, so a cursor that a handler chose is lost; Mono
' starts resizing a row from the lower edge of its cells, even a row whose Resizable is False; a click
' on the current cell begins editing it whatever the EditMode; and while DoDragDrop runs, Mono still
' raises MouseMove on the controls under the pointer. Here RowY and ColumnX are the row's top and the column's left, a
' handler's cursor stays, only resizable rows resize, a click begins editing only in EditOnEnter mode,
' and no MouseMove is raised while a drag runs.
Imports System.Reflection
Imports HarmonyLib

Public Module MonoGridMouse
    Private ReadOnly rowY As FieldInfo = AccessTools.Field(GetType(DataGridView.HitTestInfo), "rowY")
    Private ReadOnly columnX As FieldInfo = AccessTools.Field(GetType(DataGridView.HitTestInfo), "columnX")
    Private cursorBefore, cursorChosen As Cursor
    Private dragging As Boolean

    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim patcher As New Harmony("stubs.monogridmouse")
        Dim this = GetType(MonoGridMouse)
        patcher.Patch(AccessTools.Method(GetType(DataGridView), "HitTest"), postfix:=New HarmonyMethod(this, NameOf(HitTested)))
        patcher.Patch(AccessTools.Method(GetType(Control), "OnMouseMove"), New HarmonyMethod(this, NameOf(HandlersStart)), New HarmonyMethod(this, NameOf(HandlersDone)))
        patcher.Patch(AccessTools.Method(GetType(DataGridView), "OnMouseMove"), postfix:=New HarmonyMethod(this, NameOf(Moved)))
        patcher.Patch(AccessTools.Method(GetType(DataGridView), "SetCurrentCellAddressCore"), New HarmonyMethod(this, NameOf(SettingCurrentCell)))
        patcher.Patch(AccessTools.Method(GetType(DataGridView), "MouseOverRowResize"), postfix:=New HarmonyMethod(this, NameOf(OverRowResize)))
        patcher.Patch(AccessTools.Method(GetType(Control), "DoDragDrop"), New HarmonyMethod(this, NameOf(DragStarts)), finalizer:=New HarmonyMethod(this, NameOf(DragEnds)))
    End Sub

    Public Sub HitTested(__instance As DataGridView, __result As DataGridView.HitTestInfo)
        If __result.RowIndex >= 0 Then rowY.SetValue(__result, __instance.GetRowDisplayRectangle(__result.RowIndex, False).Y)
        If __result.ColumnIndex >= 0 Then columnX.SetValue(__result, __instance.GetColumnDisplayRectangle(__result.ColumnIndex, False).X)
    End Sub

    Public Function HandlersStart(__instance As Control) As Boolean
        If TypeOf __instance Is DataGridView Then cursorBefore = __instance.Cursor
        Return Not dragging
    End Function

    Public Sub HandlersDone(__instance As Control)
        If TypeOf __instance Is DataGridView Then cursorChosen = If(__instance.Cursor Is cursorBefore, Nothing, __instance.Cursor)
    End Sub

    Public Sub Moved(__instance As DataGridView)
        If cursorChosen IsNot Nothing Then __instance.Cursor = cursorChosen
    End Sub

    Public Sub SettingCurrentCell(__instance As DataGridView, ByRef throughMouseClick As Boolean)
        If __instance.EditMode <> DataGridViewEditMode.EditOnEnter Then throughMouseClick = False
    End Sub

    Public Sub OverRowResize(__instance As DataGridView, row As Integer, ByRef __result As Boolean)
        __result = __result AndAlso __instance.Rows(row).Resizable = DataGridViewTriState.True
    End Sub

    Public Sub DragStarts()
        dragging = True
    End Sub

    Public Sub DragEnds()
        dragging = False
    End Sub
End Module
