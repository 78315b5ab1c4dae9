' Stand-in for the CAD host program: its main window shows the active drawing's layout tabs, and
' Main plays the host's part in loading the plug-in and running its command. Not the host's code.
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

Namespace Bricscad.Windows
    ''' <summary>The host's main window: the active drawing's layout tabs, in tab order.</summary>
    Public Class Window
        Inherits Form
        Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Bottom, .Height = 24}
        Private db As Database
        Private showing As Boolean

        Public Sub New()
            Text = "CAD host stand-in"
            Size = New Size(500, 300)
            StartPosition = FormStartPosition.Manual
            Location = New Point(10, 40)
            Controls.Add(tabs)
            AddHandler Application.DocumentManager.DocumentActivated, Sub() ShowTabs()
            AddHandler Application.DocumentManager.DocumentDestroyed, Sub() ShowTabs()
            AddHandler LayoutManager.Current.LayoutSwitched, Sub() ShowTabs()
            AddHandler tabs.SelectedIndexChanged, Sub()
                                                      If Not showing AndAlso tabs.SelectedTab IsNot Nothing Then
                                                          LayoutManager.Current.CurrentLayout = tabs.SelectedTab.Text
                                                      End If
                                                  End Sub
            ShowTabs()
        End Sub

        Private Sub ShowTabs()
            If db IsNot Nothing Then
                RemoveHandler db.ObjectAppended, AddressOf LayoutsChanged
                RemoveHandler db.ObjectModified, AddressOf LayoutsChanged
                RemoveHandler db.ObjectErased, AddressOf LayoutsChanged
            End If
            Dim doc = Application.DocumentManager.MdiActiveDocument
            db = doc?.Database
            showing = True
            tabs.TabPages.Clear()
            If db IsNot Nothing Then
                AddHandler db.ObjectAppended, AddressOf LayoutsChanged
                AddHandler db.ObjectModified, AddressOf LayoutsChanged
                AddHandler db.ObjectErased, AddressOf LayoutsChanged
                Text = doc.Name
                For Each lay In db.Live.OrderBy(Function(l) l.TabOrder)
                    tabs.TabPages.Add(lay.LayoutName)
                    If lay Is db.Current Then tabs.SelectedIndex = tabs.TabCount - 1
                Next
            End If
            showing = False
        End Sub

        Private Sub LayoutsChanged(sender As Object, e As ObjectEventArgs)
            If TypeOf e.DBObject Is Layout Then ShowTabs()
        End Sub
    End Class
End Namespace

Public Module Program
    ''' <summary>Opens a drawing with the layouts named (Layout1 and Layout2 when none are),
    ''' shows the main window, then loads App.dll from this folder and runs its command.</summary>
    <STAThread>
    Public Sub Main(args As String())
        Application.DocumentManager.Add(If(args.Length > 0, args, {"Layout1", "Layout2"}))
        Dim mainWindow = Application.MainWindow
        AddHandler mainWindow.Shown, Sub() RunCommands(Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.dll")))
        System.Windows.Forms.Application.Run(mainWindow)
    End Sub

    ''' <summary>Runs each command that the plug-in registers with CommandMethod, as the host does.</summary>
    Public Sub RunCommands(plugin As Assembly)
        For Each t In plugin.GetTypes()
            For Each m In t.GetMethods()
                If m.GetCustomAttributes(GetType(Teigha.Runtime.CommandMethodAttribute), False).Length > 0 Then
                    m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(t)), Nothing)
                End If
            Next
        Next
    End Sub
End Module
