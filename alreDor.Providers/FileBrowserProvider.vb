Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Widgets
Imports DotNetNuke.Common
Imports DotNetNuke.Entities
Imports DotNetNuke.Services
Imports Telerik
Imports Telerik.Web
Imports DotNetNuke.Services.FileSystem
Imports DotNetNuke.Services.Security
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Modules
Imports DotNetNuke
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security.Permissions
Imports System.Net.Mail
Imports Microsoft.VisualBasic

''' -----------------------------------------------------------------------------
''' Project	 : Telerik RadFileBrowser provider for DotNetNuke 5
''' Class	 : FileBrowserProvider
''' 
''' -----------------------------------------------------------------------------
''' <summary>
'''     This class inherits from FileSystemContentProvier and 
'''     implements custom events for a DotNetNuke 5 Filebrowser
''' </summary>
''' -----------------------------------------------------------------------------
Public Class FileBrowserProvider
    Inherits FileSystemContentProvider

    Private _itemHandlerPath As String
    ''' <summary>
    ''' The settings are read once in the constructor and then give every DNN call its portal id,
    ''' home directory, home map path and administrator role.
    ''' </summary>
    Private Portalsettings As Portals.PortalSettings = Nothing

    Private ReadOnly Property ItemHandlerPath As String
        Get
            Return _itemHandlerPath
        End Get
    End Property

    Public Sub New(ByVal context As HttpContext, ByVal searchPatterns As String(), ByVal viewPaths As String(), ByVal uploadPaths As String(), ByVal deletePaths As String(), ByVal selectedUrl As String, _
                ByVal selectedItemTag As String)
        ' Search patterns and path lists go to the base provider. SearchPatterns is read back
        ' later for filtering files and checking upload extensions.
        MyBase.New(context, searchPatterns, viewPaths, uploadPaths, deletePaths, selectedUrl, selectedItemTag)

        Log("Loading portalsettings")
        'Get the current portalsettings
        Portalsettings = Entities.Portals.PortalController.GetCurrentPortalSettings()
    End Sub

    Public Overloads Overrides Function ResolveRootDirectoryAsTree(ByVal path As String) As DirectoryItem
        Log("Resolving as Tree: " + path)
        ' DNN folders are keyed by paths relative to the home directory, so CleanPath strips that
        ' prefix first. An unknown folder leaves no permissions and no children.
        Dim fi As FolderInfo = FileSystemUtils.GetFolder(Portalsettings.PortalId, CleanPath(path))
        Log("Loading ParentFolder: " + CleanPath(path))
        ' Zero means no permissions until a DNN folder permission grants some.
        Dim permissions As PathPermissions = CType(0, PathPermissions)
        Dim childFiles As FileItem() = New FileItem(-1) {}
        Dim childDirectories As DirectoryItem() = New DirectoryItem(-1) {}

        If Not fi Is Nothing Then
            Log("Parent Folder loaded: " + fi.FolderPath)
            ' Only READ loads the children. Without READ the item is still returned, but empty.
            If FolderPermissionController.HasFolderPermission(fi.FolderPermissions, "READ") Then
                permissions = PathPermissions.Read
                Log("User has Read access to " + fi.FolderPath)
                Log("Loading files...")
                childFiles = Me.GetChildFiles(path)
                Log("Files loaded, Now loading folders...")
                childDirectories = Me.GetChildDirectories(Me.EndWithSlash(path))
                Log("Folders loaded")
            Else
                Log("User has not enough permissions to resolve directory")
            End If
            ' WRITE replaces the permissions with Read, Upload and Delete even when READ was not
            ' granted. The children stay empty in that case.
            If FolderPermissionController.HasFolderPermission(fi.FolderPermissions, "WRITE") Then
                permissions = PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete
                Log("User has upload permissions")
            Else
                Log("User has no upload permissions")
            End If
        End If

        For Each itm As FileItem In childFiles
            'Create Thumbnail if the item is an image
            If String.Compare(itm.Extension, "jpg", True) = 0 Or String.Compare(itm.Extension, "gif", True) = 0 Or String.Compare(itm.Extension, "jpeg", True) = 0 Or String.Compare(itm.Extension, "bmp", True) = 0 Or _
                String.Compare(itm.Extension, "png", True) = 0 Then
                ' The thumbnail is an HTML img tag pointing at the item's own url, scaled to 40
                ' pixels wide.
                itm.Attributes.Add("Thumb", "<img src=""" & itm.Url & """ width=""40"">")
            End If

        Next


        ' GetName labels the home directory "Home Directory". The second argument keeps the path
        ' up to its last slash.
        Dim root As DirectoryItem = New DirectoryItem(Me.GetName(path), Me.GetDirectoryPath(path), path, String.Empty, permissions, childFiles, childDirectories)
        Log("Method is working...")
        Return root

    End Function

    Public Overloads Overrides Function ResolveDirectory(ByVal path As String) As DirectoryItem
        ' This follows the same permission rules as the tree root, but children are read from the
        ' path as given, and the location is returned with a trailing slash.
        Dim fi As FolderInfo = FileSystemUtils.GetFolder(Portalsettings.PortalId, CleanPath(path))

        Dim permissions As PathPermissions = CType(0, PathPermissions)
        Dim childFiles As FileItem() = New FileItem(-1) {}
        Dim childDirectories As DirectoryItem() = New DirectoryItem(-1) {}

        If Not fi Is Nothing Then
            If FolderPermissionController.HasFolderPermission(fi.FolderPermissions, "READ") Then
                permissions = PathPermissions.Read
                childFiles = Me.GetChildFiles(path)
                childDirectories = Me.GetChildDirectories(path)
            End If
            If FolderPermissionController.HasFolderPermission(fi.FolderPermissions, "WRITE") Then
                permissions = PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete
            End If
        End If

        For Each itm As FileItem In childFiles
            'Create Thumbnail for image
            If String.Compare(itm.Extension, "jpg", True) = 0 Or String.Compare(itm.Extension, "gif", True) = 0 Or String.Compare(itm.Extension, "jpeg", True) = 0 Or String.Compare(itm.Extension, "bmp", True) = 0 Or _
                String.Compare(itm.Extension, "png", True) = 0 Then
                itm.Attributes.Add("Thumb", "<img src=""" & itm.Url & """ width=""40"">")
            End If
        Next

        Return New DirectoryItem(Me.GetName(path), Me.EndWithSlash(Me.GetDirectoryPath(path)), String.Empty, String.Empty, permissions, childFiles, childDirectories)
    End Function

    Public Overloads Overrides Function ResolveRootDirectoryAsList(ByVal path As String) As DirectoryItem()
        Return MyBase.ResolveRootDirectoryAsList(path)
    End Function

    'CreateDirectory: Uses DNN Function to create a Directory and create all items needed to add this folder to the tree
    Public Overrides Function CreateDirectory(ByVal path As String, ByVal name As String) As String
        ' The write check is made on the folder that receives the new subfolder. As in every
        ' method here, an empty string means success and any other string is the message to show.
        If Not Me.HasWritePermission(path) Then
            Return NoWritePermissionMessage
        End If
        ' AddFolder receives the parent's physical path, built from the home map path, together
        ' with the new name.
        FileSystemUtils.AddFolder(Portalsettings, Me.AbsolutePath(path), name)
        Return String.Empty
    End Function

    'DeleteDirectory: Uses DNN Function to delete a Directory and remove all items from the tree and the file listing
    Public Overrides Function DeleteDirectory(ByVal path As String) As String
        If Not Me.HasWritePermission(path) Then
            Return NoWritePermissionMessage
        End If
        'Try block needed to fix an issue with unsynchronized dnn file system -> show filename not existing alert (user friendly)
        Try
            ' Any failure from DeleteFolder is caught and replaced by the fixed message below.
            Dim di As DirectoryInfo = New DirectoryInfo(Me.AbsolutePath(path))
            FileSystemUtils.DeleteFolder(Me.Portalsettings.PortalId, di, CleanPath(path))
        Catch ex As Exception
            Return "You can only delete folders when all files in the folder have been deleted!"
        End Try
        Return String.Empty
    End Function

    'DeleteFile: Uses DNN Function to delete a File from folder and listing
    Public Overrides Function DeleteFile(ByVal path As String) As String
        ' Write access is checked on the file's folder: "/Portals/0/Images/a.png" checks
        ' "/Portals/0/Images/".
        If Not Me.HasWritePermission(Me.GetDirectoryPath(path)) Then
            Return NoWritePermissionMessage
        End If
        FileSystemUtils.DeleteFile(Me.AbsolutePath(path), Portalsettings, True)
        Return String.Empty
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return MyBase.Equals(obj)
    End Function

    Public Overrides Function GetFile(ByVal url As String) As Stream
        ' Doubled slashes come from joining a path that already ends in "/". Replace works in one
        ' pass, so "///" becomes "//".
        Return MyBase.GetFile(url.Replace("//", "/"))
    End Function

    Public Overrides Function GetFileName(ByVal url As String) As String
        Return MyBase.GetFileName(url.Replace("//", "/"))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function

    Public Overrides Function GetPath(ByVal url As String) As String
        Return MyBase.GetPath(url.Replace("//", "/"))
    End Function

    Protected Overrides Function IsValid(ByVal directory As DirectoryInfo) As Boolean
        Return MyBase.IsValid(directory)
    End Function

    Protected Overrides Function IsValid(ByVal file As System.IO.FileInfo) As Boolean
        Return MyBase.IsValid(file)
    End Function

    Public Overrides Function MoveDirectory(ByVal path As String, ByVal newPath As String) As String
        ' The moved folder and the new path's parent must both be writable. The trailing slash is
        ' removed first, so "/P/0/A/B/" is trimmed to "/P/0/A/B" and its parent resolves to
        ' "/P/0/A/".
        If Not Me.HasWritePermission(path) OrElse Not Me.HasWritePermission(Me.GetDirectoryPath(Me.RemoveLastSlash(newPath))) Then
            Return NoWritePermissionMessage
        End If
        ' The base class moves the folder on disk; DNN's folder and file records are then rebuilt
        ' from the disk by Synchronize.
        Dim strResult As String = MyBase.MoveDirectory(path, newPath)
        ' Synchronize runs over the portal's home directory with the administrator role, whatever
        ' the base move returned.
        FileSystemUtils.Synchronize(Portalsettings.PortalId, Me.Portalsettings.AdministratorRoleId, Me.Portalsettings.HomeDirectory)
        Return strResult
    End Function

    Public Overrides Function MoveFile(ByVal path As String, ByVal newPath As String) As String
        ' Both the source folder and the target folder need write access.
        If Not Me.HasWritePermission(Me.GetDirectoryPath(path)) OrElse Not Me.HasWritePermission(Me.GetDirectoryPath(newPath)) Then
            Return NoWritePermissionMessage
        End If
        Dim strResult As String = MyBase.MoveFile(path, newPath)
        FileSystemUtils.Synchronize(Portalsettings.PortalId, Me.Portalsettings.AdministratorRoleId, Me.Portalsettings.HomeDirectory)

        Return strResult
    End Function

    Public Overrides Function StoreBitmap(ByVal bitmap As Bitmap, ByVal url As String, ByVal format As System.Drawing.Imaging.ImageFormat) As String
        Return MyBase.StoreBitmap(bitmap, url, format)
    End Function

    Public Overrides Function StoreFile(ByVal file As Telerik.Web.UI.UploadedFile, ByVal path As String, ByVal name As String, ByVal ParamArray arguments As String()) As String
        ' The folder is checked before the extension, so a folder the user cannot write to reports
        ' the permission message first.
        If Not Me.HasWritePermission(path) Then
            Return NoWritePermissionMessage
        End If
        If Not Me.IsExtensionAllowed(IO.Path.GetExtension(file.GetName())) Then
            Return "InvalidFileExtension"
        End If
        ' The physical path is the home map path plus the cleaned folder plus the file name, so
        ' the folder path is expected to end with a slash. The upload stream is closed afterwards,
        ' the cache is cleared, and synchronize is off, so AddFile always writes the content
        ' itself.
        Return AddFile(Portalsettings.PortalId, file.InputStream, Me.AbsolutePath(path + file.GetName()), file.ContentType, file.ContentLength, path, True, True, False)
    End Function

    Public Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function

#Region "Private methods"

    Private Const NoWritePermissionMessage As String = "You do not have permission to change this folder!"

    Private Function HasWritePermission(ByVal folderPath As String) As Boolean
        If folderPath Is Nothing Then
            Return False
        End If
        ' DNN folder paths end with "/", so the slash is added before the home directory is
        ' stripped. A folder DNN does not know counts as not writable.
        Dim fi As FolderInfo = FileSystemUtils.GetFolder(Portalsettings.PortalId, CleanPath(Me.EndWithSlash(folderPath)))
        Return fi IsNot Nothing AndAlso FolderPermissionController.HasFolderPermission(fi.FolderPermissions, "WRITE")
    End Function

    Private Function GetChildDirectories(ByVal path As String) As DirectoryItem()
        Log("Loading childdirectories for " + path)
        Dim result As List(Of DirectoryItem) = New List(Of DirectoryItem)()
        ' The folder's direct subfolders are requested from DNN by relative path.
        Dim subFolders As ArrayList = FileSystemUtils.GetFoldersByParentFolder(Portalsettings.PortalId, CleanPath(path))

        'Log
        If subFolders IsNot Nothing Then
            Log(subFolders.Count.ToString + " folders found")
        Else
            Log("No folders found")
        End If

        For Each objSubFolder As FolderInfo In subFolders
            ' A folder without READ is left out together with its whole subtree.
            If FolderPermissionController.HasFolderPermission(objSubFolder.FolderPermissions, "READ") Then
                Dim permissions As PathPermissions = PathPermissions.Read
                If FolderPermissionController.HasFolderPermission(objSubFolder.FolderPermissions, "WRITE") Then
                    permissions = PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete
                End If

                ' The recursion builds the whole subtree at once. Files are read through a
                ' home-directory path, while subfolders pass DNN's relative FolderPath, which
                ' CleanPath leaves unchanged.
                result.Add(New DirectoryItem(objSubFolder.FolderName, String.Empty, Me.CombinePath(Portalsettings.HomeDirectory, objSubFolder.FolderPath), objSubFolder.FolderPath, permissions, Me.GetChildFiles(Me.CombinePath(Portalsettings.HomeDirectory, objSubFolder.FolderPath)), Me.GetChildDirectories(objSubFolder.FolderPath)))
            End If
        Next
        If result.Count > 0 Then
            Return result.ToArray()
        End If
        ' No readable subfolders yields an empty array.
        Return New DirectoryItem(-1) {}
    End Function

    Private Function GetChildFiles(ByVal path As String) As FileItem()
        Dim files As ArrayList = New ArrayList()
        Dim fileModels As ArrayList = New ArrayList()

        Dim fi As FolderInfo = FileSystemUtils.GetFolder(Portalsettings.PortalId, CleanPath(path))

        If Not fi Is Nothing Then
            fileModels = FileSystemUtils.GetFilesByFolder(Portalsettings.PortalId, fi.FolderID)

            ' Every file gets its folder's permissions: Read, plus Upload and Delete when the
            ' folder grants WRITE.
            Dim permissions As PathPermissions = PathPermissions.Read
            If FolderPermissionController.HasFolderPermission(fi.FolderPermissions, "WRITE") Then
                permissions = PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete
            End If

            For Each fileModel As DotNetNuke.Services.FileSystem.FileInfo In fileModels
                If Me.SearchPatterns.Length = 1 Then
                    ' A single pattern is compared after removing its dots and stars and
                    ' lowercasing: "*.PNG" becomes "png" and matches a file whose extension is
                    ' "png". "*.*" admits every file.
                    If Me.SearchPatterns(0) = "*.*" OrElse Me.SearchPatterns(0).ToLower.Replace(".", "").Replace("*", "") = fileModel.Extension.ToLower.Replace(".", "") Then
                        files.Add(New FileItem(fileModel.FileName, fileModel.Extension, Convert.ToDouble(fileModel.Size), String.Empty, Me.CombinePath(path, fileModel.FileName), fileModel.FileId, permissions))
                    End If
                Else
                    ' With several patterns, each one is tested in turn, and each pattern that
                    ' matches adds the file.
                    If Me.SearchPatterns.Length > 0 Then
                        For Each pattern In Me.SearchPatterns
                            If pattern = "*.*" Then
                                files.Add(New FileItem(fileModel.FileName, fileModel.Extension, Convert.ToDouble(fileModel.Size), String.Empty, Me.CombinePath(path, fileModel.FileName), fileModel.FileId, permissions))
                            Else
                                If pattern.ToLower.Replace(".", "").Replace("*", "") = fileModel.Extension.ToLower.Replace(".", "") Then
                                    files.Add(New FileItem(fileModel.FileName, fileModel.Extension, Convert.ToDouble(fileModel.Size), String.Empty, Me.CombinePath(path, fileModel.FileName), fileModel.FileId, permissions))
                                End If
                            End If
                        Next
                    Else
                        ' Without any patterns, every file in the folder is listed.
                        files.Add(New FileItem(fileModel.FileName, fileModel.Extension, Convert.ToDouble(fileModel.Size), String.Empty, Me.CombinePath(path, fileModel.FileName), fileModel.FileId, permissions))
                    End If
                End If
            Next

            If fileModels.Count > 0 Then
                ' The ArrayList is converted to a typed FileItem array. An unknown folder, or one
                ' with no files, returns an empty array.
                Return CType(files.ToArray(GetType(FileItem)), FileItem())
            End If
        End If

        Return New FileItem(-1) {}
    End Function

    Private Function AddFile(ByVal PortalId As Integer, ByVal inStream As IO.Stream, ByVal fileName As String, _
            ByVal contentType As String, ByVal length As Long, ByVal folderName As String, _
            ByVal closeInputStream As Boolean, ByVal clearCache As Boolean, ByVal synchronize As Boolean) As String

        Dim extension As String
        Dim objFolderController As FolderController = New FolderController()
        Dim objFileController As FileController = New FileController()

        Dim strMessage As String
        Dim strFolder As String = Me.CleanPath(folderName)

        Dim objFolder As FolderInfo = objFolderController.GetFolder(PortalId, strFolder, False)
        ' The name stored in DNN is the bare file name, with ".resources" removed.
        Dim strFileName As String = Path.GetFileName(fileName)
        strFileName = strFileName.Replace(".resources", "")


        strMessage = String.Empty

        ' Only the apostrophe rule is applied. A rejected name returns before anything is written.
        strMessage += CheckValidFileName(fileName)

        If strMessage.Length > 0 Then
            Return strMessage
        End If

        extension = Path.GetExtension(fileName).Replace(".", "")
        If contentType = "" Then
            ' A missing content type is looked up from the dotless extension.
            contentType = FileSystemUtils.GetContentType(extension)
        End If

        'Update DataBase
        Dim fileId As Integer = objFileController.AddFile(PortalId, strFileName, extension, length, -1, -1, contentType, folderName, objFolder.FolderID, clearCache)

        'Update File
        If objFolder.StorageLocation <> 0 Or Not synchronize Then
            ' The record is added first because its id keys the content. When the write fails, the
            ' file is removed through DNN and the exception text is returned.
            Try
                WriteStream(fileId, inStream, fileName, objFolder.StorageLocation, closeInputStream)
            Catch ex As Exception
                FileSystemUtils.DeleteFile(fileName, Portalsettings, clearCache)
                Return ex.Message
            End Try
        End If

        ' Image sizes are filled in after the content exists, because UpdateFileData reads it back
        ' through the file record.
        strMessage += UpdateFileData(fileId, objFolder.FolderID, PortalId, strFileName, extension, contentType, length, folderName)
        ' Storage 0 keeps the plain file and storage 1 keeps "name.resources". Each cleanup
        ' removes the copy the folder does not use. For storage 2 both are removed, since its
        ' content goes through the file controller.
        If Not objFolder.StorageLocation = 0 Then
            AttemptFileDeletion(fileName)
        End If
        If objFolder.StorageLocation <> 1 Then
            AttemptFileDeletion(fileName & ".resources")
        End If

        Return strMessage

    End Function
    Private Shared Sub AttemptFileDeletion(ByVal strFileName As String)
        If File.Exists(strFileName) Then
            ' Attributes are reset to Normal before deleting, so a read-only flag does not block
            ' the delete.
            File.SetAttributes(strFileName, FileAttributes.Normal)
            File.Delete(strFileName)
        End If
    End Sub
    Private Shared Sub WriteStream(ByVal fileId As Integer, ByVal inStream As IO.Stream, ByVal fileName As String, _
            ByVal storageLocation As Integer, ByVal closeInputStream As Boolean)

        Dim filebuffer As Byte()
        Dim objFileController As FileController = New FileController()
        Dim objDestinationStream As IO.Stream = Nothing
        ' Byte(2048) has an upper bound of 2048, so the buffer holds 2049 bytes.
        filebuffer = New Byte(2048) {}

        ' For storage 2, the old content is cleared and the new content is collected in memory.
        ' Storage 1 writes "name.resources" and storage 0 writes the plain name, each replacing
        ' any existing file.
        Select Case storageLocation
            Case 2
                objFileController.ClearFileContent(fileId)
                objDestinationStream = New MemoryStream()
            Case 1
                If File.Exists(fileName & ".resources") Then
                    File.Delete(fileName & ".resources")
                End If
                objDestinationStream = New FileStream(fileName & ".resources", FileMode.Create)
            Case 0
                If File.Exists(fileName) Then
                    File.Delete(fileName)
                End If
                objDestinationStream = New FileStream(fileName, FileMode.Create)
        End Select

        Try
            Dim count As Integer = inStream.Read(filebuffer, 0, filebuffer.Length)
            ' Copying continues until Read returns 0, so streams of any length are copied in
            ' buffer-sized pieces.
            While count > 0
                objDestinationStream.Write(filebuffer, 0, count)
                count = inStream.Read(filebuffer, 0, filebuffer.Length)
            End While

            If storageLocation = 2 Then
                ' The memory stream is rewound so that UpdateFileContent reads the content from
                ' the start.
                objDestinationStream.Seek(0, SeekOrigin.Begin)
                objFileController.UpdateFileContent(fileId, objDestinationStream)
            End If

        Finally
            ' The input is closed only when the caller asks for it. The destination is always
            ' closed.
            If Not IsNothing(inStream) And closeInputStream Then
                inStream.Close()
            End If
            If Not IsNothing(objDestinationStream) Then
                objDestinationStream.Close()
            End If
        End Try
    End Sub
    Private Shared Function UpdateFileData(ByVal fileID As Integer, ByVal folderID As Integer, ByVal PortalId As Integer, ByVal fileName As String, ByVal extension As String, _
                            ByVal contentType As String, ByVal length As Long, ByVal folderName As String) As String
        Dim message As String = ""

        Try
            Dim objFileController As FileController = New FileController()

            Dim objImage As System.Drawing.Image
            Dim intHeight As Integer = Nothing
            Dim intWidth As Integer = Nothing
            Dim objStream As System.IO.Stream = Nothing
            Const strImageTypes As String = "jpg,jpeg,jpe,gif,bmp,png,swf,"
            ' The extension, lowercased and followed by a comma, is searched for in the
            ' comma-terminated list. Files whose extension is not in the list are left exactly as
            ' AddFile recorded them.
            If Convert.ToBoolean(InStr(1, strImageTypes, extension.ToLower & ",")) Then
                Try
                    Dim objFileInfo As DotNetNuke.Services.FileSystem.FileInfo = objFileController.GetFileById(fileID, PortalId)
                    objStream = FileSystemUtils.GetFileStream(objFileInfo)

                    ' The image is decoded from the stored content only to read its width and
                    ' height.
                    objImage = System.Drawing.Image.FromStream(objStream)
                    intHeight = objImage.Height
                    intWidth = objImage.Width
                    objImage.Dispose()
                    objStream.Close()
                Catch
                    ' Content that cannot be decoded as an image is recorded as
                    ' application/octet-stream.
                    contentType = "application/octet-stream"
                Finally
                    If objStream IsNot Nothing Then objStream.Close()
                    ' The record is updated even after a decode failure. Width and height then
                    ' stay 0, because Nothing converts to 0 for Integer.
                    objFileController.UpdateFile(fileID, fileName, extension, length, intWidth, intHeight, contentType, folderName, folderID)
                End Try

            End If

        Catch exc As Exception
            ' Any other error becomes the returned message, which AddFile appends to its own.
            message = exc.Message
        End Try

        Return message

    End Function
    Private Shared Function CheckValidFileName(ByVal strFileName As String) As String
        'validate filename
        Dim strMessage As String = String.Empty
        ' A name containing an apostrophe returns "InvalidFileName"; any other name returns an
        ' empty string.
        If strFileName.IndexOf("'") > -1 Then
            strMessage = "InvalidFileName"
        End If

        Return strMessage
    End Function

    Private Function GetDirectoryPath(ByVal path As String) As String
        ' Everything up to and including the last slash is kept: "a/b/c.txt" gives "a/b/". A path
        ' without a slash gives "".
        Return path.Substring(0, path.LastIndexOf("/"c) + 1)
    End Function

    Private Function IsChildOf(ByVal parentPath As String, ByVal childPath As String) As Boolean
        Return childPath.StartsWith(parentPath)
    End Function

    Private Function EndWithSlash(ByVal path As String) As String
        If Not path.EndsWith("/") Then
            Return path & "/"
        End If

        Return path
    End Function

    Private Function CombinePath(ByVal path1 As String, ByVal path2 As String) As String
        If path1.EndsWith("/") Then
            ' A first part ending in "/" is joined directly. A trailing backslash is dropped and
            ' replaced by "/": "Portals/0\" and "x" give "Portals/0/x".
            Return String.Format("{0}{1}", path1, path2)
        End If
        If path1.EndsWith("\") Then
            path1 = path1.Substring(0, path1.Length - 1)
        End If

        Return String.Format("{0}/{1}", path1, path2)
    End Function

    Private Function GetItemUrl(ByVal virtualItemPath As String) As String
        ' The url is the handler path, then "?path=", then the item path. ExtractPath strips
        ' exactly that prefix.
        Return String.Format("{0}?path={1}", Me.ItemHandlerPath, virtualItemPath)
    End Function

    Private Function ExtractPath(ByVal itemUrl As String) As String
        If itemUrl Is Nothing Then
            Return String.Empty
        End If

        If itemUrl.StartsWith(Me._itemHandlerPath) Then
            Return itemUrl.Substring(Me.GetItemUrl(String.Empty).Length)
        End If

        Return itemUrl
    End Function

    Private Function GetName(ByVal Path As String) As String
        Dim strName As String = String.Empty
        If Path Is Nothing Then
            Return String.Empty
        End If

        ' The home directory, with or without its trailing slash, is labeled "Home Directory".
        If Me.EndWithSlash(Path) = Me.EndWithSlash(Portalsettings.HomeDirectory) Then
            Return "Home Directory"
        End If

        If Path.Contains("/") Then
            ' The name is the text after the last slash. A path ending in a slash, or one with no
            ' slash, leaves it empty and also gets "Home Directory".
            strName = Path.Substring(Path.LastIndexOf("/") + 1)
        End If

        If strName = String.Empty Then
            Return "Home Directory"
        End If

        Return strName
    End Function

    Private Function IsExtensionAllowed(ByVal extension As String) As Boolean
        ' An upload is allowed when the patterns contain "*.*", or "*" plus the dotted, lowercased
        ' extension: ".PNG" needs the entry "*.png". Array.IndexOf compares case-sensitively.
        If ((Array.IndexOf(Me.SearchPatterns, "*.*") < 0) AndAlso (Array.IndexOf(Me.SearchPatterns, "*" & extension.ToLower()) < 0)) Then
            Return False
        End If

        Return True
    End Function

    Private Function RemoveLastSlash(ByVal path As String) As String
        If path.EndsWith("/") Then
            ' Only one trailing slash is removed.
            Return path.Substring(0, path.Length - 1)
        End If

        Return path
    End Function

    Private Function CleanPath(ByVal path As String) As String
        'Attention to casing on EndWithSlash(path)!
        If Me.EndWithSlash(path) = Me.EndWithSlash(Portalsettings.HomeDirectory) Then
            ' The home directory itself maps to an empty string, which is DNN's key for the root
            ' folder.
            Return Me.EndWithSlash(path).Replace(Me.EndWithSlash(Portalsettings.HomeDirectory), "")
        Else
            ' Otherwise every occurrence of the home directory is removed: with home
            ' "/Portals/0/", the path "/Portals/0/Images/" becomes "Images/".
            Return path.Replace(Portalsettings.HomeDirectory, "")
        End If
    End Function

    Private Function AbsolutePath(ByVal path As String) As String
        path = Me.CleanPath(path)

        Dim absPath As String = Me.Portalsettings.HomeDirectoryMapPath

        ' The parts are joined by plain concatenation, so the physical path keeps the relative
        ' part's "/" separators after the home map path.
        absPath = absPath & path

        Return absPath
    End Function

#Region "Logging"
    Private Sub Log(ByVal strText As String)
        Dim DEBUG = False

        'Does the worker log exists?
        Try
            ' Logging is switched on only while this marker file exists, and its existence is
            ' checked on every call. Any error in the check leaves logging off.
            Dim workerlogFile As String = System.Web.HttpRuntime.AppDomainAppPath & "Desktopmodules\Nuntio.Articles\FileBrowserDebug.txt"
            DEBUG = File.Exists(workerlogFile)
        Catch
        End Try

        If (DEBUG = True) Then
            Dim oWrite As StreamWriter = Nothing

            Dim LogPath As String = System.Web.HttpRuntime.AppDomainAppPath & "Desktopmodules\Nuntio.Articles\logs"
            If Not Directory.Exists(LogPath) Then
                Directory.CreateDirectory(LogPath)
            End If

            Dim LogFile As String

            ' One log file is written per date and hour. Slashes in the short date are replaced,
            ' so the date cannot add folder levels to the file name.
            LogFile = LogPath & "\Debug_Filebrowser_" & System.DateTime.Now.ToShortDateString.Replace("/", "-") & "_" & System.DateTime.Now.Hour.ToString & ".txt"

            If Not (System.IO.File.Exists(LogFile)) Then
                Dim oFile As System.IO.FileInfo = New System.IO.FileInfo(LogFile)
                oWrite = oFile.CreateText()
            Else
                Dim oFile As System.IO.FileInfo = New System.IO.FileInfo(LogFile)
                oWrite = oFile.AppendText()

            End If
            ' Write failures are ignored, so logging never interrupts the browser call that
            ' logged.
            Try
                oWrite.WriteLine(System.DateTime.Now.ToShortTimeString + ":" & vbTab & strText)
            Catch
            End Try
            If Not oWrite Is Nothing Then
                oWrite.Close()
                oWrite.Dispose()
            End If
        End If


    End Sub

    Private Sub FinalizeDebugging()
    End Sub

#End Region

#End Region

End Class
