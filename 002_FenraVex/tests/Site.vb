''' <summary>
''' A site folder made for one test: settings.ini, the tables made from the library's schema, and a
''' Manager started on it. Users and groups go into the tables as the product writes them, their
''' secrets encrypted by Criptor. Manager.LoggedUsers is shared by every Manager, so it starts empty.
''' </summary>
Friend Class Site
    Implements IDisposable
    Private Shared mNextId As Integer
    Public ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Public ReadOnly Manager As Manager

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "database"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "documents"))
        IO.File.WriteAllText(IO.Path.Combine(Root, "settings.ini"), String.Join(vbLf, "[Locations]", "DocumentPath=" & Root & "/documents",
                             "DatabasePath=" & Root & "/database", "[SiteInfo]", "ID=SITE0001", "Name=Test Site", "Country=Italy"))
        Manager = New Manager(Root)
        Manager.Start(Root)
        For Each statement In IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")).Split(";"c)
            If statement.Trim() <> "" Then Manager.DB_Connection.Execute(statement)
        Next
        Manager.LoggedUsers.Clear()
    End Sub

    Public Shared Function Encrypt(ByVal KeyWord As String, ByVal Key As String, ByVal Text As String) As String
        Dim crip As New Criptor.Crip
        crip.Reset()
        crip.SetKeyPair(crip.String2Bytes(KeyWord), crip.String2Bytes(Key))
        Return crip.Bytes2String(crip.TransformBuffer(crip.String2Bytes(Text), Text.Length))
    End Function

    Public Shared Function NewId() As String
        mNextId += 1
        Return "SITE0001" & Date.Today.ToString("yyyyMMdd") & mNextId.ToString("00000000")
    End Function

    Public Sub Insert(ByVal Table As String, ParamArray ColumnsAndValues As Object())
        Dim command As New ADODB.Command With {.ActiveConnection = Manager.DB_Connection}
        Dim columns As New List(Of String)
        For i = 0 To ColumnsAndValues.Length - 1 Step 2
            columns.Add(CStr(ColumnsAndValues(i)))
            command.Parameters.Append(command.CreateParameter(columns.Last(), ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 0, ColumnsAndValues(i + 1)))
        Next
        command.CommandText = "insert into " & Table & "(" & String.Join(",", columns) & ") values(" & String.Join(",", columns.Select(Function(c) "?")) & ")"
        command.Execute()
    End Sub

    ''' <summary>Each row's value of Field, trimmed.</summary>
    Public Function Column(ByVal Sql As String, ByVal Field As String) As List(Of String)
        Dim values As New List(Of String)
        Dim rs = CType(Manager.DB_Connection, ADODB.Connection).Execute(Sql)
        Do While Not rs.EOF
            values.Add(CStr(rs.Fields(Field).Value).Trim())
            rs.MoveNext()
        Loop
        Return values
    End Function

    Public Sub AddGroup(ByVal Name As String, ParamArray Rights As String())
        Insert("groups", "grpname", Name, "rights", Encrypt("PLACEHOLDER2", Name.PadRight(30), String.Join(vbTab, Rights)))
    End Sub

    ''' <summary>Adds a user of site SITE0001 to XUSER and returns its USR_ID.</summary>
    Public Function AddUser(ByVal Login As String, ByVal Password As String, ByVal Expire As Date, ParamArray Groups As String()) As String
        Dim id = NewId()
        Dim key = id.Substring(12)
        Insert("xuser", "usr_id", id, "login", Encrypt("Good Morning", key, Login), "password", Encrypt("Open Sesames", key, Password),
               "full_name", Login & " user", "ste_id", "SITE0001", "ste_nm", "Test Site",
               "security", Encrypt("PLACEHOLDER1", key, Expire.ToString("yyyyMMdd") & vbLf & vbLf & "000" & vbLf & "0" & vbLf & String.Join(vbTab, Groups)))
        Return id
    End Function

    ''' <summary>The descriptions of the folders that Manager.Folders lists, in its order.</summary>
    Public Function FolderNames() As List(Of String)
        Dim names As New List(Of String)
        For Each listed As Folder In Manager.Folders
            names.Add(listed.Descript)
        Next
        Return names
    End Function

    ''' <summary>Logs in, through the manager's SecurityManager, a new user with just these rights.</summary>
    Public Sub LoginWith(ParamArray Rights As String())
        Dim name = "G" & NewId().Substring(16)
        AddGroup(name, Rights)
        AddUser(name, "pw", Date.Today.AddDays(1), name)
        Assert.Equal(SecurityManager.LoginStatus.Success, Manager.SecurityManager.Login(name, "pw"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.Close()
        Manager.LoggedUsers.Clear()
        IO.Directory.Delete(Root, True)
    End Sub
End Class
