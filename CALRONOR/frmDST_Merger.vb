' Lists AutoCAD-independent DST files in a four-column ListView (full path, file name, size in KB,
' size before the last change) and runs purge, merge, DST-to-XML, XML-to-DST and path
' reassociation on them. The load handler decides trial or full mode and stores the answer in
' cmdRemove.Enabled, which the rest of the form reads as its licence flag. In trial mode only the
' bundled sample files may be used. Every command first calls CheckSampleFiles to drop listed
' files whose name or size does not match a recorded sample, and commands that can change files
' call SaveSampleFiles afterwards to record the new sizes in the settings.
Imports System.IO
Imports Ookii.Dialogs
Imports License
Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class frmDST_Merger

	''' <summary>
	''' Destination item chosen for the current merge; the other selected items become its sources.
	''' </summary>
	Private curItem As ListViewItem
	''' <summary>
	''' DST paths collected by the last DragEnter, read by DragDrop and cleared by both handlers.
	''' </summary>
	Private dropped As New List(Of String)

	Private Sub frmDST_Merger_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
		SharedAssemblyLoadingPatch.Patch(Nothing, Nothing)
		md_License.Init()
		DSTvsXML.InitLookup()
		Me.AllowDrop = True
		lvFiles.AllowDrop = True
		cmdActivate.Visible = True

		' cmdOpenCheck(True) asks without a message box, and the enabled state of cmdRemove then
		' marks full mode for every later check on this form.
		cmdRemove.Enabled = cmdOpenCheck(True)
		If Not cmdRemove.Enabled Then
			'trial mode
			Me.Text &= " - Trial"
			' Looks first for a "Sample files" folder beside the executable, then for one in its
			' parent folder; any error is swallowed, leaving dstFilenames as Nothing so the
			' message below is shown.
			Dim folder As String = My.Application.Info.DirectoryPath & "\Sample files"
			Dim dstFilenames() As String
			Try
				If Not Directory.Exists(folder) Then
					folder = Path.Combine(Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Sample files")
				End If
				If Directory.Exists(folder) Then
					dstFilenames = GetFiles(folder, FileIO.SearchOption.SearchTopLevelOnly, "*.dst").ToArray
					AddFiles(dstFilenames)
				End If
			Catch ex As Exception

			End Try

			If dstFilenames Is Nothing OrElse dstFilenames.Length = 0 Then
				MsgBox("Sample DST files not found. Please reinstall the application. ")
			End If

		End If


	End Sub

	''' <summary>
	''' In trial mode, any listed file whose upper-cased name is not one of the three sample names,
	''' or whose size is not found in the matching setting, is removed. The check is skipped in full
	''' mode and for a purchase trial that is still valid.
	''' </summary>
	Private Sub CheckSampleFiles()

		' check that if filesize of sample DST are correct
		If cmdRemove.Enabled Then Exit Sub
		If md_License.TrialOK() AndAlso md_License.JTBW_License.IsPurchaseTrial Then Exit Sub

		Dim filesize, filename As String
		Dim sw As Boolean
		Dim coll As New List(Of ListViewItem)
		For Each item As ListViewItem In lvFiles.Items
			filename = item.SubItems(1).Text.ToUpper
			filesize = item.SubItems(2).Text
			' Turns the culture's decimal separator into "." so the text compares with sizes
			' stored by SaveSampleFiles, e.g. "12,34" becomes "12.34".
			filesize = filesize.Replace(System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")
			' In Like, # matches one digit, so a two-decimal size loses its last digit: "12.34"
			' becomes "12.3", which still matches a stored ",12.34" through "*12.3*" and tolerates
			' rounding in the second decimal.
			If filesize Like "*.##" Then
				filesize = filesize.Substring(0, filesize.Length - 1)
			End If
			sw = False
			Select Case filename
				Case Is = "CIVIL SAMPLE SHEET SET.DST"
					sw = My.Settings.filesize1 Like "*" & filesize & "*"
				Case Is = "IRD ADDITION.DST"
					sw = My.Settings.filesize2 Like "*" & filesize & "*"
				Case Is = "MANUFACTURING SHEET SET.DST"
					sw = My.Settings.filesize3 Like "*" & filesize & "*"
			End Select
			If Not sw Then
				coll.Add(item)
			End If
		Next
		If coll.Count = 0 Then Exit Sub

		MsgBox("Application is running in trial mode. Invalid sample DST files detected. They will be removed.")
		For Each item In coll
			lvFiles.Items.Remove(item)
		Next
	End Sub

	''' <summary>
	''' Appends each sample file's current size, comma-prefixed, to its setting unless that text is
	''' already present, so sizes produced by purge or merge pass the next CheckSampleFiles. Nothing
	''' is stored in full mode.
	''' </summary>
	Private Sub SaveSampleFiles()

		' record the filesize of sample DST files
		If cmdRemove.Enabled Then Exit Sub

		Dim filesize, filename As String
		For Each item As ListViewItem In lvFiles.Items
			filename = item.SubItems(1).Text.ToUpper
			filesize = item.SubItems(2).Text
			filesize = filesize.Replace(System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")
			Select Case filename
				Case Is = "CIVIL SAMPLE SHEET SET.DST"
					If Not My.Settings.filesize1 Like "*" & filesize & "*" Then
						My.Settings.filesize1 &= "," & filesize
					End If
				Case Is = "IRD ADDITION.DST"
					If Not My.Settings.filesize2 Like "*" & filesize & "*" Then
						My.Settings.filesize2 &= "," & filesize
					End If
				Case Is = "MANUFACTURING SHEET SET.DST"
					If Not My.Settings.filesize3 Like "*" & filesize & "*" Then
						My.Settings.filesize3 &= "," & filesize
					End If
			End Select

		Next

	End Sub

	Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
		Me.Close()
	End Sub

	''' <summary>
	''' True when licensed, or on a purchase trial whose trial check passes; otherwise false,
	''' showing the trial message unless nomsg is set.
	''' </summary>
	Private Function cmdOpenCheck(Optional nomsg As Boolean = False) As Boolean
		Dim sw As Boolean
		If md_License.Licensed OrElse (md_License.JTBW_License.IsPurchaseTrial And md_License.TrialOK()) Then
			sw = True
		ElseIf Not nomsg Then
			MessageBox.Show(Me, "Adding new DST files is not applicable in trial mode. You can only use default sample dst files for evaluation purpose. Please click Activate and follow instruction to activate your full license.", "FENROTOR World")
			sw = False
		Else
			sw = False
		End If
		Return sw
	End Function

	Private Sub cmdOpen_Click(sender As Object, e As EventArgs) Handles cmdOpen.Click
		If cmdOpenCheck() = False Then Exit Sub

		Dim OpenFileDialog1 As New OpenFileDialog
		Dim filename As String
		With OpenFileDialog1
			.Filter = "DST files|*.dst"
			.FilterIndex = 0
			.Title = "Select an AutoCAD Sheet Set DST file"
			.InitialDirectory = My.Settings.PreviousFolder
			.RestoreDirectory = True
			.Multiselect = True

			If .ShowDialog() = DialogResult.OK Then
				filename = .FileName
				My.Settings.PreviousFolder = GetParentPath(filename)
			Else
				Exit Sub
			End If
		End With


		lvFiles.SelectedItems.Clear()

		AddFiles(OpenFileDialog1.FileNames)

	End Sub

	''' <summary>
	''' A path already in the list is not added again, only reselected. New items store the file
	''' name in Tag and the size in KB with up to two decimals, e.g. 12800 bytes gives "12.5".
	''' </summary>
	Private Sub AddFiles(filenames As String())
		Dim item As ListViewItem
		Dim filesize As Double
		For Each filename In filenames
			item = FileItem(filename)
			If item Is Nothing Then
				item = lvFiles.Items.Add(filename)
				item.SubItems.Add(GetName(filename))
				item.Tag = item.SubItems(1).Text
				filesize = GetFileInfo(filename).Length / 1024 'filesize in KB
				item.SubItems.Add(filesize.ToString("0.##"))
				item.SubItems.Add("") 'old filesize
			End If
			item.Selected = True
		Next
	End Sub

	''' <summary>
	''' Matches on the full path in the item's first column, exactly as written.
	''' </summary>
	Private Function FileItem(fname) As ListViewItem
		For Each item As ListViewItem In lvFiles.Items
			If item.Text = fname Then Return item
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Moves the shown size into the old-size column before writing the new one, so after an
	''' operation the list shows the size before and after.
	''' </summary>
	Friend Sub UpdateFilesize(item As ListViewItem)
		Dim filesize As Double
		'filesize in KB
		filesize = GetFileInfo(item.Text).Length / 1024 'filesize in KB
		item.SubItems(3).Text = item.SubItems(2).Text
		item.SubItems(2).Text = filesize.ToString("0.##")
	End Sub

	Private Sub cmdPurge_Click(sender As Object, e As EventArgs) Handles cmdPurge.Click
		CheckSampleFiles()
		If lvFiles.SelectedItems.Count = 0 Then
			MsgBox("No file selected")
			Exit Sub
		End If

		Dim filename As String
		Dim item As ListViewItem
		Dim errmsg As String = ""
		Dim lastmsg As String = ""
		Dim oldCursor = Windows.Forms.Cursor.Current

		Cursor.Current = Cursors.WaitCursor
		' Failures from one file are reported and the loop goes on; the text left in errmsg after
		' each call is gathered into a single summary shown at the end.
		For Each item In lvFiles.SelectedItems
			filename = item.Text
			Try
				md_Main.PurgeDST(filename, errmsg)
				lastmsg &= item.SubItems(1).Text & ":" & vbNewLine & "-------------------" & vbNewLine & errmsg & vbNewLine & vbNewLine
				UpdateFilesize(item)
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Next
		Cursor.Current = oldCursor
		SaveSampleFiles()

		MsgBox(lastmsg, , "Purge DST file")

	End Sub


	Private Function SelectDestItem() As ListViewItem
		Return md_Misc.SelectDestItem(lvFiles)
	End Function

	''' <summary>
	''' Both merge buttons share this handler; the button's text is used in the result box title.
	''' </summary>
	Private Sub cmdMerge_Click(sender As Object, e As EventArgs) Handles cmdMerge.Click, cmdMergeCopy.Click
		CheckSampleFiles()
		If lvFiles.SelectedItems.Count < 2 Then
			MsgBox("Select two or more DST files.")
			Exit Sub
		End If
		curItem = SelectDestItem()
		If curItem Is Nothing Then Exit Sub

		Dim item As ListViewItem
		Dim srcFiles(-1) As String
		' Sized for every selected item except the destination, e.g. three selected files give an
		' array of two sources.
		ReDim srcFiles(lvFiles.SelectedItems.Count - 2)
		Dim lastmsg As String = ""
		Dim cnt As Integer = 0
		Dim oldCursor = Windows.Forms.Cursor.Current

		Cursor.Current = Cursors.WaitCursor
		For Each item In lvFiles.SelectedItems
			If item IsNot curItem Then
				srcFiles(cnt) = item.Text
				cnt += 1
			End If
		Next
		' The destination size is refreshed only when the merge reports success.
		If DSTMerging.MergeDST(curItem.Text, srcFiles, Me, lastmsg) Then
			UpdateFilesize(curItem)
		End If
		If lastmsg <> "" Then MsgBox(lastmsg, , sender.text & " DST files")

		Cursor.Current = oldCursor
		SaveSampleFiles()

	End Sub

	Private Sub cmdConvertXML_Click(sender As Object, e As EventArgs) Handles cmdDST2XML.Click
		CheckSampleFiles()
		If lvFiles.SelectedItems.Count = 0 Then
			MsgBox("No file selected")
			Exit Sub
		End If
		Dim item As ListViewItem
		Dim errmsg As String = ""
		Dim lastmsg As String = ""
		For Each item In lvFiles.SelectedItems
			' On success the text "OK" replaces errmsg for this file in the summary.
			If DSTvsXML.ConvertDST(item.Text, errmsg, True) Then
				errmsg = "OK"
			End If
			lastmsg &= item.SubItems(1).Text & ":" & vbNewLine & "-------------------" & vbNewLine & errmsg & vbNewLine & vbNewLine
		Next
		MsgBox(lastmsg, , "Convert DST to XML")
	End Sub

	''' <summary>
	''' After a valid key, enabling cmdRemove switches the form to full mode, turning the sample
	''' checks into no-ops, and the title loses its " - Trial" suffix.
	''' </summary>
	Private Sub cmdActivate_Click(sender As System.Object, e As System.EventArgs) Handles cmdActivate.Click
		If md_License.EnterActKey Then
			cmdRemove.Enabled = True
			Me.Text = My.Application.Info.ProductName
		End If

	End Sub


	''' <summary>
	''' Scales every column in proportion so together they fill the list width less 40 pixels, e.g.
	''' a 540-pixel list with columns of 100 and 300 gives 125 and 375.
	''' </summary>
	Private Sub frmDST_Merger_Resize(sender As Object, e As EventArgs) Handles Me.Resize
		Dim w As Integer = lvFiles.Width - 40
		Dim w2 As Integer
		For Each column As ColumnHeader In lvFiles.Columns
			w2 += column.Width
		Next
		For Each column As ColumnHeader In lvFiles.Columns
			column.Width = CInt(w * column.Width / w2)
		Next
	End Sub

	''' <summary>
	''' Opens the folder of the first selected file in the shell; an error, such as having nothing
	''' selected, is ignored.
	''' </summary>
	Private Sub lvFiles_DoubleClick(sender As Object, e As EventArgs) Handles lvFiles.DoubleClick
		Try
			Process.Start(GetParentPath(lvFiles.SelectedItems(0).SubItems(0).Text) & "\")
		Catch ex As Exception

		End Try
	End Sub

	Private Sub cmdRemove_Click(sender As Object, e As EventArgs) Handles cmdRemove.Click
		Dim item As ListViewItem
		' Always removes the first selected item until none are left, because removing items while
		' looping over SelectedItems would change the collection during the loop.
		While lvFiles.SelectedItems.Count > 0
			item = lvFiles.SelectedItems(0)
			lvFiles.Items.Remove(item)
		End While


	End Sub

	Private Sub cmdXML2DST_Click(sender As System.Object, e As System.EventArgs) Handles cmdXML2DST.Click
		' Available only in full mode, whatever the licence check in cmdOpenCheck would say now.
		If Not cmdRemove.Enabled Then
			MessageBox.Show(Me, "This command is not available in trial mode. Please click Activate and follow instruction to activate your full license.", "FENROTOR World")
			Return
		End If
		Dim OpenFileDialog1 As New OpenFileDialog
		Dim filename As String
		With OpenFileDialog1
			.Filter = "XML files|*.xml"
			.FilterIndex = 0
			.Title = "Select DST XML files"
			.InitialDirectory = My.Settings.PreviousFolder
			.RestoreDirectory = True
			.Multiselect = True

			If .ShowDialog() = DialogResult.OK Then
				filename = .FileName
				My.Settings.PreviousFolder = GetParentPath(filename)
			Else
				Exit Sub
			End If
		End With

		Dim errmsg As String = ""
		Dim lastmsg As String = ""
		' Each chosen XML file is converted on its own and reported by its full path.
		For Each filename In OpenFileDialog1.FileNames
			If md_Main.ConvertXML(filename, errmsg) Then
				errmsg = "OK. Please check dst file."
			Else
				errmsg = "Fails to convert xml to dst."
			End If
			lastmsg &= filename & ":" & vbNewLine & "-------------------" & vbNewLine & errmsg & vbNewLine & vbNewLine
		Next
		MsgBox(lastmsg, , "Convert XML back to DST")

	End Sub

	Private Sub cmdBrowseFolder_Click(sender As Object, e As EventArgs) Handles cmdBrowseFolder.Click
		If cmdOpenCheck() = False Then Exit Sub

		Dim foldername As String
		Dim filenames() As String
		Dim dg As New VistaFolderBrowserDialog
		dg.Description = "All *.dst files in selected folder will be added to list"
		Try
			dg.SelectedPath = My.Settings.PreviousFolder
		Catch ex As Exception

		End Try

		If dg.ShowDialog() <> Windows.Forms.DialogResult.OK Then
			dg = Nothing
			Exit Sub
		End If

		foldername = dg.SelectedPath
		' The search recurses into all subfolders that may be read, unlike the trial sample load,
		' which reads only the top level.
		filenames = md_Misc.GetFilesOfReadableFolders(foldername, "*.dst")
		My.Settings.PreviousFolder = foldername
		lvFiles.SelectedItems.Clear()

		AddFiles(filenames)
		dg = Nothing
	End Sub

	''' <summary>
	''' Sample files are checked before paths are fixed and their sizes recorded afterwards, as with
	''' purge and merge.
	''' </summary>
	Private Sub cmdReassociate_Click(sender As System.Object, e As System.EventArgs) Handles cmdReassociate.Click
		CheckSampleFiles()
		If lvFiles.SelectedItems.Count = 0 Then
			MsgBox("No file selected")
			Exit Sub
		End If
		md_FixPaths.FixFilePaths(Me)
		SaveSampleFiles()

	End Sub

	''' <summary>
	''' Shows the copy effect only when at least one dropped path has a .dst extension in any case;
	''' other files are left out, and if none remain the drop is refused.
	''' </summary>
	Private Sub lvFiles_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lvFiles.DragEnter, Me.DragEnter
		dropped.Clear()
		If e.Data.GetDataPresent(DataFormats.FileDrop) Then
			e.Effect = DragDropEffects.Copy
			Dim filenames() As String = e.Data.GetData(DataFormats.FileDrop)
			For Each fname As String In filenames
				If Path.GetExtension(fname).ToUpper = ".DST" Then
					dropped.Add(fname)
				End If
			Next
			If dropped.Count = 0 Then e.Effect = DragDropEffects.None
		Else
			e.Effect = DragDropEffects.None
		End If
	End Sub

	Private Sub lvFiles_DragDrop(sender As Object, e As DragEventArgs) Handles lvFiles.DragDrop, Me.DragDrop
		' The licence check runs only when DST files are present, and shows its message if adding
		' is not allowed.
		If dropped.Count > 0 AndAlso cmdOpenCheck() Then
			AddFiles(dropped.ToArray)
		End If
		dropped.Clear()
	End Sub


End Class
