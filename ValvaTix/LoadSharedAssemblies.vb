Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Global.LoadSharedAssemblies

    Public Class LoadSharedDlls
        Private Shared ReadOnly Patched As New List(Of AppDomain)

        ''' <summary>
        ''' Once per domain, answers AssemblyResolve by loading "simple name.dll" from the folder of the
        ''' given assembly. Nothing stands for the current domain and the calling assembly.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Sub Patch(ByVal domain As AppDomain, ByVal assembly As Assembly)
            If assembly Is Nothing Then assembly = System.Reflection.Assembly.GetCallingAssembly()
            If domain Is Nothing Then domain = AppDomain.CurrentDomain
            SyncLock Patched
                If Patched.Contains(domain) Then Return
                Patched.Add(domain)
            End SyncLock
            Dim folder As String = IO.Path.GetDirectoryName(assembly.Location)
            AddHandler domain.AssemblyResolve,
                Function(sender As Object, e As ResolveEventArgs) As Assembly
                    Dim file As String = IO.Path.Combine(folder, New AssemblyName(e.Name).Name & ".dll")
                    Return If(IO.File.Exists(file), System.Reflection.Assembly.LoadFrom(file), Nothing)
                End Function
        End Sub
    End Class
End Namespace
