' Option Compare Text makes =, <> and Like case-insensitive in this file, but String.Contains and
' Replace stay case-sensitive. Run loads the JSON input, records the current logfilename system
' variable, and saves the file again before it validates the ID lists. It then walks every
' attribute of every block reference in each layout block. FixAttribute reads each attribute's
' text with its field codes, and ReplaceFields rewrites IDs in that string in place.
' SetTextForAttribute writes the changed text back as a field. All edits share one transaction,
' which is committed only after the whole walk, so an exception leaves the drawing unchanged.
Option Compare Text

Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports JTBW_AutoCAD
Imports Newtonsoft.Json

Friend Class FindAndReplaceFields
    Friend Shared Sub Run(ByVal inputjsonfilepath As String)
        Commons1.Activate("2411@ExampleUser")
        Commons2.Activate("2411@ExampleUser")

        Dim args = inputjson.OpenFromFile(inputjsonfilepath)
        Dim thisdocument = Commons1.ThisDocument
        Dim ThisEditor = Commons1.ThisEditor
        ThisEditor.WriteMessage(vbLf & "Reassociate drawing with Sheet Set: " & args.newsheetsetpath)
        Commons2.GetAssociatedSheetSetPath(thisdocument.Database, args.newsheetsetpath)
        ' The file is saved here, before validation, so it is rewritten even when the run stops at
        ' the null checks.
        args.logfilename = Application.GetSystemVariable("logfilename")
        args.SaveToFile(inputjsonfilepath)
        If args.mSheetSetIDs Is Nothing Then
            ThisEditor.WriteMessage(vbLf & "Error: null SheetSetIDs")
        End If
        If args.mComponentIDs Is Nothing Then
            ThisEditor.WriteMessage(vbLf & "Error: null ComponentIDs")
        End If
        ' Both null messages are printed before Run returns.
        If args.mSheetSetIDs Is Nothing OrElse args.mComponentIDs Is Nothing Then
            Return
        End If
        ' The run stops only when both lists are empty. A single sheet set ID still does nothing,
        ' because ReplaceFields needs at least two.
        If args.mSheetSetIDs.Count = 0 AndAlso args.mComponentIDs.Count = 0 Then
            ThisEditor.WriteMessage(vbLf & "No component IDs to run find and replace!")
            Return
        End If

        Try

            Dim thisdrawing As AcadDrawing
            Dim tran As Transaction = Commons1.NewTrans(Nothing)
            thisdrawing = New AcadDrawing(thisdocument.Database, tran)

            Using tran
                Dim blkRcd As BlockTableRecord
                For Each btrId As ObjectId In thisdrawing.Blocks(OpenMode.ForRead)
                    blkRcd = tran.GetObject(btrId, OpenMode.ForRead)

                    ' Only layout blocks, meaning model space and the paper space layouts, are
                    ' scanned. Block definitions are skipped.
                    If blkRcd.IsLayout Then
                        For Each objId As ObjectId In blkRcd
                            If objId.ObjectClass.DxfName = "INSERT" Then
                                Dim blkref As BlockReference = tran.GetObject(objId, OpenMode.ForRead)
                                If blkref.AttributeCollection IsNot Nothing Then
                                    For Each attreff As ObjectId In blkref.AttributeCollection
                                        ' The attribute is opened read-only here, and
                                        ' SetTextForAttribute reopens it for write only when its
                                        ' text changes.
                                        Dim attref As AttributeReference = tran.GetObject(attreff, OpenMode.ForRead)
                                        FixAttribute(attref, args, tran)
                                    Next
                                End If
                            End If
                        Next
                    End If

                Next
                tran.Commit()
            End Using

        Catch ex As System.Exception
            ThisEditor.WriteMessage("Error ocurs: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub FixAttribute(ByVal attref As AttributeReference, ByVal input As inputjson, ByVal tran As Transaction)
        Dim textwithfieldcodes As String
        If attref.IsMTextAttribute Then
            textwithfieldcodes = attref.MTextAttribute.getMTextWithFieldCodes()
        Else 'dbtext
            textwithfieldcodes = attref.getTextWithFieldCodes()
        End If
        ' The pattern needs a "%<" followed later by ">%", so attributes without field codes are
        ' skipped.
        If textwithfieldcodes Like "*%<*>%*" Then
            ' The text is passed ByRef and changed in place, and it is written back only if at
            ' least one ID was replaced.
            If FindAndReplaceFields.ReplaceFields(textwithfieldcodes, input) Then
                FindAndReplaceFields.SetTextForAttribute(attref, textwithfieldcodes, tran)
            End If

        End If
    End Sub

    Private Shared Function ReplaceFields(ByRef mtextCode As String, ByVal input As inputjson) As Boolean
        Dim replaced As Boolean = False

        If Not input.mSheetSetIDs Is Nothing AndAlso input.mSheetSetIDs.Count > 1 Then
            Dim firstssid As String = input.mSheetSetIDs(0)
            For i As Integer = 1 To input.mSheetSetIDs.Count - 1
                Dim ssid As String = input.mSheetSetIDs(i)
                ' For mSheetSetIDs {A, B, C}, every B and C becomes A. IDs that differ only by
                ' case compare equal under Option Compare Text and are skipped.
                If firstssid <> ssid AndAlso mtextCode.Contains(ssid) Then
                    mtextCode = mtextCode.Replace(ssid, firstssid)
                    replaced = True
                End If
            Next
        End If


        For Each kvp As KeyValuePair(Of String, String) In input.mComponentIDs
            Dim compid As String = kvp.Key
            Dim compuuid As String = kvp.Value
            ' For the pair ("X", "Y"), every "Y" in the text becomes "X".
            If compid <> compuuid AndAlso mtextCode.Contains(compuuid) Then
                mtextCode = mtextCode.Replace(compuuid, compid)
                replaced = True
            End If
        Next

        Return replaced
    End Function

    Public Shared Sub SetTextForAttribute(ByVal newattref As AttributeReference, ByVal textcode As String, ByVal tran As Transaction, Optional ByVal skipfield As Boolean = False)
        ' The attribute is reopened for write, with the flags set so that it opens even when
        ' erased or on a locked layer.
        newattref = tran.GetObject(newattref.Id, OpenMode.ForWrite, True, True)
        ' Empty text is assigned directly, with no Field built.
        If textcode = "" Then
            newattref.TextString = textcode
        ElseIf skipfield = True Then
            newattref.TextString = textcode
        Else
            Dim fldDef As Field = New Field(textcode)
            fldDef.Evaluate()
            ' When evaluation fails, the code text is stored as plain text.
            If fldDef.EvaluationStatus.Status = FieldEvaluationStatus.Success Then
                newattref.SetField(fldDef)
                If newattref.ObjectId <> ObjectId.Null Then
                    ' The new field is added to the transaction only when the attribute has a
                    ' database ID.
                    tran.AddNewlyCreatedDBObject(fldDef, True)
                End If
                If newattref.IsMTextAttribute Then
                    newattref.MTextAttribute.SetField(fldDef)
                End If
            Else
                newattref.TextString = textcode
            End If
            fldDef.Dispose()
        End If

        ' This refreshes the attribute's multiline text after its content has changed.
        If newattref.IsMTextAttribute Then
            newattref.UpdateMTextAttribute()
        End If
    End Sub


End Class
