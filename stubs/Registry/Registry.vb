' Stand-in for the Windows registry, which Linux lacks: an assembly named Microsoft.Win32.Registry
' with a higher version than the framework's, so that a program referencing it loads it instead.
' It keeps the keys in the folder that the environment variable REGISTRY_FOLDER names: a key is a
' folder, a string value is a file holding the text. Names match ignoring case, as in Windows.
' Only the members that the library calls are here.
Imports System.IO

Namespace Microsoft.Win32

    Public NotInheritable Class Registry

        Public Shared ReadOnly LocalMachine As New RegistryKey("HKEY_LOCAL_MACHINE")

    End Class

    Public NotInheritable Class RegistryKey

        ' The key's path below the registry folder, one name a level.
        Private ReadOnly names As String()

        Friend Sub New(ParamArray names As String())
            Me.names = names
        End Sub

        ' Nothing when the key does not exist; a run of backslashes counts as one.
        Public Function OpenSubKey(name As String, writable As Boolean) As RegistryKey
            Dim subKey As New RegistryKey(names.Concat(name.Split("\"c, StringSplitOptions.RemoveEmptyEntries)).ToArray())
            Return If(subKey.Folder() Is Nothing, Nothing, subKey)
        End Function

        Public Function GetSubKeyNames() As String()
            Return Directory.GetDirectories(Folder()).Select(Function(path) IO.Path.GetFileName(path)).ToArray()
        End Function

        ' Nothing when the value does not exist.
        Public Function GetValue(name As String) As Object
            Dim file As String = Find(Directory.GetFiles(Folder()), name)
            Return If(file Is Nothing, Nothing, IO.File.ReadAllText(file))
        End Function

        Public Sub Close()
        End Sub

        ' The key's folder, found level by level ignoring case; Nothing when a level is missing.
        Private Function Folder() As String
            Dim path As String = Environment.GetEnvironmentVariable("REGISTRY_FOLDER")
            For Each name In names
                If path Is Nothing OrElse Not Directory.Exists(path) Then Return Nothing
                path = Find(Directory.GetDirectories(path), name)
            Next
            Return path
        End Function

        Private Shared Function Find(paths As String(), name As String) As String
            Return paths.FirstOrDefault(Function(path) String.Equals(IO.Path.GetFileName(path), name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
