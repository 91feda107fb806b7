Imports System.Web.UI
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Framework.AJAX
Imports System.IO
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals


Namespace RadEditorDMXBrowserDialog
    Partial Public Class DMXBrowser : Inherits DotNetNuke.Framework.PageBase

        ''' <summary>
        ''' The Telerik controls on this page need a script manager, so it is registered during
        ''' Init, before Load configures the explorer.
        ''' </summary>
        Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
            RegisterScriptManager()
        End Sub

        ''' <summary>
        ''' The Path query value becomes the single view and upload root, and therefore DMXPath in
        ''' ContentProvider, which strips it from every path. No delete paths are configured.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            Dim strPath As String = Request.QueryString("Path")
            ctlFiles.Configuration.SearchPatterns = New String() {"*.*"}
            ctlFiles.Configuration.ViewPaths = New String() {strPath}
            ctlFiles.Configuration.DeletePaths = New String() {}
            ctlFiles.Configuration.MaxUploadFileSize = 604800000

            ctlFiles.Configuration.UploadPaths = New String() {strPath}
            ctlFiles.LocalizationPath = Me.TemplateSourceDirectory & "/App_LocalResources/"
            ctlFiles.Language = CType(Me.Page, DotNetNuke.Framework.PageBase).PageCulture.Name
            ' The explorer creates ContentProvider from this assembly-qualified name, so it must
            ' match that class's namespace and assembly.
            ctlFiles.Configuration.ContentProviderTypeName = "Welnovel.DNN.Modules.DMX.RadEditorContentProvider.ContentProvider, Welnovel.DNN.Modules.DMX.RadEditorContentProvider"
        End Sub
    End Class
End Namespace
