Imports System.IO
Imports System.Windows.Forms
Imports AutoCAD_SheetSet
Imports CALRONOR
Imports Xunit

''' <summary>
''' The DST tool's commands, driven through its window (in trial mode: the licence service refuses) and
''' its command line, on copies of the shipped samples.
''' </summary>
Public Class ToolTests
    ''' <summary>
    ''' File names as the list shows them in its second column (SubItems(1)); Item and SelectOnly
    ''' match rows on these names, not on full paths.
    ''' </summary>
    Private Const Civil As String = "Civil Sample Sheet Set.dst", Ird As String = "IRD Addition.dst", Mfg As String = "Manufacturing Sheet Set.dst"
    ''' <summary>
    ''' The ID that the Civil sample's sheet C-201 holds. The merge test points the addition's new
    ''' references at it, so the merge meets a clash it has to renew.
    ''' </summary>
    Private Const Clash As String = "g4f223355-f64f-4487-aa8c-dc6fe928ffcb"

    <Fact>
    Public Sub Start_OpensInTrialModeOnTheSamples()
        ' This window is built without OpenWindow, so it fills its list from the shipped samples;
        ' Answer reads and closes the licence refusal and any other dialog raised during Show.
        Using frm As New frmDST_Merger
            Answer(Sub() frm.Show())
            Assert.Equal("FENROTOR DST Tool - Trial", frm.Text)
            Assert.False(frm.cmdRemove.Enabled)
            ' All three samples start selected; the names are sorted so that the list's own order
            ' doesn't matter.
            Assert.Equal({Civil, Ird, Mfg}, frm.lvFiles.SelectedItems.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).OrderBy(Function(n) n))
            Assert.Equal("4.23", Item(frm, Civil).SubItems(2).Text)
        End Using

        ' Moving the shipped samples aside makes start-up find none; Finally moves them back,
        ' because every later test copies from this folder through OpenWindow.
        Dim samples As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample files")
        Directory.Move(samples, samples & ".away")
        Try
            Using frm As New frmDST_Merger
                ' Contains rather than Equal, because Answer's text also carries each dialog's
                ' title and control texts.
                Assert.Contains("Sample DST files not found. Please reinstall the application.", Answer(Sub() frm.Show()))
            End Using
        Finally
            Directory.Move(samples & ".away", samples)
        End Try
    End Sub

    <Fact>
    Public Sub TrialMode_RefusesWhatTheLicenceGuards()
        ' OpenWindow fills this through ByRef with the new temporary folder that holds the copies.
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            Assert.Contains("Adding new DST files is not applicable in trial mode", Answer(Sub() frm.cmdOpen.PerformClick()))
            Assert.Contains("This command is not available in trial mode", Answer(Sub() frm.cmdXML2DST.PerformClick()))
            ' Activation runs with its dialogs closed unanswered, so the window must still show
            ' the trial title afterwards.
            Answer(Sub() frm.cmdActivate.PerformClick())
            Assert.Equal("FENROTOR DST Tool - Trial", frm.Text)
            Assert.False(frm.cmdRemove.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SampleCheck_RemovesAChangedSampleAndKeepsThoseTheToolChanged()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            ' A first purge of the three untouched copies, with its dialogs just closed; nothing
            ' is asserted about it.
            Answer(Sub() frm.cmdPurge.PerformClick())
            Dim changed As String = Path.Combine(folder, "copy", Ird)
            Directory.CreateDirectory(Path.GetDirectoryName(changed))
            ' New Byte(5000) gives 5001 bytes under a sample's name, so the name matches a sample
            ' while the content does not.
            File.WriteAllBytes(changed, New Byte(5000) {})
            AddFiles(frm, {changed})

            Assert.Contains("Invalid sample DST files detected", Answer(Sub() frm.cmdPurge.PerformClick()))
            ' Only the three first copies remain; the changed one, listed by full path in the
            ' first column, has been removed.
            Assert.Equal(3, frm.lvFiles.Items.Count)
            Assert.DoesNotContain(changed, frm.lvFiles.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub Purge_RemovesPublishOptionBagsAndReportsTheReduction()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            ' With no names given, SelectOnly clears the selection on every row.
            SelectOnly(frm)
            Assert.Contains("No file selected", Answer(Sub() frm.cmdPurge.PerformClick()))

            SelectOnly(frm, Civil, Ird)
            Dim read As String = Answer(Sub() frm.cmdPurge.PerformClick())
            ' Only the Civil set has data to purge here, so only it gets a .bak and a reduction of
            ' at least one byte; the IRD set is reported as clean and gets no backup.
            Assert.Matches("Original file is saved as Civil Sample Sheet Set.dst.bak\s+Purge done. File size reduction = [1-9]\d* bytes.", read)
            Assert.Matches("IRD Addition.dst:\s+-+\s+DST Tool - Purger finishes checking the file. No unused data found.", read)
            Assert.True(File.Exists(Path.Combine(folder, Civil & ".bak")))
            Assert.False(File.Exists(Path.Combine(folder, Ird & ".bak")))
            ' After the purge, the fourth column shows the text the third column showed at
            ' start-up.
            Assert.Equal("4.23", Item(frm, Civil).SubItems(3).Text)
            Dim xml As String = Path.Combine(folder, "civil.xml")
            ' The set is read back as XML: no bag is left under the publish options, and one bag
            ' elsewhere in the set is kept.
            DSTvsXML.DSTtoXML(Path.Combine(folder, Civil), xml)
            Dim doc As New Xml.XmlDocument
            doc.Load(xml)
            Assert.Equal(0, doc.SelectNodes("AcSmDatabase/AcSmSheetSet/AcSmPublishOptions/AcSmCustomPropertyBag").Count)
            Assert.Equal(1, doc.SelectNodes("//AcSmCustomPropertyBag").Count)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertToXml_WritesXmlBesideEachSetAndReportsDuplicatedIDs()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            SelectOnly(frm, Mfg, Ird)
            Dim read As String = Answer(Sub() frm.cmdDST2XML.PerformClick())
            ' Assert.Single: the duplicated ID is reported exactly once, although both sets are
            ' converted.
            Assert.Single(Text.RegularExpressions.Regex.Matches(read, "Duplication found: gdc16910c-d346-488a-9dfb-94ef22ab9d5e"))
            Assert.Matches("Manufacturing Sheet Set.dst:\s+-+\s+OK\s+IRD Addition.dst:\s+-+\s+OK", read)
            Assert.True(File.Exists(Path.Combine(folder, "Manufacturing Sheet Set.xml")))
            Assert.True(File.Exists(Path.Combine(folder, "IRD Addition.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub CommandLine_MergesSourceIntoDestRenewingClashingIDs()
        Dim folder As String = Nothing
        ' The window is opened only to get the temporary copies; this test uses the command line
        ' alone.
        OpenWindow(folder).Dispose()
        Dim dest As String = Path.Combine(folder, Civil)
        ' A missing destination stops the merge with an error on the console.
        Assert.StartsWith("Error: The following file doesn't exist: ", Run({"/m", Path.Combine(folder, "Missing.dst"), Path.Combine(folder, Ird)}))
        ' Both sets list the same details drawing, the destination's with one more property, and
        ' each irrigation sheet of the addition refers to IR-101, whose ID is C-201's too.
        Edit(dest, Sub(doc) doc.SelectSingleNode("//AcSmResources/AcSmFileReference").InnerXml &= "<AcSmProp propname=""Relative"">1</AcSmProp>")
        Edit(Path.Combine(folder, Ird),
            Sub(doc)
                doc.SelectSingleNode("//AcSmResources/AcSmFileReference/AcSmProp").InnerText = ".\Resources\Civil Details.dwg"
                ' Each sheet of the subset whose property is 'Irrigation' gets a reference with a
                ' fresh ID of its own, so only the referenced ID collides.
                For Each sheet As Xml.XmlNode In doc.SelectNodes("//AcSmSubset[AcSmProp='Irrigation']/AcSmSheet")
                    sheet.InnerXml &= "<AcSmObjectReference ID=""g" & Guid.NewGuid.ToString & """><AcSmProp propname=""ReferencedObject"">" & Clash & "</AcSmProp></AcSmObjectReference>"
                Next
            End Sub)
        ' An empty console output is the merge succeeding with nothing to report.
        Assert.Equal("", Run({"/m", dest, Path.Combine(folder, Ird)}))

        Dim items As Dictionary(Of String, Object) = New SheetSet(dest).AllItems
        ' ToDictionary throws if two sheets share a number, so this also checks that the merge
        ' added no duplicate sheet.
        Dim sheets = items.Where(Function(kv) TypeOf kv.Value Is Sheet).ToDictionary(Function(kv) DirectCast(kv.Value, Sheet).Number, Function(kv) kv.Key)
        Assert.Equal({"C-001", "C-002", "C-101", "C-102", "C-103", "C-201", "IR-101", "IR-501"}, sheets.Keys.OrderBy(Function(n) n))
        Assert.Equal(Clash, sheets("C-201"))
        ' The incoming IR-101 gets a new ID in the same form: "g" followed by a 36-character GUID.
        Assert.Matches("^g[0-9a-f-]{36}$", sheets("IR-101"))
        Assert.NotEqual(Clash, sheets("IR-101"))
        Assert.Equal(4, items.Values.OfType(Of Xml.XmlNode).Count(Function(n) n.Name = "AcSmSubset"))
        ' Both irrigation references now hold IR-101's renewed ID, so the renewal reaches the
        ' references as well as the sheet.
        Assert.Equal({sheets("IR-101"), sheets("IR-101")}, items.Values.OfType(Of Xml.XmlNode).Where(Function(n) n.Name = "AcSmObjectReference").Select(Function(n) n.InnerText))
        Assert.True(File.Exists(dest & ".bak"))

        ' /m with only a destination is an error, and an unknown switch prints just "Unknown
        ' command".
        Assert.StartsWith("Error: ", Run({"/m", dest}))
        Assert.Equal("Unknown command", Run({"/x"}).Trim())
    End Sub

    ''' <summary>Changes the sheet set of a dst file through its xml.</summary>
    Private Shared Sub Edit(dst As String, change As Action(Of Xml.XmlDocument))
        ' The XML document is reached through the first XmlNode among AllItems' values; First
        ' throws if the set yields none.
        Dim ss As New SheetSet(dst)
        change(ss.AllItems.Values.OfType(Of Xml.XmlNode).First.OwnerDocument)
        ss.Save(False, Nothing)
    End Sub

    Private Shared Function Run(args As String()) As String
        ' Console.Out is swapped for a StringWriter while Main runs and restored in Finally, even
        ' if Main throws; this relies on the assembly running tests one at a time.
        Dim out As New StringWriter, was As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            md_Main.Main(args)
        Finally
            Console.SetOut(was)
        End Try
        Return out.ToString
    End Function

    <Fact>
    Public Sub FixFilePaths_BestMatchedFilesInTheDstFolder()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            SelectOnly(frm, Mfg)
            For Each f In {"Line 4\Parts", "Archive"}
                Directory.CreateDirectory(Path.Combine(folder, f.Replace("\", "/")))
                File.WriteAllText(Path.Combine(folder, f.Replace("\", "/"), "M-201 Drive Frame.dwg"), "")
            Next
            Dim read As String = Answer(Sub() frm.cmdReassociate.PerformClick(),
                Sub(f) If TypeOf f Is frmFixFilePaths Then Click(f, "1. Find The Best Matched Paths In Base Folder") Else f.Close())
            ' Lines are joined with vbLf because Answer strips every vbCr from what it reads.
            Assert.Contains("C:\Engineering\Line 4\Parts\M-201 Drive Frame.dwg" & vbLf & "Fixed file path:" & vbLf & ".\Line 4\Parts\M-201 Drive Frame.dwg", read)
            Assert.Contains("C:\Engineering\Templates\Shop Drawing A3.dwt" & vbLf & "<!> Can't find and fix file path", read)
            Assert.Contains("Manufacturing Sheet Set |  3 error(s)", read)
            Dim m201 As Sheet = New SheetSet(Path.Combine(folder, Mfg)).AllItems.Values.OfType(Of Sheet).First(Function(s) s.Number = "M-201")
            ' FoundFilePath(False) now resolves to the copy placed under the temporary folder.
            Assert.Equal(Path.Combine(folder, "Line 4", "Parts", "M-201 Drive Frame.dwg"), m201.FoundFilePath(False))
        End Using
    End Sub

    <Fact>
    Public Sub FixFilePaths_FindAndReplaceRefusesEmptyTextsAndCancelKeepsTheSet()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            SelectOnly(frm, Mfg)
            Dim dst As String = Path.Combine(folder, Mfg)
            ' A snapshot of the bytes, which proves that Cancel leaves the set unwritten.
            Dim before As Byte() = File.ReadAllBytes(dst)
            Dim read As String = Answer(Sub() frm.cmdReassociate.PerformClick(),
                Sub(f)
                    If TypeOf f Is frmFixFilePaths Then
                        ' With both text boxes empty, the button raises the refusal, and Cancel
                        ' then closes the window.
                        Click(f, "2. Find And Replace Text In All Reference Paths")
                        Click(f, "Cancel")
                    Else
                        f.Close()
                    End If
                End Sub)
            Assert.Contains("Find And Replace texts should not be empty", read)
            Assert.Equal(before, File.ReadAllBytes(dst))

            read = Answer(Sub() frm.cmdReassociate.PerformClick(),
                Sub(f)
                    If TypeOf f Is frmFixFilePaths Then
                        ' The find text is lower case while the stored path begins C:\Engineering,
                        ' and the report still shows the path replaced.
                        DirectCast(f, frmFixFilePaths).txtFind.Text = "c:\engineering"
                        DirectCast(f, frmFixFilePaths).txtReplace.Text = "D:\Shop"
                        Click(f, "2. Find And Replace Text In All Reference Paths")
                    Else
                        f.Close()
                    End If
                End Sub)
            Assert.Contains("Fixed file path:" & vbLf & "D:\Shop\Line 4\Parts\M-201 Drive Frame.dwg", read)
            Dim m201 As Sheet = New SheetSet(dst).AllItems.Values.OfType(Of Sheet).First(Function(s) s.Number = "M-201")
            ' The renamed path does not exist on disk, so FoundFilePath gives an empty string.
            Assert.Equal("", m201.FoundFilePath(False))
        End Using
    End Sub

    <Fact>
    Public Sub Window_ScalesColumnsOnResizeAndCloses()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            frm.Width += 300
            ' After widening the window by 300, the column widths add up to the list's width less
            ' 40 to 44 pixels.
            Assert.InRange(frm.lvFiles.Columns.Cast(Of ColumnHeader).Sum(Function(c) c.Width), frm.lvFiles.Width - 44, frm.lvFiles.Width - 40)
            frm.cmdCancel.PerformClick()
            Assert.False(frm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DstXml_RoundTripsAndRefusesWhileAnotherHoldsTheLock()
        Dim folder As String = Nothing
        OpenWindow(folder).Dispose()
        ' The .dbl beside the set must be gone after both conversion directions.
        Dim dst As String = Path.Combine(folder, Mfg), xml As String = Path.ChangeExtension(dst, "xml"), dbl As String = Path.ChangeExtension(dst, "dbl")
        Dim bytes As Byte() = File.ReadAllBytes(dst)
        Assert.True(DSTvsXML.ConvertDST(dst))
        Assert.False(File.Exists(dbl))
        Assert.StartsWith("<?xml", File.ReadAllText(xml))
        File.Delete(dst)
        Assert.Equal("", DSTvsXML.XMLtoDST(xml, dst))
        ' The round trip through XML gives back a byte-identical dst.
        Assert.Equal(bytes, File.ReadAllBytes(dst))
        Assert.False(File.Exists(dbl))

        ' A directory at the .dbl path makes XMLtoDST report the dst as in use.
        Directory.CreateDirectory(dbl)
        Assert.Equal("Can't save sheet set to dst file. The dst file is in use by other user.", DSTvsXML.XMLtoDST(xml, dst))
        ' The refused save leaves the dst unchanged.
        Assert.Equal(bytes, File.ReadAllBytes(dst))
    End Sub
End Class
