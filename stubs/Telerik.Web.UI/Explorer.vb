' Stand-in for Telerik's RadFileExplorer and UploadedFile, written for this project from its callers; not
' Telerik's code. The explorer makes its content provider as configured and shows the provider's tree as a
' plain nested HTML list: no script, no styling, no callbacks.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class UploadedFile
    Private ReadOnly _fileName As String
    Public ReadOnly InputStream As Stream
    Public ReadOnly ContentType As String
    Public ReadOnly ContentLength As Integer

    ''' <summary>The host's part: a file as the browser sends it, from a stream and its file name.</summary>
    Public Sub New(ByVal inputStream As Stream, ByVal fileName As String)
        Me.InputStream = inputStream
        _fileName = fileName
        ContentType = MimeMapping.GetMimeMapping(fileName)
        ContentLength = CInt(inputStream.Length)
    End Sub

    Public Function GetName() As String
        Return Path.GetFileName(_fileName)
    End Function
End Class

Public Class FileExplorerConfiguration
    Public SearchPatterns As String()
    Public ViewPaths As String()
    Public UploadPaths As String()
    Public DeletePaths As String()
    Public MaxUploadFileSize As Integer
    Public ContentProviderTypeName As String
End Class

Public Class RadFileExplorer : Inherits WebControl
    Public ReadOnly Configuration As New FileExplorerConfiguration
    Public LocalizationPath As String
    Public Language As String

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    ''' <summary>
    ''' Telerik's explorer passes its configuration to its client script; this stub writes it as
    ''' data- attributes on the div instead.
    ''' </summary>
    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)
        With Configuration
            writer.AddAttribute("data-search", String.Join(",", .SearchPatterns))
            writer.AddAttribute("data-view", String.Join(",", .ViewPaths))
            writer.AddAttribute("data-upload", String.Join(",", .UploadPaths))
            writer.AddAttribute("data-delete", String.Join(",", .DeletePaths))
            writer.AddAttribute("data-max-upload", .MaxUploadFileSize.ToString())
            writer.AddAttribute("data-provider", .ContentProviderTypeName)
        End With
        writer.AddAttribute("data-localization", LocalizationPath)
        writer.AddAttribute("data-language", Language)
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        With Configuration
            Dim provider As Widgets.FileSystemContentProvider = CType(Activator.CreateInstance(Type.GetType(.ContentProviderTypeName, True), Context, .SearchPatterns, .ViewPaths, .UploadPaths, .DeletePaths, String.Empty, String.Empty), Widgets.FileSystemContentProvider)
            writer.Write("<ul>")
            ' Only the first view path is shown; Telerik's explorer shows a root folder for each
            ' view path.
            RenderDirectory(writer, provider.ResolveRootDirectoryAsTree(.ViewPaths(0)))
            writer.Write("</ul>")
        End With
    End Sub

    Private Shared Sub RenderDirectory(ByVal writer As HtmlTextWriter, ByVal directory As Widgets.DirectoryItem)
        writer.Write("<li>" & HttpUtility.HtmlEncode(directory.Name) & "<ul>")
        For Each file As Widgets.FileItem In directory.Files
            writer.Write("<li><a href=""" & HttpUtility.HtmlAttributeEncode(file.Url) & """>" & HttpUtility.HtmlEncode(file.Name) & "</a></li>")
        Next
        For Each child As Widgets.DirectoryItem In directory.Directories
            RenderDirectory(writer, child)
        Next
        writer.Write("</ul></li>")
    End Sub
End Class
