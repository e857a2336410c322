' Manager ties the pieces of one working session to a single root folder. Calling Start checks
' that the folder exists and assigns Location, which reads settings.ini and fills SystemUtility
' with the document path, database path and site identity. Start then opens a DBF database
' connection through OpenDB, which reads the database path that Location just set. Licence,
' SystemUtility, SecurityManager and Folders are created lazily on first access. Close discards
' these objects so that later access builds fresh ones.
Imports System.IO

Public Class Manager
    Private mvarXLink As String = ""
    Private mvarLocation As String = ""
    Private mvarSystemUtil As SystemUtil
    Private mvarDB_Connection As ADODB.Connection
    Private mvarSecurity As SecurityManager
    Private mvarFolders As Folders
    Private mvarLicence As Licence
    Public Session_ID As String = ""
    Public ResolutionConst As Double = 1.3
    Public cnSo As New ADODB.Connection

    Sub New()
        My.User.InitializeWithWindowsUser()
        Debug.Write("Started Manager" + vbNewLine)
        Debug.Write("Manager was started under User:" + My.User.CurrentPrincipal.Identity.Name + vbNewLine)
    End Sub
    ''' <summary>
    ''' The configuration path is stored in a module-level variable, so every Manager instance in
    ''' the process shares it.
    ''' </summary>
    Sub New(ByVal Path As String)
        My.User.InitializeWithWindowsUser()
        ConfigPath = Path
        Debug.Write("Started Manager" + vbNewLine)
        Debug.Write("Manager was started under User:" + My.User.CurrentPrincipal.Identity.Name + vbNewLine)
    End Sub

    Public ReadOnly Property Licence() As Licence
        Get
            If mvarLicence Is Nothing Then
                ' The licence is built from the SystemUtility value, so that value must be set
                ' before Licence is first read.
                mvarLicence = New Licence(Me, SystemUtility.Licence)
            End If
            Return mvarLicence
        End Get
    End Property
    Public ReadOnly Property LoggedUsers() As LoggedUsers
        Get
            ' The backing field lives in mdlMain, so all Manager instances share one LoggedUsers
            ' list.
            If mvarLoggedUsers Is Nothing Then
                mvarLoggedUsers = New LoggedUsers
            End If
            Return mvarLoggedUsers
        End Get
    End Property

    Public ReadOnly Property Config_Path() As String
        Get
            Return ConfigPath
        End Get
    End Property

    Public Property XLink() As String
        Get
            Return mvarXLink
        End Get
        Set(ByVal Value As String)
            ' The property can be written only while its value is still empty. Assigning "" leaves
            ' it open, and once a non-empty value is stored, later assignments are ignored.
            If mvarXLink = "" Then
                mvarXLink = Value
            End If
        End Set
    End Property

    Public Property Location() As String
        Get
            Return mvarLocation
        End Get
        Set(ByVal Value As String)
            ' Both paths are cleared first. An empty location, or a missing settings file,
            ' therefore leaves them empty instead of keeping values from an earlier location.
            SystemUtility.DBLocation = ""
            SystemUtility.DocumentPath = ""
            mvarLocation = Value
            mvarLocation = mvarLocation.Trim()
            With Me
                If mvarLocation.Length = 0 Then Exit Property
                ' Adds a trailing backslash so relative names can be joined directly. For example,
                ' " C:\Data " becomes "C:\Data\".
                If mvarLocation.Substring(mvarLocation.Length - 1) <> "\" Then mvarLocation &= "\"
                Dim path As String
                ' The settings file in the location folder takes precedence. If there is none, the
                ' file under the folder named by the "public" environment variable is used.
                If File.Exists(mvarLocation + "\settings.ini") Then
                    path = mvarLocation + "\settings.ini"
                Else
                    path = Environment.GetEnvironmentVariable("public") + "\second opinion\settings.ini"
                End If
                If File.Exists(path) Then
                    SystemUtility.DocumentPath = GetIniSetting("Locations", "DocumentPath", path, mvarLocation + "documets")
                    SystemUtility.DocumentPath = SystemUtility.DocumentPath.Trim
                    ' Each path read from the file is trimmed and given a trailing backslash, so
                    ' the name "global.dat" below can be appended directly.
                    If SystemUtility.DocumentPath.Substring(SystemUtility.DocumentPath.Length - 1) <> "\" Then SystemUtility.DocumentPath &= "\"
                    SystemUtility.DBLocation = GetIniSetting("Locations", "DatabasePath", path, mvarLocation + "Database")
                    SystemUtility.DBLocation = SystemUtility.DBLocation.Trim
                    If SystemUtility.DBLocation.Substring(SystemUtility.DBLocation.Length - 1) <> "\" Then SystemUtility.DBLocation &= "\"
                    Dim sFile As String = SystemUtility.DocumentPath & "global.dat"
                    SystemUtility.SiteId = GetIniSetting("SiteInfo", "ID", path, "SOS00001")
                    ' The data-group ID is read from global.dat in the document folder rather than
                    ' from settings.ini. It falls back to the site ID read just above, so that
                    ' line must run first.
                    SystemUtility.DatagroupId = GetIniSetting("SiteInfo", "DatagroupID", sFile, SystemUtility.SiteId)
                    SystemUtility.SiteName = GetIniSetting("SiteInfo", "Name", path, "[P] Demo")
                    SystemUtility.Country = GetIniSetting("SiteInfo", "Country", path, "United States")
                End If
            End With
        End Set
    End Property
    Public ReadOnly Property SystemUtility() As SystemUtil
        Get
            If mvarSystemUtil Is Nothing Then
                mvarSystemUtil = New SystemUtil
            End If
            Return mvarSystemUtil
        End Get
    End Property


    Public Sub Close()
        If Not mvarDB_Connection Is Nothing Then
            ' A State of 1 means the ADO connection is open, so only an open connection is closed.
            If mvarDB_Connection.State = 1 Then
                mvarDB_Connection.Close()
            End If
            mvarDB_Connection = Nothing
        End If
        ' This test calls the lazy getter, which builds a SystemUtil if none exists, and the
        ' object is then discarded anyway.
        If Not SystemUtility Is Nothing Then
            mvarSystemUtil = Nothing
        End If
        If Not mvarSecurity Is Nothing Then
            If Not (mvarSecurity.User Is Nothing) Then
                mvarSecurity.User = Nothing
            End If
            mvarSecurity = Nothing
        End If
        If Not mvarFolders Is Nothing Then
            mvarFolders.Close()
            mvarFolders = Nothing
        End If
        ' Forcing a collection lets the released ADO and COM-backed objects be finalized promptly.
        GC.Collect()
    End Sub
    ''' <summary>
    ''' The property is untyped, so any object can be assigned here and callers get an Object back.
    ''' </summary>
    Public Property DB_Connection()
        Get
            Return mvarDB_Connection
        End Get
        Set(ByVal Value)
            mvarDB_Connection = Value
        End Set
    End Property
    Private Sub OpenDB()
        Try
            If mvarDB_Connection Is Nothing Then
                mvarDB_Connection = New ADODB.Connection
            End If
            If mvarDB_Connection.State = 1 Then
                mvarDB_Connection.Close()
            End If
            ' The connection is opened only when the database folder exists. Otherwise it is left
            ' closed and no error is raised.
            If Directory.Exists(SystemUtility.DBLocation) Then
                mvarDB_Connection.Open("Driver={Microsoft Visual FoxPro Driver};" & _
                                               "UID=;PWD=;" & _
                                               "SourceDB=" & SystemUtility.DBLocation & ";" & _
                                               "SourceType=DBF;" & _
                                               "Exclusive=No;" & _
                                               "BackgroundFetch=Yes;" & _
                                               "Collate=Machine;" & _
                                               "Null=Yes;" & _
                                               "Deleted=Yes;")
                ' A client-side cursor is set once the connection is open, so recordsets opened
                ' through it are client-side.
                mvarDB_Connection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End If
        Catch ex As Exception
            ' Open errors are only written to the debug output, so the caller cannot tell whether
            ' the connection succeeded.
            Debug.Write(ex.ToString)
        End Try
    End Sub

    Public Property SecurityManager() As SecurityManager
        Get
            If mvarSecurity Is Nothing Then
                mvarSecurity = New SecurityManager(Me)
            End If
            Return mvarSecurity
        End Get
        Set(ByVal Value As SecurityManager)
            mvarSecurity = Value
        End Set
    End Property
    Public Property Folders() As Folders
        Get
            If mvarFolders Is Nothing Then
                mvarFolders = New Folders(Me)
            End If
            Return mvarFolders
        End Get
        Set(ByVal Value As Folders)
            mvarFolders = Value
        End Set
    End Property

    Public Function Start(ByVal Solocation As String) As Boolean
        Try
            If Directory.Exists(Solocation) Then
                ' Location must be assigned before OpenDB, because OpenDB uses the DBLocation that
                ' the Location setter derives.
                Location = Solocation
                OpenDB()
            Else
                Return False
            End If
            ' True means only that the folder existed and no exception escaped. OpenDB swallows
            ' its own failures, so the database may still be closed.
            Return True
        Catch ex As Exception
            Debug.Write(ex.ToString)
            Return False
        End Try
    End Function

End Class
