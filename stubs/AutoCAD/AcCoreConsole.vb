' Stand-in for AutoCAD's console, accoreconsole.exe: `accoreconsole.exe /i "<drawing>" /s "<script>"`
' opens the drawing as the active document and runs the script's lines in order (secureload,
' logfileon, (command "._netload" "<dll>"), (<lisp function> "<arg>" ...), _qsave). It trusts no
' folder: NETLOAD loads a dll only after "secureload 0".
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Module AcCoreConsole
    Private ReadOnly Loaded As New List(Of Assembly)
    Private Doc As Document

    Function Main(ByVal args() As String) As Integer
        Doc = Application.DocumentManager.Open(args(Array.IndexOf(args, "/i") + 1))
        For Each line As String In IO.File.ReadAllLines(args(Array.IndexOf(args, "/s") + 1))
            If line.Trim() = "" Then Continue For
            Doc.Editor.WriteMessage(vbLf & "Command: " & line.Trim())
            RunLine(line.Trim())
        Next
        Doc.Editor.WriteMessage(vbLf)
        Return 0
    End Function

    Private Sub RunLine(ByVal line As String)
        Dim words() As String = line.Split(" "c)
        Select Case If(line.StartsWith("("), "(", words(0).TrimStart("_"c, "."c).ToUpper())
            Case "SECURELOAD"
                Application.SetSystemVariable("SECURELOAD", CShort(words(1)))
            Case "LOGFILEON"
                Application.SetSystemVariable("LOGFILENAME", IO.Path.Combine(IO.Path.GetTempPath(), "accoreconsole_" & Guid.NewGuid().ToString("N") & ".log"))
                Application.SetSystemVariable("LOGFILEMODE", 1S)
            Case "QSAVE"
                Doc.Database.Save()
            Case "("
                RunLisp(line)
            Case Else
                Doc.Editor.WriteMessage(vbLf & "Unknown command """ & words(0).ToUpper() & """.")
        End Select
    End Sub

    ''' <summary>Calls the LISP function named first in the line, with its string arguments as texts (type code 5005).</summary>
    Private Sub RunLisp(ByVal line As String)
        Dim name As String = Regex.Match(line, "^\(\s*([^\s()""]+)").Groups(1).Value
        Dim args() As String = (From m As Match In Regex.Matches(line, """([^""]*)""") Select m.Groups(1).Value).ToArray()
        If name.Equals("command", StringComparison.OrdinalIgnoreCase) Then
            If args.Length = 2 AndAlso args(0).TrimStart("_"c, "."c).ToUpper() = "NETLOAD" Then
                ' No folder is a trusted location here, so a dll is loaded only with SECURELOAD 0.
                If CShort(Application.GetSystemVariable("SECURELOAD")) = 0 Then
                    Loaded.Add(Assembly.LoadFrom(args(1)))
                Else
                    Doc.Editor.WriteMessage(vbLf & "; error: " & args(1) & " is not in a trusted location (SECURELOAD).")
                End If
            Else
                Doc.Editor.WriteMessage(vbLf & "Unknown command """ & String.Join(" ", args).ToUpper() & """.")
            End If
            Return
        End If
        For Each asm As Assembly In Loaded
            For Each t As Type In asm.GetTypes()
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                    Dim lisp As LispFunctionAttribute = m.GetCustomAttribute(Of LispFunctionAttribute)()
                    If lisp IsNot Nothing AndAlso lisp.GlobalName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                        Dim rb As ResultBuffer = If(args.Length = 0, Nothing, New ResultBuffer((From a In args Select New TypedValue(5005, a)).ToArray()))
                        Try
                            m.Invoke(Nothing, New Object() {rb})
                        Catch ex As TargetInvocationException
                            Doc.Editor.WriteMessage(vbLf & "; error: " & ex.InnerException.Message)
                        End Try
                        Return
                    End If
                Next
            Next
        Next
        Doc.Editor.WriteMessage(vbLf & "; error: no function definition: " & name.ToUpper())
    End Sub
End Module
