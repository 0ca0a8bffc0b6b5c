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

End Module
