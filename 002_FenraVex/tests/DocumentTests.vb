''' <summary>
''' Checks the Documents list of an opened folder, and the Document objects it returns, against rows
''' written straight into a Site's tables. OpenFolder seeds one folder with three documents and one
''' stray document, logs in a user with the given rights and opens the folder. The user matters
''' because what Documents lists and allows depends on the logged-in user's rights. The tests then
''' change the list's order, session filter and view mode, add documents, and open, save and
''' relocate one.
''' </summary>
Public Class DocumentTests
    ''' <summary>Opens, for a user with these rights, a folder holding three documents.</summary>
    Private Shared Function OpenFolder(ByVal Site As Site, ParamArray Rights As String()) As Folder
        Dim id = Site.NewId()
        Site.Insert("folder", "fld_id", id, "descript", "Smith, John", "location", "P1")
        Site.Insert("xdoc", "fld_id", id, "doc_id", Site.NewId(), "descript", "Beta", "session", "S1", "createdate", New Date(2026, 1, 2), "changedate", Date.Today)
        Site.Insert("xdoc", "fld_id", id, "doc_id", Site.NewId(), "descript", "Alpha", "session", "S2", "createdate", New Date(2026, 1, 3), "changedate", Date.Today)
        Site.Insert("xdoc", "fld_id", id, "doc_id", Site.NewId(), "descript", "Gamma", "session", "S1", "createdate", New Date(2026, 1, 1), "changedate", Date.Today)
        ' This document belongs to a different folder id and must never appear in the list.
        Site.Insert("xdoc", "fld_id", Site.NewId(), "doc_id", Site.NewId(), "descript", "Elsewhere", "changedate", Date.Today)
        Site.LoginWith(Rights)
        ' The list is refreshed after the login because it is built for the user who is logged in.
        Site.Manager.Folders.RefreshFolders()
        Return Site.Manager.Folders.Item(id)
    End Function

    Private Shared Function Names(ByVal Documents As Documents) As String
        Dim listed As New List(Of String)
        For Each document As Document In Documents
            listed.Add(document.Descript)
        Next
        Return String.Join(",", listed)
    End Function

    <Fact>
    Public Sub FolderListsItsDocumentsInOrderBySessionOrOnePerSession()
        Using site As New Site
            Dim documents = OpenFolder(site, "VIEWALLFOLDER", "VIEWDOCS").Documents
            ' In the default order, Gamma and Beta share S1 and were created on 1 and 2 January,
            ' and Alpha (S2) on 3 January. Session order and date order therefore agree.
            Assert.Equal("Gamma,Beta,Alpha", Names(documents))
            documents.OrderBy = Documents.DocumentSortBy.Description
            documents.RefreshDocuments()
            Assert.Equal("Alpha,Beta,Gamma", Names(documents))
            documents.SessionID = "S1"
            documents.RefreshDocuments()
            Assert.Equal("Beta,Gamma", Names(documents))
            documents.SessionID = ""
            documents.ViewMode = Documents.VMode.GROUPS
            documents.RefreshDocuments()
            ' With the session filter cleared, GROUPS mode yields one entry per session, so S1 and
            ' S2 give 2.
            Assert.Equal(2, documents.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsNeedTheViewRight()
        Using site As New Site
            ' With VIEWALLFOLDER the folder still opens, but without VIEWDOCS its documents list
            ' is empty.
            Assert.Equal(0, OpenFolder(site, "VIEWALLFOLDER").Documents.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddedDocumentGetsItsRowOnlyWithTheCreateRight()
        Using site As New Site
            Dim documents = OpenFolder(site, "VIEWALLFOLDER", "VIEWDOCS", "CREATEDOCS").Documents
            Dim added = documents.Add(New Document(documents) With {.Descript = "Delta", .Location = "d.sod"})
            ' Add returns the new document and makes it the list's current Document.
            Assert.Same(documents.Document, added)
            Assert.Equal({"Delta"}, site.Column("select * from xdoc where doc_id='" & added.Doc_id & "'", "descript"))
            Assert.Equal({site.Manager.Folders.Folder.Fld_id}, site.Column("select * from xdoc where descript='Delta'", "fld_id"))

            documents = OpenFolder(site, "VIEWALLFOLDER", "VIEWDOCS").Documents
            ' Without CREATEDOCS, Add returns Nothing and writes no row.
            Assert.Null(documents.Add(New Document(documents) With {.Descript = "Refused"}))
            Assert.Empty(site.Column("select * from xdoc where descript='Refused'", "doc_id"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenedDocumentIsAuditedSavedAndFoundOnDisk()
        Using site As New Site
            Dim listed = OpenFolder(site, "VIEWALLFOLDER", "VIEWDOCS").Documents
            Dim id = site.Column("select * from xdoc where descript='Gamma'", "doc_id")(0)
            Dim opened = CType(listed.LocateDoc_id(id), Document)
            Assert.Same(opened, listed(id))
            ' Opening through LocateDoc_id and again through the indexer writes one audit row
            ' each.
            Assert.Equal({"open document", "open document"}, site.Column("select * from audit where doc_id='" & id & "'", "action"))
            opened.Descript = "Gamma, lateral"
            opened.Location = "g.sod"
            opened.Update()
            Assert.Equal({"Gamma, lateral"}, site.Column("select * from xdoc where doc_id='" & id & "'", "descript"))
            ' AbsLocation joins DocumentPath (which ends in a backslash), the folder's location P1
            ' and the document's own location.
            Assert.Equal(site.Manager.SystemUtility.DocumentPath & "P1\g.sod", opened.AbsLocation)

            Dim temp = IO.Path.GetTempFileName()
            opened.TempFile = temp
            opened.TempFile = ""
            ' Replacing TempFile deletes the file it held before.
            Assert.False(IO.File.Exists(temp))
        End Using
    End Sub
End Class
