Imports System.IO
Imports System.Windows.Forms
Imports AutoCAD_SheetSet
Imports Xunit

''' <summary>
''' A merge from the window runs the plug-in on each sheet's drawing through AutoCAD's console (its
''' stand-in, found through the registry as setup.sh registers it).
''' </summary>
Public Class MergeDrawingsTests
    ''' <summary>
    ''' Sheet set IDs as they appear inside the AcSm field codes: the drawings are written naming
    ''' IrdSet, and after the merge they are expected to name CivilSet.
    ''' </summary>
    Private Const CivilSet As String = "g6bc890a6-6433-46c5-addd-b681f94b08a2", IrdSet As String = "g49495040-cd3b-4e8f-8706-d11a8eb0b0bb"
    Private Const CivilC101 As String = "ga3188b93-ecb7-4a88-85bb-2438f531503e", IrdC101 As String = "g3c3c09d1-357a-4ae3-88c6-10f80745d273"
    Private Const Clash As String = "g4f223355-f64f-4487-aa8c-dc6fe928ffcb"

    <Fact>
    Public Sub Merge_FixesEachSheetsDrawingThroughTheConsole()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            Dim site As String = Drawing(folder, "Drawings/Site/C-101 Site Plan.dwg", IrdC101)
            Dim irrigation As String = Drawing(folder, "Drawings/Irrigation/IR-101 Mainline.dwg", Clash)
            Dim read As String = Merge(frm)

            Dim dest As String = Path.Combine(folder, "Civil Sample Sheet Set.dst")
            ' Reads the merged Civil set back from disk and takes the key of the one sheet
            ' numbered IR-101, so the test does not depend on which ID the merge gives it.
            Dim renewed As String = New SheetSet(dest).AllItems.Single(Function(kv) TypeOf kv.Value Is Sheet AndAlso DirectCast(kv.Value, Sheet).Number = "IR-101").Key
            Assert.Contains("DST Merging - Fixing Sheet Set Fields in Drawings", read)
            Assert.Matches("C-101-Overall Site Plan \| \s+Drawing Path = .*C-101 Site Plan.dwg\s+Run Find And Replace .*[\s\S]*Reassociate drawing with Sheet Set: .*Civil Sample Sheet Set.dst", read)
            Assert.Contains("C-201-Storm Drain Plan | Drawing not found: ", read)
            ' The site drawing named IrdC101 of the IRD set; after the merge its field names
            ' CivilC101 of the Civil set.
            Assert.Contains("SheetSet(" & CivilSet & ").Sheet(" & CivilC101 & ")", File.ReadAllText(site))
            Assert.Contains("SheetSet(" & CivilSet & ").Sheet(" & renewed & ")", File.ReadAllText(irrigation))
            ' The association is kept in the drawing as an xrecord entry, which the stub writes
            ' back as "xrecord JTBW_SHEETSETPATH: <path>".
            Assert.Contains("JTBW_SHEETSETPATH: " & dest, File.ReadAllText(site))
            ' The instruction file and the console script are working files of the merge and must
            ' be gone once it finishes.
            Assert.False(File.Exists(Path.Combine(folder, "Civil Sample Sheet Set.json")))
            Assert.False(File.Exists(Path.Combine(folder, "script.scr")))
        End Using
    End Sub

    <Fact>
    Public Sub Merge_LogsAConsoleThatFailsToStart()
        Dim folder As String = Nothing
        Using frm = OpenWindow(folder)
            Drawing(folder, "Drawings/Site/C-101 Site Plan.dwg", IrdC101)
            Dim consoleFolder As String = Path.Combine(folder, "console")
            Directory.CreateDirectory(consoleFolder)
            File.WriteAllText(Path.Combine(consoleFolder, "accoreconsole.exe"), "")
            Dim read As String
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Autodesk\AutoCAD\R24.0\ACAD-4101:409", True)
                Dim location As Object = key.GetValue("AcadLocation")
                key.SetValue("AcadLocation", consoleFolder)
                Try
                    read = Merge(frm)
                Finally
                    key.SetValue("AcadLocation", location)
                End Try
            End Using
            ' An empty accoreconsole.exe can't start, so the log must show the sheet's lines, a
            ' dashed separator and then an error rather than the console's output.
            Assert.Matches("C-101-Overall Site Plan \| \s+Drawing Path = .*\s+Run Find And Replace .*\n-+\nError: ", read)
        End Using
    End Sub

    ''' <summary>Merges IRD Addition into the Civil set from the window, and returns all that its windows showed.</summary>
    Private Shared Function Merge(frm As CALRONOR.frmDST_Merger) As String
        SelectOnly(frm, "Civil Sample Sheet Set.dst", "IRD Addition.dst")
        Return Answer(Sub() frm.cmdMerge.PerformClick(),
            Sub(f)
                ' The Civil set is picked in the selection dialog, which matches the assertions
                ' that look for the result in Civil Sample Sheet Set.dst; the progress window is
                ' left to close itself and any other window, such as a message box, is closed.
                If TypeOf f Is Toolbox.SelectObjectsDialog Then
                    f.Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "Civil Sample Sheet Set.dst").Selected = True
                    Click(f, "OK")
                ElseIf Not TypeOf f Is Toolbox.ProgressBarX Then
                    f.Close()
                End If
            End Sub)
    End Function

    ''' <summary>A drawing in the stand-in's format whose title block field names a sheet of IRD Addition.</summary>
    Private Shared Function Drawing(folder As String, name As String, sheetID As String) As String
        Dim file As String = Path.Combine(folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' For example, IrdC101 gives the three lines "layout Layout1", "insert TITLE" and
        ' "attribute: %<\AcSm SheetSet(<IrdSet>).Sheet(<IrdC101>).Number>%", one title block
        ' attribute holding a field.
        IO.File.WriteAllText(file, "layout Layout1" & vbLf & "insert TITLE" & vbLf & "attribute: %<\AcSm SheetSet(" & IrdSet & ").Sheet(" & sheetID & ").Number>%" & vbLf)
        Return file
    End Function
End Class
