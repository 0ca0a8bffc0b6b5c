' Defines the JSON input record and the Lisp-callable entry point that starts the field
' find-and-replace. Run takes a file path from the first Lisp argument and passes it to
' FindAndReplaceFields.Run. Any exception is written to the active document's editor instead of
' going back to Lisp. inputjson is read and written with Newtonsoft.Json, so the same file can be
' loaded, changed and saved again.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports JTBW_AutoCAD
Imports Newtonsoft.Json

Public Class inputjson
    Public logfilename As String
    Public newsheetsetpath As String
    ''' <summary>
    ''' The first entry is the target ID, and every later entry found in field code text is
    ''' rewritten to it.
    ''' </summary>
    Public mSheetSetIDs As List(Of String)
    ''' <summary>
    ''' The Value is the text that gets found and the Key is the text that replaces it.
    ''' </summary>
    Public mComponentIDs As List(Of KeyValuePair(Of String, String))

    Public Sub SaveToFile(ByVal filepath As String)
        Dim file As New System.IO.StreamWriter(filepath)
        Dim json As New JsonSerializer()

        Using file
            ' Indented output keeps the rewritten file readable.
            json.Formatting = Formatting.Indented
            json.Serialize(file, Me)
        End Using
    End Sub

    Public Shared Function OpenFromFile(ByVal filepath As String) As inputjson
        Dim file As New System.IO.StreamReader(filepath)
        Dim json As New JsonSerializer()

        Using file
            ' The reader is disposed as the Using block exits, even on this early Return.
            Return json.Deserialize(file, GetType(inputjson))
        End Using
    End Function
End Class


Public Class Commands
    <LispFunction("l+FindAndReplaceFields")>
    Public Shared Sub Run(ByVal args As ResultBuffer)
        LoadSharedAssemblies.LoadSharedDlls.Patch(AppDomain.CurrentDomain, Reflection.Assembly.GetExecutingAssembly())
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Try
            ' A missing or empty argument list throws here, and the Catch below reports it.
            Dim inputjsonfilepath As String = args.AsArray(0).Value.ToString

            Call FindAndReplaceFields.Run(inputjsonfilepath)
        Catch ex As System.Exception
            ed.WriteMessage("Error ocurs: " & ex.Message)
            Return
        End Try
    End Sub
End Class
