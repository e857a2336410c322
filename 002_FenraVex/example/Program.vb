' Opens a site as the product's programs do, logs in, and lists the folders the user may see, each
' with its documents. Given a description, it first adds a folder and a first document in it.
' Usage: Example.exe <site folder> <login> <password> [folder description]
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: Example.exe <site folder> <login> <password> [folder description]")
            Return 2
        End If
        Dim manager As New FenraVex.Manager
        If Not manager.Start(args(0)) Then
            Console.WriteLine("No site folder: " & args(0))
            Return 1
        End If
        ' A new site's database folder holds no tables yet: the library's schema makes them.
        Dim database = manager.SystemUtility.DBLocation
        If IO.Directory.Exists(database) AndAlso IO.Directory.GetFiles(database, "*.dbf").Length = 0 Then
            For Each statement In IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")).Split(";"c)
                If statement.Trim() <> "" Then manager.DB_Connection.Execute(statement)
            Next
        End If
        Dim status = manager.SecurityManager.Login(args(1), args(2))
        Console.WriteLine("Login: " & status.ToString())
        If status <> FenraVex.SecurityManager.LoginStatus.Success Then Return 1

        If args.Length > 3 Then
            Dim added = manager.Folders.Add(New FenraVex.Folder(manager.Folders) With {.Descript = args(3)})
            If added Is Nothing Then
                Console.WriteLine("The folder could not be added.")
            Else
                added.Documents.Add(New FenraVex.Document(added.Documents) With {.Descript = "First document"})
                manager.Folders.RefreshFolders()
            End If
        End If

        For Each listed As FenraVex.Folder In manager.Folders
            Dim opened = manager.Folders.Item(listed.Fld_id)
            Console.WriteLine("Folder " & opened.Descript & " (" & opened.Location & ", created " & opened.Createdate & ")")
            For Each document As FenraVex.Document In opened.Documents
                Console.WriteLine("  Document " & document.Descript & " (created " & document.Createdate & ")")
            Next
        Next
        manager.SecurityManager.User.LogOut()
        manager.Close()
        Return 0
    End Function
End Module
