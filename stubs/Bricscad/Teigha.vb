' Stand-in for the CAD host's database API (Teigha.*): a drawing held in memory, with only the
' members that the palette calls. Not the host's code; it does the work the palette relies on.
Imports Bricscad.ApplicationServices

Namespace Teigha.Runtime
    ''' <summary>
    ''' Only the global name can be given in this stub; the host's attribute also has constructors
    ''' taking a group name and command flags.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return If(IsNull, "(0)", "(" & Target.Handle & ")")
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Inherits Collections.ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class DBObject
        Private Shared lastHandle As Long
        ''' <summary>
        ''' In this stub handles come from one counter shared by every database, whereas the host
        ''' numbers handles within each drawing.
        ''' </summary>
        Friend ReadOnly Handle As Long = Threading.Interlocked.Increment(lastHandle)
        Friend Db As Database
        Public Property IsErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        ''' <summary>
        ''' Empty in this stub, unlike the host, where it turns an object opened for read into one
        ''' opened for write; here every object can be changed however it was opened.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        ''' <summary>A change made inside a transaction is told when it commits, else at once.</summary>
        Protected Sub Changed()
            If Db Is Nothing Then Return
            If Db.OpenTransactions > 0 Then
                If Not Db.Pending.Contains(Me) Then Db.Pending.Add(Me)
            Else
                Db.RaiseModified(Me)
            End If
        End Sub

        Public Shared Operator =(a As DBObject, b As DBObject) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As DBObject, b As DBObject) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class Viewport
        Inherits DBObject
        Public Property [On] As Boolean = True
    End Class

    Public Class Layout
        Inherits DBObject
        Private name As String
        Private order As Integer
        Friend ReadOnly Viewports As New List(Of Viewport)

        Public Property LayoutName As String
            Get
                Return name
            End Get
            Set(value As String)
                name = value
                Changed()
            End Set
        End Property

        Public Property TabOrder As Integer
            Get
                Return order
            End Get
            Set(value As Integer)
                order = value
                Changed()
            End Set
        End Property

        Public Function GetViewports() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each vp In Viewports
                ids.Add(vp.ObjectId)
            Next
            Return ids
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(e As DBDictionaryEntry) As DictionaryEntry
            Return New DictionaryEntry(e.Key, e.Value)
        End Operator
    End Structure

    ''' <summary>The layout dictionary: the drawing's layouts that are not erased, by name.</summary>
    Public Class DBDictionary
        Inherits DBObject

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id = Db.FindLayout(name)
                If id.IsNull Then Throw New KeyNotFoundException(name)
                Return id
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry)
            Return Db.Live.OrderBy(Function(l) l.LayoutName, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(l) New DBDictionaryEntry(l.LayoutName, l.ObjectId)).GetEnumerator()
        End Function
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property DBObject As DBObject
        Public Sub New(o As DBObject)
            DBObject = o
        End Sub
    End Class

    Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs
        ''' <summary>
        ''' Always True in this stub, whereas the host also raises the event with False when an
        ''' erase is undone.
        ''' </summary>
        Public ReadOnly Property Erased As Boolean = True
        Public Sub New(o As DBObject)
            MyBase.New(o)
        End Sub
    End Class

    Public Class Database
        Friend ReadOnly Layouts As New List(Of Layout)
        Friend ReadOnly Pending As New List(Of DBObject)
        Friend OpenTransactions As Integer
        Friend Current As Layout
        Private ReadOnly dictionary As New DBDictionary With {.Db = Me}

        Public Event ObjectAppended As EventHandler(Of ObjectEventArgs)
        Public Event ObjectModified As EventHandler(Of ObjectEventArgs)
        Public Event ObjectErased As EventHandler(Of ObjectErasedEventArgs)

        ''' <summary>A drawing holding Model and the paper layouts named, in that tab order.</summary>
        Public Sub New(ParamArray layoutNames() As String)
            Append("Model", 0)
            For Each name In layoutNames
                Append(name, Layouts.Count).Viewports.Add(New Viewport)
            Next
            Current = Layouts(Math.Min(1, Layouts.Count - 1))
        End Sub

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return dictionary.ObjectId
            End Get
        End Property

        Public ReadOnly Property TransactionManager As New TransactionManager(Me)

        Friend Function Append(name As String, tabOrder As Integer) As Layout
            Dim lay As New Layout With {.LayoutName = name, .TabOrder = tabOrder, .Db = Me}
            Layouts.Add(lay)
            Return lay
        End Function

        Friend Function Live() As IEnumerable(Of Layout)
            Return Layouts.Where(Function(l) Not l.IsErased)
        End Function

        Friend Function FindLayout(name As String) As ObjectId
            Dim lay = Live.FirstOrDefault(Function(l) String.Equals(l.LayoutName, name, StringComparison.OrdinalIgnoreCase))
            Return If(lay Is Nothing, New ObjectId, lay.ObjectId)
        End Function

        Friend Sub RaiseAppended(o As DBObject)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(o))
        End Sub

        Friend Sub RaiseModified(o As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(o))
        End Sub

        Friend Sub RaiseErased(o As DBObject)
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(o))
        End Sub

        Friend Sub FlushPending()
            Dim changed = Pending.ToArray()
            Pending.Clear()
            For Each o In changed
                RaiseModified(o)
            Next
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database
        Friend Sub New(db As Database)
            Me.db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>Objects are changed in place; Commit tells the changes made meanwhile.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly db As Database
        Private open As Boolean = True

        Friend Sub New(db As Database)
            Me.db = db
            db.OpenTransactions += 1
        End Sub

        ''' <summary>
        ''' The mode is ignored in this stub and the object itself is returned, so changing one
        ''' opened ForRead succeeds, where the host throws eNotOpenForWrite.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.IsNull Then Throw New ArgumentNullException(NameOf(id))
            If id.Target.IsErased Then Throw New InvalidOperationException("eWasErased")
            Return id.Target
        End Function

        Public Sub Commit()
            Dispose()
            If db.OpenTransactions = 0 Then db.FlushPending()
        End Sub

        ''' <summary>
        ''' Disposing without Commit keeps every change in this stub, unlike the host, which aborts
        ''' the transaction and undoes them; changes still pending are only told at a later commit.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If open Then
                open = False
                db.OpenTransactions -= 1
            End If
        End Sub
    End Class

    ''' <summary>Works on the active drawing's layouts, as the host's does.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager
        Public Event LayoutSwitched As EventHandler

        Private ReadOnly Property Db As Database
            Get
                Return Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property

        Public Property CurrentLayout As String
            Get
                Return Db.Current.LayoutName
            End Get
            Set(value As String)
                Dim lay As Layout = Db.FindLayout(value).Target
                If lay Is Nothing Then Throw New ArgumentException("eKeyNotFound: " & value)
                If lay IsNot Db.Current Then
                    Db.Current = lay
                    RaiseEvent LayoutSwitched(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public ReadOnly Property LayoutCount As Integer
            Get
                Return Db.Live.Count()
            End Get
        End Property

        Public Function GetLayoutId(name As String) As ObjectId
            Return Db.FindLayout(name)
        End Function

        Private Sub CheckNewName(name As String, Optional renamed As Layout = Nothing)
            If String.IsNullOrWhiteSpace(name) OrElse name.Length > 255 OrElse name.IndexOfAny("<>/\"":;?*|,=`".ToCharArray()) >= 0 Then
                Throw New ArgumentException("eInvalidInput: " & name)
            End If
            Dim other As Layout = Db.FindLayout(name).Target
            If other IsNot Nothing AndAlso other IsNot renamed Then Throw New ArgumentException("eDuplicateKey: " & name)
        End Sub

        Public Function CreateLayout(newName As String) As ObjectId
            CheckNewName(newName)
            Dim lay = Db.Append(newName, Db.Live.Max(Function(l) l.TabOrder) + 1)
            lay.Viewports.Add(New Viewport)
            Db.RaiseAppended(lay)
            Return lay.ObjectId
        End Function

        Public Sub CloneLayout(copyName As String, newName As String, newTabOrder As Integer)
            Dim source As Layout = Db.FindLayout(copyName).Target
            If source Is Nothing Then Throw New ArgumentException("eKeyNotFound: " & copyName)
            CheckNewName(newName)
            Dim lay = Db.Append(newName, newTabOrder)
            ' This stub copies only the source's viewports and their On flags, whereas the host's
            ' clone copies the whole layout with its contents and settings.
            lay.Viewports.AddRange(source.Viewports.Select(Function(v) New Viewport With {.On = v.On}))
            Db.RaiseAppended(lay)
        End Sub

        Public Sub RenameLayout(oldName As String, newName As String)
            Dim lay As Layout = Db.FindLayout(oldName).Target
            If lay Is Nothing OrElse lay.TabOrder = 0 Then Throw New ArgumentException("eInvalidInput: " & oldName)
            If newName = lay.LayoutName Then Return
            CheckNewName(newName, lay)
            lay.LayoutName = newName
        End Sub

        ''' <summary>Model and the last paper layout can't be deleted; a deleted current layout hands
        ''' current to the next tab, else the one before.</summary>
        Public Sub DeleteLayout(name As String)
            Dim lay As Layout = Db.FindLayout(name).Target
            If lay Is Nothing OrElse lay.TabOrder = 0 OrElse LayoutCount <= 2 Then Throw New InvalidOperationException("eDelLastLayout: " & name)
            lay.IsErased = True
            Db.RaiseErased(lay)
            If lay Is Db.Current Then
                Dim paper = Db.Live.Where(Function(l) l.TabOrder > 0).OrderBy(Function(l) l.TabOrder)
                CurrentLayout = If(paper.FirstOrDefault(Function(l) l.TabOrder > lay.TabOrder), paper.Last()).LayoutName
            End If
        End Sub
    End Class
End Namespace
