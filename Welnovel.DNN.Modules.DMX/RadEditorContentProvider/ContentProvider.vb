Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports DotNetNuke.Entities.Portals

Namespace RadEditorContentProvider


    ''' <summary>
    ''' Serves DMX document entries to the Telerik file browser in place of disk folders. Each
    ''' incoming path is mapped to an entry by GetEntryFromPath, and folder listings come from
    ''' GetChildDirectories and GetChildFiles. Uploads, moves and deletes go to the entries
    ''' controller behind the entry's CanAdd and CanEdit checks. Listings are cached in DataCache
    ''' under keys that include the user id and the search patterns.
    ''' </summary>
    Public Class ContentProvider : Inherits Telerik.Web.UI.Widgets.FileSystemContentProvider

        Private _itemHandlerPath As String
        ''' <summary>
        ''' Taken from the current request in the constructor. PortalId, UserId, uploads and name
        ''' resolution all read it, so the provider must be created while a portal context exists.
        ''' </summary>
        Private Portalsettings As PortalSettings = Nothing
        ''' <summary>
        ''' -2 marks the id as not yet resolved. The UserId getter tests for values below -1, so a
        ''' resolved value of -1 is kept rather than looked up again.
        ''' </summary>
        Private _userId As Integer = -2


        Private ReadOnly Property ItemHandlerPath() As String
            Get
                Return _itemHandlerPath
            End Get
        End Property

        Private ReadOnly Property PortalId() As Integer
            Get
                Return Portalsettings.PortalId
            End Get
        End Property

        ''' <summary>
        ''' Resolved once per provider instance. A superuser is treated as the portal's
        ''' administrator, so a superuser's entry lookups, permission-filtered listings and cache
        ''' keys all use the administrator id.
        ''' </summary>
        Private ReadOnly Property UserId() As Integer
            Get
                If (_userId < -1) Then
                    If Portalsettings.UserInfo.IsSuperUser Then
                        _userId = Portalsettings.AdministratorId
                    Else
                        _userId = Portalsettings.UserId
                    End If
                End If
                Return _userId
            End Get
        End Property

        ''' <summary>
        ''' Holds the first view path. CleanPath strips this prefix from every incoming path before
        ''' the path is resolved to an entry.
        ''' </summary>
        Private _dmxPath As String
        Public Property DMXPath() As String
            Get
                Return _dmxPath
            End Get
            Set(ByVal Value As String)
                _dmxPath = Value
            End Set
        End Property

        ''' <summary>
        ''' viewPaths must hold at least one element, since its first element becomes DMXPath; an
        ''' empty array throws here.
        ''' </summary>
        Public Sub New(ByVal context As HttpContext, ByVal searchPatterns As String(), ByVal viewPaths As String(), ByVal uploadPaths As String(), ByVal deletePaths As String(), ByVal selectedUrl As String, ByVal selectedItemTag As String)
            MyBase.New(context, searchPatterns, viewPaths, uploadPaths, deletePaths, selectedUrl, selectedItemTag)
            Portalsettings = PortalController.GetCurrentPortalSettings
            DMXPath = viewPaths(0)
        End Sub

        ''' <summary>
        ''' Builds the folder-only tree for the browser's tree pane. The result is cached per user,
        ''' search patterns, portal and path. It is cached even when the path matches no entry, in
        ''' which case the node has no permissions and no children. Upload is granted only with
        ''' CanAdd; otherwise the permissions stay at zero, without Read.
        ''' </summary>
        Public Overrides Function ResolveRootDirectoryAsTree(ByVal path As String) As Telerik.Web.UI.Widgets.DirectoryItem
            ' Example: user 5, patterns {"*.jpg","*.png"}, portal 0 and path "/DMX/" give the key
            ' DMXRAD_CHILDDIRECTORIES_5_*.jpg,*.png_0_/DMX/. GetChildDirectories uses the same
            ' prefix but ends it with an entry id instead.
            Dim strCacheKey As String = "DMXRAD_CHILDDIRECTORIES_" & UserId.ToString & "_" & String.Join(",", Me.SearchPatterns) & "_"
            If DataCache.GetCache(strCacheKey & PortalId.ToString & "_" & path) IsNot Nothing Then
                Return DataCache.GetCache(strCacheKey & PortalId.ToString & "_" & path)
            End If
            Dim objEntry As Entries.EntryInfo = GetEntryFromPath(path)
            Dim permissions As Telerik.Web.UI.Widgets.PathPermissions = Nothing
            ' An empty array rather than Nothing, so an unknown path still yields a node with no
            ' children.
            Dim directories As Telerik.Web.UI.Widgets.DirectoryItem() = New Telerik.Web.UI.Widgets.DirectoryItem(-1) {}
            If Not objEntry Is Nothing Then
                If objEntry.CanAdd() Then
                    permissions = Telerik.Web.UI.Widgets.PathPermissions.Read Or Telerik.Web.UI.Widgets.PathPermissions.Upload
                End If
                ' GetChildDirectories recurses through every sub-collection, so this one call
                ' loads the whole subtree below the entry, or reads it from the cache.
                directories = GetChildDirectories(objEntry, EndWithSlash(path))
            End If
            ' The file list is left empty because this node only feeds the folder tree;
            ' ResolveDirectory lists the files.
            Dim objDirectory As Telerik.Web.UI.Widgets.DirectoryItem = New Telerik.Web.UI.Widgets.DirectoryItem( _
                GetName(path), GetDirectoryPath(path), path, _
                String.Empty, permissions, _
                New Telerik.Web.UI.Widgets.FileItem(-1) {}, directories)
            DataCache.SetCache(strCacheKey & PortalId.ToString & "_" & path, objDirectory)
            Return objDirectory
        End Function

        ''' <summary>
        ''' Lists one folder with its files and its sub-folders. Nothing is cached at this level,
        ''' but both child lookups reuse their own caches. Any entry that is found gets at least
        ''' Read, unlike the tree root, and Upload is added when CanAdd holds.
        ''' </summary>
        Public Overrides Function ResolveDirectory(ByVal path As String) As Telerik.Web.UI.Widgets.DirectoryItem

            Dim objEntry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo = GetEntryFromPath(path)
            Dim permissions As Telerik.Web.UI.Widgets.PathPermissions = Nothing
            Dim files As Telerik.Web.UI.Widgets.FileItem() = New Telerik.Web.UI.Widgets.FileItem(-1) {}
            Dim directories As Telerik.Web.UI.Widgets.DirectoryItem() = New Telerik.Web.UI.Widgets.DirectoryItem(-1) {}
            If Not objEntry Is Nothing Then
                permissions = Telerik.Web.UI.Widgets.PathPermissions.Read
                files = GetChildFiles(objEntry, path)
                directories = GetChildDirectories(objEntry, path)
                If objEntry.CanAdd() Then
                    permissions = Telerik.Web.UI.Widgets.PathPermissions.Read Or Telerik.Web.UI.Widgets.PathPermissions.Upload
                End If
            End If

            ' Image files get a Thumb attribute. GetChildFiles trims the leading dot from each
            ' extension, so the comparison is against bare names such as jpg, ignoring case.
            For Each objFile As Telerik.Web.UI.Widgets.FileItem In files
                ' Add thumbnails
                If _
                String.Compare(objFile.Extension, "jpg", True) = 0 _
                Or String.Compare(objFile.Extension, "gif", True) = 0 _
                Or String.Compare(objFile.Extension, "jpeg", True) = 0 _
                Or String.Compare(objFile.Extension, "bmp", True) = 0 _
                Or String.Compare(objFile.Extension, "png", True) = 0 _
                Then
                    ' The thumbnail points at the same download URL as the file item and is scaled
                    ' to 40 pixels wide.
                    objFile.Attributes.Add("Thumb", "<img src=""" & objFile.Url & """ width=""40"">")
                End If
            Next

            ' Example: for path "/DMX/Docs" the name is "Docs" and the location is "/DMX/".
            Return New Telerik.Web.UI.Widgets.DirectoryItem(GetName(path), EndWithSlash(GetDirectoryPath(path)), _
                String.Empty, _
                String.Empty, _
                permissions, _
                files, _
                directories)
        End Function

        Public Overrides ReadOnly Property CanCreateDirectory() As Boolean
            Get
                Return MyBase.CanCreateDirectory
            End Get
        End Property

        ''' <summary>
        ''' Folder deletion is always refused. The returned text acts as the error message, since
        ''' DeleteFile below returns an empty string on success.
        ''' </summary>
        Public Overrides Function DeleteDirectory(ByVal path As String) As String
            Return "You can't delete folders."
        End Function

        ''' <summary>
        ''' Returns an empty string on success, "Not Found" when the path maps to no entry, and "Not
        ''' Allowed" when the user lacks CanEdit.
        ''' </summary>
        Public Overrides Function DeleteFile(ByVal path As String) As String
            Dim objEntry As EntryInfo = GetEntryFromPath(path)
            If Not objEntry Is Nothing Then
                If objEntry.CanEdit Then
                    objEntry.Delete(True)
                Else
                    Return "Not Allowed"
                End If
            Else
                Return "Not Found"
            End If
            Return String.Empty
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return MyBase.Equals(obj)
        End Function

        Public Overrides Function GetFile(ByVal url As String) As Stream
            ' Doubled slashes are collapsed before the base provider resolves the URL, e.g.
            ' "/a//b.png" becomes "/a/b.png". GetFileName and GetPath do the same.
            Return MyBase.GetFile(url.Replace("//", "/"))
        End Function

        Public Overrides Function GetFileName(ByVal url As String) As String
            Return MyBase.GetFileName(url.Replace("//", "/"))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return MyBase.GetHashCode
        End Function

        Public Overrides Function GetPath(ByVal url As String) As String
            Return MyBase.GetPath(url.Replace("//", "/"))
        End Function

        Protected Overrides Function IsValid(ByVal directory As IO.DirectoryInfo) As Boolean
            Return MyBase.IsValid(directory)
        End Function

        Protected Overrides Function IsValid(ByVal file As IO.FileInfo) As Boolean
            Return MyBase.IsValid(file)
        End Function

        ''' <summary>
        ''' Both paths must resolve to existing entries. newPath is resolved as an entry in its own
        ''' right, and that entry's id is the move target. The entries controller's result string is
        ''' returned unchanged. MoveFile below makes the same call, so files and folders move the
        ''' same way.
        ''' </summary>
        Public Overrides Function MoveDirectory(ByVal path As String, ByVal newPath As String) As String
            Dim objEntryFrom As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo = GetEntryFromPath(path)
            If objEntryFrom Is Nothing Then
                Return "Did not find source folder"
            End If
            Dim objEntryTo As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo = GetEntryFromPath(newPath)
            If objEntryTo Is Nothing Then
                Return "Did not find target folder"
            End If
            Return Entries.EntriesController.MoveEntry(PortalId, objEntryFrom.EntryId, UserId, objEntryTo.EntryId)
        End Function

        Public Overrides Function MoveFile(ByVal path As String, ByVal newPath As String) As String
            Dim objEntryFrom As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo = GetEntryFromPath(path)
            If objEntryFrom Is Nothing Then
                Return "Did not find source file"
            End If
            Dim objEntryTo As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo = GetEntryFromPath(newPath)
            If objEntryTo Is Nothing Then
                Return "Did not find target folder"
            End If
            Return Entries.EntriesController.MoveEntry(PortalId, objEntryFrom.EntryId, UserId, objEntryTo.EntryId)
        End Function

        Public Overrides Function StoreBitmap(ByVal bitmap As Bitmap, ByVal url As String, ByVal format As ImageFormat) As String
            Return MyBase.StoreBitmap(bitmap, url, format)
        End Function

        ''' <summary>
        ''' Uploads go to DMX, not to disk: AddFile resolves path to the parent entry and stores the
        ''' stream as a new entry. AddFile uses the absolute disk path built here only for name
        ''' validation and to take the file name.
        ''' </summary>
        Public Overrides Function StoreFile(ByVal file As Telerik.Web.UI.UploadedFile, ByVal path As String, ByVal name As String, ByVal ParamArray arguments() As String) As String
            Return AddFile(Portalsettings.PortalId, file.InputStream, AbsolutePath(path & file.GetName), file.ContentType, file.ContentLength, path, True, True, False)
        End Function

        Public Overrides Function ToString() As String
            Return MyBase.ToString
        End Function

#Region " Private Methods "

        ''' <summary>
        ''' Returns one DirectoryItem per sub-collection, each carrying its files and, by recursion,
        ''' its own sub-folders. Results are cached per user, search patterns and parent entry id,
        ''' so each collection is queried at most once until that cache entry is removed. Titles and
        ''' paths are taken in the current thread culture.
        ''' </summary>
        Private Function GetChildDirectories(ByVal objParent As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo, ByVal path As String) As Telerik.Web.UI.Widgets.DirectoryItem()
            Dim strCacheKey As String = "DMXRAD_CHILDDIRECTORIES_" & UserId.ToString & "_" & String.Join(",", Me.SearchPatterns) & "_"
            If DataCache.GetCache(strCacheKey & objParent.EntryId.ToString) IsNot Nothing Then
                Return DataCache.GetCache(strCacheKey & objParent.EntryId.ToString)
            End If
            Dim lstDirectories As New List(Of Telerik.Web.UI.Widgets.DirectoryItem)

            Dim colHierarchy As List(Of Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo) = Entries.EntriesController.GetSubCollections(PortalId, objParent.EntryId, UserId, False, Threading.Thread.CurrentThread.CurrentCulture.Name)
            For Each objEntry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo In colHierarchy
                Dim objPath As String = objEntry.FullPath(False, Threading.Thread.CurrentThread.CurrentCulture.Name)
                lstDirectories.Add(New Telerik.Web.UI.Widgets.DirectoryItem(objEntry.Title, String.Empty, _
                       objPath, objPath, GetEntryPermissions(objEntry), _
                       GetChildFiles(objEntry, objPath), GetChildDirectories(objEntry, objPath)))
            Next
            ' An empty result is cached as an empty array, which is not Nothing. A leaf collection
            ' is therefore answered from the cache on the next call too.
            If lstDirectories.Count > 0 Then
                DataCache.SetCache(strCacheKey & objParent.EntryId.ToString, lstDirectories.ToArray)
                Return lstDirectories.ToArray
            Else
                DataCache.SetCache(strCacheKey & objParent.EntryId.ToString, New Telerik.Web.UI.Widgets.DirectoryItem(-1) {})
                Return New Telerik.Web.UI.Widgets.DirectoryItem(-1) {}
            End If
        End Function

        ''' <summary>
        ''' Lists the file entries of one collection, filtered by the search patterns. The cache key
        ''' adds path to the user and patterns because the items' paths are built from it. Each item
        ''' carries the parent folder's permissions from GetEntryPermissions.
        ''' </summary>
        Private Function GetChildFiles(ByVal objParent As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo, ByVal path As String) As Telerik.Web.UI.Widgets.FileItem()
            Dim strCacheKey As String = "DMXRAD_CHILDFILES_" & UserId.ToString & "_" & String.Join(",", Me.SearchPatterns) & "_" & path & "_"
            If DataCache.GetCache(strCacheKey & objParent.EntryId.ToString) IsNot Nothing Then
                Return DataCache.GetCache(strCacheKey & objParent.EntryId.ToString)
            End If
            Dim arrFiles As New ArrayList
            Dim colFiles As List(Of Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo) = Entries.EntriesController.GetCollectionContents(PortalId, objParent.EntryId, UserId, False, Threading.Thread.CurrentThread.CurrentCulture.Name, True, True, False, True)
            Dim objDirectoryPermissions As Telerik.Web.UI.Widgets.PathPermissions = GetEntryPermissions(objParent)
            For Each objEntry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo In colFiles
                ' Non-file entries in the collection contents are skipped.
                If objEntry.IsFile Then
                    Dim objFilePermissions As Telerik.Web.UI.Widgets.PathPermissions = Telerik.Web.UI.Widgets.PathPermissions.Read
                    If objEntry.CanEdit Then objFilePermissions = objFilePermissions Or Telerik.Web.UI.Widgets.PathPermissions.Delete
                    ' With one pattern, "*.*" admits every file. Any other pattern is reduced by
                    ' dropping dots and asterisks and then compared with the extension without its
                    ' dot. For example, "*.PDF" gives "pdf", which matches "report.pdf".
                    If Me.SearchPatterns.Length = 1 Then
                        If Me.SearchPatterns(0) = "*.*" OrElse Me.SearchPatterns(0).ToLower.Replace(".", "").Replace("*", "") = System.IO.Path.GetExtension(objEntry.OriginalFileName).ToLower.Replace(".", "") Then
                            arrFiles.Add(New Telerik.Web.UI.Widgets.FileItem(objEntry.Title & System.IO.Path.GetExtension(objEntry.OriginalFileName) _
                                                                            , System.IO.Path.GetExtension(objEntry.OriginalFileName).TrimStart("."c) _
                                                                            , Convert.ToDouble(objEntry.FileSize) _
                                                                            , CombinePath(path, objEntry.DavName(False)) _
                                                                            , GetDownloadUrl(objEntry.EntryId) _
                                                                            , CStr(objEntry.EntryId) _
                                                                            , objDirectoryPermissions))
                        End If
                    ElseIf Me.SearchPatterns.Length > 0 Then
                        ' With several patterns, each pattern that matches adds its own item for
                        ' the file.
                        For Each strPattern As String In Me.SearchPatterns
                            If strPattern = "*.*" Then
                                arrFiles.Add(New Telerik.Web.UI.Widgets.FileItem(objEntry.Title & System.IO.Path.GetExtension(objEntry.OriginalFileName) _
                                                                            , System.IO.Path.GetExtension(objEntry.OriginalFileName).TrimStart("."c) _
                                                                            , Convert.ToDouble(objEntry.FileSize) _
                                                                            , CombinePath(path, objEntry.DavName(False)) _
                                                                            , GetDownloadUrl(objEntry.EntryId) _
                                                                            , CStr(objEntry.EntryId) _
                                                                            , objDirectoryPermissions))
                            ElseIf strPattern.ToLower.Replace(".", "").Replace("*", "") = System.IO.Path.GetExtension(objEntry.OriginalFileName).ToLower.Replace(".", "") Then
                                arrFiles.Add(New Telerik.Web.UI.Widgets.FileItem(objEntry.Title & System.IO.Path.GetExtension(objEntry.OriginalFileName) _
                                                                            , System.IO.Path.GetExtension(objEntry.OriginalFileName).TrimStart("."c) _
                                                                            , Convert.ToDouble(objEntry.FileSize) _
                                                                            , CombinePath(path, objEntry.DavName(False)) _
                                                                            , GetDownloadUrl(objEntry.EntryId) _
                                                                            , CStr(objEntry.EntryId) _
                                                                            , objDirectoryPermissions))
                            End If
                        Next
                    Else
                        ' With no patterns at all, every file is listed.
                        arrFiles.Add(New Telerik.Web.UI.Widgets.FileItem(objEntry.Title & System.IO.Path.GetExtension(objEntry.OriginalFileName) _
                                                                            , System.IO.Path.GetExtension(objEntry.OriginalFileName).TrimStart("."c) _
                                                                            , Convert.ToDouble(objEntry.FileSize) _
                                                                            , CombinePath(path, objEntry.DavName(False)) _
                                                                            , GetDownloadUrl(objEntry.EntryId) _
                                                                            , CStr(objEntry.EntryId) _
                                                                            , objDirectoryPermissions))
                    End If
                End If
            Next
            ' Both branches cache a typed FileItem array. ArrayList.ToArray with a type is needed
            ' because a plain Object array cannot be cast to FileItem(). When the collection has
            ' contents but none of them match, the first branch still yields an empty array.
            If colFiles.Count > 0 Then
                DataCache.SetCache(strCacheKey & objParent.EntryId.ToString, arrFiles.ToArray(GetType(Telerik.Web.UI.Widgets.FileItem)))
                Return arrFiles.ToArray(GetType(Telerik.Web.UI.Widgets.FileItem))
            Else
                DataCache.SetCache(strCacheKey & objParent.EntryId.ToString, New Telerik.Web.UI.Widgets.FileItem(-1) {})
                Return New Telerik.Web.UI.Widgets.FileItem(-1) {}
            End If
        End Function

        ''' <summary>
        ''' The URL goes through the module's Download.aspx with the entry and portal ids. For
        ''' example, entry 42 in portal 0 gives Download.aspx?EntryId=42&amp;PortalId=0 under the
        ''' application-root path.
        ''' </summary>
        Private Function GetDownloadUrl(ByVal EntryId As Integer) As String
            Return ResolveUrl("~/Desktopmodules/WelnoVel/DMX/Download.aspx?EntryId=" & EntryId & "&PortalId=" & Portalsettings.PortalId.ToString)
        End Function

        ''' <summary>
        ''' Maps a browser path to an entry. DMXPath is stripped first; an empty or "/" remainder
        ''' means the portal's root entry, and anything else is looked up as a DAV path under
        ''' dmxdav.axd/. Example: with DMXPath "/DMX/", "/DMX/Docs/a.pdf" is looked up as
        ''' "dmxdav.axd/Docs/a.pdf". Callers treat Nothing as not found.
        ''' </summary>
        Private Function GetEntryFromPath(ByVal path As String) As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo
            Dim objEntry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo = Nothing
            Dim strCleanPath As String = CleanPath(path)
            If String.IsNullOrEmpty(strCleanPath) OrElse strCleanPath = "/" Then
                objEntry = Entries.EntriesController.GetRootEntry(PortalId)
            Else
                objEntry = Entries.EntriesController.GetEntryByDavPath(PortalId, UserId, "dmxdav.axd/" & strCleanPath)
            End If
            Return objEntry
        End Function
        ''' <summary>
        ''' Read is always granted; CanAdd adds Upload and CanEdit adds Delete. An entry with only
        ''' CanAdd therefore yields Read Or Upload.
        ''' </summary>
        Private Function GetEntryPermissions(ByVal objEntry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo) As Telerik.Web.UI.Widgets.PathPermissions
            Dim intReturn As Telerik.Web.UI.Widgets.PathPermissions = Telerik.Web.UI.Widgets.PathPermissions.Read
            If objEntry.CanAdd Then intReturn = intReturn Or Telerik.Web.UI.Widgets.PathPermissions.Upload
            If objEntry.CanEdit Then intReturn = intReturn Or Telerik.Web.UI.Widgets.PathPermissions.Delete
            Return intReturn
        End Function
        ''' <summary>
        ''' Checks run in order: the parent folder must exist, the user must have CanAdd, and the
        ''' name must pass CheckValidFileName. Only then is the stream uploaded. An empty string
        ''' means success and any other return is the message to show. An exception from the upload
        ''' is turned into its message rather than thrown.
        ''' </summary>
        Private Function AddFile( _
                ByVal PortalId As Integer, _
                ByVal inStream As Stream, _
                ByVal fileName As String, _
                ByVal contentType As String, _
                ByVal length As Long, _
                ByVal folderName As String, _
                ByVal closeInputStream As Boolean, _
                ByVal clearCache As Boolean, _
                ByVal synchronize As Boolean) As String

            Dim objParentEntry As EntryInfo = GetEntryFromPath(folderName)
            If objParentEntry Is Nothing Then
                Return "Not Found"
            End If
            If Not objParentEntry.CanAdd() Then
                Return "Not Allowed"
            End If

            Dim strOut As String = String.Empty
            ' ".resources" is removed anywhere in the name, e.g. "logo.resources.png" becomes
            ' "logo.png". The entry title is that name without its extension, "logo".
            Dim shortName As String = Path.GetFileName(fileName).Replace(".resources", "")

            ' The check runs on the full fileName, which includes the folder part of the absolute
            ' path. An apostrophe in a folder name therefore rejects the upload too.
            strOut &= CheckValidFileName(fileName)

            If strOut.Length > 0 Then
                Return strOut
            End If
            Try


                Entries.EntriesController.SimplifiedUpload(PortalId, objParentEntry.EntryId, inStream, shortName, Path.GetFileNameWithoutExtension(shortName), Portalsettings.UserInfo, False)

            Catch ex As Exception

                strOut = ex.Message

            End Try
            Return strOut
        End Function

        ''' <summary>
        ''' Checkes that the name of the file is valid: cannot contain specific characters '
        ''' </summary>
        Private Shared Function CheckValidFileName(ByVal strFileName As String) As String
            ' Returns the key InvalidFileName when the name contains an apostrophe, otherwise an
            ' empty string. AddFile treats any non-empty result as failure.
            Dim fileNameValidationError As String = String.Empty

            'filename cannot contain '
            If strFileName.IndexOf("'") > -1 Then
                fileNameValidationError = "InvalidFileName"
            End If
            Return fileNameValidationError
        End Function

        ''' <summary>
        ''' Keeps everything up to and including the last slash, so "/DMX/Docs/a" gives
        ''' "/DMX/Docs/". A path with no slash gives an empty string, since -1 + 1 is 0.
        ''' </summary>
        Private Function GetDirectoryPath(ByVal path As String) As String
            Return path.Substring(0, path.LastIndexOf("/"c) + 1)
        End Function
        Private Function IsChildOf(ByVal parentPath As String, ByVal childPath As String) As Boolean
            Return childPath.StartsWith(parentPath)
        End Function
        Private Function EndWithSlash(ByVal path As String) As String
            If Not path.EndsWith("/") Then Return path & "/"
            Return path
        End Function
        ''' <summary>
        ''' Joins the two parts with exactly one forward slash, whether path1 ends in "/" or in
        ''' nothing. A trailing backslash is dropped first, e.g. "a\" and "b" give "a/b".
        ''' </summary>
        Private Function CombinePath(ByVal path1 As String, ByVal path2 As String) As String
            If path1.EndsWith("/") Then Return String.Format("{0}{1}", path1, path2)
            If path1.EndsWith("\") Then path1 = path1.Substring(0, path1.Length - 1)
            Return String.Format("{0}/{1}", path1, path2)
        End Function
        Private Function GetItemUrl(ByVal virtualItemPath As String) As String
            Return String.Format("{0}?path={1}", ItemHandlerPath, virtualItemPath)
        End Function

        ''' <summary>
        ''' Strips the handler prefix built by GetItemUrl, e.g. "&lt;handler&gt;?path=/x" gives
        ''' "/x". A URL without that prefix is returned unchanged, and Nothing gives an empty
        ''' string.
        ''' </summary>
        Private Function ExtractPath(ByVal itemUrl As String) As String
            If itemUrl Is Nothing Then Return String.Empty
            If itemUrl.StartsWith(_itemHandlerPath) Then
                Return itemUrl.Substring(GetItemUrl(String.Empty).Length)
            End If
            Return itemUrl
        End Function

        ''' <summary>
        ''' The portal home folder is named "DMX", and so is any path whose last segment is empty (a
        ''' trailing slash or no slash at all). Otherwise the last segment is used, e.g. "/DMX/Docs"
        ''' gives "Docs".
        ''' </summary>
        Private Function GetName(ByVal Path As String) As String
            Dim strName As String = String.Empty
            If Path Is Nothing Then Return String.Empty
            If EndWithSlash(Path) = EndWithSlash(Portalsettings.HomeDirectory) Then Return "DMX"
            If Path.Contains("/") Then strName = Path.Substring(Path.LastIndexOf("/") + 1)
            If strName = String.Empty Then Return "DMX"
            Return strName
        End Function
        ''' <summary>
        ''' Expects the extension with its dot, e.g. ".PNG" is matched as "*.png". The patterns
        ''' themselves are compared as written, so a pattern in capitals would not match.
        ''' </summary>
        Private Function IsExtensionAllowed(ByVal extension As String) As Boolean
            Return Array.IndexOf(Me.SearchPatterns, "*.*") > -1 OrElse Array.IndexOf(Me.SearchPatterns, "*" & extension.ToLower) > -1
        End Function

        Private Function RemoveLastSlash(ByVal path As String) As String
            If path.EndsWith("/") Then
                Return path.Substring(0, path.Length - 1)
            End If
            Return path
        End Function

        ''' <summary>
        ''' Removes DMXPath from beginning of path
        ''' </summary>
        Private Function CleanPath(ByVal path As String) As String
            ' With no DMXPath the path is returned as given. Mid is 1-based, so starting at length
            ' + 1 keeps only what follows the prefix: with DMXPath "/DMX/", "/DMX/Docs" becomes
            ' "Docs". The prefix match is case-sensitive.
            If String.IsNullOrEmpty(DMXPath) Then Return path
            If path.StartsWith(DMXPath) Then path = Mid(path, DMXPath.Length + 1)
            Return path

        End Function
        ''' <summary>
        ''' The cleaned path is appended to the portal home folder's physical path without adding a
        ''' separator, so it relies on that folder path ending in one. AddFile uses the result only
        ''' for validation and for the file name.
        ''' </summary>
        Private Function AbsolutePath(ByVal path As String) As String
            path = CleanPath(path)
            Dim strAbsolutePath As String = Portalsettings.HomeDirectoryMapPath
            strAbsolutePath &= path
            Return strAbsolutePath
        End Function

#End Region

    End Class

End Namespace
