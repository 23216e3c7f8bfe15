' Stand-in for the Scripting Runtime's FileSystemObject (scrrun.dll). There is no COM here:
' CreateObject("Scripting.FileSystemObject") finds this class by its ProgId.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        ''' <summary>
        ''' Source is taken as one literal path, whereas the Scripting Runtime's CopyFile expands
        ''' wildcards in it and copies into Destination when that names a folder ending in a
        ''' backslash.
        ''' </summary>
        Public Sub CopyFile(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            File.Copy(Source, Destination, OverWriteFiles)
        End Sub

        Public Sub CreateFolder(ByVal Path As String)
            If Directory.Exists(Path) Then Throw New IOException("File already exists")
            Directory.CreateDirectory(Path)
        End Sub

        Public Sub DeleteFile(ByVal FileSpec As String, Optional ByVal Force As Boolean = False)
            If Not File.Exists(FileSpec) Then Throw New FileNotFoundException("File not found", FileSpec)
            If Force Then File.SetAttributes(FileSpec, FileAttributes.Normal)
            File.Delete(FileSpec)
        End Sub

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function

        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function

        Public Sub MoveFile(ByVal Source As String, ByVal Destination As String)
            File.Move(Source, Destination)
        End Sub

        Public Function GetFile(ByVal FilePath As String) As ScriptingFile
            If Not File.Exists(FilePath) Then Throw New FileNotFoundException("File not found", FilePath)
            Return New ScriptingFile(FilePath)
        End Function
    End Class

    ''' <summary>A file; its ParentFolder reads as the parent folder's path.</summary>
    Public Class ScriptingFile
        Public ReadOnly Name As String
        Public ReadOnly ParentFolder As String

        Friend Sub New(ByVal filePath As String)
            Dim full As String = Path.GetFullPath(filePath.Replace("\"c, Path.DirectorySeparatorChar))
            Name = Path.GetFileName(full)
            ParentFolder = Path.GetDirectoryName(full)
        End Sub
    End Class

End Namespace
