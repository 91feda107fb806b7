Imports System.IO
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

''' <summary>
''' The download page that the content provider's file urls name: sends a file entry's content with its file
''' name and content type.
''' </summary>
Public Class Download : Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim objEntry As EntryInfo = EntriesController.GetEntry(CInt(Request.QueryString("PortalId")), CInt(Request.QueryString("EntryId")))
        If objEntry Is Nothing OrElse Not objEntry.IsFile Then Throw New HttpException(404, "Not Found")
        Response.ContentType = MimeMapping.GetMimeMapping(objEntry.OriginalFileName)
        Response.AddHeader("Content-Disposition", "attachment; filename=""" & objEntry.DavName(False) & """")
        Response.BinaryWrite(File.ReadAllBytes(objEntry.ContentPath))
    End Sub

End Class
