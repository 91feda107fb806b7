' Stand-in for Telerik's file explorer classes (Telerik.Web.UI.Widgets), written for this project from its
' callers; not Telerik's code. The base content provider does its work on the web site's disk.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web

Namespace Widgets

    <Flags()> Public Enum PathPermissions
        Read = 1
        Upload = 2
        Delete = 4
    End Enum

    Public Class FileBrowserItem
        Public Name As String
        Public Location As String
        Public Tag As String
        Public Permissions As PathPermissions
        Public ReadOnly Attributes As New Dictionary(Of String, String)
    End Class

    Public Class FileItem : Inherits FileBrowserItem
        Public Extension As String
        Public Length As Long
        Public Url As String

        Public Sub New(ByVal name As String, ByVal extension As String, ByVal length As Long, ByVal location As String, ByVal url As String, ByVal tag As String, ByVal permissions As PathPermissions)
            Me.Name = name : Me.Extension = extension : Me.Length = length : Me.Location = location
            Me.Url = url : Me.Tag = tag : Me.Permissions = permissions
        End Sub
    End Class

    Public Class DirectoryItem : Inherits FileBrowserItem
        Public FullPath As String
        Public Files As FileItem()
        Public Directories As DirectoryItem()

        Public Sub New(ByVal name As String, ByVal location As String, ByVal fullPath As String, ByVal tag As String, ByVal permissions As PathPermissions, ByVal files As FileItem(), ByVal directories As DirectoryItem())
            Me.Name = name : Me.Location = location : Me.FullPath = fullPath : Me.Tag = tag
            Me.Permissions = permissions : Me.Files = files : Me.Directories = directories
        End Sub
    End Class

    Public MustInherit Class FileSystemContentProvider
        Private ReadOnly _searchPatterns As String()

        ''' <summary>
        ''' Only the search patterns are kept; the context, the three path lists and the selected
        ''' URL and tag are ignored, whereas Telerik's provider keeps them and exposes them as
        ''' properties.
        ''' </summary>
        Public Sub New(ByVal context As HttpContext, ByVal searchPatterns As String(), ByVal viewPaths As String(), ByVal uploadPaths As String(), ByVal deletePaths As String(), ByVal selectedUrl As String, ByVal selectedItemTag As String)
            _searchPatterns = searchPatterns
        End Sub

        Public ReadOnly Property SearchPatterns As String()
            Get
                Return _searchPatterns
            End Get
        End Property

        Public MustOverride Function ResolveRootDirectoryAsTree(ByVal path As String) As DirectoryItem
        Public MustOverride Function ResolveDirectory(ByVal path As String) As DirectoryItem
        Public MustOverride Function DeleteFile(ByVal path As String) As String
        Public MustOverride Function DeleteDirectory(ByVal path As String) As String
        Public MustOverride Function StoreFile(ByVal file As UploadedFile, ByVal path As String, ByVal name As String, ByVal ParamArray arguments As String()) As String

        Public Overridable Function ResolveRootDirectoryAsList(ByVal path As String) As DirectoryItem()
            Return New DirectoryItem() {ResolveDirectory(path)}
        End Function

        Public Overridable ReadOnly Property CanCreateDirectory As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable Function CreateDirectory(ByVal path As String, ByVal name As String) As String
            Return Run(Sub() Directory.CreateDirectory(IO.Path.Combine(MapPath(path), name)))
        End Function

        Public Overridable Function GetFile(ByVal url As String) As Stream
            Return File.OpenRead(MapPath(url))
        End Function

        Public Overridable Function GetFileName(ByVal url As String) As String
            Return IO.Path.GetFileName(url)
        End Function

        Public Overridable Function GetPath(ByVal url As String) As String
            Return url.Substring(0, url.LastIndexOf("/"c) + 1)
        End Function

        Protected Overridable Function IsValid(ByVal directory As DirectoryInfo) As Boolean
            Return directory.Exists
        End Function

        Protected Overridable Function IsValid(ByVal file As FileInfo) As Boolean
            Return file.Exists
        End Function

        Public Overridable Function MoveDirectory(ByVal path As String, ByVal newPath As String) As String
            Return Run(Sub() Directory.Move(MapPath(path), MapPath(newPath)))
        End Function

        Public Overridable Function MoveFile(ByVal path As String, ByVal newPath As String) As String
            Return Run(Sub() File.Move(MapPath(path), MapPath(newPath)))
        End Function

        Public Overridable Function StoreBitmap(ByVal bitmap As Bitmap, ByVal url As String, ByVal format As ImageFormat) As String
            Return Run(Sub() bitmap.Save(MapPath(url), format))
        End Function

        ''' <summary>The file or folder on disk at a virtual path of the web site.</summary>
        Private Shared Function MapPath(ByVal url As String) As String
            Return IO.Path.Combine(HttpRuntime.AppDomainAppPath, url.TrimStart("/"c))
        End Function

        ''' <summary>Does a change on disk: "" when done, else the error's text.</summary>
        Private Shared Function Run(ByVal change As Action) As String
            Try
                change()
                Return String.Empty
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function
    End Class

End Namespace
