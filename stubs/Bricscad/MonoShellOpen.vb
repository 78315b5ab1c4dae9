' Stand-in for Process.Start(document) under Mono, whose shell execution on Linux gives up with
' "Access denied" after finding xdg-open instead of running it. Applied with Lib.Harmony when the host
' stand-in starts: an existing file is handed to xdg-open, as Mono means to do.
Imports HarmonyLib

Public Module MonoShellOpen
    Friend Sub Apply()
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim start = AccessTools.Method(GetType(Process), "Start", {GetType(String)})
        Call New Harmony("stubs.monoshellopen").Patch(start, New HarmonyMethod(GetType(MonoShellOpen), NameOf(Prefix)))
    End Sub

    Public Function Prefix(fileName As String, ByRef __result As Process) As Boolean
        If Not IO.File.Exists(fileName) Then Return True
        __result = Process.Start(New ProcessStartInfo("xdg-open", """" & fileName & """") With {.UseShellExecute = False})
        Return False
    End Function
End Module
