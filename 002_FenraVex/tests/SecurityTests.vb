<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks how a Manager starts on a site folder and how its SecurityManager logs users in and out.
''' Each test uses a fresh Site whose users and groups are written straight into the tables. The
''' assembly attribute above makes the tests run one at a time.
''' </summary>
Public Class SecurityTests
    <Fact>
    Public Sub StartOpensTheSiteFromItsSettingsAndCloseDropsTheDatabase()
        Using site As New Site
            ' global.dat in the documents folder supplies the datagroup id GROUP001, which is
            ' checked below.
            IO.File.WriteAllText(IO.Path.Combine(site.Root, "documents", "global.dat"), "[SiteInfo]" & vbLf & "DatagroupID=GROUP001")
            Assert.True(site.Manager.Start(site.Root))
            Dim settings = site.Manager.SystemUtility
            ' A backslash is appended to the configured path, so it ends as "/documents\".
            Assert.Equal(site.Root & "/documents\", settings.DocumentPath)
            Assert.Equal(site.Root & "/database\", settings.DBLocation)
            Assert.Equal({"SITE0001", "Test Site", "Italy", "GROUP001"}, {settings.SiteId, settings.SiteName, settings.Country, settings.DatagroupId})
            ' State 1 is ADO's adStateOpen.
            Assert.Equal(1, site.Manager.DB_Connection.State)
            site.Manager.Close()
            ' Close releases the connection and leaves DB_Connection as Nothing.
            Assert.Null(site.Manager.DB_Connection)
            ' For a folder that doesn't exist, Start returns False.
            Assert.False(site.Manager.Start(IO.Path.Combine(site.Root, "missing")))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceStringIsKeptUnderConfigPathAndNoLicenceMeansDemoMode()
        Using site As New Site
            ' With no licence stored, the manager runs in demo mode, allowing one user.
            Assert.Equal(1, site.Manager.Licence.MaxUsers)
            Assert.Equal("Demo Mode", site.Manager.Licence.Owner)
            site.Manager.SystemUtility.Licence = "kept licence"
            site.Manager.SystemUtility.Save()
            Assert.True(IO.File.Exists(IO.Path.Combine(site.Root, "NetManager.xml")))
            ' A new SystemUtil, made without the site folder, reads back the licence that Save
            ' wrote to NetManager.xml.
            Assert.Equal("kept licence", New SystemUtil().Licence)
        End Using
    End Sub

    <Fact>
    Public Sub UserLogsInWithTheRightsOfItsGroupsAndLogsOutWithAuditRows()
        Using site As New Site
            site.AddGroup("VIEWERS", "VIEWDOCS")
            site.AddGroup("MAKERS", "CREATEDOCS", "CREATEFOLDER")
            site.AddUser("anna", "secret", Date.Today.AddDays(30), "VIEWERS", "MAKERS")
            Dim security = site.Manager.SecurityManager
            ' The login is given in capitals but was stored in lower case, so login matching
            ' ignores case.
            Assert.Equal(SecurityManager.LoginStatus.Success, security.Login("ANNA", "secret"))
            Dim user = security.User
            Assert.Equal("anna user", user.Full_name)
            ' The user's rights are the union of its groups: VIEWDOCS comes from one group and
            ' CREATEFOLDER from the other, while EDITFOLDER is in neither.
            Assert.True(user.HasRight("VIEWDOCS") AndAlso user.HasRight("CREATEFOLDER"))
            Assert.False(user.HasRight("EDITFOLDER"))
            Assert.Equal(1, site.Manager.LoggedUsers.Count)
            user.LogOut()
            Assert.Equal(0, site.Manager.LoggedUsers.Count)
            ' The login and the logout each write one audit row.
            Assert.Equal({"login", "Logout"}, site.Column("select * from audit", "action"))

            Dim system As New SecurityManager(site.Manager)
            ' The built-in system login needs no xuser row and holds EDITFOLDER even though no
            ' group grants it.
            Assert.Equal(SecurityManager.LoginStatus.Success, system.Login("LocalSystem", "LocalSystem"))
            Assert.True(system.User.HasRight("EDITFOLDER"))
        End Using
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPasswordAnUnknownOrExpiredUserAndAManagerWithoutDatabase()
        Using site As New Site
            site.AddUser("anna", "secret", Date.Today.AddDays(30), "STAFF")
            site.AddUser("old", "secret", Date.Today.AddDays(-1), "STAFF")
            Dim security = site.Manager.SecurityManager
            Assert.Equal(SecurityManager.LoginStatus.WrongPassword, security.Login("anna", "secrets"))
            ' An unknown login gets the same WrongPassword status as a wrong password.
            Assert.Equal(SecurityManager.LoginStatus.WrongPassword, security.Login("nobody", "secret"))
            Assert.Equal(SecurityManager.LoginStatus.Expire, security.Login("old", "secret"))
            ' A Manager that was never started has no database, so Login reports NoDB.
            Assert.Equal(SecurityManager.LoginStatus.NoDB, New Manager().SecurityManager.Login("anna", "secret"))
            ' Failed logins leave no session behind.
            Assert.Equal(0, site.Manager.LoggedUsers.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DemoLicenceRefusesMoreSessionsThanItsUsers()
        Using site As New Site
            site.AddUser("anna", "secret", Date.Today.AddDays(30), "STAFF")
            Assert.Equal(SecurityManager.LoginStatus.Success, New SecurityManager(site.Manager).Login("anna", "secret"))
            Assert.Equal(SecurityManager.LoginStatus.Success, New SecurityManager(site.Manager).Login("anna", "secret"))
            ' Each SecurityManager is its own session. With the demo MaxUsers of 1, two sessions
            ' log in and the third is refused.
            Assert.Equal(SecurityManager.LoginStatus.TooManyUsers, New SecurityManager(site.Manager).Login("anna", "secret"))
        End Using
    End Sub

    <Fact>
    Public Sub AuthenticateChecksCredentialsWithoutLoggingIn()
        Using site As New Site
            site.AddUser("anna", "secret", Date.Today.AddDays(30), "STAFF")
            site.AddUser("old", "secret", Date.Today.AddDays(-1), "STAFF")
            Dim security = site.Manager.SecurityManager
            ' Authenticate returns the matching user, or Nothing for a wrong password or an
            ' expired user, and in either case adds no session.
            Assert.Equal("anna user", security.Authenticate("anna", "secret").Full_name)
            Assert.Null(security.Authenticate("anna", "wrong"))
            Assert.Null(security.Authenticate("old", "secret"))
            Assert.Equal(0, site.Manager.LoggedUsers.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CreatedWebUserLogsInWithTheWebUsersGroupMadeOnce()
        Using site As New Site
            Dim security = site.Manager.SecurityManager
            Assert.True(security.CreateWebUser("web@example.com", "webber", "pw", 5))
            Assert.True(security.CreateWebUser("other@example.com", "other", "pw2", 0))
            ' Both web users share one WEB USERS group, which the first call makes.
            Assert.Equal({"WEB USERS"}, site.Column("select * from groups", "grpname"))
            ' Web users log in with "WWW" as the third argument. Without it, the same credentials
            ' give WrongPassword.
            Assert.Equal(SecurityManager.LoginStatus.Success, security.Login("webber", "pw", "WWW"))
            Assert.True(security.User.HasRight("VIEWDOCS") AndAlso security.User.HasRight("CREATEDOCS"))
            Assert.False(security.User.HasRight("CREATEFOLDER"))
            ' The days argument sets the expiry, so 5 gives today plus five days.
            Assert.Equal(Date.Today.AddDays(5), security.User.Expire)
            Assert.Equal(SecurityManager.LoginStatus.WrongPassword, security.Login("webber", "pw"))
            ' A password that fills its column is kept whole, and an empty one doesn't match it.
            Assert.True(security.CreateWebUser("full@example.com", "full", "abcdefghij", 5))
            Assert.Equal(SecurityManager.LoginStatus.WrongPassword, security.Login("full", "", "WWW"))
            Assert.Equal(SecurityManager.LoginStatus.Success, security.Login("full", "abcdefghij", "WWW"))
        End Using
    End Sub

    <Fact>
    Public Sub XLinkLogsInAWebUserAndListsOnlyItsFolder()
        Using site As New Site
            Dim linked = Site.NewId()
            site.Insert("folder", "fld_id", linked, "descript", "Linked")
            site.Insert("folder", "fld_id", Site.NewId(), "descript", "Other")
            site.Manager.SecurityManager.CreateWebUser("web@example.com", "webber", "pw", 5)
            site.Manager.XLink = linked
            ' With XLink set to a folder id, the web user logs in without "WWW" and lists only
            ' that folder.
            Assert.Equal(SecurityManager.LoginStatus.Success, site.Manager.SecurityManager.Login("webber", "pw"))
            Assert.Equal({"Linked"}, site.FolderNames())
        End Using
    End Sub

    <Fact>
    Public Sub SOUsersListsUsersWithTheirLogins()
        Using site As New Site
            site.AddUser("anna", "secret", Date.Today.AddDays(30), "STAFF")
            site.AddUser("bob", "secret", Date.Today.AddDays(30), "STAFF")
            Dim logins As New List(Of String)
            For Each user As SOUser In New SOUsers(site.Manager)
                logins.Add(user.UserLogin)
            Next
            ' Logins come back readable, in the order the users were added.
            Assert.Equal({"anna", "bob"}, logins)
        End Using
    End Sub
End Class
