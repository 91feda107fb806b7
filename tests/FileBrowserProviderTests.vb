Imports System.IO
Imports DotNetNuke.Services.FileSystem
Imports Telerik.Web.UI.Widgets
Imports Xunit

''' <summary>The jobs of FileBrowserProvider on the portal's own file system.</summary>
Public Class FileBrowserProviderTests : Inherits SiteTest
    ''' <summary>
    ''' This is the message every refused change returns on the portal file system.
    ''' </summary>
    Private Const NoPermission As String = "You do not have permission to change this folder!"
    ''' <summary>
    ''' These are the administrator's full rights on a folder.
    ''' </summary>
    Private Const Writers As PathPermissions = PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete

    <Fact>
    Public Sub TreeShowsHomeWithNestedFoldersAndFilesByPermission()
        MakeFile("top.jpg") : MakeFile("Docs/a.txt") : MakeFile("Docs/Sub/b.txt")
        Dim tree As DirectoryItem = Provider(FileBrowser).ResolveRootDirectoryAsTree("/Portals/0/")
        ' The portal root is shown as "Home Directory" rather than by its path.
        Assert.Equal("Home Directory", tree.Name)
        Assert.Equal(Writers, tree.Permissions)
        ' Unlike in the DMX tests, the Thumb points straight at the file's portal path, since no
        ' download page is involved.
        Assert.Equal("<img src=""/Portals/0/top.jpg"" width=""40"">", tree.Files.Single().Attributes("Thumb"))
        Dim docs As DirectoryItem = tree.Directories.Single()
        ' Folders keep their full portal path with a trailing slash, and files use their disk path
        ' as Url.
        Assert.Equal({"Docs", "/Portals/0/Docs/", "a.txt", "/Portals/0/Docs/a.txt", "Sub", "b.txt"}, {docs.Name, docs.FullPath, Names(docs.Files), docs.Files.Single().Url, docs.Directories.Single().Name, Names(docs.Directories.Single().Files)})
        SignIn("registered")
        tree = Provider(FileBrowser).ResolveRootDirectoryAsTree("/Portals/0/")
        ' A registered user only gets Read, on the root and on nested folders alike.
        Assert.Equal({PathPermissions.Read, PathPermissions.Read}, {tree.Permissions, tree.Directories.Single().Permissions})
    End Sub

    <Theory>
    <InlineData("*.*", "a.txt,b.PNG,c.pdf")>
    <InlineData("*.png,*.pdf", "b.PNG,c.pdf")>
    <InlineData("*.png", "b.PNG")>
    Public Sub ListingIsFilteredBySearchPatterns(ByVal patterns As String, ByVal expected As String)
        ' Sub holds d.txt, which must not show up among Docs' files.
        MakeFile("Docs/a.txt") : MakeFile("Docs/b.PNG") : MakeFile("Docs/c.pdf") : MakeFile("Docs/Sub/d.txt")
        Dim listing As DirectoryItem = Provider(FileBrowser, patterns.Split(","c)).ResolveDirectory("/Portals/0/Docs/")
        ' "*.png" matches b.PNG, so extension matching ignores case.
        Assert.Equal(expected, Names(listing.Files))
        ' Folders are listed whatever the patterns are.
        Assert.Equal("Sub", Names(listing.Directories))
        ' The list form gives exactly one entry for the path, filtered to the same number of files
        ' as ResolveDirectory.
        Assert.Equal(listing.Files.Length, Provider(FileBrowser, patterns.Split(","c)).ResolveRootDirectoryAsList("/Portals/0/Docs/").Single().Files.Length)
    End Sub

    <Fact>
    Public Sub CreateDirectoryNeedsWritePermission()
        Assert.Equal("", Provider(FileBrowser).CreateDirectory("/Portals/0/", "New"))
        Assert.True(Directory.Exists(Home & "New"))
        ' The new folder shows up in the next listing without any other step.
        Assert.Equal("New", Names(Provider(FileBrowser).ResolveDirectory("/Portals/0/").Directories))
        SignIn("registered")
        ' The refusal happens before anything is created on disk.
        Assert.Equal(NoPermission, Provider(FileBrowser).CreateDirectory("/Portals/0/", "Other"))
        Assert.False(Directory.Exists(Home & "Other"))
    End Sub

    <Fact>
    Public Sub DeleteDirectoryOnlyWhenEmptyAndPermitted()
        MakeFile("Full/a.txt") : Directory.CreateDirectory(Home & "Empty")
        ' Even the administrator is refused a folder that still holds files, and the message
        ' differs from the permission one.
        Assert.Equal("You can only delete folders when all files in the folder have been deleted!", Provider(FileBrowser).DeleteDirectory("/Portals/0/Full/"))
        SignIn("registered")
        ' The registered user is refused the empty folder too.
        Assert.Equal(NoPermission, Provider(FileBrowser).DeleteDirectory("/Portals/0/Empty/"))
        SignIn("host")
        Assert.Equal("", Provider(FileBrowser).DeleteDirectory("/Portals/0/Empty/"))
        Assert.False(Directory.Exists(Home & "Empty"))
        ' Only the refused non-empty folder is left.
        Assert.Equal("Full", Names(Provider(FileBrowser).ResolveDirectory("/Portals/0/").Directories))
    End Sub

    <Fact>
    Public Sub DeleteFileRemovesItFromDiskAndListing()
        MakeFile("Docs/a.txt") : MakeFile("Docs/b.txt")
        Assert.Equal("", Provider(FileBrowser).DeleteFile("/Portals/0/Docs/a.txt"))
        Assert.False(File.Exists(Home & "Docs/a.txt"))
        ' The deleted file also leaves the listing, so disk and record change together.
        Assert.Equal("b.txt", Names(Provider(FileBrowser).ResolveDirectory("/Portals/0/Docs/").Files))
    End Sub

    <Fact>
    Public Sub MoveDirectoryAndFile()
        MakeFile("Docs/Sub/a.txt") : Directory.CreateDirectory(Home & "Archive")
        ' MoveDirectory takes the full new folder path, including the folder's own name.
        Assert.Equal("", Provider(FileBrowser).MoveDirectory("/Portals/0/Docs/Sub/", "/Portals/0/Archive/Sub/"))
        Assert.True(File.Exists(Home & "Archive/Sub/a.txt"))
        ' MoveFile takes the full target file path, unlike the DMX provider, which takes a
        ' collection.
        Assert.Equal("", Provider(FileBrowser).MoveFile("/Portals/0/Archive/Sub/a.txt", "/Portals/0/Archive/a.txt"))
        Assert.Equal("a.txt", Names(Provider(FileBrowser).ResolveDirectory("/Portals/0/Archive/").Files))
        SignIn("registered")
        ' A registered user may not move a file out of an administrator's folder.
        Assert.Equal(NoPermission, Provider(FileBrowser).MoveFile("/Portals/0/Archive/a.txt", "/Portals/0/a.txt"))
    End Sub

    <Fact>
    Public Sub StoreFileByStorageLocation()
        For Each folder As String In {"Standard", "Secure", "Database"}
            Directory.CreateDirectory(Home & folder)
        Next
        FileSystemUtils.GetFolder(0, "Secure/").StorageLocation = 1
        ' Storage locations are set on the folder records, and the uploads below show how each one
        ' stores a file.
        FileSystemUtils.GetFolder(0, "Database/").StorageLocation = 2
        Dim target As FileSystemContentProvider = Provider(FileBrowser)
        Assert.Equal("", Upload(target, "/Portals/0/Standard/", "pic.png", Image(4, 3)))
        Assert.Equal("", Upload(target, "/Portals/0/Secure/", "a.txt", {65}))
        Assert.Equal("", Upload(target, "/Portals/0/Database/", "b.txt", {66}))
        Assert.Equal("InvalidFileName", Upload(target, "/Portals/0/Standard/", "it's.txt", {67}))
        ' With the provider limited to "*.png", a .aspx name is refused as InvalidFileExtension.
        Assert.Equal("InvalidFileExtension", Upload(Provider(FileBrowser, "*.png"), "/Portals/0/Standard/", "page.aspx", {60}))
        ' An upload whose stream fails is reported and leaves neither file nor record
        Dim broken As New MemoryStream({65}), lost As New Telerik.Web.UI.UploadedFile(broken, "lost.txt")
        ' A closed stream makes the provider's read fail partway through the upload.
        broken.Close()
        Assert.NotEqual("", target.StoreFile(lost, "/Portals/0/Standard/", "lost.txt"))
        ' The failed upload leaves no record, so only pic.png is listed.
        Assert.Equal("pic.png", Names(target.ResolveDirectory("/Portals/0/Standard/").Files))
        ' A file in the Secure folder lands on disk with ".resources" appended, while one in
        ' Standard keeps its name.
        Assert.Equal({"pic.png", "a.txt.resources"}, {Path.GetFileName(Directory.GetFiles(Home & "Standard").Single()), Path.GetFileName(Directory.GetFiles(Home & "Secure").Single())})
        ' The Database folder's file leaves no file on disk.
        Assert.Empty(Directory.GetFiles(Home & "Database"))
        Dim picture As DotNetNuke.Services.FileSystem.FileInfo = CType(FileSystemUtils.GetFilesByFolder(0, FileSystemUtils.GetFolder(0, "Standard/").FolderID)(0), DotNetNuke.Services.FileSystem.FileInfo)
        ' The width and height of a stored image are written to its file record.
        Assert.Equal({4, 3}, {picture.Width, picture.Height})
        Dim stored As DotNetNuke.Services.FileSystem.FileInfo = CType(FileSystemUtils.GetFilesByFolder(0, FileSystemUtils.GetFolder(0, "Database/").FolderID)(0), DotNetNuke.Services.FileSystem.FileInfo)
        ' The database-stored content is read back through the file system utilities, so its first
        ' byte is 66.
        Assert.Equal(66, FileSystemUtils.GetFileStream(stored).ReadByte())
        SignIn("registered")
        Assert.Equal(NoPermission, Upload(Provider(FileBrowser), "/Portals/0/Standard/", "b.txt", {66}))
    End Sub

    <Fact>
    Public Sub DebugLogIsWrittenOnlyWhenItsMarkerFileIsThere()
        Dim logs As String = Path.Combine(Site, "Desktopmodules", "Nuntio.Articles", "logs")
        Provider(FileBrowser).ResolveRootDirectoryAsTree("/Portals/0/")
        ' With no marker file, no log folder is created.
        Assert.False(Directory.Exists(logs))
        ' The marker FileBrowserDebug.txt sits in the folder above logs.
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.GetDirectoryName(logs)).FullName, "FileBrowserDebug.txt"), "")
        Provider(FileBrowser).ResolveRootDirectoryAsTree("/Portals/0/")
        ' Once the marker exists, each tree resolution writes its path into a log file.
        Assert.Contains("Resolving as Tree: /Portals/0/", File.ReadAllText(Directory.GetFiles(logs).Single()))
    End Sub
End Class
