' Plain stand-in for the DotNetNuke portal's file system and folder permissions, written for this project
' from its callers; not DotNetNuke's code. The portal's table of folders and files is kept in memory, filled
' from the portal's home directory on disk when first used and again by Synchronize, and kept in step by the
' calls. Storage locations: 0 standard, 1 secure (the file kept as name.resources), 2 database (content kept
' in the table).
Imports System.IO
Imports System.Web
Imports DotNetNuke.Entities.Portals

Namespace Services.FileSystem
    Public Class FolderInfo
        Public FolderID As Integer
        Public FolderName As String
        Public FolderPath As String
        Public StorageLocation As Integer
        ''' <summary>The portal's default permissions: READ for all users, WRITE for administrators.</summary>
        Public ReadOnly FolderPermissions As New Dictionary(Of String, String) From {{"READ", "All Users"}, {"WRITE", "Administrators"}}
    End Class

    Public Class FileInfo
        Public FileId As Integer
        Public FileName As String
        Public Extension As String
        Public Size As Long
        Public Width As Integer
        Public Height As Integer
        Public ContentType As String
        Public FolderId As Integer
        Public Content As Byte()
    End Class

    Public Class FileSystemUtils
        Private Shared ReadOnly Folders As New List(Of FolderInfo)
        Private Shared ReadOnly Files As New List(Of FileInfo)
        Private Shared _filledFrom As String
        Private Shared _lastId As Integer

        ''' <summary>
        ''' The portal id is not used: this stub keeps one table, for the current portal's home,
        ''' whereas DotNetNuke looks folders up by the portal it is given.
        ''' </summary>
        Public Shared Function GetFolder(ByVal portalId As Integer, ByVal folderPath As String) As FolderInfo
            If folderPath <> "" AndAlso Not folderPath.EndsWith("/") Then folderPath &= "/"
            Return FolderList().Find(Function(f) f.FolderPath = folderPath)
        End Function

        Public Shared Function GetFoldersByParentFolder(ByVal portalId As Integer, ByVal parentFolder As String) As ArrayList
            Dim parent As FolderInfo = GetFolder(portalId, parentFolder)
            Return New ArrayList(FolderList().Where(Function(f) f.FolderPath = parent.FolderPath & f.FolderName & "/").OrderBy(Function(f) f.FolderName).ToList())
        End Function

        Public Shared Function GetFilesByFolder(ByVal portalId As Integer, ByVal folderId As Integer) As ArrayList
            Return New ArrayList(FileList().Where(Function(f) f.FolderId = folderId).OrderBy(Function(f) f.FileName).ToList())
        End Function

        Public Shared Sub AddFolder(ByVal settings As PortalSettings, ByVal parentFolder As String, ByVal newFolder As String)
            Dim folderPath As String = Path.Combine(parentFolder, newFolder).Substring(settings.HomeDirectoryMapPath.Length) & "/"
            Directory.CreateDirectory(settings.HomeDirectoryMapPath & folderPath)
            If GetFolder(settings.PortalId, folderPath) Is Nothing Then FolderList().Add(New FolderInfo With {.FolderID = NewId(), .FolderName = newFolder, .FolderPath = folderPath})
        End Sub

        ''' <summary>Removes an empty folder; one that still holds files or folders throws.</summary>
        Public Shared Sub DeleteFolder(ByVal portalId As Integer, ByVal folder As DirectoryInfo, ByVal folderName As String)
            Dim objFolder As FolderInfo = GetFolder(portalId, folderName)
            If GetFilesByFolder(portalId, objFolder.FolderID).Count > 0 Then Throw New IOException("The folder still holds files.")
            folder.Delete()
            Folders.Remove(objFolder)
        End Sub

        Public Shared Sub DeleteFile(ByVal sourceFile As String, ByVal settings As PortalSettings, ByVal clearCache As Boolean)
            Dim relativePath As String = sourceFile.Substring(settings.HomeDirectoryMapPath.Length)
            Dim folder As FolderInfo = GetFolder(settings.PortalId, relativePath.Substring(0, relativePath.LastIndexOf("/"c) + 1))
            File.Delete(sourceFile)
            File.Delete(sourceFile & ".resources")
            Files.RemoveAll(Function(f) f.FolderId = folder.FolderID AndAlso f.FileName = Path.GetFileName(sourceFile))
        End Sub

        ''' <summary>Fills the table anew from the disk; folders keep their ids and storage locations (a new one
        ''' holding name.resources files is secure), and the files of database folders stay as they are.</summary>
        Public Shared Sub Synchronize(ByVal portalId As Integer, ByVal administratorRoleId As Integer, ByVal homeDirectory As String)
            ' The three arguments are ignored and the current portal's home is read instead,
            ' whereas DotNetNuke's Synchronize works on the portal and home directory passed to
            ' it.
            Dim home As String = PortalController.GetCurrentPortalSettings().HomeDirectoryMapPath
            If home <> _filledFrom Then
                Folders.Clear() : Files.Clear() : _filledFrom = home
            End If
            Dim oldFolders As New List(Of FolderInfo)(Folders), oldFiles As New List(Of FileInfo)(Files)
            Folders.Clear() : Files.Clear()
            For Each dir As String In New String() {home}.Concat(Directory.GetDirectories(home, "*", SearchOption.AllDirectories))
                Dim folderPath As String = If(dir = home, "", dir.Substring(home.Length) & "/")
                Dim folder As FolderInfo = oldFolders.Find(Function(f) f.FolderPath = folderPath)
                If folder Is Nothing Then folder = New FolderInfo With {.FolderID = NewId(), .FolderName = Path.GetFileName(dir.TrimEnd("/"c)), .FolderPath = folderPath, .StorageLocation = If(Directory.GetFiles(dir, "*.resources").Length > 0, 1, 0)}
                Folders.Add(folder)
                If folder.StorageLocation = 2 Then
                    Files.AddRange(oldFiles.FindAll(Function(f) f.FolderId = folder.FolderID))
                    Continue For
                End If
                For Each diskFile As String In Directory.GetFiles(dir)
                    Dim name As String = Path.GetFileName(diskFile)
                    If folder.StorageLocation = 1 Then name = name.Replace(".resources", "")
                    Dim objFile As FileInfo = oldFiles.Find(Function(f) f.FolderId = folder.FolderID AndAlso f.FileName = name)
                    If objFile Is Nothing Then objFile = New FileInfo With {.FileId = NewId(), .FileName = name, .Extension = Path.GetExtension(name).TrimStart("."c), .ContentType = MimeMapping.GetMimeMapping(name), .FolderId = folder.FolderID}
                    objFile.Size = New IO.FileInfo(diskFile).Length
                    Files.Add(objFile)
                Next
            Next
        End Sub

        Public Shared Function GetContentType(ByVal extension As String) As String
            Return MimeMapping.GetMimeMapping("file." & extension)
        End Function

        Public Shared Function GetFileStream(ByVal file As FileInfo) As Stream
            Dim folder As FolderInfo = FolderList().Find(Function(f) f.FolderID = file.FolderId)
            Dim diskFile As String = _filledFrom & folder.FolderPath & file.FileName
            Select Case folder.StorageLocation
                Case 1 : Return IO.File.OpenRead(diskFile & ".resources")
                Case 2 : Return New MemoryStream(file.Content)
                Case Else : Return IO.File.OpenRead(diskFile)
            End Select
        End Function

        Friend Shared Function FileList() As List(Of FileInfo)
            FolderList()
            Return Files
        End Function

        Private Shared Function FolderList() As List(Of FolderInfo)
            If _filledFrom <> PortalController.GetCurrentPortalSettings().HomeDirectoryMapPath Then Synchronize(0, 0, Nothing)
            Return Folders
        End Function

        Friend Shared Function NewId() As Integer
            _lastId += 1
            Return _lastId
        End Function
    End Class

    Public Class FolderController
        ''' <summary>
        ''' ignoreCache has no effect, since this stub caches nothing; each call reads the table, as
        ''' DotNetNuke does when ignoreCache is True.
        ''' </summary>
        Public Function GetFolder(ByVal portalId As Integer, ByVal folderPath As String, ByVal ignoreCache As Boolean) As FolderInfo
            Return FileSystemUtils.GetFolder(portalId, folderPath)
        End Function
    End Class

    Public Class FileController
        ''' <summary>Adds the file to the table (in place of one of the same name in the folder); returns its id.</summary>
        Public Function AddFile(ByVal portalId As Integer, ByVal fileName As String, ByVal extension As String, ByVal size As Long, ByVal width As Integer, ByVal height As Integer, ByVal contentType As String, ByVal folder As String, ByVal folderId As Integer, ByVal clearCache As Boolean) As Integer
            FileSystemUtils.FileList().RemoveAll(Function(f) f.FolderId = folderId AndAlso f.FileName = fileName)
            Dim objFile As New FileInfo With {.FileId = FileSystemUtils.NewId(), .FolderId = folderId}
            FileSystemUtils.FileList().Add(objFile)
            UpdateFile(objFile.FileId, fileName, extension, size, width, height, contentType, folder, folderId)
            Return objFile.FileId
        End Function

        Public Sub UpdateFile(ByVal fileId As Integer, ByVal fileName As String, ByVal extension As String, ByVal size As Long, ByVal width As Integer, ByVal height As Integer, ByVal contentType As String, ByVal folder As String, ByVal folderId As Integer)
            Dim objFile As FileInfo = GetFileById(fileId, 0)
            objFile.FileName = fileName : objFile.Extension = extension : objFile.Size = size
            objFile.Width = width : objFile.Height = height : objFile.ContentType = contentType : objFile.FolderId = folderId
        End Sub

        Public Function GetFileById(ByVal fileId As Integer, ByVal portalId As Integer) As FileInfo
            Return FileSystemUtils.FileList().Find(Function(f) f.FileId = fileId)
        End Function

        Public Sub ClearFileContent(ByVal fileId As Integer)
            GetFileById(fileId, 0).Content = Nothing
        End Sub

        Public Sub UpdateFileContent(ByVal fileId As Integer, ByVal content As Stream)
            Dim buffer As New MemoryStream()
            content.CopyTo(buffer)
            GetFileById(fileId, 0).Content = buffer.ToArray()
        End Sub
    End Class
End Namespace

Namespace Security.Permissions
    Public Class FolderPermissionController
        ''' <summary>Whether the current user holds the permission: the role it names, or the host.</summary>
        Public Shared Function HasFolderPermission(ByVal permissions As Dictionary(Of String, String), ByVal permissionKey As String) As Boolean
            Dim user As Entities.Users.UserInfo = PortalController.GetCurrentPortalSettings().UserInfo
            Return permissions(permissionKey) = "All Users" OrElse user.IsSuperUser OrElse user.Roles.Contains(permissions(permissionKey))
        End Function
    End Class
End Namespace
