Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports JTBW_AutoCAD
Imports ValvaTix
Imports Xunit

''' <summary>l+FindAndReplaceFields, run in AutoCAD's stand-in (drawings in its text format).</summary>
Public Class PluginTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, which Dispose
    ''' deletes with all its contents.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "vt" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' CodeBase is a URI, hence the Uri step; the console exe and the plug-in dll are looked up in
    ''' this folder by the console test.
    ''' </summary>
    Private ReadOnly Bin As String = Path.GetDirectoryName(New Uri(GetType(Commands).Assembly.CodeBase).LocalPath)

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Writes a file in the test folder; "|" stands for a line break.</summary>
    Private Function Write(ByVal name As String, ByVal text As String) As String
        ' For example "layout *Model_Space|insert T" becomes two lines of a drawing in the stub's
        ' format.
        File.WriteAllText(Path.Combine(Dir, name), text.Replace("|", vbLf))
        Return Path.Combine(Dir, name)
    End Function

    ''' <summary>Writes an instruction file; each component pair is "Key=Value".</summary>
    Private Function Instructions(ByVal ssids() As String, ByVal comps() As String) As String
        Dim file As String = Path.Combine(Dir, "input.json")
        ' A Nothing array stays Nothing through ?., which lets ErrorPaths send null lists;
        ' "{C-NEW}={C-OLD}" becomes Key "{C-NEW}" and Value "{C-OLD}", and a pair without "="
        ' throws IndexOutOfRangeException here.
        Dim input As New inputjson With {.newsheetsetpath = "/sets/new.dst", .mSheetSetIDs = ssids?.ToList(),
            .mComponentIDs = comps?.Select(Function(c) New KeyValuePair(Of String, String)(c.Split("="c)(0), c.Split("="c)(1))).ToList()}
        input.SaveToFile(file)
        Return file
    End Function

    ''' <summary>Opens the drawing, runs the LISP function in-process and returns the command line output.</summary>
    Private Function Run(ByVal drawing As String, ByVal args As ResultBuffer) As String
        ' Open makes the drawing the stub's active document, which Atts reads afterwards.
        Application.DocumentManager.Open(Write("d.dwg", drawing))
        Dim out As New StringWriter, stdout As TextWriter = Console.Out
        ' The stub's Editor writes to Console, so capturing Console.Out captures the command line;
        ' the Finally restores it even when Run throws.
        Console.SetOut(out)
        Try
            Commands.Run(args)
        Finally
            Console.SetOut(stdout)
        End Try
        Return out.ToString()
    End Function

    Private Function Run(ByVal drawing As String, ByVal ssids() As String, ByVal comps() As String) As String
        Return Run(drawing, New ResultBuffer(New TypedValue(5005, Instructions(ssids, comps))))
    End Function

    ''' <summary>The attributes of the active drawing, in file order.</summary>
    Private Function Atts() As List(Of AttributeReference)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim list As New List(Of AttributeReference)
        Using tran As Transaction = db.TransactionManager.StartTransaction()
            For Each btrId As ObjectId In New AcadDrawing(db, tran).Blocks(OpenMode.ForRead)
                For Each id As ObjectId In CType(tran.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                    If id.ObjectClass.DxfName <> "INSERT" Then Continue For
                    For Each attId As ObjectId In CType(tran.GetObject(id, OpenMode.ForRead), BlockReference).AttributeCollection
                        ' openErased is True so an erased attribute is listed too instead of
                        ' making the stub throw eWasErased.
                        list.Add(tran.GetObject(attId, OpenMode.ForRead, True))
                    Next
                Next
            Next
        End Using
        Return list
    End Function

    <Fact>
    Public Sub FindAndReplaceFields_ThroughTheConsole()
        ' Two layouts, each with a TITLE insert, and a TITLE block definition holding a plain
        ' text, so the test can tell which objects are changed.
        Dim dwg As String = Write("a.dwg", "layout *Model_Space|insert TITLE|" &
            "attribute: %<\AcSm SheetSet.Number \SSID {S3} \CID {C-OLD}>%|attribute: PLAIN {S2} {C-OLD}|" &
            "layout Layout1|insert TITLE|attribute mtext: No. %<\AcSm Sheet.Title \SSID {S2}>%|" &
            "block TITLE|text: %<\AcSm SheetSet.Name \SSID {S2}>%|")
        Dim json As String = Instructions({"{S1}", "{S2}", "{S3}"}, {"{C-NEW}={C-OLD}"})
        Dim scr As String = Write("script.scr", String.Format("secureload 0|logfileon|(command ""._netload"" ""{0}"")|(l+findandreplaceFields ""{1}"")|_qsave|",
            Path.Combine(Bin, "FENROTOR Find And Replace Fields.dll").Replace("\", "/"), json.Replace("\", "/")))
        Dim exe As String = Path.Combine(Bin, "accoreconsole.exe"), args As String = String.Format("/i ""{0}"" /s ""{1}""", dwg, scr)
        ' Under Mono the console exe is run through the mono command.
        Dim psi As ProcessStartInfo = If(Type.GetType("Mono.Runtime") Is Nothing, New ProcessStartInfo(exe, args), New ProcessStartInfo("mono", """" & exe & """ " & args))
        psi.UseShellExecute = False
        ' Waiting for exit ensures the drawing has been saved by _qsave before it is read.
        Process.Start(psi).WaitForExit()

        Dim saved As String = File.ReadAllText(dwg)
        ' {S3} is in the ID list and becomes {S1}, the first one, while the CID pair turns {C-OLD}
        ' into {C-NEW}.
        Assert.Contains("attribute: %<\AcSm SheetSet.Number \SSID {S1} \CID {C-NEW}>%", saved)
        Assert.Contains("attribute mtext: No. %<\AcSm Sheet.Title \SSID {S1}>%", saved)
        ' Plain text that holds no field keeps both its old IDs, as does the text in the block
        ' definition.
        Assert.Contains("attribute: PLAIN {S2} {C-OLD}", saved)
        Assert.Contains("text: %<\AcSm SheetSet.Name \SSID {S2}>%", saved)
        Assert.Equal("/sets/new.dst", Commons2.GetAssociatedSheetSetPath(Application.DocumentManager.Open(dwg).Database))
        ' The plug-in records its log file name in the instruction file, which is read back to
        ' check the log and then delete it.
        Dim log As String = inputjson.OpenFromFile(json).logfilename
        Assert.Contains("Reassociate drawing with Sheet Set: /sets/new.dst", File.ReadAllText(log))
        File.Delete(log)
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Const Dwg As String = "layout *Model_Space"
        Dim out As String = Run(Dwg, Nothing, Nothing)
        Assert.Contains("Error: null SheetSetIDs", out)
        Assert.Contains("Error: null ComponentIDs", out)
        ' The drawing is reassociated before the lists are checked.
        Assert.Equal("/sets/new.dst", Commons2.GetAssociatedSheetSetPath(Application.DocumentManager.MdiActiveDocument.Database))
        Assert.Contains("No component IDs to run find and replace!", Run(Dwg, {}, {}))
        ' An empty ResultBuffer carries no instruction file path at all.
        Assert.Contains("Error ocurs: ", Run(Dwg, New ResultBuffer()))
    End Sub

    <Fact>
    Public Sub ReplaceFields_ChainsAndSkipsIDsEqualIgnoringCase()
        Const Dwg As String = "layout *Model_Space|insert T|attribute: %<\AcSm \SSID {s1} \CID {A}>%"
        ' The pairs chain: {A} becomes {B} and then {B} becomes {C}, so the field ends with {C};
        ' {s1} equals the first ID {S1} ignoring case, so it is left as {s1}.
        Run(Dwg, {"{S1}", "{s1}"}, {"{B}={A}", "{C}={B}"})
        Assert.Equal("%<\AcSm \SSID {s1} \CID {C}>%", Atts()(0).getTextWithFieldCodes())
        ' One empty list is enough to go on.
        Run(Dwg, {}, {"{B}={A}"})
        Assert.Equal("%<\AcSm \SSID {s1} \CID {B}>%", Atts()(0).getTextWithFieldCodes())
    End Sub

    <Fact>
    Public Sub SetTextForAttribute_FieldOrPlainText()
        ' Four attributes: an AcSm field, the same as multi-line text, a text that starts with
        ' "%<" but lacks the backslash of a field code, and plain text.
        Run("layout *Model_Space|insert T|attribute: %<\AcSm \CID {OLD}>%|attribute mtext: %<\AcSm \CID {OLD}>%|" &
            "attribute: %<junk {OLD}>%|attribute: {OLD}", {}, {"{NEW}={OLD}"})
        Dim a As List(Of AttributeReference) = Atts()
        Assert.Equal("%<\AcSm \CID {NEW}>%", a(0).getTextWithFieldCodes())
        ' The attribute still holds a field after the replace, so the stub shows "----" instead of
        ' the code.
        Assert.Equal("----", a(0).TextString)
        Assert.Equal("%<\AcSm \CID {NEW}>%", a(1).MTextAttribute.getMTextWithFieldCodes())
        ' The junk text is not a field, so its replaced code is shown as is, while plain {OLD} is
        ' left unchanged.
        Assert.Equal("%<junk {NEW}>%", a(2).TextString)
        Assert.Equal("{OLD}", a(3).TextString)
    End Sub

    <Fact>
    Public Sub ErasedAttribute_LeavesDrawingUnchanged()
        ' The second attribute is erased, so opening it without openErased fails in the stub.
        Dim out As String = Run("layout *Model_Space|insert T|attribute: %<\AcSm \CID {OLD}>%|" &
            "attribute erased: %<\AcSm \CID {OLD}>%", {}, {"{NEW}={OLD}"})
        Assert.Contains("Error ocurs: ", out)
        ' The first attribute, listed before the erased one, still holds {OLD} after the error.
        Assert.Equal("%<\AcSm \CID {OLD}>%", Atts()(0).getTextWithFieldCodes())
    End Sub
End Class
