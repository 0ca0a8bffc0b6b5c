Imports Toolbox

Module md_Misc
#Region "DST Merger addon"

    ''' <summary>
    ''' Only the currently selected list items are offered, and only one can be chosen. Nothing is
    ''' returned unless the dialog ends with OK.
    ''' </summary>
    Public Function SelectDestItem(lvFiles As ListView) As ListViewItem
        Dim dial As New Toolbox.SelectObjectsDialog
        dial.MultiSelect = False
        dial.PopulateItems(lvFiles.SelectedItems, "Tag", "", 0.9)
        dial.Title = "Select destination dst file"
        If dial.ShowDialog = DialogResult.OK Then
            Return dial.SelectItem
        End If
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' The files matching pattern in folder and in its subfolders, at any depth. A subfolder that
    ''' refuses access is skipped with its own subfolders.
    ''' </summary>
    Public Function GetFilesOfReadableFolders(folder As String, pattern As String) As String()
        Dim files As New List(Of String)(IO.Directory.GetFiles(folder, pattern))
        For Each subfolder As String In IO.Directory.GetDirectories(folder)
            Try
                files.AddRange(GetFilesOfReadableFolders(subfolder, pattern))
            Catch ex As UnauthorizedAccessException
            End Try
        Next
        Return files.ToArray
    End Function

End Module
