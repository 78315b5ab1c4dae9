' Stand-in for .NET Framework's KeyDown of an open drop-down menu under Mono, which hands the keys
' pressed in an open menu to the menu's own navigation and drops the rest: its KeyDown is never raised.
' Applied with Lib.Harmony when the host stand-in starts: a key that the open menu did not use raises
' its KeyDown, as on .NET Framework.
Imports System.Reflection
Imports HarmonyLib

Public Module MonoMenuKeys
    Private ReadOnly onKeyDown As MethodInfo = AccessTools.Method(GetType(Control), "OnKeyDown")

    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim preProcess = AccessTools.Method(GetType(Control), "PreProcessControlMessageInternal")
        Call New Harmony("stubs.monomenukeys").Patch(preProcess, postfix:=New HarmonyMethod(GetType(MonoMenuKeys), NameOf(PreProcessed)))
    End Sub

    Public Sub PreProcessed(__instance As Control, ByRef msg As Message, ByRef __result As PreProcessControlState)
        Const WM_KEYDOWN = &H100
        If TypeOf __instance IsNot ToolStripDropDown OrElse msg.Msg <> WM_KEYDOWN OrElse __result = PreProcessControlState.MessageProcessed Then Return
        Dim e As New KeyEventArgs(CType(msg.WParam.ToInt32(), Keys) Or Control.ModifierKeys)
        onKeyDown.Invoke(__instance, {e})
        If e.Handled Then __result = PreProcessControlState.MessageProcessed
    End Sub
End Module
