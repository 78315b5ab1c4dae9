Imports Bricscad.ApplicationServices
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports Teigha.DatabaseServices

''' <summary>
''' Relays the host's layout changes in the active drawing to the palette, and follows the active
''' drawing. Between Freeze and Start it raises nothing.
''' </summary>
Public Class LayoutsChangeNotifier
    Public Event CurrentLayoutChanged()
    Public Event AreChanging()
    Public Event ChangesDone()
    Public Event DocActivate(d As Document)
    Public Event Added(lay As Layout)
    Public Event Modified(lay As Layout)
    Public Event ObjectErased(id As ObjectId)

    ''' <summary>
    ''' While true, every event of this class is held back, but the handlers still run, so
    ''' HookDatabase keeps following the active drawing and Start resumes on the right database.
    ''' </summary>
    Private mFrozen As Boolean
    ''' <summary>
    ''' Kept so that its handlers can be removed before another database is hooked; otherwise a
    ''' drawing no longer active would go on relaying its layout changes.
    ''' </summary>
    Private mDatabase As Database

    Public Sub New()
        AddHandler BricscadApp.DocumentManager.DocumentActivated, AddressOf Doc_Activated
        AddHandler BricscadApp.DocumentManager.DocumentDestroyed, AddressOf Doc_Destroyed
        AddHandler LayoutManager.Current.LayoutSwitched, AddressOf Layout_Switched
        ' MdiActiveDocument can be Nothing here, and HookDatabase then leaves mDatabase Nothing
        ' and hooks nothing.
        HookDatabase(BricscadApp.DocumentManager.MdiActiveDocument)
    End Sub

    Public Sub Freeze()
        mFrozen = True
    End Sub

    Public Sub Start()
        mFrozen = False
    End Sub

    Private Sub HookDatabase(d As Document)
        ' Unhooking first keeps at most one set of these handlers on a database, even when the
        ' same document is hooked twice in a row.
        If mDatabase IsNot Nothing Then
            RemoveHandler mDatabase.ObjectAppended, AddressOf Db_ObjectAppended
            RemoveHandler mDatabase.ObjectModified, AddressOf Db_ObjectModified
            RemoveHandler mDatabase.ObjectErased, AddressOf Db_ObjectErased
        End If
        mDatabase = d?.Database
        If mDatabase IsNot Nothing Then
            AddHandler mDatabase.ObjectAppended, AddressOf Db_ObjectAppended
            AddHandler mDatabase.ObjectModified, AddressOf Db_ObjectModified
            AddHandler mDatabase.ObjectErased, AddressOf Db_ObjectErased
        End If
    End Sub

    Private Sub Doc_Activated(sender As Object, e As DocumentCollectionEventArgs)
        ' The database is switched even while frozen; only the event is held back.
        HookDatabase(e.Document)
        If Not mFrozen Then RaiseEvent DocActivate(e.Document)
    End Sub

    Private Sub Doc_Destroyed(sender As Object, e As DocumentDestroyedEventArgs)
        ' Closing one drawing of several does nothing here; only when the last one goes is the
        ' database unhooked and DocActivate raised with Nothing.
        If BricscadApp.DocumentManager.Count = 0 Then
            HookDatabase(Nothing)
            If Not mFrozen Then RaiseEvent DocActivate(Nothing)
        End If
    End Sub

    Private Sub Layout_Switched(sender As Object, e As EventArgs)
        If Not mFrozen Then RaiseEvent CurrentLayoutChanged()
    End Sub

    ''' <summary>
    ''' Wraps one relayed change of a layout in AreChanging and ChangesDone.
    ''' </summary>
    Private Sub Relay(o As DBObject, change As Action(Of Layout))
        ' Any object that is not a Layout raises nothing, not even AreChanging, and a frozen
        ' notifier drops the change for good rather than queueing it.
        If mFrozen OrElse TypeOf o IsNot Layout Then Return
        RaiseEvent AreChanging()
        change(o)
        RaiseEvent ChangesDone()
    End Sub

    Private Sub Db_ObjectAppended(sender As Object, e As ObjectEventArgs)
        Relay(e.DBObject, Sub(lay) RaiseEvent Added(lay))
    End Sub

    Private Sub Db_ObjectModified(sender As Object, e As ObjectEventArgs)
        Relay(e.DBObject, Sub(lay) RaiseEvent Modified(lay))
    End Sub

    Private Sub Db_ObjectErased(sender As Object, e As ObjectErasedEventArgs)
        ' Erased is False when an erase is undone, and that case is not relayed; the layout's id
        ' is passed on rather than the layout itself.
        If e.Erased Then Relay(e.DBObject, Sub(lay) RaiseEvent ObjectErased(lay.ObjectId))
    End Sub
End Class
