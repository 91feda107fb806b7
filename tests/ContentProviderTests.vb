Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports Telerik.Web.UI.Widgets
Imports Xunit

''' <summary>The jobs of the DMX content provider, its dialog and its download page, and the calls that both
''' providers hand to the base, with "//" collapsed.</summary>
Public Class ContentProviderTests : Inherits SiteTest

    ''' <summary>The repository: Reports, owned by the administrator (1), holds 2026, owned by a registered user (2).</summary>
    Public Sub New()
        ' Entry 1 is the root collection (ParentId -1) and entries 2 and 3 hang below it, so
        ' uploads get ids from 4 upward. With r.txt, p.png and q.pdf uploaded in that order, p.png
        ' is EntryId 5.
        Directory.CreateDirectory(Home & "DMX")
        File.WriteAllText(Home & "DMX/Entries.xml", "<Entries><Entry EntryId=""1"" ParentId=""-1"" Title=""DMX"" OwnerId=""1"" />" &
            "<Entry EntryId=""2"" ParentId=""1"" Title=""Reports"" OwnerId=""1"" /><Entry EntryId=""3"" ParentId=""2"" Title=""2026"" OwnerId=""2"" /></Entries>")
    End Sub

    <Fact>
    Public Sub DialogConfiguresTheExplorerAndShowsTheTree()
        Dim page As String = Example.Program.ServePage(Site, "/Desktopmodules/WelnoVel/DMX/RadEditorDMXBrowserDialog/DMXBrowser.aspx?Path=/Portals/0/")
        ' The view and upload roots both echo the Path query value, and the delete root stays
        ' empty.
        Assert.Contains("data-search=""*.*"" data-view=""/Portals/0/"" data-upload=""/Portals/0/"" data-delete="""" data-max-upload=""604800000"" data-provider=""" & Dmx & """", page)
        Assert.Contains("data-localization=""/Desktopmodules/WelnoVel/DMX/RadEditorDMXBrowserDialog/App_LocalResources/"" data-language=""" & Globalization.CultureInfo.CurrentCulture.Name & """", page)
        ' Each collection renders as a li holding its own ul, so 2026, which has no children, ends
        ' with an empty ul.
        Assert.Contains("<ul><li>DMX<ul><li>Reports<ul><li>2026<ul></ul></li></ul></li></ul></li></ul>", page)
    End Sub

    <Fact>
    Public Sub TreeShowsCollectionsNestedWithTheirFilesAndUploadWhereTheUserMayAdd()
        SignIn("registered")
        ' StoreFile reports success as an empty string; 2026 is owned by the registered user
        ' (OwnerId 2).
        Assert.Equal("", Upload(Provider(Dmx), "/Reports/2026/", "r.txt", {65}))
        Dim tree As DirectoryItem = Provider(Dmx).ResolveRootDirectoryAsTree("/Portals/0/")
        Dim reports As DirectoryItem = tree.Directories.Single()
        Dim year As DirectoryItem = reports.Directories.Single()
        ' The DMX root keeps its title, while a collection's FullPath joins the titles below it
        ' with "/". For example, 2026 under Reports gives "/Reports/2026".
        Assert.Equal({"DMX", "Reports", "/Reports", "2026", "/Reports/2026", "r.txt"}, {tree.Name, reports.Name, reports.FullPath, year.Name, year.FullPath, Names(year.Files)})
        ' Permissions follow ownership: the root gives nothing, admin-owned Reports only Read, and
        ' the user's own 2026 adds Upload and Delete.
        Assert.Equal({CType(0, PathPermissions), PathPermissions.Read, PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete}, {tree.Permissions, reports.Permissions, year.Permissions})
        ' The administrator next, with the registered user's answers still in the cache
        Example.Program.BeginRequest(Site, Example.Program.MakeUser("admin"))
        tree = Provider(Dmx).ResolveRootDirectoryAsTree("/Portals/0/")
        ' The administrator gets Upload on the root and full rights on Reports, unlike the user,
        ' so cached permission answers must not carry over from one user to another.
        Assert.Equal({PathPermissions.Read Or PathPermissions.Upload, PathPermissions.Read Or PathPermissions.Upload Or PathPermissions.Delete}, {tree.Permissions, tree.Directories.Single().Permissions})
    End Sub

    <Theory>
    <InlineData("*.*", "r.txt,p.png,q.pdf")>
    <InlineData("*.png,*.PDF", "p.png,q.pdf")>
    Public Sub ListingGivesFilesFilteredBySearchPatternsAndSubCollections(ByVal patterns As String, ByVal expected As String)
        For Each name As String In {"r.txt", "p.png", "q.pdf"}
            ' Every file gets PNG bytes whatever its extension, so only the name decides matching
            ' and thumbnails.
            Upload(Provider(Dmx), "/Reports/", name, Image(2, 2))
        Next
        Assert.Equal("p.png", Names(Provider(Dmx, "*.png").ResolveDirectory("/Reports").Files))
        ' "*.PDF" still matches q.pdf, so pattern matching ignores case.
        Dim listing As DirectoryItem = Provider(Dmx, patterns.Split(","c)).ResolveDirectory("/Reports")
        ' Sub-collections are listed whatever the patterns are.
        Assert.Equal({expected, "2026"}, {Names(listing.Files), Names(listing.Directories)})
        Dim picture As FileItem = listing.Files.Single(Function(f) f.Name = "p.png")
        ' The download Url carries the entry id: r.txt took 4, so p.png is 5. The Thumb is an img
        ' tag of width 40 pointing at that Url.
        Assert.Equal({"/Reports/p.png", "/Desktopmodules/WelnoVel/DMX/Download.aspx?EntryId=5&PortalId=0", "<img src=""" & picture.Url & """ width=""40"">"}, {picture.Location, picture.Url, picture.Attributes("Thumb")})
        Assert.Equal(Image(2, 2).Length, picture.Length)
        ' Only images get a Thumb attribute.
        Assert.False(listing.Files.Single(Function(f) f.Name = "q.pdf").Attributes.ContainsKey("Thumb"))
    End Sub

    <Fact>
    Public Sub StoreFileAddsToACollectionTheUserMayAddTo()
        SignIn("registered")
        Assert.Equal("", Upload(Provider(Dmx), "/Reports/2026/", "r.txt", {65}))
        Assert.Equal("r.txt", Names(Provider(Dmx).ResolveDirectory("/Reports/2026/").Files))
        ' A name with an apostrophe is refused as InvalidFileName, even in a collection the user
        ' may add to.
        Assert.Equal("InvalidFileName", Upload(Provider(Dmx), "/Reports/2026/", "it's.txt", {65}))
        ' Reports belongs to the administrator, so the registered user may not add to it.
        Assert.Equal("Not Allowed", Upload(Provider(Dmx), "/Reports/", "r.txt", {65}))
        ' A path naming no collection is reported as Not Found rather than as a permission
        ' failure.
        Assert.Equal("Not Found", Upload(Provider(Dmx), "/Reports/2025/", "r.txt", {65}))
        ' None of the refused uploads left an entry behind.
        Assert.Equal("r.txt", Names(Provider(Dmx).ResolveDirectory("/Reports/2026/").Files))
    End Sub

    <Fact>
    Public Sub DeleteFileWhereTheUserMayEdit()
        ' This upload runs as the administrator before the switch, so admin.txt is EntryId 4 and
        ' mine.txt becomes 5.
        Upload(Provider(Dmx), "/Reports/", "admin.txt", {65})
        SignIn("registered")
        Upload(Provider(Dmx), "/Reports/2026/", "mine.txt", {65})
        Dim mine As FileItem = Provider(Dmx).ResolveRootDirectoryAsTree("/Portals/0/").Directories.Single().Directories.Single().Files.Single()
        Assert.Equal("", Provider(Dmx).DeleteFile(mine.Location))
        ' Each file's content is stored as its EntryId plus ".dat", and deleting the entry removes
        ' that file.
        Assert.False(File.Exists(Home & "DMX/5.dat"))
        Assert.Equal("Not Allowed", Provider(Dmx).DeleteFile("/Reports/admin.txt"))
        ' After the first delete the entry is gone, so a second attempt is Not Found.
        Assert.Equal("Not Found", Provider(Dmx).DeleteFile("/Reports/2026/mine.txt"))
        ' Collections are never deleted through this provider, whatever the user's rights.
        Assert.Equal("You can't delete folders.", Provider(Dmx).DeleteDirectory("/Reports/2026"))
    End Sub

    <Fact>
    Public Sub MoveFileAndCollectionIntoAnotherCollection()
        Upload(Provider(Dmx), "/Reports/2026/", "r.txt", {65})
        ' MoveFile takes the target collection's path, not a full file path.
        Assert.Equal("", Provider(Dmx).MoveFile("/Reports/2026/r.txt", "/Reports"))
        ' "/Portals/0/" stands for the root, so 2026 becomes a top-level collection with path
        ' "/2026".
        Assert.Equal("", Provider(Dmx).MoveDirectory("/Reports/2026", "/Portals/0/"))
        Dim root As DirectoryItem = Provider(Dmx).ResolveDirectory("/Portals/0/")
        Assert.Equal({"Reports,2026", "r.txt"}, {Names(root.Directories), Names(Provider(Dmx).ResolveDirectory("/Reports").Files)})
        Assert.Equal("A collection cannot be moved into itself", Provider(Dmx).MoveDirectory("/Reports", "/Reports"))
        ' Each missing side gets its own message, checked source before target.
        Assert.Equal({"Did not find source file", "Did not find source folder", "Did not find target folder"},
                     {Provider(Dmx).MoveFile("/Reports/x.txt", "/2026"), Provider(Dmx).MoveDirectory("/Nothing", "/2026"), Provider(Dmx).MoveDirectory("/2026", "/Nothing")})
        SignIn("registered")
        ' The registered user may not take a file out of the administrator's Reports.
        Assert.Equal("Not Allowed", Provider(Dmx).MoveFile("/Reports/r.txt", "/2026"))
    End Sub

    <Fact>
    Public Sub DownloadPageServesAListedFilesBytes()
        Upload(Provider(Dmx), "/Reports/", "r.txt", Encoding.ASCII.GetBytes("report body"))
        Dim url As String = Provider(Dmx).ResolveDirectory("/Reports").Files.Single().Url
        ' The Url from the listing goes to the download page, which answers with the stored bytes
        ' unchanged.
        Assert.Equal("report body", Example.Program.ServePage(Site, url))
    End Sub

    <Theory>
    <InlineData(Dmx)>
    <InlineData(FileBrowser)>
    Public Sub CallsHandedToTheBaseWorkOnTheSitesDisk(ByVal typeName As String)
        MakeFile("Docs/a.txt", "hello")
        Dim target As FileSystemContentProvider = Provider(typeName)
        Assert.True(target.CanCreateDirectory)
        Assert.Equal("", target.CreateDirectory("/Portals/0/Docs/", "New"))
        Assert.True(Directory.Exists(Home & "Docs/New"))
        ' The doubled "//" after the root is collapsed, so the base finds Docs/a.txt.
        Using content As New StreamReader(target.GetFile("/Portals/0//Docs/a.txt"))
            Assert.Equal("hello", content.ReadToEnd())
        End Using
        ' GetPath returns the folder with a trailing slash and collapses the doubled slash too.
        Assert.Equal({"a.txt", "/Portals/0/Docs/"}, {target.GetFileName("/Portals/0//Docs/a.txt"), target.GetPath("/Portals/0//Docs/a.txt")})
        Assert.Equal("", target.StoreBitmap(New Bitmap(5, 2), "/Portals/0/Docs/b.png", ImageFormat.Png))
        ' The bitmap is written as a real PNG on disk, readable back at its 5-pixel width.
        Assert.Equal(5, New Bitmap(Home & "Docs/b.png").Width)
    End Sub
End Class
