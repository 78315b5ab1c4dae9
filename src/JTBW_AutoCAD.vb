Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports Teigha.DatabaseServices

Namespace JTBW_AutoCAD
    ''' <summary>
    ''' A drawing's database read through an open transaction.
    ''' </summary>
    Public Class AcadDrawing
        Private ReadOnly mDatabase As Database
        Private ReadOnly mTrans As Transaction

        Public Sub New(db As Database, tr As Transaction)
            mDatabase = db
            mTrans = tr
        End Sub

        Public Function Layouts(mode As OpenMode) As DBDictionary
            Return mTrans.GetObject(mDatabase.LayoutDictionaryId, mode)
        End Function
    End Class

    ''' <summary>
    ''' Helpers on the active drawing.
    ''' </summary>
    Public Module DrawingHelpers
        ''' <summary>
        ''' The active drawing, or Nothing when none is open.
        ''' </summary>
        Public Function ThisDocument() As Document
            Return BricscadApp.DocumentManager.MdiActiveDocument
        End Function

        Public Function ThisDatabase() As Database
            Return ThisDocument().Database
        End Function

        Public Function ThisEditor() As Editor
            Return ThisDocument().Editor
        End Function

        ''' <summary>
        ''' Starts a transaction on db, or on the active drawing's database when db is Nothing.
        ''' </summary>
        Public Function NewTrans(db As Database) As Transaction
            Return If(db, ThisDatabase()).TransactionManager.StartTransaction()
        End Function

        Public Function CurrentLayoutId() As ObjectId
            Return LayoutManager.Current.GetLayoutId(LayoutManager.Current.CurrentLayout)
        End Function

        ''' <summary>
        ''' True when one of the layout's viewports is on.
        ''' </summary>
        Public Function isLayoutVisible(lay As Layout) As Boolean
            Using tr As Transaction = NewTrans(Nothing)
                For Each vpId As ObjectId In lay.GetViewports()
                    If CType(tr.GetObject(vpId, OpenMode.ForRead), Viewport).On Then Return True
                Next
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Shows or hides a grid row; a missing row (Nothing) is left alone.
        ''' </summary>
        Public Sub SetRowVisible(row As DataGridViewRow, visible As Boolean)
            If row IsNot Nothing Then row.Visible = visible
        End Sub

        ''' <summary>
        ''' s without its first n characters; "" when s is not longer than n.
        ''' </summary>
        Public Function cEliminaIlPrimo(s As String, n As Integer) As String
            Return If(s.Length > n, s.Substring(n), "")
        End Function
    End Module
End Namespace
