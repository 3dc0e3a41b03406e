' Stand-in for the Scripting runtime's FileSystemObject (scrrun.dll), which is not to be had
' here: only the members that src/modInit15.vb calls, early-bound and through
' CreateObject("Scripting.FileSystemObject").
Imports System.IO

Namespace Scripting

    Public Class FileSystemObject
        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function

        ''' <summary>Creates that one folder; raises an error when it exists already or its parent is missing.</summary>
        Public Function CreateFolder(ByVal Path As String) As Folder
            If Directory.Exists(Path) OrElse File.Exists(Path) Then Err.Raise(58, "Scripting.FileSystemObject", "File already exists")
            If Not Directory.Exists(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Path))) Then Err.Raise(76, "Scripting.FileSystemObject", "Path not found")
            Directory.CreateDirectory(Path)
            Return New Folder()
        End Function
    End Class

    Public Class Folder
    End Class

End Namespace
