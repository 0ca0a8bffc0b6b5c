' Merges one or more sheet set files into a destination sheet set by way of their XML form.
' MergeDST converts every file to XML and walks the source files in turn. For each source,
' MergeXML pairs child nodes with matching destination nodes, recursing into matched containers
' and importing unmatched ones. IDs that would collide are renamed, and object references inside
' the source are rewritten to follow them. MergeDST then saves the merged XML, backs up the
' destination and writes it back. The shared lists are reset for each source, and ID changes are
' gathered in mInput so drawings can be updated afterwards.
Imports System.Xml

Public Class DSTMerging
    Private Shared mInput As ValvaTix.inputjson
    Private Shared all_parentIDs As List(Of String)
    Private Shared nodeAsItemToImport, nodeAsCollectionToMerge, nodeNormalItems As List(Of String)
    Private Shared nodehasfieldref As List(Of String)
    Private Shared changelist As List(Of KeyValuePair(Of String, String))
    Private Shared all_objectreferences As List(Of XmlNode)

    Public Shared Function MergeDST(ByVal destdstPath As String, ByVal dstPaths As String(), Optional ByVal parentForm As Form = Nothing, Optional ByRef msgs As String = "") As Boolean
        mInput = New ValvaTix.inputjson
        mInput.newsheetsetpath = destdstPath
        mInput.mSheetSetIDs = New List(Of String)
        mInput.mComponentIDs = New List(Of KeyValuePair(Of String, String))
        Dim dstpath As String = ""
        Dim mergemsg As String = ""
        Dim xmlPath, backPath, xmlPath2 As String
        ' Swaps the last three characters for "xml", so "Set.dst" becomes "Set.xml".
        xmlPath = destdstPath.Substring(0, destdstPath.Length - 3) & "xml"
        ' Remembered so that an XML file the conversion had to create is deleted at the end, while
        ' a file that was already there is kept.
        Dim xmlexists As Boolean = FileIO.FileSystem.FileExists(xmlPath)
        If DSTvsXML.ConvertDST(destdstPath, msgs, False) = False Then
            Return False
        End If
        Dim destdoc As XmlDocument = New XmlDocument()
        destdoc.Load(xmlPath)
        Dim mergexmlexists As Boolean
        ' A failed conversion stops everything before the destination is saved. A merge exception
        ' is only recorded in msgs, and the loop goes on to the next source.
        For Each dstpath In dstPaths
            xmlPath2 = dstpath.Substring(0, dstpath.Length - 3) & "xml"
            mergexmlexists = FileIO.FileSystem.FileExists(xmlPath2)
            If DSTvsXML.ConvertDST(dstpath, msgs, False) = False Then
                Return False
            End If
            Try
                mergemsg = "OK"
                MergeXML(destdoc, xmlPath2, mergemsg)
            Catch ex As Exception
                mergemsg = "Error: " & ex.Message
                msgs = msgs & vbCrLf & mergemsg
            End Try
            Try
                If mergexmlexists = False Then FileIO.FileSystem.DeleteFile(xmlPath2)
            Catch ex As Exception
            End Try
            msgs = msgs & "Merge """ & FileIO.FileSystem.GetName(dstpath) & """:" & vbCrLf & "----------" & vbCrLf & mergemsg & vbCrLf & vbCrLf
        Next
        Try
            Dim xmlSettings As New XmlWriterSettings()
            xmlSettings.Indent = False
            xmlSettings.OmitXmlDeclaration = False
            xmlSettings.NewLineOnAttributes = False
            Using xmlwriter As XmlWriter = XmlWriter.Create(xmlPath, xmlSettings)
                destdoc.Save(xmlwriter)
            End Using
        Catch ex As Exception
            msgs = "Fails to save xml at: " & FileIO.FileSystem.GetName(xmlPath) & vbCrLf & "-------------------" & vbCrLf & msgs
            Return False
        End Try
        ' The destination file is copied before XMLtoDST overwrites it. A failed copy is reported
        ' but does not stop the write.
        backPath = destdstPath & ".bak"
        Try
            FileIO.FileSystem.CopyFile(destdstPath, backPath, True)
            mergemsg = "Destination DST file backup: " & FileIO.FileSystem.GetName(backPath)
        Catch ex As Exception
            mergemsg = "Failed to create destination DST file backup: " & FileIO.FileSystem.GetName(backPath)
        End Try
        msgs = msgs & "-----------------" & vbCrLf & mergemsg & vbCrLf & vbCrLf
        Try
            Dim errormsg As String = DSTvsXML.XMLtoDST(xmlPath, destdstPath)
            ' XMLtoDST signals failure with a non-empty message, not with an exception.
            If errormsg <> "" Then
                msgs = "Fails to convert merged xml to dst: " & errormsg & vbCrLf & "-------------------" & vbCrLf & msgs
                Return False
            End If
        Catch ex As Exception
            msgs = "Fails to convert merged xml to dst." & vbCrLf & "-------------------" & vbCrLf & msgs
            Return False
        End Try
        Try
            If xmlexists = False Then FileIO.FileSystem.DeleteFile(xmlPath)
        Catch ex As Exception
        End Try
        If parentForm IsNot Nothing Then
            ' The first differing sheet set ID adds two entries to mSheetSetIDs, so the count is
            ' either 0 or at least 2. A count of 1 or less means every source had the
            ' destination's sheet set ID.
            If mInput.mSheetSetIDs.Count <= 1 AndAlso mInput.mComponentIDs.Count <= 0 Then
                msgs = msgs & vbCrLf & "No different Sheet Set ID field codes detected by the app. Batch change drawings only for switching the associate Sheet Set."
            End If
            Dim dwgFix As New DSTMerging_FixDrawings
            If mInput.mComponentIDs.Count > 0 OrElse mInput.mSheetSetIDs.Count > 0 Then
                dwgFix.BatchRun(destdoc, destdstPath, mInput, parentForm, msgs)
            Else
                Toolbox.MessageBoxX.Title = My.Application.Info.ProductName
                Toolbox.MessageBoxX.Show(msgs, False, False, False)
            End If
            ' After the drawing step or message box, the shared input and msgs are cleared, so the
            ' caller gets an empty msgs back.
            msgs = ""
            mInput = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the inner text of the first AcSmProp child whose markup begins with the given
    ''' propname, which must be its first attribute. Returns "" when no such child exists.
    ''' </summary>
    Private Shared Function SubsetName(ByVal Node As XmlNode, Optional ByVal NameField As String = "Name") As String
        Dim il As XmlNodeList = Node.SelectNodes("AcSmProp")
        If il Is Nothing Then Return Nothing
        For Each innernode As XmlNode In il
            If innernode.OuterXml Like String.Format("<AcSmProp propname=""{0}""*", NameField) = True Then
                Return innernode.InnerText
            End If
        Next
        Return ""
    End Function

    Public Shared Function PropertyName(ByVal Node As XmlNode) As String
        Return GetProperty(Node, "propname")
    End Function

    ''' <summary>
    ''' Reads an attribute and, if newValue is given, overwrites it while still returning the old
    ''' value. A missing attribute fails on attr.Value and is swallowed, giving "". Because VB
    ''' compares Nothing to strings as "", an empty newValue writes nothing.
    ''' </summary>
    Public Shared Function GetProperty(ByVal Node As XmlNode, ByVal propname As String, Optional ByVal newValue As String = Nothing) As String
        If Node.Attributes IsNot Nothing Then
            Try
                Dim attr As Xml.XmlAttribute = Node.Attributes(propname)
                Dim curValue As String = attr.Value
                If newValue <> Nothing Then
                    attr.Value = newValue
                End If
                Return curValue
            Catch
            End Try
        End If
        Return ""
    End Function

    Public Shared Function GetID(ByVal Node As XmlNode, Optional ByVal IDfield As String = "ID", Optional ByVal newValue As String = Nothing) As String
        Return GetProperty(Node, IDfield, newValue)
    End Function

    ''' <summary>
    ''' Two sheets match when their first AcSmProp text and the full text of their layout references
    ''' agree. In addition, every AcSmProp of the first sheet's layout reference must equal the
    ''' second's at the same position.
    ''' </summary>
    Private Shared Function CompareSheetNodes(ByVal sheetnode1 As XmlNode, ByVal sheetnode2 As XmlNode) As Boolean
        Dim pnode, mnode As XmlNode
        pnode = sheetnode1.SelectSingleNode("AcSmProp")
        mnode = sheetnode2.SelectSingleNode("AcSmProp")
        If pnode.InnerText <> mnode.InnerText Then Return False
        pnode = sheetnode1.SelectSingleNode("AcSmAcDbLayoutReference")
        mnode = sheetnode2.SelectSingleNode("AcSmAcDbLayoutReference")
        If pnode.InnerText <> mnode.InnerText Then Return False
        Dim i As Integer = -1
        Dim parentlist, mylist As XmlNodeList
        parentlist = pnode.SelectNodes("AcSmProp")
        mylist = mnode.SelectNodes("AcSmProp")
        For Each pnode In parentlist
            i += 1
            ' An index past the end of an XmlNodeList yields Nothing. For example, props ["a","b"]
            ' against ["a"] fail at i = 1.
            mnode = mylist(i)
            If mnode Is Nothing OrElse pnode.InnerText <> mnode.InnerText Then Return False
        Next
        Return True
    End Function

    Private Shared Function MergeXML(ByVal destdoc As XmlDocument, ByVal xmlPath As String, Optional ByRef msg As String = "") As Boolean
        Dim mdoc As XmlDocument = New XmlDocument()
        mdoc.Load(xmlPath)

        ' Lists of element names that steer the merge. Changed IDs on nodehasfieldref kinds go
        ' into mComponentIDs. Matched nodeAsCollectionToMerge kinds are merged recursively.
        ' nodeAsItemToImport kinds are compared and imported whole. An entry with a backslash
        ' matches a child only under the named parent.
        nodehasfieldref = New List(Of String)(New String() {"AcSmSheet", "AcSmSheetView"})
        nodeAsCollectionToMerge = New List(Of String)(New String() {"AcSmViewCategories", "AcSmCustomPropertyBag", "AcSmCalloutBlocks", "AcSmResources", "AcSmSubset", "AcSmSheet", "AcSmSheetViews"})
        nodeAsItemToImport = New List(Of String)(New String() {"AcSmViewCategory", "AcSmSheetView", "AcSmCustomPropertyValue", "AcSmCalloutBlocks\AcSmAcDbBlockRecordReference", "AcSmResources\AcSmFileReference"})
        nodeNormalItems = New List(Of String)(New String() {"AcSmObjectReference", "AcSmFileReference", "AcSmAcDbLayoutReference", "AcSmAcDbBlockRecordReference"})


        Dim parentSSnode As XmlNode = destdoc.DocumentElement.SelectSingleNode("//AcSmDatabase/AcSmSheetSet")
        Dim mergeSSnode As XmlNode = mdoc.DocumentElement.SelectSingleNode("//AcSmDatabase/AcSmSheetSet")
        ' Both collections must exist before the recursive merge. ChangeIDBeforeImport tests every
        ' source ID against all_parentIDs, and changeObjectReference_InMergeNode rewrites only the
        ' references gathered here.
        all_objectreferences = New List(Of XmlNode)
        getAllObjectReferencesOfMergeNode(mergeSSnode)
        all_parentIDs = New List(Of String)
        getAllParentIDs(parentSSnode)

        Dim oldparentID As String = GetID(parentSSnode)
        Dim newID As String = GetID(mergeSSnode)
        ' The destination ID is stored only before the first mismatch. For example, a destination
        ' A merged with sources B, A and C gives [A, B, C].
        If oldparentID <> newID Then
            If mInput.mSheetSetIDs.Count = 0 Then mInput.mSheetSetIDs.Add(oldparentID)
            mInput.mSheetSetIDs.Add(newID)
        End If

        MergeXML(parentSSnode, mergeSSnode)


        Return True
    End Function

    ''' <summary>
    ''' Collects every AcSmObjectReference below the node but does not descend into the references
    ''' themselves. Results are appended to the shared list, which the caller resets.
    ''' </summary>
    Public Shared Sub getAllObjectReferencesOfMergeNode(ByVal mergenode As XmlNode)
        Try
            For Each node As XmlNode In mergenode.ChildNodes
                If node.Name = "AcSmObjectReference" Then
                    all_objectreferences.Add(node)
                Else
                    getAllObjectReferencesOfMergeNode(node)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' In each collected reference, only the first AcSmProp whose propname is "referencedobject"
    ''' (case-insensitive) is examined. Its text is replaced only when it equals oldID.
    ''' </summary>
    Public Shared Sub changeObjectReference_InMergeNode(ByVal newID As String, ByVal oldID As String)
        Try
            For Each node As XmlNode In all_objectreferences
                Dim mergeIDnodes As XmlNodeList = node.SelectNodes("AcSmProp")
                For Each mergeIDnode As XmlNode In mergeIDnodes
                    If GetProperty(mergeIDnode, "propname").ToLower = "referencedobject" Then
                        If mergeIDnode.InnerText = oldID Then
                            mergeIDnode.InnerText = newID
                        End If
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns only direct children. An AcSmFileReference directly under AcSmResources passes
    ''' through the "AcSmResources\AcSmFileReference" entry, while one under any other parent is
    ''' left out.
    ''' </summary>
    Public Shared Function getnodeAsToMergeOrImport(ByVal parentnode As XmlNode)
        Try
            Dim nodes As List(Of XmlNode) = New List(Of XmlNode)
            For Each pnode As XmlNode In parentnode.ChildNodes
                If nodeAsCollectionToMerge.Contains(pnode.Name) Then
                    nodes.Add(pnode)
                ElseIf nodeAsItemToImport.Contains(pnode.Name) Then
                    nodes.Add(pnode)
                ElseIf nodeAsItemToImport.Contains(pnode.ParentNode.Name + "\" + pnode.Name) Then
                    nodes.Add(pnode)
                End If
            Next
            Return nodes
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Records the ID attribute of every node in the destination subtree, including nested ones, so
    ''' imports can detect IDs that already exist.
    ''' </summary>
    Public Shared Sub getAllParentIDs(ByVal pnode As XmlNode)
        Try
            Dim ps As String = GetID(pnode)
            all_parentIDs.Add(ps)
            For Each node As XmlNode In pnode.ChildNodes
                getAllParentIDs(node)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Each source candidate is compared with the destination candidates in order, and the first
    ''' match wins. The matched destination node is removed from the list, so it cannot absorb a
    ''' second source node. For example, two identical sheets in one source merge into one existing
    ''' sheet and import the other.
    ''' </summary>
    Private Shared Sub MergeXML(ByVal parentnode As XmlNode, ByVal mergenode As XmlNode)
        Dim parentToMergeNodes, mergeToImportNodes As List(Of XmlNode)
        parentToMergeNodes = getnodeAsToMergeOrImport(parentnode)
        mergeToImportNodes = getnodeAsToMergeOrImport(mergenode)

        For Each mnode As XmlNode In mergeToImportNodes
            Dim existingpnode As XmlNode = Nothing
            For Each pnode As XmlNode In parentToMergeNodes
                If CompareNodes(pnode, mnode) = True Then
                    existingpnode = pnode
                    Dim oldID As String = GetID(pnode)
                    Dim newID As String = GetID(mnode)
                    If oldID <> newID Then
                        Dim ids As KeyValuePair(Of String, String)
                        ids = New KeyValuePair(Of String, String)(oldID, newID)
                        ' Only sheets and sheet views record their ID pairs for the later drawing
                        ' update. References in the source are adjusted for every kind.
                        If nodehasfieldref.Contains(mnode.Name) Then
                            mInput.mComponentIDs.Add(ids)
                        End If
                        changeObjectReference_InMergeNode(oldID, newID)
                    End If
                    ' Matched collections are merged child by child. Matched plain items are left
                    ' as the destination already has them.
                    If nodeAsCollectionToMerge.Contains(pnode.Name) Then
                        MergeXML(pnode, mnode)
                    End If
                    Exit For
                End If
            Next
            If existingpnode Is Nothing Then
                ImportXMLNode(parentnode, mnode)
            Else
                parentToMergeNodes.Remove(existingpnode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Before a subtree is copied across, every node whose ID already exists in the destination
    ''' gets a new ID made of "g" plus a GUID. Each new ID is added to all_parentIDs, so later
    ''' imports also avoid it, and source references to the old ID are redirected.
    ''' </summary>
    Public Shared Sub ChangeIDBeforeImport(ByVal mergenode As XmlNode)
        Dim parentID As String
        Dim newID As String
        Try
            parentID = GetID(mergenode)
            If all_parentIDs.Contains(parentID) = True Then
                newID = "g" & Guid.NewGuid.ToString
                GetID(mergenode, "ID", newID)
                If nodehasfieldref.Contains(mergenode.Name) Then
                    Dim ids As KeyValuePair(Of String, String)
                    ids = New KeyValuePair(Of String, String)(newID, parentID)
                    mInput.mComponentIDs.Add(ids)
                End If
                changeObjectReference_InMergeNode(newID, parentID)
                all_parentIDs.Add(newID)
            End If

            For Each pnode As XmlNode In mergenode.ChildNodes
                ChangeIDBeforeImport(pnode)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub ImportXMLNode(ByVal parentnode As XmlNode, ByVal mergenode As XmlNode)
        Try
            ChangeIDBeforeImport(mergenode)
            ' ID changes are made in the source document first. ImportNode then deep-copies the
            ' subtree into the destination document, because a node belonging to another
            ' XmlDocument cannot be appended directly.
            mergenode = parentnode.OwnerDocument.ImportNode(mergenode, True)
            ' A property bag goes right after AcSmCalloutBlocks, or else after AcSmFileReference,
            ' or else after the first child. With no children at all it is appended.
            If mergenode.Name = "AcSmCustomPropertyBag" Then
                Dim node As XmlNode = parentnode.SelectSingleNode("AcSmCalloutBlocks")
                If node Is Nothing Then node = parentnode.SelectSingleNode("AcSmFileReference")
                If node Is Nothing Then
                    Try
                        node = parentnode.ChildNodes(0)
                    Catch
                    End Try
                End If
                If node Is Nothing Then
                    parentnode.AppendChild(mergenode)
                Else
                    parentnode.InsertAfter(mergenode, node)
                End If
            Else
                parentnode.AppendChild(mergenode)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Chooses how two same-level nodes are judged to be the same. Subsets and view categories
    ''' compare by Name, and sheet views by Number, ignoring case. Custom property values compare by
    ''' their propname attribute, keeping case.
    ''' </summary>
    Private Shared Function CompareNodes(ByVal pnode As XmlNode, ByVal mnode As XmlNode) As Boolean
        Select Case pnode.Name
            Case "AcSmSheet"
                Return CompareSheetNodes(pnode, mnode)
            Case "AcSmSubset"
                Return (SubsetName(pnode, "Name").ToLower = SubsetName(mnode, "Name").ToLower)
            Case "AcSmSheetView"
                Return (SubsetName(pnode, "Number").ToLower = SubsetName(mnode, "Number").ToLower)
            Case "AcSmViewCategory"
                Return (SubsetName(pnode, "Name").ToLower = SubsetName(mnode, "Name").ToLower)
            Case "AcSmCustomPropertyValue"
                Return (mnode.Attributes("propname").Value = pnode.Attributes("propname").Value)
            ' Each destination AcSmProp must equal the source prop at the same index. Extra
            ' trailing props on the source side are not checked.
            Case "AcSmAcDbBlockRecordReference", "AcSmFileReference"
                Dim i As Integer = -1

                Dim parentproperties, myproperties As XmlNodeList

                parentproperties = pnode.SelectNodes("AcSmProp")
                myproperties = mnode.SelectNodes("AcSmProp")

                For Each pnodeproperty As XmlNode In parentproperties
                    i += 1
                    Dim mergenodeproperty As XmlNode = myproperties(i)
                    If mergenodeproperty Is Nothing OrElse pnodeproperty.InnerText <> mergenodeproperty.InnerText Then
                        Return False
                    End If
                Next
                Return True
            Case Else
                ' Collections such as AcSmViewCategories match on element name alone, so each
                ' parent pairs its single instance with the source's.
                Return pnode.Name = mnode.Name
        End Select
    End Function
End Class
