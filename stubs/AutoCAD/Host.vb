' Stand-in for AutoCAD's application, document, editor and runtime API (Autodesk.AutoCAD.ApplicationServices,
' .EditorInput and .Runtime), only the part the plug-in and the stand-in console call.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Private Shared ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"SECURELOAD", 1S}, {"LOGFILEMODE", 0S}, {"LOGFILENAME", ""}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            Return Variables(name)
        End Function

        ''' <summary>
        ''' An unknown name is added as a new variable here, where AutoCAD refuses a name it doesn't
        ''' know; GetSystemVariable throws KeyNotFoundException for any name beyond the three set
        ''' above.
        ''' </summary>
        Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
            Variables(name) = value
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Reads the drawing file and makes it the active document.</summary>
        Public Function Open(ByVal fileName As String) As Document
            MdiActiveDocument = New Document(New Database(fileName))
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New Editor

        Friend Sub New(ByVal db As Database)
            Database = db
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Class Editor
        Friend Sub New()
        End Sub

        ''' <summary>Writes to the command line (stdout) and, while logging is on, to the log file.</summary>
        Public Sub WriteMessage(ByVal message As String)
            Console.Write(message)
            If CInt(Application.GetSystemVariable("LOGFILEMODE")) = 1 Then
                IO.File.AppendAllText(Application.GetSystemVariable("LOGFILENAME"), message)
            End If
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(ByVal globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Friend Sub New(ByVal dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class
End Namespace
