' Plain stand-in for the DotNetNuke portal (portal settings, users, cache, pages), written for this project
' from its callers; not DotNetNuke's code. It lets the project's code run outside the portal: the host (the
' example, the tests) puts the current user into the request as the portal's sign-in does.
Imports System.Globalization
Imports System.Web
Imports DotNetNuke.Entities.Users

Namespace Entities.Portals
    Public Class PortalController
        Public Shared Function GetCurrentPortalSettings() As PortalSettings
            If HttpContext.Current.Items("PortalSettings") Is Nothing Then HttpContext.Current.Items("PortalSettings") = New PortalSettings()
            Return CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)
        End Function
    End Class

    Public Class PortalSettings
        Public PortalId As Integer = 0
        Public AdministratorId As Integer = 1
        Public AdministratorRoleId As Integer = 0

        Public ReadOnly Property HomeDirectory As String
            Get
                Return "/Portals/" & PortalId & "/"
            End Get
        End Property

        Public ReadOnly Property HomeDirectoryMapPath As String
            Get
                Return IO.Path.Combine(HttpRuntime.AppDomainAppPath, "Portals", PortalId.ToString()) & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        ''' <summary>The user the host put into the request; with none, an anonymous user.</summary>
        Public ReadOnly Property UserInfo As UserInfo
            Get
                If HttpContext.Current.Items("UserInfo") Is Nothing Then Return New UserInfo()
                Return CType(HttpContext.Current.Items("UserInfo"), UserInfo)
            End Get
        End Property

        Public ReadOnly Property UserId As Integer
            Get
                Return UserInfo.UserID
            End Get
        End Property
    End Class
End Namespace

Namespace Entities.Users
    Public Class UserInfo
        Public UserID As Integer = -1
        Public IsSuperUser As Boolean
        Public Roles As String() = New String() {}
    End Class
End Namespace

Namespace Common
    Public Module Globals
        Public Function ResolveUrl(ByVal url As String) As String
            If Not url.StartsWith("~/") Then Return url
            Return HttpRuntime.AppDomainAppVirtualPath.TrimEnd("/"c) & url.Substring(1)
        End Function
    End Module
End Namespace

Namespace Common.Utilities
    Public Class DataCache
        Public Shared Function GetCache(ByVal key As String) As Object
            Return HttpRuntime.Cache(key)
        End Function

        Public Shared Sub SetCache(ByVal key As String, ByVal value As Object)
            HttpRuntime.Cache(key) = value
        End Sub

        Public Shared Sub ClearCache()
            For Each key As String In HttpRuntime.Cache.Cast(Of DictionaryEntry)().Select(Function(entry) CStr(entry.Key)).ToList()
                HttpRuntime.Cache.Remove(key)
            Next
        End Sub
    End Class
End Namespace

Namespace Framework
    Public Class PageBase : Inherits System.Web.UI.Page
        Public ReadOnly Property PageCulture As CultureInfo
            Get
                Return CultureInfo.CurrentCulture
            End Get
        End Property
    End Class

    Public Class AJAX
        ''' <summary>The stand-in explorer needs no script manager: this only records that one was asked for.</summary>
        Public Shared Sub RegisterScriptManager()
            HttpContext.Current.Items("ScriptManager") = True
        End Sub
    End Class
End Namespace
