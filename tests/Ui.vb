Imports System.Reflection
Imports System.Windows.Forms
Imports CALRONOR
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the tool's window as a user would: opens it on fresh copies of the samples, and answers
''' each window that the program opens while an action runs.
''' </summary>
Friend Module Ui
    ''' <summary>
    ''' The main window, shown, listing (and selecting) copies of the three samples in a new folder,
    ''' so that the samples beside the tool stay as shipped.
    ''' </summary>
    Friend Function OpenWindow(ByRef folder As String) As frmDST_Merger
        folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        For Each f In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample files"))
            IO.File.Copy(f, IO.Path.Combine(folder, IO.Path.GetFileName(f)))
        Next
        Dim frm As New frmDST_Merger
        Answer(Sub() frm.Show())
        frm.lvFiles.Items.Clear()
        AddFiles(frm, IO.Directory.GetFiles(folder, "*.dst"))
        Return frm
    End Function

    Friend Sub AddFiles(frm As frmDST_Merger, files As String())
        GetType(frmDST_Merger).GetMethod("AddFiles", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {files})
    End Sub

    Friend Function Item(frm As frmDST_Merger, fileName As String) As ListViewItem
        Return frm.lvFiles.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.SubItems(1).Text = fileName)
    End Function

    Friend Sub SelectOnly(frm As frmDST_Merger, ParamArray fileNames() As String)
        For Each i As ListViewItem In frm.lvFiles.Items
            i.Selected = fileNames.Contains(i.SubItems(1).Text)
        Next
    End Sub

    ''' <summary>
    ''' Runs action. Each window that opens meanwhile is read (title, message, control texts, and
    ''' each row of a list with the text shown for it) and handed to respond, else closed; the
    ''' progress window is left to the program. Returns all that was read.
    ''' </summary>
    Friend Function Answer(action As Action, Optional respond As Action(Of Form) = Nothing) As String
        Dim read As New Text.StringBuilder
        Dim known As New List(Of Form)(Application.OpenForms.Cast(Of Form))
        Using t As New Timer With {.Interval = 20}
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                        If known.Contains(f) OrElse Not f.Visible Then Continue For
                        known.Add(f)
                        If TypeOf f Is Toolbox.ProgressBarX AndAlso respond Is Nothing Then Continue For
                        read.AppendLine(Texts(f))
                        If respond Is Nothing Then f.Close() Else f.BeginInvoke(respond, f)
                    Next
                End Sub
            t.Start()
            action()
        End Using
        Return read.ToString.Replace(vbCr, "")
    End Function

    Friend Function Texts(c As Control) As String
        Dim s As String = c.Text & vbLf & CStr(c.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(c))
        If TypeOf c Is ListView Then
            For Each row As ListViewItem In DirectCast(c, ListView).Items
                row.Selected = True
                s &= vbLf & String.Join(" | ", row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(x) x.Text)) & vbLf & c.Parent.Controls.OfType(Of TextBox).FirstOrDefault()?.Text
            Next
        End If
        For Each child As Control In c.Controls
            s &= vbLf & Texts(child)
        Next
        Return s
    End Function

    Friend Sub Click(f As Form, buttonText As String)
        AllControls(f).OfType(Of Button).First(Function(b) b.Text = buttonText).PerformClick()
    End Sub

    Private Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function
End Module
