Imports System.IO
Imports System.Xml.Serialization
Imports DotNetNuke.Entities.Portals

Namespace Entities.Entries

    ''' <summary>
    ''' An entry of the document repository: a collection, or a file whose content is kept beside the portal's
    ''' data file. An entry belongs to the user who made it. Boolean and locale parameters that the callers
    ''' pass without showing their meaning are kept and change nothing.
    ''' </summary>
    <XmlType("Entry")> Public Class EntryInfo
        <XmlAttribute()> Public EntryId As Integer
        <XmlAttribute()> Public ParentId As Integer = -1
        <XmlAttribute()> Public Title As String
        <XmlAttribute()> Public IsFile As Boolean
        <XmlAttribute()> Public OriginalFileName As String = String.Empty
        <XmlAttribute()> Public FileSize As Long
        <XmlAttribute()> Public OwnerId As Integer = -1
        ''' <summary>The portal, and the user the entry was looked up for.</summary>
        <XmlIgnore()> Public PortalId As Integer
        <XmlIgnore()> Public UserId As Integer = -1

        ''' <summary>Its owner and the portal's administrator may edit an entry.</summary>
        Public ReadOnly Property CanEdit As Boolean
            Get
                Return UserId <> -1 AndAlso (UserId = OwnerId OrElse UserId = PortalController.GetCurrentPortalSettings().AdministratorId)
            End Get
        End Property

        Public Function CanAdd() As Boolean
            Return Not IsFile AndAlso CanEdit
        End Function

        ''' <summary>The entry's name in paths: its title, with the extension for a file.</summary>
        Public Function DavName(ByVal flag As Boolean) As String
            If IsFile Then Return Title & Path.GetExtension(OriginalFileName)
            Return Title
        End Function

        ''' <summary>The DavNames from below the root down to this entry, as "/A/B"; "" for the root.</summary>
        Public Function FullPath(ByVal flag As Boolean, ByVal locale As String) As String
            Dim entries As List(Of EntryInfo) = EntriesController.Load(PortalId)
            Dim strPath As String = String.Empty
            Dim objEntry As EntryInfo = Me
            Do While objEntry.ParentId <> -1
                strPath = "/" & objEntry.DavName(False) & strPath
                objEntry = entries.Find(Function(e) e.EntryId = objEntry.ParentId)
            Loop
            Return strPath
        End Function

        ''' <summary>Removes the entry and its content.</summary>
        Public Sub Delete(ByVal flag As Boolean)
            Dim entries As List(Of EntryInfo) = EntriesController.Load(PortalId)
            entries.RemoveAll(Function(e) e.EntryId = EntryId)
            File.Delete(ContentPath)
            EntriesController.Save(PortalId, entries)
        End Sub

        Friend ReadOnly Property ContentPath As String
            Get
                Return Path.Combine(EntriesController.DataFolder(PortalId), EntryId & ".dat")
            End Get
        End Property
    End Class

End Namespace
