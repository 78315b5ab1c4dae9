Imports Bricscad.Windows
Imports Teigha.Runtime

''' <summary>
''' The plug-in's start: the host runs its command, which opens the Layouts palette.
''' </summary>
Public Class Commands
    Public Shared ps As PaletteSet
    Public Shared JTBW_License As New Licensing.License
    Public Shared ReadOnly sVersion As String = GetType(Commands).Assembly.GetName().Version.ToString()
    ''' <summary>
    ''' True only while the maker's suite is running; nothing here sets it.
    ''' </summary>
    Public Shared bJTBWActive As Boolean

    ''' <summary>
    ''' ps is created before the palette's control, which reads it while it is constructed.
    ''' </summary>
    <CommandMethod("LAYOUTSPALETTE")>
    Public Sub ShowLayoutsPalette()
        If ps Is Nothing Then
            ps = New PaletteSet(sFenrotorWarning)
            ps.Size = New Size(My.Settings.FormWidth, 450)
            ps.Add(sFenrotorWarning, New ucLayouts())
        End If
        ps.Visible = True
    End Sub
End Class
