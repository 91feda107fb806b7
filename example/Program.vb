' The example host: it does the portal's and the explorer's part for the three parts, and no more. It lays out
' the site folder as installing the modules would, serves one page request in-process through ASP.NET, or
' makes a content provider from its type name for a chosen user and makes one call of it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.FileSystem
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Widgets

Public Module Program
    Private Const Usage As String = "usage: Example <site> page <url>" & vbLf &
        "       Example <site> anonymous|registered|admin|host <provider type name> <call> [arguments]" & vbLf &
        "       (PATTERNS: search patterns, default *.*; PATHS: view, upload and delete paths, default /Portals/0/)"

    ''' <summary>
    ''' Dispatches on the second argument: page serves the URL given third; any other word picks the
    ''' user, and the third, fourth and later arguments name the provider type, the call and its
    ''' arguments. Exceptions from a call are not caught.
    ''' </summary>
    Public Function Main(ByVal args As String()) As Integer
        ' A page needs 3 arguments (site, page, URL); a call needs 4 (site, user, provider type,
        ' call).
        If args.Length < 3 OrElse (args(1) <> "page" AndAlso args.Length < 4) Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        Dim site As String = LayOut(args(0))
        If args(1) = "page" Then
            Console.WriteLine(ServePage(site, args(2)))
            Return 0
        End If
        ' Must precede MakeProvider, which hands HttpContext.Current to the provider, and every
        ' call, since the portal settings and the user are read from that context.
        BeginRequest(site, MakeUser(args(1)))
        ' The one PATHS list serves as the view, upload and delete paths; PATTERNS=*.jpg,*.png
        ' gives two patterns.
        Dim provider As FileSystemContentProvider = MakeProvider(args(2), Split(If(Environment.GetEnvironmentVariable("PATTERNS"), "*.*"), ","), Split(If(Environment.GetEnvironmentVariable("PATHS"), "/Portals/0/"), ","))
        Dim arguments As String() = args.Skip(4).ToArray()
        Select Case args(3)
            Case "StoreFile"
                ' StoreFile takes a folder URL, a local file and an optional storage location. The
                ' location is set on the folder's table entry, found by the URL without
                ' /Portals/0/, so /Portals/0/Images/ gives Images/.
                If arguments.Length > 2 Then FileSystemUtils.GetFolder(0, arguments(0).Replace("/Portals/0/", "")).StorageLocation = CInt(arguments(2))
                Print(provider.StoreFile(New UploadedFile(File.OpenRead(arguments(1)), arguments(1)), arguments(0), Path.GetFileName(arguments(1))), "")
            Case "StoreBitmap"
                ' ImageFormatConverter turns a format name such as Png into ImageFormat.Png.
                Print(provider.StoreBitmap(New Bitmap(arguments(0)), arguments(1), CType(New ImageFormatConverter().ConvertFromString(arguments(2)), ImageFormat)), "")
            Case "GetFile"
                ' Buffered so the length can be printed and, given a second argument, the bytes
                ' saved to that local file.
                Using content As Stream = provider.GetFile(arguments(0)), copy As New MemoryStream()
                    content.CopyTo(copy)
                    If arguments.Length > 1 Then File.WriteAllBytes(arguments(1), copy.ToArray())
                    Console.WriteLine(copy.Length & " bytes")
                End Using
            Case Else
                ' Other calls are late-bound by name with the remaining strings as their
                ' arguments, e.g. ResolveDirectory /Portals/0/.
                Print(CallByName(provider, args(3), CallType.Method, arguments), "")
        End Select
        Return 0
    End Function

    ''' <summary>Lays out the site as installing the modules would: bin/, the modules' pages, the portal's home.</summary>
    Public Function LayOut(ByVal site As String) As String
        site = Path.GetFullPath(site)
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        Directory.CreateDirectory(Path.Combine(site, "Portals", "0"))
        ' This program's own assemblies go to bin, so the site's application domain can load them,
        ' PageHost among them.
        For Each assembly As String In Directory.GetFiles(here, "*.dll").Concat(Directory.GetFiles(here, "*.exe"))
            File.Copy(assembly, Path.Combine(site, "bin", Path.GetFileName(assembly)), True)
        Next
        For Each page As String In Directory.GetFiles(here, "*.aspx", SearchOption.AllDirectories)
            ' Keeps each page's relative path: Pages/Browse.aspx under the program lands at
            ' Desktopmodules/WelnoVel/DMX/Pages/Browse.aspx in the site.
            Dim target As String = Path.Combine(site, "Desktopmodules", "WelnoVel", "DMX", page.Substring(here.Length).TrimStart(Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(page, target, True)
        Next
        Return site
    End Function

    ''' <summary>Serves one page request of the site in-process and returns what the page sent.</summary>
    Public Function ServePage(ByVal site As String, ByVal url As String) As String
        ' A separate application domain rooted at the site; PageHost is made in it and called
        ' across the domain boundary.
        Dim host As PageHost = CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", site), PageHost)
        ' Only the first ? splits: /a/b.aspx?x=1 gives page a/b.aspx and query x=1.
        Dim parts As String() = url.TrimStart("/"c).Split(New Char() {"?"c}, 2)
        Return host.Process(parts(0), If(parts.Length > 1, parts(1), String.Empty))
    End Function

    ''' <summary>A request context in this application domain for the site, signed in as the user.</summary>
    Public Sub BeginRequest(ByVal site As String, ByVal user As UserInfo)
        ' With no hosted ASP.NET domain, these give HttpRuntime.AppDomainAppPath and
        ' AppDomainAppVirtualPath their values, and the portal's home and the provider's MapPath
        ' are built from those values.
        AppDomain.CurrentDomain.SetData(".appPath", site.TrimEnd("/"c) & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New HttpRequest(String.Empty, "http://localhost/", String.Empty), New HttpResponse(TextWriter.Null))
        ' PortalSettings.UserInfo reads this item for every permission check.
        HttpContext.Current.Items("UserInfo") = user
    End Sub

    ''' <summary>
    ''' Anything else, anonymous included, gives a user with no roles. Against the folder
    ''' permissions (READ All Users, WRITE Administrators), only admin, by role, and host, as super
    ''' user, pass the WRITE check.
    ''' </summary>
    Public Function MakeUser(ByVal kind As String) As UserInfo
        Select Case kind
            Case "registered" : Return New UserInfo With {.UserID = 2, .Roles = {"Registered Users"}}
            Case "admin" : Return New UserInfo With {.UserID = 1, .Roles = {"Registered Users", "Administrators"}}
            Case "host" : Return New UserInfo With {.UserID = 3, .IsSuperUser = True}
            Case Else : Return New UserInfo()
        End Select
    End Function

    ''' <summary>Makes the content provider as the explorer does, from the type name it is configured with.</summary>
    Public Function MakeProvider(ByVal typeName As String, ByVal patterns As String(), ByVal paths As String()) As FileSystemContentProvider
        ' Type.GetType throws on a name it cannot resolve. The arguments go in the explorer's
        ' order: context, patterns, view, upload and delete paths, selected URL, tag.
        Return CType(Activator.CreateInstance(Type.GetType(typeName, True), HttpContext.Current, patterns, paths, paths, paths, String.Empty, String.Empty), FileSystemContentProvider)
    End Function

    ''' <summary>
    ''' Arrays print item by item. A folder prints its own line, then a line per file, then its
    ''' subfolders two spaces further in. Nothing or "" prints done.
    ''' </summary>
    Private Sub Print(ByVal result As Object, ByVal indent As String)
        If TypeOf result Is DirectoryItem() Then
            For Each item As DirectoryItem In CType(result, DirectoryItem())
                Print(item, indent)
            Next
        ElseIf TypeOf result Is DirectoryItem Then
            Dim folder As DirectoryItem = CType(result, DirectoryItem)
            Console.WriteLine(indent & "[" & folder.Name & "] " & folder.FullPath & " (" & folder.Permissions.ToString() & ")")
            For Each item As FileItem In folder.Files
                Console.WriteLine(indent & "  " & item.Name & "  " & item.Length & " bytes  " & item.Url & "  " & item.Location & " (" & item.Permissions.ToString() & ")" & String.Concat(item.Attributes.Select(Function(a) "  " & a.Key & "=" & a.Value)))
            Next
            Print(folder.Directories, indent & "  ")
        ElseIf result Is Nothing OrElse result.ToString() = String.Empty Then
            Console.WriteLine("done")
        Else
            Console.WriteLine(result)
        End If
    End Sub
End Module

''' <summary>Runs in the site's application domain and serves its page requests.</summary>
Public Class PageHost : Inherits MarshalByRefObject
    ''' <summary>
    ''' Runs in the site's domain; the response the page writes is collected in the StringWriter and
    ''' returned.
    ''' </summary>
    Public Function Process(ByVal page As String, ByVal query As String) As String
        Dim writer As New StringWriter()
        HttpRuntime.ProcessRequest(New PageRequest(page, query, writer))
        Return writer.ToString()
    End Function
End Class

''' <summary>A worker request for a page in a subfolder of the site (shared/PLATFORM.md).</summary>
Public Class PageRequest : Inherits SimpleWorkerRequest
    Private ReadOnly _page As String

    Public Sub New(ByVal page As String, ByVal query As String, ByVal output As TextWriter)
        MyBase.New(page, query, output)
        _page = page
    End Sub

    Public Overrides Function GetUriPath() As String
        Return "/" & _page
    End Function

    Public Overrides Function GetFilePath() As String
        Return "/" & _page
    End Function

    Public Overrides Function GetPathInfo() As String
        ' Empty, so the whole page path is the file path, with no trailing path info.
        Return String.Empty
    End Function

    Public Overrides Function GetFilePathTranslated() As String
        Return Path.Combine(HttpRuntime.AppDomainAppPath, _page)
    End Function
End Class
