Imports System.IO
Imports System.Xml.Serialization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

Namespace Entities.Entries

    ''' <summary>
    ''' The portal's entries, kept in one XML data file (DMX/Entries.xml under the portal's home directory) with
    ''' each file's content beside it (DMX/EntryId.dat). The root collection is made with the data file. Every
    ''' change clears the cache, where the content provider keeps its answers.
    ''' </summary>
    Public Class EntriesController
        ''' <summary>
        ''' One serializer is shared by every load and save; it writes the whole list under an
        ''' "Entries" root element, and each item is written as the element named by EntryInfo's
        ''' XmlType.
        ''' </summary>
        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(List(Of EntryInfo)), New XmlRootAttribute("Entries"))

        ''' <summary>The root collection, for the current user.</summary>
        Public Shared Function GetRootEntry(ByVal portalId As Integer) As EntryInfo
            ' Superusers are stamped with the portal's administrator id, so CanEdit then holds for
            ' every entry. Other users keep their own id.
            Dim ps As PortalSettings = PortalController.GetCurrentPortalSettings()
            ' The root is the one entry whose ParentId is -1. Load creates that entry the first
            ' time the data file is missing.
            Return ForUser(Load(portalId).Find(Function(e) e.ParentId = -1), If(ps.UserInfo.IsSuperUser, ps.AdministratorId, ps.UserId))
        End Function

        ''' <summary>The entry at a path of DavNames below the root, as "dmxdav.axd/A/B/file.txt".</summary>
        Public Shared Function GetEntryByDavPath(ByVal portalId As Integer, ByVal userId As Integer, ByVal davPath As String) As EntryInfo
            Dim entries As List(Of EntryInfo) = Load(portalId)
            Dim objEntry As EntryInfo = entries.Find(Function(e) e.ParentId = -1)
            ' Parts are split on "/", empty parts are dropped, and the first part is skipped. For
            ' "dmxdav.axd/A/B/file.txt" the walk visits A, then B, then file.txt. A path holding
            ' only the first part resolves to the root.
            For Each strName As String In davPath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
                ' Each name is matched only among the children of the entry found for the previous
                ' name. When siblings share a DavName, Find returns the one that comes first in
                ' the data file.
                objEntry = entries.Find(Function(e) e.ParentId = objEntry.EntryId AndAlso e.DavName(False) = strName)
                If objEntry Is Nothing Then Return Nothing
            Next
            Return ForUser(objEntry, userId)
        End Function

        Public Shared Function GetSubCollections(ByVal portalId As Integer, ByVal entryId As Integer, ByVal userId As Integer, ByVal flag As Boolean, ByVal locale As String) As List(Of EntryInfo)
            ' Collection contents are filtered down to entries that are not files, with fixed
            ' values for the parameters that this call does not forward.
            Return GetCollectionContents(portalId, entryId, userId, flag, locale, False, False, False, False).FindAll(Function(e) Not e.IsFile)
        End Function

        Public Shared Function GetCollectionContents(ByVal portalId As Integer, ByVal entryId As Integer, ByVal userId As Integer, ByVal flag As Boolean, ByVal locale As String, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal flag4 As Boolean, ByVal flag5 As Boolean) As List(Of EntryInfo)
            ' Only the parent id and userId affect the result; the flags and locale are ignored.
            ' Children keep the order they have in the data file, and each child is stamped for
            ' the user.
            Return Load(portalId).FindAll(Function(e) e.ParentId = entryId).ConvertAll(Function(e) ForUser(e, userId))
        End Function

        ''' <summary>Puts the entry into the target collection: "" when moved, else why not.</summary>
        Public Shared Function MoveEntry(ByVal portalId As Integer, ByVal entryId As Integer, ByVal userId As Integer, ByVal targetEntryId As Integer) As String
            ' One list is loaded, and both entries are found in it, so the ParentId change below
            ' lands in the same list that Save writes.
            Dim entries As List(Of EntryInfo) = Load(portalId)
            Dim objEntry As EntryInfo = ForUser(entries.Find(Function(e) e.EntryId = entryId), userId)
            Dim objTarget As EntryInfo = ForUser(entries.Find(Function(e) e.EntryId = targetEntryId), userId)
            If Not objEntry.CanEdit OrElse Not objTarget.CanAdd() Then Return "Not Allowed"
            ' The walk climbs from the target through its parents until the root's missing parent
            ' ends it. If the moved entry is on that chain, the target is the entry itself or one
            ' of its descendants. For example, moving entry 2 into entry 3, whose parent is 2,
            ' visits 3 and then 2, and the move is refused.
            Do While objTarget IsNot Nothing
                If objTarget.EntryId = entryId Then Return "A collection cannot be moved into itself"
                objTarget = entries.Find(Function(e) e.EntryId = objTarget.ParentId)
            Loop
            objEntry.ParentId = targetEntryId
            ' Saving rewrites the data file and clears the cache.
            Save(portalId, entries)
            Return String.Empty
        End Function

        ''' <summary>Adds a file entry with the stream's content to the collection.</summary>
        Public Shared Sub SimplifiedUpload(ByVal portalId As Integer, ByVal collectionId As Integer, ByVal content As Stream, ByVal fileName As String, ByVal title As String, ByVal user As UserInfo, ByVal flag As Boolean)
            Dim entries As List(Of EntryInfo) = Load(portalId)
            ' The new id is one more than the largest existing id: with ids 1, 4 and 7 the new id
            ' is 8. EntryId and PortalId are set here, before ContentPath reads them to name the
            ' .dat file. The flag is ignored.
            Dim objEntry As New EntryInfo With {.EntryId = entries.Max(Function(e) e.EntryId) + 1, .ParentId = collectionId, .Title = title, .IsFile = True, .OriginalFileName = fileName, .OwnerId = user.UserID, .PortalId = portalId}
            Using objFile As FileStream = File.Create(objEntry.ContentPath)
                content.CopyTo(objFile)
                ' The size is read from the written stream after the copy, so it counts the bytes
                ' actually stored.
                objEntry.FileSize = objFile.Length
            End Using
            ' The entry is added and saved only after its content file has been written.
            entries.Add(objEntry)
            Save(portalId, entries)
        End Sub

        Friend Shared Function GetEntry(ByVal portalId As Integer, ByVal entryId As Integer) As EntryInfo
            ' The entry is not stamped for a user, so UserId stays -1 and CanEdit is false. The
            ' download page only reads the entry's file.
            Return Load(portalId).Find(Function(e) e.EntryId = entryId)
        End Function

        Friend Shared Function DataFolder(ByVal portalId As Integer) As String
            ' This is the DMX folder under the current portal's home directory map path, which
            ' holds Entries.xml and each file's .dat content.
            Return Path.Combine(PortalController.GetCurrentPortalSettings().HomeDirectoryMapPath, "DMX")
        End Function

        Friend Shared Function Load(ByVal portalId As Integer) As List(Of EntryInfo)
            Dim strFile As String = Path.Combine(DataFolder(portalId), "Entries.xml")
            If Not File.Exists(strFile) Then
                ' On first use the folder is created, and the data file is seeded with a root
                ' entry: id 1, title "DMX", owned by the administrator, with the default ParentId
                ' of -1.
                Directory.CreateDirectory(DataFolder(portalId))
                Save(portalId, New List(Of EntryInfo) From {New EntryInfo With {.EntryId = 1, .Title = "DMX", .OwnerId = PortalController.GetCurrentPortalSettings().AdministratorId}})
            End If
            Using objReader As FileStream = File.OpenRead(strFile)
                ' Every call deserializes a fresh list, so changes made to returned entries
                ' persist only through Save.
                Dim entries As List(Of EntryInfo) = CType(Serializer.Deserialize(objReader), List(Of EntryInfo))
                ' PortalId is not serialized, so it is restored here; ContentPath and FullPath
                ' depend on it.
                entries.ForEach(Sub(e) e.PortalId = portalId)
                Return entries
            End Using
        End Function

        Friend Shared Sub Save(ByVal portalId As Integer, ByVal entries As List(Of EntryInfo))
            ' File.Create truncates the file, so the whole list replaces the old contents.
            Using objWriter As FileStream = File.Create(Path.Combine(DataFolder(portalId), "Entries.xml"))
                Serializer.Serialize(objWriter, entries)
            End Using
            ' Clearing the cache makes the content provider rebuild its answers from the new data.
            DataCache.ClearCache()
        End Sub

        Private Shared Function ForUser(ByVal objEntry As EntryInfo, ByVal userId As Integer) As EntryInfo
            ' UserId is what CanEdit compares with the owner and the administrator. Nothing passes
            ' through unchanged.
            If objEntry IsNot Nothing Then objEntry.UserId = userId
            Return objEntry
        End Function
    End Class

End Namespace
