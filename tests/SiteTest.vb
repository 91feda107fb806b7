Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports DotNetNuke.Common.Utilities
Imports Example.Program
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Widgets
Imports Xunit

' The stand-ins keep application-wide state (cache, file table, the current request): one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Each test gets a new site laid out by the example host, signed in as the portal's administrator.</summary>
Public MustInherit Class SiteTest : Implements IDisposable
    ''' <summary>
    ''' These are assembly-qualified type names that MakeProvider loads, one for each provider under
    ''' test.
    ''' </summary>
    Protected Const FileBrowser As String = "alreDor.Providers.FileBrowserProvider, alreDor.Providers"
    Protected Const Dmx As String = "Welnovel.DNN.Modules.DMX.RadEditorContentProvider.ContentProvider, Welnovel.DNN.Modules.DMX.RadEditorContentProvider"
    ''' <summary>
    ''' Each test instance gets its own temporary folder, and LayOut returns that path once it is
    ''' laid out.
    ''' </summary>
    Protected ReadOnly Site As String = LayOut(Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid().ToString("N")))
    ''' <summary>
    ''' Home ends in "/" so tests can append relative paths such as "DMX/Entries.xml" directly.
    ''' </summary>
    Protected ReadOnly Home As String = Path.Combine(Site, "Portals", "0") & "/"

    Protected Sub New()
        SignIn("admin")
    End Sub

    Protected Sub SignIn(ByVal user As String)
        BeginRequest(Site, MakeUser(user))
        ' Clearing the cache makes permissions get worked out again for the user just signed in.
        DataCache.ClearCache()
    End Sub

    Protected Function Provider(ByVal typeName As String, ByVal ParamArray patterns As String()) As FileSystemContentProvider
        ' With no patterns given, "*.*" is used, and every provider is rooted at "/Portals/0/".
        Return MakeProvider(typeName, If(patterns.Length = 0, {"*.*"}, patterns), {"/Portals/0/"})
    End Function

    Protected Sub MakeFile(ByVal relativePath As String, Optional ByVal content As String = "content")
        ' Parent folders are created first, so nested paths such as "Docs/Sub/b.txt" work.
        Directory.CreateDirectory(Path.GetDirectoryName(Home & relativePath))
        File.WriteAllText(Home & relativePath, content)
    End Sub

    Protected Shared Function Upload(ByVal target As FileSystemContentProvider, ByVal path As String, ByVal name As String, ByVal content As Byte()) As String
        ' The same name serves as the uploaded file's name and as the stored file's name.
        Return target.StoreFile(New UploadedFile(New MemoryStream(content), name), path, name)
    End Function

    Protected Shared Function Image(ByVal width As Integer, ByVal height As Integer) As Byte()
        Using picture As New Bitmap(width, height), buffer As New MemoryStream()
            ' The bytes form a real PNG, so providers can read its size and treat it as an image.
            picture.Save(buffer, ImageFormat.Png)
            Return buffer.ToArray()
        End Using
    End Function

    Protected Shared Function Names(ByVal items As IEnumerable(Of FileBrowserItem)) As String
        ' Names are joined with commas so a whole listing can be compared to one string in listing
        ' order.
        Return String.Join(",", items.Select(Function(i) i.Name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The whole site folder is deleted recursively after each test.
        Directory.Delete(Site, True)
    End Sub
End Class
