' Entry point and dst utilities. With no arguments Main shows the merger form modally; with '/m'
' it merges the third argument's dst into the second's and prints any failure. The other routines
' work on an XML twin whose path is the dst path with its last three characters swapped:
' ConvertXML turns XML back into dst, CheckXML_for_Duplication reports repeated IDs, and PurgeDST
' strips property bags through XML.
Imports Toolbox

Module md_Main
    <STAThread>
    Public Sub Main(ByVal arg() As String)
        If arg Is Nothing OrElse arg.Length = 0 Then
            System.Windows.Forms.Application.EnableVisualStyles()
            Dim frm As New frmDST_Merger
            frm.ShowDialog()
            Exit Sub
        End If

        ' The switch is matched without regard to case; missing arguments after '/m' raise an
        ' index error, which the Catch prints.
        Select Case arg(0).ToLower
            Case "/m"
                Try
                    Dim dest As String = arg(1)
                    Dim dst As String = arg(2)
                    Dim selSources() As String = {dst}
                    Dim msg As String = ""
                    If Not DSTMerging.MergeDST(dest, selSources, Nothing, msg) Then Console.WriteLine("Error: " & msg)
                Catch ex As Exception
                    Console.WriteLine("Error: " & ex.Message)
                End Try


            Case Else
                Console.WriteLine("Unknown command")

        End Select


    End Sub

    Public Function ConvertXML(xmlPath As String, Optional ByRef msg As String = "") As Boolean
        Dim dstPath As String
        ' Only the last three characters are replaced, so 'C:\a\set.xml' becomes 'C:\a\set.dst';
        ' the extension itself is not checked.
        dstPath = xmlPath.Substring(0, xmlPath.Length - 3) & "dst"

        Try
            Dim msg1 As String = DSTvsXML.XMLtoDST(xmlPath, dstPath)
            ' XMLtoDST signals success with an empty string; any other text is returned as the
            ' failure message.
            If msg1 = "" Then
                Return True
            End If
            msg = msg1
        Catch ex As Exception
            msg = ex.Message
        End Try
        Return False
    End Function


    Public Sub CheckXML_for_Duplication(xmlfilepath As String)
        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.Load(xmlfilepath)

        Dim allIDs As New Dictionary(Of String, String)
        Dim allmsgs As New List(Of String)

        Dim stp = xmlDoc.DocumentElement.SelectSingleNode("//AcSmDatabase/AcSmSheetSet")
        MessageBoxX.Lock(False)
        CheckXML_for_Duplication(stp, allIDs, allmsgs)
        MessageBoxX.Release(Nothing)
    End Sub

    ''' <summary>
    ''' Depth-first walk: the first node with a given ID claims it in allIDs, whose values are
    ''' unused, and each later node with the same ID gets a message naming its own element and its
    ''' parent's. Nodes with an empty ID are skipped, but their children are still visited.
    ''' </summary>
    Private Sub CheckXML_for_Duplication(pnode As Xml.XmlNode, allIDs As Dictionary(Of String, String), allmsgs As List(Of String))
        Dim id = DSTMerging.GetID(pnode, "ID", Nothing)
        Dim msg As String
        If id <> "" Then
            If allIDs.ContainsKey(id) Then
                msg = "Duplication found: " & id
                msg &= vbCrLf & "Node Parent name =" & pnode.ParentNode.Name
                msg &= vbCrLf & "Node name =" & pnode.Name
                allmsgs.Add(msg)
                MessageBoxX.Show(msg, False, False, False)
            Else
                allIDs(id) = ""
            End If
        End If


        For Each p As Xml.XmlNode In pnode.ChildNodes
            CheckXML_for_Duplication(p, allIDs, allmsgs)
        Next
    End Sub

    Public Function PurgeDST(dstPath As String, Optional ByRef msg As String = "") As Boolean
        Dim xmlpath As String
        xmlpath = dstPath.Substring(0, dstPath.Length - 3) & "xml"

        If Not DSTvsXML.ConvertDST(dstPath, msg, False) Then
            Return False
        End If

        ' The size is taken before the XML is converted back, so the reduction can be reported.
        Dim orilen As Long = FileLen(dstPath)


        Dim exError As Boolean = False
        ' True is returned when nothing needed purging, False when the xml could not be written.
        If Not PurgeDSTxml(xmlpath, exError) Then
            ' Both the no-change case and the write failure end here; exError tells them apart,
            ' and only the write failure returns False.
            If exError Then
                msg = "DST Tool - Purger failed: run time error occurs when modify xml file."
            Else
                msg = "DST Tool - Purger finishes checking the file. No unused data found."
            End If

            'purge file
            Try
                FileIO.FileSystem.DeleteFile(xmlpath)
            Catch ex As Exception
            End Try

            Return Not exError
        End If

        ' The original is copied to '<path>.bak', replacing any older backup; a failed backup is
        ' only noted in msg, and the purge still goes ahead.
        Dim bakfile As String
        Try
            bakfile = dstPath & ".bak"
            If FileIO.FileSystem.FileExists(bakfile) Then
                FileIO.FileSystem.DeleteFile(bakfile)
            End If
            FileIO.FileSystem.CopyFile(dstPath, bakfile)
            msg = "Original file is saved as " & FileIO.FileSystem.GetName(bakfile)
        Catch ex As Exception
            msg = "Fails to back up file."
        End Try

        Dim msg1 As String
        Try
            msg1 = DSTvsXML.XMLtoDST(xmlpath, dstPath)
            If msg1 <> "" Then
                msg &= vbCrLf & "Purge failed: fails to convert xml to dst."
            Else
                'succeed
                Dim diff As Long = orilen - FileLen(dstPath)
                ' Differences over 1,000,000 bytes are shown in MB to two decimals, so 2,621,440
                ' bytes gives 2.5 MB; smaller ones are shown in bytes, and a negative value means
                ' the file grew.
                msg &= vbCrLf & "Purge done. File size reduction = " & IIf(Math.Abs(diff) > 1000000, Math.Round(diff / 1024 / 1024, 2).ToString & " MB.", diff.ToString & " bytes.")
                Return True
            End If
        Catch ex As Exception
            msg &= vbCrLf & "Purge failed: fails to convert xml to dst."
        Finally
            'purge file
            Try
                ' Runs on every exit from the Try, including the Return True, so the temporary XML
                ' never outlives the call; a failed delete is ignored.
                FileIO.FileSystem.DeleteFile(xmlpath)
            Catch ex As Exception
            End Try
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Return true if file was modified
    ''' </summary>
    Private Function PurgeDSTxml(xmlpath As String, ByRef exErr As Boolean) As Boolean
        Dim xmlDoc As New Xml.XmlDocument
        Dim nodeColl As New Collection
        Dim node As Xml.XmlNode = Nothing


        xmlDoc.Load(xmlpath)

        ' Only direct children of the publish options are examined; bags elsewhere in the file
        ' stay.
        Dim xpath = "AcSmDatabase/AcSmSheetSet/AcSmPublishOptions/*"
        Dim xmlnodeL = xmlDoc.SelectNodes(xpath)

        For i As Long = 0 To xmlnodeL.Count - 1
            If xmlnodeL(i).Name = "AcSmCustomPropertyBag" Then
                nodeColl.Add(xmlnodeL(i))
            End If
        Next

        If nodeColl.Count = 0 Then
            Return False
        End If

        ' Nodes are gathered first and removed afterwards, so the node list is not changed while
        ' it is being scanned.
        For Each node In nodeColl
            node.ParentNode.RemoveChild(node)
        Next

        Dim xmlWritesetting As New Xml.XmlWriterSettings
        Try
            xmlWritesetting.Indent = False
            xmlWritesetting.OmitXmlDeclaration = False
            xmlWritesetting.NewLineOnAttributes = False

            Using xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(xmlpath, xmlWritesetting)
                xmlDoc.Save(xmlWriter)
            End Using
            Return True
        Catch ex As Exception
            exErr = True
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Recursively removes every AcSmCustomPropertyBag below parent and adds their number to
    ''' bagCount; a bag's own children are not searched. Bags are gathered before removal so
    ''' ChildNodes is not modified during enumeration.
    ''' </summary>
    Private Sub PurgeBagNod(parent As Object, ByRef bagCount As Long)
        Dim xcount As New Collection
        For Each node As Xml.XmlNode In parent.ChildNodes
            If node.Name = "AcSmCustomPropertyBag" Then
                xcount.Add(node)
            Else
                PurgeBagNod(node, bagCount)
            End If
        Next

        bagCount += xcount.Count
        For Each node As Xml.XmlNode In xcount
            node.ParentNode.RemoveChild(node)
        Next

    End Sub

End Module
