' Converts sheet set dst files to XML and back by swapping every byte through the Lookup table.
' Writes are guarded by a .dbl lock file next to the dst that records the user name and machine.
' DSTtoXML maps each byte through the table. XMLtoDST first takes the lock through UnlockDstFile
' and then undoes the mapping by searching the table. ConvertDST wraps DSTtoXML with its own lock
' handling and can then check the XML for duplicates. Lookup is module state, filled on first use
' by either conversion.
Imports Microsoft.VisualBasic.FileIO


Public Module DSTvsXML

	''' <summary>
	''' Indexed by the byte value, so DSTtoXML needs an entry for every value from 0 to 255.
	''' </summary>
	Private Lookup() As Byte
	Public Sub InitLookup()
		Lookup = {&H8C, &H8B, &H8E, &H8D, &H88, &H87, &H8A, &H89, &H84, &H83, &H86, &H85, &H80, &H7F, &H82, &H81, &H7C, &H7B, &H7E, &H7D, &H78, &H77, &H7A, &H79, &H74, &H73, &H76, &H75, &H70, &H6F, &H72, &H71, &HAC, &HAB, &HAE, &HAD, &HA8, &HA7, &HAA, &HA9, &HA4, &HA3, &HA6, &HA5, &HA0, &H9F, &HA2, &HA1, &H9C, &H9B, &H9E, &H9D, &H98, &H97, &H9A, &H99, &H94, &H93, &H96, &H95, &H90, &H8F, &H92, &H91, &HCC, &HCB, &HCE, &HCD, &HC8, &HC7, &HCA, &HC9, &HC4, &HC3, &HC6, &HC5, &HC0, &HBF, &HC2, &HC1, &HBC, &HBB, &HBE, &HBD, &HB8, &HB7, &HBA, &HB9, &HB4, &HB3, &HB6, &HB5, &HB0, &HAF, &HB2, &HB1, &HEC, &HEB, &HEE, &HED, &HE8, &HE7, &HEA, &HE9, &HE4, &HE3, &HE6, &HE5, &HE0, &HDF, &HE2, &HE1, &HDC, &HDB, &HDE, &HDD, &HD8, &HD7, &HDA, &HD9, &HD4, &HD3, &HD6, &HD5, &HD0, &HCF, &HD2, &HD1, &HC, &HB, &HE, &HD, &H8, &H7, &HA, &H9, &H4, &H3, &H6, &H5, &H0, &HF, &H2, &H1, &HFC, &HFB, &HFE, &HFD, &HF8, &HF7, &HFA, &HF9, &HF4, &HF3, &HF6, &HF5, &HF0, &HEF, &HF2, &HF1, &H2C, &H2B, &H2E, &H2D, &H28, &H27, &H2A, &H29, &H24, &H23, &H26, &H25, &H20, &H1F, &H22, &H21, &H1C, &H1B, &H1E, &H1D, &H18, &H17, &H1A, &H19, &H14, &H13, &H16, &H15, &H10, &HF, &H12, &H11, &H4C, &H4B, &H4E, &H4D, &H48, &H47, &H4A, &H49, &H44, &H43, &H46, &H45, &H40, &H3F, &H42, &H41, &H3C, &H3B, &H3E, &H3D, &H38, &H37, &H3A, &H39, &H34, &H33, &H36, &H35, &H30, &H2F, &H32, &H31, &H6C, &H6B, &H6E, &H6D, &H68, &H67, &H6A, &H69, &H64, &H63, &H66, &H65, &H60, &H5F, &H62, &H61, &H5C, &H5B, &H5E, &H5D, &H58, &H57, &H5A, &H59, &H54, &H53, &H56, &H55, &H50, &H4F, &H52, &H51}
	End Sub
	''' <summary>
	''' Returns "" on success and an error text otherwise. The two paths are compared as plain
	''' strings, and an existing XML file is deleted before writing.
	''' </summary>
	Public Function DSTtoXML(sDST As String, sXML As String) As String
		If Lookup Is Nothing Then InitLookup()
		Try
			If sDST = sXML Then
				Return "The files must be different"
			End If
			If Not IO.File.Exists(sDST) Then
				Return sDST & " does not exist"
			End If
			If IO.File.Exists(sXML) Then
				IO.File.Delete(sXML)
			End If
			Dim fs As Byte()
			fs = IO.File.ReadAllBytes(sDST)
			For i As Integer = 0 To fs.Length - 1
				' The file is held in memory and converted in place, one table read per byte.
				fs(i) = Lookup(fs(i))
			Next
			IO.File.WriteAllBytes(sXML, fs)
		Catch e As Exception
			Return e.Message
		End Try
		Return ""
	End Function

	''' <summary>
	''' Returns "" on success or an error text, including the in-use message thrown by
	''' UnlockDstFile. Each early return deletes the lock it just created.
	''' </summary>
	Public Function XMLtoDST(sXML As String, sDST As String) As String
		If Lookup Is Nothing Then InitLookup()

		Try

			Dim dblPath As String
			dblPath = UnlockDstFile(sDST)

			If sDST = sXML Then
				IO.File.Delete(dblPath)
				Return "2 file paths must be different"
			End If
			If Not IO.File.Exists(sXML) Then
				IO.File.Delete(dblPath)
				Return sXML & " does not exist"
			End If

			If IO.File.Exists(sDST) Then
				IO.File.Delete(sDST)
				' Deleting the dst and then checking it again detects a file that could not be
				' removed.
				If IO.File.Exists(sDST) Then
					IO.File.Delete(dblPath)
					Return "The Sheet Set file is locked. No changes where saved."
				End If
			End If

			Dim fs As Byte()
			fs = IO.File.ReadAllBytes(sXML)
			Dim i As Integer
			For i = 0 To fs.Length - 1
				Dim x As Integer
				x = 0
				' Linear reverse search: a byte b becomes the first index x with Lookup(x) = b,
				' which undoes DSTtoXML. A byte that matches no entry is left as it is.
				Do
					If Lookup(x) = fs(i) Then
						fs(i) = x
						Exit Do
					End If
					x += 1
				Loop While x <= 255
			Next
			IO.File.WriteAllBytes(sDST, fs)

			' The lock file is removed after the dst has been written, or before an early return
			' above. An exception leaves it in place.
			IO.File.Delete(dblPath)

		Catch e As Exception

			Return e.Message

		End Try
		Return ""
	End Function

	''' <summary>
	''' Returns the path of a new .dbl lock, for example C:\P\Set.dbl for C:\P\Set.dst, and the
	''' caller must delete it. A .dbl that nobody holds open is simply deleted and replaced. One
	''' that can't be deleted is read and its text is put into the thrown message.
	''' </summary>
	Public Function UnlockDstFile(dstPath As String) As String
		Dim dstName As String
		dstName = IO.Path.GetFileNameWithoutExtension(dstPath)
		Dim dstFolder As String
		dstFolder = IO.Path.GetDirectoryName(dstPath)

		Dim dblPath As String
		dblPath = IO.Path.Combine(dstFolder, dstName & ".dbl")

		Try
			IO.File.Delete(dblPath)
		Catch ex As Exception
			Dim sDblUsing As String = ""

			Try
				' The ReadWrite share lets the file be read while its holder keeps it open.
				Dim fs As New IO.FileStream(dblPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite) 'Open .dbl that is being open by another user.
				Dim sr As New IO.StreamReader(fs)
				Using fs
					Using sr
						Dim sLine As String = sr.ReadLine
						While sLine IsNot Nothing
							If sLine <> "" Then
								sDblUsing &= sLine & vbNewLine
							End If
							sLine = sr.ReadLine
						End While
					End Using
				End Using
			Catch

			End Try
			' If the lock could not be read or held only blank lines, a general in-use message is
			' thrown instead.
			sDblUsing = sDblUsing.Trim

			If sDblUsing = "" Then

				Throw New Exception("Can't save sheet set to dst file. The dst file is in use by other user.")

			End If

			Throw New Exception("Can't save sheet set to dst file. The dst file is in used: " & Environment.NewLine & sDblUsing.Trim)

		End Try

		Try
			' Probes the dst for exclusive write access. Any failure is ignored and does not stop
			' the lock being written.
			Dim ss As IO.FileStream = New IO.FileStream(dstPath, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None)
			ss.Close()
		Catch
		End Try

		'Create the new .dbl file
		Dim fs1 As IO.FileStream = New IO.FileStream(dblPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
		Dim s As IO.StreamWriter = New IO.StreamWriter(fs1)

		' CreateNew throws if another process created the .dbl after the delete above.
		Using fs1
			Using s
				'Write UserName / Machine that is using the dst file
				s.WriteLine("[UserInfo]" & Environment.NewLine & "UserName=" & Environment.UserName)
				s.WriteLine(Environment.NewLine)
				s.WriteLine("Machine=" & Environment.MachineName)
				s.WriteLine(Environment.NewLine)
				s.Close()
			End Using
		End Using
		Return dblPath
	End Function
	''' <summary>
	''' Derives the XML and lock paths by replacing the last three characters, so Set.dst gives
	''' Set.xml and Set.dbl. It returns False with msg set on any failure.
	''' </summary>
	Public Function ConvertDST(dstPath As String, Optional ByRef msg As String = "", Optional checkdup As Boolean = False) As Boolean

		If Not FileIO.FileSystem.FileExists(dstPath) Then
			msg = "The following file doesn't exist: " & dstPath
			Return False
		End If

		Dim sXML As String
		sXML = dstPath.Substring(0, dstPath.Length - 3) & "xml"

		Dim dblPath As String
		dblPath = dstPath.Substring(0, dstPath.Length - 3) & "dbl"

		Try
			FileIO.FileSystem.DeleteFile(dblPath)
		Catch ex As Exception
		End Try
		' A failed delete is swallowed, and only the file's continued existence signals that
		' another user holds it.
		If FileIO.FileSystem.FileExists(dblPath) Then
			msg = "The Sheet Set is in use and locked. Try again when it's not in use."
			Return False
		End If

		Dim fs As New System.IO.FileStream(dblPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
		Dim ws As IO.StreamWriter = New IO.StreamWriter(fs)
		ws.Write("[UserInfo]" & vbCr & vbCrLf & "UserName=" & Environment.UserName & vbCr & vbCrLf & "Machine=" & Environment.MachineName & vbCr & vbCrLf & vbCrLf)
		ws.Flush()
		ws.Close()
		' Closing the writer also closed the stream, so the lock is reopened and held with
		' read-only sharing while DSTtoXML runs.
		System.IO.File.SetAttributes(dblPath, IO.File.GetAttributes(dblPath) Or IO.FileAttributes.Hidden)

		fs = New System.IO.FileStream(dblPath, IO.FileMode.Open, IO.FileAccess.Write, System.IO.FileShare.Read)

		Dim msgtmp As String = DSTtoXML(dstPath, sXML)
		fs.Close()

		Try
			FileIO.FileSystem.DeleteFile(dblPath)
		Catch ex As Exception
		End Try

		' Fails on either a missing XML file or a non-empty message from DSTtoXML.
		If Not FileIO.FileSystem.FileExists(sXML) OrElse msgtmp <> "" Then
			msg = "Conversion to xml fails:" & vbNewLine & dstPath & " >>> " & sXML
			Return False
		End If

		If checkdup Then md_Main.CheckXML_for_Duplication(sXML)
		Return True

	End Function


End Module
