''' <summary>
''' Checks which folders Manager.Folders lists for a user's rights, how a FldFilter narrows that
''' list and how SortBy orders it. It also checks that Add depends on the create right and Update on
''' the edit right. Each test writes folder and document rows straight into a Site's tables and logs
''' in, through LoginWith, a user with only the rights the test needs. It then reads the list back
''' with FolderNames, so a change of rights or filter shows up in the next listing.
''' </summary>
Public Class FolderTests
    <Theory>
    <InlineData("VIEWALLFOLDER", "Far,Group,Own,Remote")>
    <InlineData("VIEWDATAGROUP", "Group,Own")>
    <InlineData("VIEWFOLDER", "Own")>
    <InlineData("VIEWALLREMOTE", "Far,Remote")>
    <InlineData("VIEWREMOTE", "Remote")>
    <InlineData("VIEWDOCS", "")>
    Public Sub FoldersListWhatTheUsersRightAllows(ByVal Right As String, ByVal Expected As String)
        Using site As New Site
            ' The site's datagroup is its id, SITE0001, as global.dat gives none.
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Own", "datagroup", "SITE0001", "usr_ste_id", "SITE0001", "rcv_ste_id", "SITE0001")
            ' Group shares the site's datagroup but was made and received at another site. Own is
            ' the only row whose usr_ste_id is this site.
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Group", "datagroup", "SITE0001", "usr_ste_id", "SITE0002", "rcv_ste_id", "SITE0002")
            ' Remote lies in another datagroup but was received by this site, SITE0001. Far,
            ' below, is not in this datagroup and was neither made nor received here.
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Remote", "datagroup", "OTHER", "usr_ste_id", "SITE0003", "rcv_ste_id", "SITE0001")
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Far", "datagroup", "OTHER", "usr_ste_id", "SITE0003", "rcv_ste_id", "SITE0003")
            site.LoginWith(Right)
            ' Expected lists are in description order. VIEWALLFOLDER sees all four folders, and
            ' VIEWDOCS alone sees none.
            Assert.Equal(Expected, String.Join(",", site.FolderNames()))
        End Using
    End Sub

    <Fact>
    Public Sub FilterNarrowsEveryFolderThatTheRightsAllow()
        Using site As New Site
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Own", "datagroup", "SITE0001")
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Far", "datagroup", "OTHER")
            site.LoginWith("VIEWDATAGROUP", "VIEWALLREMOTE")
            ' With both rights the user sees Own and Far. The filter matches regardless of case
            ' and keeps only Far.
            site.Manager.Folders.Filter = New FldFilter With {.Description = "far"}
            Assert.Equal({"Far"}, site.FolderNames())
        End Using
    End Sub

    <Fact>
    Public Sub FilterNarrowsTheListAndSortByOrdersIt()
        Using site As New Site
            Dim smith = Site.NewId()
            site.Insert("folder", "fld_id", smith, "descript", "Smith, John", "visible_id", "AB7", "status", "Open", "src_ste_nm", "Test Site", "createdate", New Date(2026, 1, 10))
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Brown, Amy", "visible_id", "CD1", "status", "Closed", "src_ste_nm", "Other Site", "createdate", New Date(2026, 3, 10))
            ' This folder is inactive, so the default listing leaves it out.
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Old", "visible_id", "AA0", "inactive", True, "createdate", New Date(2025, 1, 1))
            site.Insert("xdoc", "fld_id", smith, "doc_id", Site.NewId(), "descript", "Chest X-ray", "keywords", "lung scan")
            site.LoginWith("VIEWALLFOLDER")
            Dim folders = site.Manager.Folders
            Assert.Equal({"Brown, Amy", "Smith, John"}, site.FolderNames())
            Dim listed = Function(filter As FldFilter) As String
                             folders.Filter = filter
                             Return String.Join(",", site.FolderNames())
                         End Function
            ' Active=False together with InActive=True lists only inactive folders.
            Assert.Equal("Old", listed(New FldFilter With {.Active = False, .InActive = True}))
            ' AllFld lists every folder, active or not, and the description filter is then
            ' ignored.
            Assert.Equal("Brown, Amy,Old,Smith, John", listed(New FldFilter With {.AllFld = True, .Description = "nobody"}))
            Assert.Equal("Smith, John", listed(New FldFilter With {.Description = "mit"}))
            ' "b7" matches "AB7": the text filters match any part of the value and ignore case, as
            ' the status and keyword checks below show too.
            Assert.Equal("Smith, John", listed(New FldFilter With {.VisualID = "b7"}))
            Assert.Equal("Brown, Amy", listed(New FldFilter With {.Status = "closed"}))
            Assert.Equal("Brown, Amy", listed(New FldFilter With {.SourceSite = "Other Site"}))
            ' Dates are given as yyyy-MM-dd text. The folder with visible id CD1 was created on
            ' 2026-03-10, after this date, and AB7 on 2026-01-10, before it.
            Assert.Equal("Brown, Amy", listed(New FldFilter With {.AfterDate = "2026-02-01"}))
            Assert.Equal("Smith, John", listed(New FldFilter With {.BeforeDate = "2026-02-01"}))
            ' Document filters find a folder through its xdoc rows, and only the AB7 folder holds
            ' the matching document.
            Assert.Equal("Smith, John", listed(New FldFilter With {.DocDescription = "x-ray"}))
            Assert.Equal("Smith, John", listed(New FldFilter With {.DocKeyWords = "LUNG"}))
            Assert.Equal("", listed(New FldFilter With {.DocKeyWords = "heart"}))
            folders.SortBy = Folders.FolderSortBy.ID
            ' Visible ids AA0, AB7 and CD1 give this order. The creation dates 2025-01-01,
            ' 2026-01-10 and 2026-03-10 give the same order below.
            Assert.Equal("Old,Smith, John,Brown, Amy", listed(New FldFilter With {.AllFld = True}))
            folders.SortBy = Folders.FolderSortBy.Created
            Assert.Equal("Old,Smith, John,Brown, Amy", listed(New FldFilter With {.AllFld = True}))
        End Using
    End Sub

    <Fact>
    Public Sub AddedFolderGetsItsRowAndItsOwnFolderOnDisk()
        Using site As New Site
            site.LoginWith("CREATEFOLDER", "VIEWALLFOLDER")
            Dim added = site.Manager.Folders.Add(New Folder(site.Manager.Folders) With {.Descript = "Smith, John"})
            Assert.Equal("Smith, John", added.Descript)
            Assert.Equal({added.Fld_id}, site.Column("select * from folder where descript='Smith, John'", "fld_id"))
            ' The new folder gets a directory, named by its Location, under the site's documents
            ' folder.
            Assert.True(IO.Directory.Exists(IO.Path.Combine(site.Root, "documents", added.Location)))
            ' No global.dat is written, so the datagroup falls back to the site id.
            Assert.Equal({"SITE0001"}, site.Column("select * from folder", "datagroup"))
            Dim utility = site.Manager.SystemUtility
            ' One hundred calls must give one hundred distinct ids.
            Assert.Equal(100, Enumerable.Range(0, 100).Select(Function(i) utility.GetGlobalID()).Distinct().Count())

            site.LoginWith("VIEWALLFOLDER")
            ' Without CREATEFOLDER, Add returns Nothing and the table keeps its single row.
            Assert.Null(site.Manager.Folders.Add(New Folder(site.Manager.Folders) With {.Descript = "Refused"}))
            Assert.Single(site.Column("select * from folder", "fld_id"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenedFolderIsUpdatedOnlyWithTheEditRight()
        Using site As New Site
            Dim id = Site.NewId()
            site.Insert("folder", "fld_id", id, "descript", "Smith, John")
            site.LoginWith("VIEWALLFOLDER", "EDITFOLDER")
            Dim opened = site.Manager.Folders.Item(id)
            ' Item both returns the folder and makes it the list's current Folder.
            Assert.Same(site.Manager.Folders.Folder, opened)
            opened.Descript = "Smith, Johnny"
            opened.Inactive = True
            Assert.True(opened.Update())
            Assert.Equal({"Smith, Johnny"}, site.Column("select * from folder", "descript"))
            ' The inactive flag is read back as "True".
            Assert.Equal({"True"}, site.Column("select * from folder", "inactive"))

            site.LoginWith("VIEWALLFOLDER")
            ' The folder was made inactive above, so only AllFld lets this user list it and open
            ' it again.
            site.Manager.Folders.Filter = New FldFilter With {.AllFld = True}
            opened = site.Manager.Folders.Item(id)
            opened.Descript = "Refused"
            ' Without EDITFOLDER, Update returns False and the row keeps its earlier description.
            Assert.False(opened.Update())
            Assert.Equal({"Smith, Johnny"}, site.Column("select * from folder", "descript"))
        End Using
    End Sub
End Class
