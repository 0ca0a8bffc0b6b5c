' Runs the path-fixing command on the dst files selected in the merger form. FixFilePaths asks the
' user through frmFixFilePaths and then handles each selected item in its own Try, so a failing
' file logs an error and the loop goes on; the whole log is shown at the end. FixFilePath remaps
' one sheet set's references, logs each old and new path, counts problems into the entry's status
' and saves.
Imports AutoCAD_SheetSet
Imports Toolbox

Module md_FixPaths
    Public Sub FixFilePaths(frm As frmDST_Merger)
        Dim form As New frmFixFilePaths

        Dim result As DialogResult = form.ShowDialog()
        If result = DialogResult.Cancel Then
            form.Dispose()
            Exit Sub
        End If
        Dim find As String
        Dim replace As String
        ' Yes means the find and replace button was used; OK leaves both Nothing, so ReMap gets no
        ' substitution.
        If form.DialogResult = DialogResult.Yes Then
            find = form.txtFind.Text
            replace = form.txtReplace.Text
        Else
            find = Nothing
            replace = Nothing
        End If
        form.Close()
        form.Dispose()


        Dim cur As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Dim log As New LogTexts("Dst File", "Status")

        Dim dstpath As String
        For Each item As ListViewItem In frm.lvFiles.SelectedItems
            dstpath = item.Text
            Dim logtext As LogText = log.Add(" " & IO.Path.GetFileNameWithoutExtension(dstpath), "", False)
            Try
                logtext.Status = " OK"
                logtext.AddContent("Replacing all file reference paths in Sheetset with relatively associated ones that found inside the dst file folder: " & IO.Path.GetDirectoryName(dstpath), False)
                logtext.AddSectionBreak()

                FixFilePath(dstpath, logtext, find, replace)

                frm.UpdateFilesize(item)

            Catch ex As Exception
                logtext.AddContent("Error occurs: " & ex.Message, False)
                logtext.Status = "Error"
                logtext.AddSectionBreak()
            End Try
        Next


        Cursor.Current = cur
        log.Show("", False)
    End Sub

    Public Sub FixFilePath(dstpath As String, log As LogText, Optional find As String = Nothing, Optional replace As String = Nothing)
        SheetSet.Activate("YOUR_ACTIVATION_KEY", My.Application.Info.ProductName)
        Dim ss As New SheetSet(dstpath)
        Dim refpaths As New List(Of String)
        ss.ReMap(refpaths, True, find, replace)


        Dim i As Integer, missed As Integer = 0
        ' refpaths is read as a flat list: an entry starting with '*' is a single message line,
        ' and any other entry is an old path followed by its new path, so the index moves by 1 or
        ' 2. For example {"*note", "a.dwg", ""} logs the note, then reports a.dwg as not fixable
        ' and counts one miss.
        While i < refpaths.Count
            If refpaths(i).Substring(0, 1) = "*" Then
                log.AddContent(refpaths(i), False)
                log.AddSectionBreak()
                i += 1
                Continue While
            End If

            Dim oldpath As String = refpaths(i)
            log.AddContent("File path:", False)
            log.AddContent(oldpath, False)
            Dim newpath As String = refpaths(i + 1)
            If newpath = "" Then
                log.AddContent("<!> Can't find and fix file path", False)
                missed += 1
            Else
                If newpath = oldpath Then
                    log.AddContent("No fix required.", False)
                Else
                    log.AddContent("Fixed file path:", False)
                    log.AddContent(newpath, False)
                End If

                ' Paths starting with '.' are treated as relative and are not checked on disk; an
                ' absolute path that does not exist counts as a miss even when it was fixed.
                If Not newpath.StartsWith(".") _
                AndAlso Not IO.File.Exists(newpath) _
                AndAlso Not IO.Directory.Exists(newpath) Then
                    log.AddContent("<!> Error: File path doesn't exist.", False)
                    missed += 1
                End If
            End If
            log.AddSectionBreak()

            i += 2
        End While

        If missed > 0 Then
            log.Status = " " & missed.ToString & " error(s)"
        End If

        ss.Save(False, Nothing)
    End Sub

End Module
