Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Global.JTBW_AutoCAD

    Public Class Commons1
        Private Shared mKey As String

        ''' <summary>Records the key; nothing depends on it.</summary>
        Public Shared Sub Activate(ByVal key As String)
            mKey = key
        End Sub

        Public Shared ReadOnly Property ThisDocument As Document
            Get
                Return Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        Public Shared ReadOnly Property ThisEditor As Editor
            Get
                Return ThisDocument.Editor
            End Get
        End Property

        ''' <summary>Starts a transaction on db, or on the active document's database when db is Nothing.</summary>
        Public Shared Function NewTrans(ByVal db As Database) As Transaction
            If db Is Nothing Then db = ThisDocument.Database
            Return db.TransactionManager.StartTransaction()
        End Function
    End Class

    Public Class Commons2
        ' Key of the Xrecord, in the named objects dictionary, that holds the sheet set path.
        Private Const SheetSetKey As String = "JTBW_SHEETSETPATH"
        Private Shared mKey As String

        ''' <summary>Records the key; nothing depends on it.</summary>
        Public Shared Sub Activate(ByVal key As String)
            mKey = key
        End Sub

        ''' <summary>
        ''' Returns the path of the sheet set the drawing is associated with ("" if none). A non-empty
        ''' newPath associates the drawing with it, kept in the drawing so that it is saved with it.
        ''' </summary>
        Public Shared Function GetAssociatedSheetSetPath(ByVal db As Database, Optional ByVal newPath As String = "") As String
            Dim path As String = ""
            Using tran As Transaction = Commons1.NewTrans(db)
                Dim dict As DBDictionary = tran.GetObject(db.NamedObjectsDictionaryId, If(newPath = "", OpenMode.ForRead, OpenMode.ForWrite))
                If dict.Contains(SheetSetKey) Then
                    Dim xrec As Xrecord = tran.GetObject(dict.GetAt(SheetSetKey), OpenMode.ForRead)
                    path = xrec.Data.AsArray()(0).Value
                End If
                If newPath <> "" Then
                    Dim xrec As New Xrecord With {.Data = New ResultBuffer(New TypedValue(1, newPath))}
                    dict.SetAt(SheetSetKey, xrec)
                    tran.AddNewlyCreatedDBObject(xrec, True)
                End If
                tran.Commit()
            End Using
            Return path
        End Function
    End Class

    Public Class AcadDrawing
        Private ReadOnly mDb As Database
        Private ReadOnly mTran As Transaction

        Public Sub New(ByVal db As Database, ByVal tran As Transaction)
            mDb = db
            mTran = tran
        End Sub

        ''' <summary>The ObjectIds of the drawing's block table records.</summary>
        Public Function Blocks(ByVal mode As OpenMode) As List(Of ObjectId)
            Dim bt As BlockTable = mTran.GetObject(mDb.BlockTableId, mode)
            Dim ids As New List(Of ObjectId)
            For Each id As ObjectId In bt
                ids.Add(id)
            Next
            Return ids
        End Function
    End Class
End Namespace
