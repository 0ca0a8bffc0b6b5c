' Dialog that asks for optional find and replace texts and reports the choice through
' DialogResult: OK fixes without substitution, Yes fixes with the two texts, Cancel aborts. The
' buttons only hide the form, so the caller can still read the text boxes after ShowDialog
' returns.
Imports System.Windows.Forms

Friend Class frmFixFilePaths
    ''' <summary>
    ''' Shared, so the last texts entered carry over to the next instance: Closing stores them and
    ''' Load puts them back.
    ''' </summary>
    Public Shared find As String
    Public Shared replace As String

    Private Sub cmdFix_Click(sender As Object, e As EventArgs) Handles cmdFix.Click
        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub cmdFindReplace_Click(sender As Object, e As EventArgs) Handles cmdFindReplace.Click
        txtFind.Text = txtFind.Text.Trim()
        txtReplace.Text = txtReplace.Text.Trim()

        If txtFind.Text = "" OrElse txtReplace.Text = "" Then
            MessageBox.Show("Find And Replace texts should not be empty", Me.Text)
            Exit Sub
        End If

        Me.DialogResult = DialogResult.Yes
        Me.Hide()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub frmFixFilePaths_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtFind.Text = find
        txtReplace.Text = replace
    End Sub

    Private Sub frmFixFilePaths_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        find = txtFind.Text
        replace = txtReplace.Text
    End Sub
End Class
