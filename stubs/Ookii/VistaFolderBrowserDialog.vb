' Stand-in for Ookii.Dialogs' VistaFolderBrowserDialog, which NuGet does not serve here: it hands
' on to Windows Forms' FolderBrowserDialog.

Namespace Global.Ookii.Dialogs

    Public Class VistaFolderBrowserDialog
        Public Property Description As String
        Public Property SelectedPath As String

        Public Function ShowDialog() As DialogResult
            Using dg As New FolderBrowserDialog With {.Description = Description, .SelectedPath = SelectedPath}
                ShowDialog = dg.ShowDialog()
                SelectedPath = dg.SelectedPath
            End Using
        End Function
    End Class

End Namespace
