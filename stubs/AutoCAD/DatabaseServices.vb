' Stand-in for AutoCAD's drawing database API (Autodesk.AutoCAD.DatabaseServices), only the part the
' plug-in calls. A drawing (.dwg) is a plain text file of the stand-in's own, read by Database and
' written back by _qsave. One object a line, "<kind> [<name or flags>][: <text>]"; blank lines and
' lines starting with # are skipped (and not written back):
'   layout <name>                       a layout (model or paper space); the lines below belong to it
'   block <name>                        a block definition; the lines below belong to it
'   insert <name>                       a block reference in the current layout or block
'   attribute [mtext] [erased]: <text>  an attribute of the last insert (mtext: a multi-line one)
'   text [erased]: <text>               a text in the current layout or block
'   xrecord <key>: <text>               an entry of the named objects dictionary holding one text
' A text that holds a well-formed field code, "%<\...>%", is a field; its code is what is written.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Class Database
        Private ReadOnly mPath As String
        Private ReadOnly mTable As New BlockTable
        Private ReadOnly mNamed As New DBDictionary

        Friend Sub New(ByVal path As String)
            mPath = path
            Own(mTable)
            Own(mNamed)
            Dim block As BlockTableRecord = Nothing
            Dim insert As BlockReference = Nothing
            For Each line As String In IO.File.ReadAllLines(path)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim colon As Integer = line.IndexOf(":"c)
                Dim head As String = If(colon < 0, line, line.Substring(0, colon)).Trim()
                Dim text As String = If(colon < 0, "", line.Substring(colon + 1).TrimStart())
                Dim kind As String = head.Split(" "c)(0)
                Dim name As String = head.Substring(kind.Length).Trim()
                Dim flags() As String = head.Split(" "c)
                Select Case kind
                    Case "layout", "block"
                        block = New BlockTableRecord With {.Name = name, .Layout = (kind = "layout")}
                        mTable.Ids.Add(Own(block))
                    Case "insert"
                        insert = New BlockReference With {.Name = name}
                        block.Ids.Add(Own(insert))
                    Case "attribute", "text"
                        Dim t As DBText = If(kind = "text", New DBText, New AttributeReference With {.MText = flags.Contains("mtext")})
                        t.Code = text
                        t.HasField = Field.IsCode(text)
                        t.Erased = flags.Contains("erased")
                        If kind = "text" Then block.Ids.Add(Own(t)) Else insert.AttributeCollection.Ids.Add(Own(t))
                    Case "xrecord"
                        mNamed.Entries(name) = Own(New Xrecord With {.Data = New ResultBuffer(New TypedValue(1, text))})
                End Select
            Next
        End Sub

        Private Function Own(ByVal obj As DBObject) As ObjectId
            obj.Db = Me
            Return obj.ObjectId
        End Function

        Friend Sub Save()
            Dim lines As New List(Of String)
            For Each id As ObjectId In mTable
                id.Obj.Write(lines)
            Next
            For Each entry In mNamed.Entries
                lines.Add("xrecord " & entry.Key & ": " & CType(entry.Value.Obj, Xrecord).Data.AsArray()(0).Value)
            Next
            IO.File.WriteAllLines(mPath, lines)
        End Sub

        Public ReadOnly Property TransactionManager As New TransactionManager(Me)

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return mTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return mNamed.ObjectId
            End Get
        End Property
    End Class

    Public Class TransactionManager
        Private ReadOnly mDb As Database

        Friend Sub New(ByVal db As Database)
            mDb = db
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(mDb)
        End Function
    End Class

    ''' <summary>
    ''' Objects opened for write are copied first; Dispose without Commit puts the copies back.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly mDb As Database
        Private ReadOnly mBefore As New Dictionary(Of DBObject, DBObject)

        Friend Sub New(ByVal db As Database)
            mDb = db
        End Sub

        ''' <summary>
        ''' openErased works as in AutoCAD, but an erased object raises InvalidOperationException
        ''' with message eWasErased here, where AutoCAD throws its own runtime exception with the
        ''' WasErased status; forceOpenOnLockedLayer is ignored, since the stub has no layers,
        ''' whereas AutoCAD refuses to open an entity on a locked layer for write unless it is True.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, Optional ByVal openErased As Boolean = False, Optional ByVal forceOpenOnLockedLayer As Boolean = False) As DBObject
            Dim obj As DBObject = id.Obj
            If obj.Erased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            If mode = OpenMode.ForWrite AndAlso Not mBefore.ContainsKey(obj) Then mBefore(obj) = obj.Copy()
            Return obj
        End Function

        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
            obj.Db = If(add, mDb, Nothing)
        End Sub

        Public Sub Commit()
            mBefore.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each entry In mBefore
                entry.Key.Restore(entry.Value)
            Next
            mBefore.Clear()
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Public Shared ReadOnly Null As ObjectId

        Friend Sub New(ByVal obj As DBObject)
            Me.Obj = obj
        End Sub

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Select Case Obj.GetType().Name
                    Case "BlockReference" : Return New RXClass("INSERT")
                    Case "AttributeReference" : Return New RXClass("ATTRIB")
                    Case "DBText" : Return New RXClass("TEXT")
                    ' Other types get their upper-cased class name, which differs from AutoCAD for
                    ' some: a DBDictionary gives DBDICTIONARY here but DICTIONARY in AutoCAD, and
                    ' a BlockTableRecord gives BLOCKTABLERECORD here but BLOCK_RECORD there.
                    Case Else : Return New RXClass(Obj.GetType().Name.ToUpper())
                End Select
            End Get
        End Property

        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
    End Structure

    Public MustInherit Class DBObject
        Friend Db As Database
        Friend Erased As Boolean
        ''' <summary>Text with field codes, of the objects that hold a text.</summary>
        Friend Code As String = ""
        Friend HasField As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        ''' <summary>
        ''' Only the field's code is copied, and the returned id is the field's own, which is Null
        ''' because a new Field has no database; AutoCAD instead adds the field to the drawing as a
        ''' child of the object, returns its new id and needs the object open for write, which this
        ''' stub doesn't check.
        ''' </summary>
        Public Function SetField(ByVal field As Field) As ObjectId
            Code = field.Code
            HasField = True
            Return field.ObjectId
        End Function

        Friend Overridable Sub Write(ByVal lines As List(Of String))
        End Sub

        Friend Function Copy() As DBObject
            Return MemberwiseClone()
        End Function

        Friend Sub Restore(ByVal before As DBObject)
            Dim t As Type = before.GetType()
            Do While t IsNot Nothing
                For Each f As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(before))
                Next
                t = t.BaseType
            Loop
        End Sub
    End Class

    ''' <summary>A database object that holds the ObjectIds of others and enumerates them.</summary>
    Public MustInherit Class IdContainer
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Ids As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits IdContainer
    End Class

    Public Class BlockTableRecord
        Inherits IdContainer
        Friend Name As String
        Friend Layout As Boolean

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Layout
            End Get
        End Property

        Friend Overrides Sub Write(ByVal lines As List(Of String))
            lines.Add(If(Layout, "layout ", "block ") & Name)
            For Each id As ObjectId In Ids
                id.Obj.Write(lines)
            Next
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Friend ReadOnly Ids As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits DBObject
        Friend Name As String
        Public ReadOnly Property AttributeCollection As New AttributeCollection

        Friend Overrides Sub Write(ByVal lines As List(Of String))
            lines.Add("insert " & Name)
            For Each id As ObjectId In AttributeCollection
                id.Obj.Write(lines)
            Next
        End Sub
    End Class

    Public Class DBText
        Inherits DBObject

        ''' <summary>The text as shown: a field shows as "----", since the stand-in evaluates none.</summary>
        Public Property TextString As String
            Get
                Return If(HasField, Regex.Replace(Code, Field.Pattern, "----"), Code)
            End Get
            Set(ByVal value As String)
                Code = If(value, "")
                HasField = False
            End Set
        End Property

        Public Function getTextWithFieldCodes() As String
            Return Code
        End Function

        Friend Overridable ReadOnly Property Kind As String
            Get
                Return "text"
            End Get
        End Property

        Friend Overrides Sub Write(ByVal lines As List(Of String))
            lines.Add(Kind & If(Erased, " erased", "") & ": " & Code)
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend MText As Boolean

        Public ReadOnly Property IsMTextAttribute As Boolean
            Get
                Return MText
            End Get
        End Property

        ''' <summary>A new MText made from the attribute's text, as AutoCAD hands out a copy.</summary>
        Public ReadOnly Property MTextAttribute As MText
            Get
                Return New MText With {.Code = Code, .HasField = HasField}
            End Get
        End Property

        ''' <summary>Nothing to do: the attribute's own text is the one kept.</summary>
        Public Sub UpdateMTextAttribute()
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "attribute" & If(MText, " mtext", "")
            End Get
        End Property
    End Class

    Public Class MText
        Inherits DBObject

        Public Function getMTextWithFieldCodes() As String
            Return Code
        End Function
    End Class

    Public Enum FieldEvaluationStatus
        NotYetEvaluated = 1
        Success = 2
        SyntaxError = 8
    End Enum

    Public Structure FieldEvaluationStatusResult
        Public ReadOnly Status As FieldEvaluationStatus

        Friend Sub New(ByVal status As FieldEvaluationStatus)
            Me.Status = status
        End Sub
    End Structure

    ''' <summary>Evaluates to Success when its code holds a well-formed field code, "%<\...>%".</summary>
    Public Class Field
        Inherits DBObject
        Implements IDisposable
        Friend Const Pattern As String = "%<\\.*?>%"
        Private mStatus As FieldEvaluationStatus = FieldEvaluationStatus.NotYetEvaluated

        Public Sub New(ByVal code As String)
            Me.Code = code
        End Sub

        Friend Shared Function IsCode(ByVal text As String) As Boolean
            Return Regex.IsMatch(text, Pattern)
        End Function

        Public Sub Evaluate()
            mStatus = If(IsCode(Code), FieldEvaluationStatus.Success, FieldEvaluationStatus.SyntaxError)
        End Sub

        Public ReadOnly Property EvaluationStatus As FieldEvaluationStatusResult
            Get
                Return New FieldEvaluationStatusResult(mStatus)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Friend Entries As New Dictionary(Of String, ObjectId)

        Public Function Contains(ByVal searchKey As String) As Boolean
            Return Entries.ContainsKey(searchKey)
        End Function

        ''' <summary>
        ''' A missing key throws KeyNotFoundException here, where AutoCAD throws its own runtime
        ''' exception.
        ''' </summary>
        Public Function GetAt(ByVal entryName As String) As ObjectId
            Return Entries(entryName)
        End Function

        ''' <summary>Adds or replaces an entry; the table is copied so that a transaction can put the old one back.</summary>
        Public Function SetAt(ByVal searchKey As String, ByVal newValue As DBObject) As ObjectId
            newValue.Db = Db
            Entries = New Dictionary(Of String, ObjectId)(Entries)
            Entries(searchKey) = newValue.ObjectId
            Return newValue.ObjectId
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject
        Public Property Data As ResultBuffer
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly mValues() As TypedValue

        Public Sub New(ByVal ParamArray values() As TypedValue)
            mValues = values
        End Sub

        Public Function AsArray() As TypedValue()
            Return mValues
        End Function
    End Class
End Namespace
