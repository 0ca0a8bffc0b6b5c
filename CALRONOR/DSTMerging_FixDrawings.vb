''' <summary>
''' Runs a find-and-replace of sheet set field codes over the drawings of a sheet set by starting
''' AutoCAD's accoreconsole.exe once per drawing. BatchRun saves the input arguments as a JSON file
''' next to the dst and finds the console through accoreconsoleFilePath. It then walks the sheet set
''' items, skipping missing, repeated or rejected drawings, and hands each remaining drawing to
''' RunDrawing. RunDrawing writes script.scr into the JSON's folder, waits for the console to exit,
''' and returns the text of the log file named in the JSON. BatchRun deletes the JSON and the script
''' at the end and shows one log per sheet.
''' </summary>
Public Class DSTMerging_FixDrawings

	''' <summary>
	''' Searches HKLM SOFTWARE\Autodesk\AutoCAD for the first release key whose ACAD* subkey has a
	''' non-empty AcadLocation, and returns that folder joined with accoreconsole.exe. It returns
	''' Nothing when the AutoCAD key is absent or nothing matches. It does not check that the file
	''' exists; BatchRun does that.
	''' </summary>
	Public Shared Function accoreconsoleFilePath() As String
		Dim rKey As Microsoft.Win32.RegistryKey
		rKey = Microsoft.Win32.Registry.LocalMachine
		rKey = rKey.OpenSubKey("SOFTWARE\Autodesk\AutoCAD")
		If rKey Is Nothing Then Return Nothing

		' Release keys are tried in the reverse of the order the registry lists them. "R##*" needs
		' an R followed by two digits, so "R24.0" matches and "Rx" does not.
		For Each versionString As String In rKey.GetSubKeyNames.Reverse
			If versionString Like "R##*" Then
				Dim verKey As Microsoft.Win32.RegistryKey
				verKey = rKey.OpenSubKey(versionString)
				For Each subkeyString As String In verKey.GetSubKeyNames
					If subkeyString.StartsWith("ACAD") Then
						Dim ver As Microsoft.Win32.RegistryKey
						ver = verKey.OpenSubKey(subkeyString)
						Dim s1 As String
						s1 = CStr(ver.GetValue("AcadLocation"))
						ver.Close()
						' A missing or empty AcadLocation makes the loop try the next ACAD subkey
						' instead of returning a bare file name.
						If s1 <> "" Then
							s1 = IO.Path.Combine(s1, "accoreconsole.exe")
							' Both parent keys are closed here because the Return skips the Close
							' calls after the loops.
							verKey.Close()
							rKey.Close()
							Return s1
						End If
					End If
				Next
				verKey.Close()
			End If
		Next
		rKey.Close()

		Return Nothing
	End Function

	Friend Sub BatchRun(doc As System.Xml.XmlDocument, dstPath As String, input As ValvaTix.inputjson, ParentForm As Windows.Forms.Form, Messages As String)
		Dim dstName As String
		Dim dstFolder As String
		dstName = IO.Path.GetFileNameWithoutExtension(dstPath)
		dstFolder = IO.Path.GetDirectoryName(dstPath)

		AutoCAD_SheetSet.SheetSet.Activate("2411@licserver.example", My.Application.Info.ProductName)
		Toolbox.Commons1.Activate("2411@licserver.example")

		Dim ss As New AutoCAD_SheetSet.SheetSet(doc, dstPath)

		Dim tblogs As New Toolbox.LogTexts("Sheet", "Status")
		' Holds upper-cased drawing paths, so a drawing used by several sheets is run only once.
		Dim alreadyDone As New List(Of String)

		Dim log As Toolbox.LogText
		log = tblogs.Add("General", "", False)
		Dim SaveJsonTo As String
		' For a dstPath of C:\P\Set.dst this gives C:\P\Set.json. RunDrawing puts script.scr in
		' the same folder, and the cleanup at the end relies on that.
		SaveJsonTo = IO.Path.Combine(dstFolder, dstName & ".json")
		log.AddContent(Messages, False)
		log.AddSectionBreak()

		' If the arguments can't be saved, the log is shown and the method stops before any
		' drawing is touched.
		Try
			input.SaveToFile(SaveJsonTo)
			log.AddContent("Save Batch Run Fix Drawings arguments to: " & SaveJsonTo, False)
		Catch ex As Exception
			log.AddContent("Error: Failed saving Batch Run Fix Drawings arguments to: " & SaveJsonTo & ". Ex = " & ex.Message, False)
			log.Status = "Error"
			tblogs.DisplayForm("", False).ShowDialog(ParentForm)
			Exit Sub
		End Try

		' Three states: Nothing means the user has not been asked yet, and True or False is the
		' answer to the first out-of-folder drawing, which then applies to all later ones.
		Dim accept_drawing_outofdstfolder As Boolean? = Nothing
		Dim accoreconsolePath As String
		accoreconsolePath = accoreconsoleFilePath()
		' In VB a string compared with Nothing is also equal when it is "", so both results stop
		' here.
		If accoreconsolePath = Nothing Then
			log.AddContent("Error: Can't find AutoCAD installation folder.", False)
			log.Status = "Error"
			tblogs.DisplayForm("", False).ShowDialog(ParentForm)
			Exit Sub
		End If

		If Not IO.File.Exists(accoreconsolePath) Then
			log.AddContent("Error: File not found AutoCAD: " & accoreconsolePath, False)
			log.Status = "Error"
			tblogs.DisplayForm("", False).ShowDialog(ParentForm)
			Exit Sub
		End If

		Toolbox.MessageBoxX.Lock(False)
		' The bar is sized to all items, not only sheets, so it is advanced once for every item,
		' including ones that are not sheets.
		Toolbox.MessageBoxX.StartProgressionBarX("DST Merging - Fixing Sheet Set Fields in Drawings", "...", ss.AllItems.Count, 100, -1, Nothing)

		For Each obj As Object In ss.AllItems.Values
			Toolbox.MessageBoxX.NextStepForward(1, Nothing)

			Dim sh As AutoCAD_SheetSet.Sheet = TryCast(obj, AutoCAD_SheetSet.Sheet)
			If sh IsNot Nothing Then

				Dim drawpath As String
				drawpath = sh.FoundFilePath(True)

				Dim slog As Toolbox.LogText
				slog = tblogs.Add(sh.Number & "-" & sh.Title, "", False)
				slog.AddContent("Drawing Path = " & drawpath, False)

				' A missing drawing is recorded only as the sheet's status and is not run.
				If drawpath = "" OrElse Not IO.File.Exists(drawpath) Then
					slog.Status = "Drawing not found: " & drawpath
				Else
					Toolbox.MessageBoxX.mProgBar.ProgressDescription = drawpath
					' Lets the progress bar repaint before the blocking console run.
					Application.DoEvents()

					' The upper-cased path makes the duplicate check and the folder test case-insensitive;
					' the console gets the path as it is. A drawing shared by several sheets is
					' processed only for the first of them.
					Dim drawkey As String = drawpath.ToUpper
					If Not alreadyDone.Contains(drawkey) Then
						alreadyDone.Add(drawkey)

						Dim bOk As Boolean = False
						' When accept_drawing_outofdstfolder is Nothing, the comparison gives
						' Nothing, which If treats as False, so control falls through to the
						' folder test.
						If accept_drawing_outofdstfolder = True Then
							bOk = True
						ElseIf drawkey.StartsWith(dstFolder.ToUpper() & IO.Path.DirectorySeparatorChar) Then
							bOk = True
						ElseIf accept_drawing_outofdstfolder Is Nothing Then
							If MessageBox.Show("Drawing file is not locate inside the dst folder:" & vbNewLine & "Dwg: " & drawpath & vbNewLine & "Dst folder: " & dstFolder & vbNewLine & "--------------------" & vbNewLine & "Do you want to change the drawing anyway", My.Application.Info.ProductName, MessageBoxButtons.YesNo) = DialogResult.Yes Then
								accept_drawing_outofdstfolder = True
								bOk = True
							Else
								accept_drawing_outofdstfolder = False
							End If
						End If

						If bOk Then
							slog.AddContent("Run Find And Replace sheet set field codes over AutoCAD accoreconsole.exe ... ", False)

							Dim tmp As String = ""
							Try
								' Errors inside the console run come back as text in tmp. An
								' exception reaches the Catch below only if writing the script
								' fails.
								RunDrawing(drawpath, accoreconsolePath, SaveJsonTo, tmp)
								slog.AddSectionBreak()
								slog.AddContent(tmp, False)
							Catch ex As Exception
								slog.AddContent("ERROR HAPPENS: " & ex.Message, False)
							End Try
						Else
							slog.AddContent("Excluded: Drawing is not in the dst base folder.", False)
						End If
					End If
				End If
			End If

			' Cancel is checked after each item, and the cleanup below still runs after Exit For.
			If Toolbox.MessageBoxX.mProgBar.CancelClicked Then
				Exit For
			End If
		Next
		' Failures to delete the temporary files are ignored so that the log is still shown.
		Try
			IO.File.Delete(SaveJsonTo)
		Catch
		End Try
		Dim ff As String
		' This is the same script path that RunDrawing builds, since GetDirectoryName accepts the
		' forward slashes it uses.
		ff = IO.Path.Combine(IO.Path.GetDirectoryName(SaveJsonTo), "script.scr")
		Try
			IO.File.Delete(ff)
		Catch
		End Try

		Toolbox.MessageBoxX.CloseProgressBar()
		Toolbox.MessageBoxX.Release(Nothing)

		tblogs.DisplayForm("", False).ShowDialog(ParentForm)
	End Sub

	''' <summary>
	''' Rewrites the shared script.scr on every call, runs the console with /i for the drawing and
	''' /s for the script, and blocks until it exits. It then reads and deletes the log file named
	''' by logfilename in the JSON as it stands after the run. Failures during the run are returned
	''' in commandprompttext rather than thrown.
	''' </summary>
	Private Sub RunDrawing(dwgpath As String, accorepath As String, inputjson As String, ByRef commandprompttext As String)

		Dim startInfo As New ProcessStartInfo(accorepath, "")

		startInfo.UseShellExecute = False
		startInfo.WindowStyle = ProcessWindowStyle.Normal

		Dim fpath As String
		fpath = IO.Path.Combine(My.Application.Info.DirectoryPath, "FENROTOR Find And Replace Fields.dll")
		' The paths go into AutoLISP string literals, where a backslash starts an escape, so they
		' are written with forward slashes.
		fpath = Replace(fpath, "\", "/")
		inputjson = Replace(inputjson, "\", "/")

		Dim script As String
		' The order matters: the assembly is netloaded before its function l+findandreplaceFields
		' is called with the JSON path, and _qsave then saves the drawing.
		script = "secureload 0" & vbNewLine
		script &= "logfileon" & vbNewLine
		script &= String.Format("(command ""._netload"" ""{0}"")", fpath) & vbNewLine
		script &= String.Format("(l+findandreplaceFields ""{0}"")", inputjson) & vbNewLine
		script &= "_qsave" & vbNewLine
		Dim fscript As String
		fscript = IO.Path.Combine(IO.Path.GetDirectoryName(inputjson), "script.scr")
		IO.File.WriteAllText(fscript, script)

		' For example: /i "C:\P\A.dwg" /s "C:/P/script.scr".
		startInfo.Arguments = String.Format("/i ""{0}"" /s ""{1}""", dwgpath, fscript)

		Try
			Dim accoreConsoleProcess As Process = Process.Start(startInfo)
			accoreConsoleProcess.WaitForExit()
			accoreConsoleProcess.Dispose()
			Dim mInputJson As ValvaTix.inputjson
			mInputJson = ValvaTix.inputjson.OpenFromFile(inputjson)
			' Without a log file, the result is an error text instead of an exception, so BatchRun
			' still logs the sheet and moves on.
			If mInputJson.logfilename <> "" AndAlso IO.File.Exists(mInputJson.logfilename) Then
				commandprompttext = IO.File.ReadAllText(mInputJson.logfilename)
				Try
					IO.File.Delete(mInputJson.logfilename)
				Catch
				End Try
			Else
				commandprompttext = "Error: AutoCAD accoreconsole logfilename not found"
			End If
		Catch e As Exception
			commandprompttext = "Error: " & e.Message
		End Try

	End Sub

End Class
