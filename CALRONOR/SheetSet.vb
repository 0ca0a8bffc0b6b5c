Imports System.Xml
Imports CALRONOR

Namespace Global.AutoCAD_SheetSet

    ''' <summary>
    ''' A sheet set read from a dst file. Paths in the set are Windows paths; they are split on both
    ''' "\" and "/" so that they can be taken apart on any machine.
    ''' </summary>
    Public Class SheetSet
        Private Shared mKey, mProduct As String
        Private ReadOnly mDoc As XmlDocument
        Private ReadOnly mDstPath As String
        Private mFiles As String()
        Friend ReadOnly Folder As String

        ''' <summary>
        ''' Every component of the set that has an ID, the set itself included, by its ID: sheets as
        ''' Sheet, all others as their XmlNode. For a duplicated ID the first node is kept.
        ''' </summary>
        Public ReadOnly Property AllItems As New Dictionary(Of String, Object)

        ''' <summary>Only records the key and product. The product names the message boxes.</summary>
        Public Shared Sub Activate(key As String, product As String)
            mKey = key
            mProduct = product
        End Sub

        Public Sub New(dstPath As String)
            Me.New(Read(dstPath), dstPath)
        End Sub

        Public Sub New(doc As XmlDocument, dstPath As String)
            mDoc = doc
            mDstPath = dstPath
            Folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(dstPath))
            For Each node As XmlNode In SetNode.SelectNodes("descendant-or-self::*[@ID]")
                Dim id As String = node.Attributes("ID").Value
                If AllItems.ContainsKey(id) Then Continue For
                AllItems.Add(id, If(node.Name = "AcSmSheet", CObj(New Sheet(Me, node)), node))
            Next
        End Sub

        Private ReadOnly Property SetNode As XmlNode
            Get
                Return mDoc.SelectSingleNode("//AcSmDatabase/AcSmSheetSet")
            End Get
        End Property

        Private Shared Function Read(dstPath As String) As XmlDocument
            Dim xml As String = TempXml()
            Try
                Dim msg As String = DSTvsXML.DSTtoXML(dstPath, xml)
                If msg <> "" Then Throw New Exception(msg)
                Dim doc As New XmlDocument
                doc.Load(xml)
                Return doc
            Finally
                If IO.File.Exists(xml) Then IO.File.Delete(xml)
            End Try
        End Function

        Private Shared Function TempXml() As String
            Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".xml")
        End Function

        ''' <summary>The text of the node's AcSmProp with that propname, "" when it has none.</summary>
        Friend Shared Function Prop(node As XmlNode, name As String) As String
            Dim p As XmlNode = node.SelectSingleNode("AcSmProp[@propname='" & name & "']")
            Return If(p Is Nothing, "", p.InnerText)
        End Function

        Private Shared Function Parts(path As String) As String()
            Return path.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>
        ''' The path on this machine. Relative paths (".\Drawings\a.dwg") are taken from the dst
        ''' folder; rooted ones are returned as they are.
        ''' </summary>
        Friend Function LocalPath(path As String) As String
            If path.StartsWith("\") OrElse path.StartsWith("/") OrElse path Like "?:*" Then Return path
            Return IO.Path.Combine({Folder}.Concat(Parts(path).Where(Function(s) s <> ".")).ToArray)
        End Function

        ''' <summary>
        ''' The file of the same name under the dst folder (recursively) that shares the most trailing
        ''' folder names with path. "" when there is none.
        ''' </summary>
        Friend Function FindFile(path As String) As String
            Dim old As String() = Parts(path).Reverse.ToArray
            If old.Length = 0 Then Return ""
            If mFiles Is Nothing Then
                mFiles = md_Misc.GetFilesOfReadableFolders(Folder, "*")
                Array.Sort(mFiles)
            End If
            Dim best As String = ""
            Dim bestCount As Integer = 0
            For Each f As String In mFiles
                Dim cand As String() = Parts(f).Reverse.ToArray
                Dim n As Integer = 0
                While n < old.Length AndAlso n < cand.Length AndAlso String.Equals(cand(n), old(n), StringComparison.OrdinalIgnoreCase)
                    n += 1
                End While
                If n > bestCount Then
                    best = f
                    bestCount = n
                End If
            Next
            Return best
        End Function

        ''' <summary>".\sub\a.dwg" for a path under the dst folder, else the path unchanged.</summary>
        Private Function RelativePath(path As String) As String
            Dim p As String = path.Replace("/", "\")
            Dim f As String = Folder.Replace("/", "\").TrimEnd("\"c) & "\"
            If Not p.StartsWith(f, StringComparison.OrdinalIgnoreCase) Then Return path
            Return ".\" & p.Substring(f.Length)
        End Function

        ''' <summary>
        ''' Fixes every FileName property of the set: with find and replace given, by replacing the
        ''' text, ignoring case; else by the best-matched file of the same name under the dst folder.
        ''' Adds a "*" note, then old and new path of each reference ("" when none is found).
        ''' </summary>
        Public Sub ReMap(refpaths As List(Of String), relative As Boolean, find As String, replace As String)
            Dim byText As Boolean = find <> "" AndAlso replace <> ""
            If byText Then
                refpaths.Add(String.Format("* Replacing ""{0}"" with ""{1}"" in file paths.", find, replace))
            Else
                refpaths.Add("* Matching file paths by file name under: " & Folder)
            End If
            For Each p As XmlNode In SetNode.SelectNodes(".//AcSmProp[@propname='FileName']")
                Dim oldpath As String = p.InnerText
                If oldpath = "" Then Continue For
                Dim newpath As String
                If byText Then
                    newpath = Strings.Replace(oldpath, find, replace, 1, -1, CompareMethod.Text)
                Else
                    newpath = FindFile(oldpath)
                End If
                If relative AndAlso newpath <> "" Then newpath = RelativePath(newpath)
                refpaths.Add(oldpath)
                refpaths.Add(newpath)
                If newpath <> "" Then p.InnerText = newpath
            Next
        End Sub

        ''' <summary>
        ''' Writes the set back to its dst, after copying the dst to ".bak" when backup is True. With
        ''' an owner a failure is shown over it and False is returned; without one it is thrown.
        ''' </summary>
        Public Function Save(backup As Boolean, owner As IWin32Window) As Boolean
            Dim xml As String = TempXml()
            Try
                If backup Then IO.File.Copy(mDstPath, mDstPath & ".bak", True)
                Using w As XmlWriter = XmlWriter.Create(xml, New XmlWriterSettings With {.Indent = False})
                    mDoc.Save(w)
                End Using
                Dim msg As String = DSTvsXML.XMLtoDST(xml, mDstPath)
                If msg <> "" Then Throw New Exception(msg)
                Return True
            Catch ex As Exception When owner IsNot Nothing
                MessageBox.Show(owner, ex.Message, mProduct)
                Return False
            Finally
                If IO.File.Exists(xml) Then IO.File.Delete(xml)
            End Try
        End Function
    End Class

    ''' <summary>A sheet (AcSmSheet) of a SheetSet.</summary>
    Public Class Sheet
        Private ReadOnly mSet As SheetSet
        Friend ReadOnly Property Node As XmlNode

        Friend Sub New(ss As SheetSet, sheetNode As XmlNode)
            mSet = ss
            Node = sheetNode
        End Sub

        Public ReadOnly Property Number As String
            Get
                Return SheetSet.Prop(Node, "Number")
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return SheetSet.Prop(Node, "Title")
            End Get
        End Property

        ''' <summary>
        ''' The sheet's drawing on this machine, from its layout reference. When that file doesn't
        ''' exist and search is True, the best-matched file of the same name under the dst folder.
        ''' "" when none is found.
        ''' </summary>
        Public Function FoundFilePath(search As Boolean) As String
            Dim ref As XmlNode = Node.SelectSingleNode("AcSmAcDbLayoutReference")
            Dim path As String = If(ref Is Nothing, "", SheetSet.Prop(ref, "FileName"))
            If path = "" Then Return ""
            Dim local As String = mSet.LocalPath(path)
            If IO.File.Exists(local) Then Return local
            If search Then Return mSet.FindFile(path)
            Return ""
        End Function
    End Class

End Namespace
