' Stand-in for the CAD host's application API (Bricscad.*): drawings, command line and palettes,
' with only the members that the palette calls. Not the host's code; the host is not rebuilt.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices
    Public NotInheritable Class Application
        Shared Sub New()
            MonoSortPatch.Apply()
            MonoShellOpen.Apply()
            MonoCellValidatedOrder.Apply()
            MonoGridMouse.Apply()
            MonoMenuKeys.Apply()
        End Sub
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property MainWindow As New Bricscad.Windows.Window
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentDestroyedEventArgs
        Inherits EventArgs
        Public ReadOnly Property FileName As String
        Public Sub New(fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

    Public Class DocumentCollection
        Private ReadOnly docs As New List(Of Document)
        Private active As Document
        Public Event DocumentActivated As EventHandler(Of DocumentCollectionEventArgs)
        Public Event DocumentDestroyed As EventHandler(Of DocumentDestroyedEventArgs)

        Public ReadOnly Property Count As Integer
            Get
                Return docs.Count
            End Get
        End Property

        Public Property MdiActiveDocument As Document
            Get
                Return active
            End Get
            Set(value As Document)
                If value IsNot active Then
                    active = value
                    If value IsNot Nothing Then RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(value))
                End If
            End Set
        End Property

        ''' <summary>Opens a new drawing holding Model and the paper layouts named, and activates it.</summary>
        Public Function Add(ParamArray layoutNames() As String) As Document
            Dim doc As New Document("Drawing" & (docs.Count + 1) & ".dwg", New Database(layoutNames))
            docs.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function

        Friend Sub Close(doc As Document)
            docs.Remove(doc)
            If doc Is active Then active = Nothing
            RaiseEvent DocumentDestroyed(Me, New DocumentDestroyedEventArgs(doc.Name))
            If active Is Nothing Then MdiActiveDocument = docs.LastOrDefault()
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New Bricscad.EditorInput.Editor
        Friend Sub New(name As String, db As Database)
            Me.Name = name
            Database = db
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
        Public Sub CloseAndDiscard()
            Application.DocumentManager.Close(Me)
        End Sub
    End Class

    Public Class DocumentLock
        Implements IDisposable
        ''' <summary>
        ''' In this stub LockDocument locks nothing and Dispose releases nothing, unlike the host,
        ''' whose lock keeps the drawing from other changes until it is disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Class Editor
        ''' <summary>The host's command line is standard output here.</summary>
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
    End Class
End Namespace

Namespace Bricscad.Windows
    Public Enum StateEventIndex
        Show
        Hide
    End Enum

    Public Class PaletteSetStateEventArgs
        Inherits EventArgs
        Public ReadOnly Property NewState As StateEventIndex
        Public Sub New(state As StateEventIndex)
            NewState = state
        End Sub
    End Class

    ''' <summary>A tool window; StateChanged tells Show once its controls are shown, and Hide.</summary>
    Public Class PaletteSet
        Private ReadOnly window As New Form With {.FormBorderStyle = FormBorderStyle.SizableToolWindow, .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.Manual, .Location = New Point(520, 40)}
        Public Event StateChanged As EventHandler(Of PaletteSetStateEventArgs)
        ''' <summary>
        ''' Stored but never read in this stub, so it has no effect on the window, whereas the
        ''' host's palette keeps keyboard focus while it is set.
        ''' </summary>
        Public Property KeepFocus As Boolean

        Public Sub New(name As String)
            window.Text = name
            AddHandler window.FormClosing, Sub(s, e)
                                               e.Cancel = True
                                               Visible = False
                                           End Sub
        End Sub

        Public Sub Add(name As String, control As Control)
            control.Dock = DockStyle.Fill
            window.Controls.Add(control)
        End Sub

        Public Property Size As Size
            Get
                Return window.Size
            End Get
            Set(value As Size)
                window.Size = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return window.Visible
            End Get
            Set(value As Boolean)
                If value = window.Visible Then Return
                window.Visible = value
                RaiseEvent StateChanged(Me, New PaletteSetStateEventArgs(If(value, StateEventIndex.Show, StateEventIndex.Hide)))
            End Set
        End Property

        Public Sub Close()
            Visible = False
        End Sub
    End Class
End Namespace
