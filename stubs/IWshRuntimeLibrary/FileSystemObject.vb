' Stand-in for the Windows scripting runtime's FileSystemObject, which is COM and cannot be had here.
' It holds only the members that MainForm calls and does their work through System.IO on Windows paths.
Imports System.IO

Namespace IWshRuntimeLibrary

    Public Class FileSystemObject

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function

        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function

        Public Function CreateFolder(ByVal Path As String) As Folder
            FailIfTaken(Path)
            Directory.CreateDirectory(Path)
            Return New Folder(Path)
        End Function

        Public Sub MoveFile(ByVal Source As String, ByVal Destination As String)
            Destination = Target(Source, Destination)
            FailIfTaken(Destination)
            File.Move(Source, Destination)
        End Sub

        Public Sub MoveFolder(ByVal Source As String, ByVal Destination As String)
            Destination = Target(Source, Destination)
            FailIfTaken(Destination)
            Directory.Move(Source, Destination)
        End Sub

        Public Sub CopyFile(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            File.Copy(Source, Target(Source, Destination), OverWriteFiles)
        End Sub

        ''' <summary>
        ''' Copies the whole tree, into an existing folder or merged into one that is made as needed.
        ''' </summary>
        Public Sub CopyFolder(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            Destination = Target(Source, Destination)
            Directory.CreateDirectory(Destination)
            For Each item As String In Directory.GetFiles(Source)
                File.Copy(item, Destination & "\" & LastName(item), OverWriteFiles)
            Next
            For Each item As String In Directory.GetDirectories(Source)
                CopyFolder(item, Destination & "\" & LastName(item), OverWriteFiles)
            Next
        End Sub

        ''' <summary>
        ''' "C:" for "C:\a\b.txt", and "" for a path that has no drive.
        ''' </summary>
        Public Function GetDriveName(ByVal Path As String) As String
            If Path.Length >= 2 AndAlso Char.IsLetter(Path(0)) AndAlso Path(1) = ":"c Then Return Path.Substring(0, 2)
            Return ""
        End Function

        Public Function GetFolder(ByVal FolderPath As String) As Folder
            If Not Directory.Exists(FolderPath) Then Throw New DirectoryNotFoundException("Path not found: " & FolderPath)
            Return New Folder(FolderPath)
        End Function

        Private Shared Sub FailIfTaken(ByVal Path As String)
            If File.Exists(Path) OrElse Directory.Exists(Path) Then Throw New IOException("File already exists: " & Path)
        End Sub

        ''' <summary>
        ''' A destination that ends in "\" is an existing folder that takes the item under its own name;
        ''' any other destination is the item's new full name.
        ''' </summary>
        Private Shared Function Target(ByVal Source As String, ByVal Destination As String) As String
            If Destination.EndsWith("\") Then Return Destination & LastName(Source)
            Return Destination
        End Function

        ''' <summary>
        ''' The last name in a path, split on "\" as Windows does and on the "/" that Mono's listings add.
        ''' </summary>
        Private Shared Function LastName(ByVal Path As String) As String
            Path = Path.TrimEnd("\"c, "/"c)
            Return Path.Substring(Path.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function
    End Class

    Public Class Folder
        Private ReadOnly folderPath As String

        Friend Sub New(ByVal folderPath As String)
            Me.folderPath = folderPath
        End Sub

        ''' <summary>
        ''' Only the bits that can be set are applied: read-only, hidden, system and archive.
        ''' </summary>
        Public Property Attributes As Integer
            Get
                Return File.GetAttributes(folderPath)
            End Get
            Set(ByVal value As Integer)
                File.SetAttributes(folderPath, CType(value And &H27, FileAttributes) Or FileAttributes.Directory)
            End Set
        End Property
    End Class
End Namespace
