Imports System.Xml
Imports Microsoft.Win32.Registry
''' <summary>
''' Holds site and station settings. Only the licence is persisted: Open reads it from
''' NetManager.xml under ConfigPath and Save writes it back. All other settings live in memory only.
''' </summary>
Public Class SystemUtil
    Private mvarSiteId As String = ""
    Private mvarDatagroupId As String = ""
    Private mvarSiteName As String = ""
    Private mvarCountry As String = ""
    Private mvarStationId As String = ""
    Private mvarDocumentPath As String = ""
    Private mvarDBLocation As String = ""
    Private mvarLicence As String

    Public Enum SOImgType
        SO
        JPEG
        JP2
        J2K
    End Enum
    ''' <summary>
    ''' Reads the whole file into a byte buffer and decodes it with the system default encoding. It
    ''' then copies the LICENCE element text. A missing file, an empty file or unparsable XML leaves
    ''' the licence unchanged, because every exception is swallowed.
    ''' </summary>
    Public Sub Open()
        'Load Settings
        Dim buf() As Byte
        Dim doc As XmlDocument = New XmlDocument
        Dim f As System.IO.Stream
        Dim ex As Exception
        Try
            If (System.IO.File.Exists(ConfigPath & "NetManager.xml")) Then
                f = System.IO.File.Open(ConfigPath & "NetManager.xml", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                ' ReDim takes the upper bound, so Length - 1 gives a buffer exactly as long as the
                ' file; a zero-length file gives an empty array.
                ReDim buf(CType(f.Length() - 1, Integer))
                f.Read(buf, 0, CType(f.Length, Integer))
                f.Close()
                doc.LoadXml(System.Text.Encoding.Default.GetString(buf))
                If Not doc.DocumentElement("LICENCE") Is Nothing Then mvarLicence = doc.DocumentElement("LICENCE").InnerText
            End If
        Catch ex
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the file in place and keeps any other elements. A new or unreadable file falls back
    ''' to an empty MANAGER root, then LICENCE is created if absent and set. Unlike Open, a failure
    ''' to open the file is not caught.
    ''' </summary>
    Public Sub Save()
        'Save Settings
        Dim buf() As Byte
        Dim doc As XmlDocument = New XmlDocument
        Dim f As System.IO.Stream
        Dim ex As Exception
        f = System.IO.File.Open(ConfigPath & "NetManager.xml", System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
        If Not f Is Nothing Then
            Try
                ReDim buf(CType(f.Length - 1, Integer))
                f.Read(buf, 0, CType(f.Length, Integer))
                doc.LoadXml(System.Text.Encoding.Default.GetString(buf))
            Catch ex
                doc.LoadXml("<MANAGER></MANAGER>")
            End Try
            If doc.DocumentElement("LICENCE") Is Nothing Then doc.DocumentElement.AppendChild(doc.CreateElement("LICENCE"))
            doc.DocumentElement("LICENCE").InnerText = mvarLicence
            f.Seek(0, System.IO.SeekOrigin.Begin)
            f.Write(System.Text.Encoding.Default.GetBytes(doc.OuterXml), 0, doc.OuterXml.Length)
            ' Truncate at the end of what was written. Without this, a shorter document would keep
            ' trailing bytes of the old one and no longer parse.
            f.SetLength(f.Position)
            f.Close()
        End If
    End Sub
    Public Property Licence() As String
        Get
            Return mvarLicence
        End Get
        Set(ByVal value As String)
            mvarLicence = value
        End Set
    End Property
    Public Property DBLocation() As String
        Get
            Return mvarDBLocation
        End Get
        Set(ByVal value As String)
            mvarDBLocation = value
        End Set
    End Property
    Public Property DocumentPath() As String
        Get
            Return mvarDocumentPath
        End Get
        Set(ByVal value As String)
            mvarDocumentPath = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the registry on every access rather than caching. It gives "WWW" when the subkey under
    ''' HKEY_LOCAL_MACHINE exists but has no StationId value, and an empty string when the subkey is
    ''' missing.
    ''' </summary>
    Public ReadOnly Property StationId() As String
        Get
            mvarStationId = ""
            'Verify if StationId is alrealy set
            Dim SO As Microsoft.Win32.RegistryKey
            SO = LocalMachine.OpenSubKey("Software\Second Opinion\Common")
            If Not SO Is Nothing Then
                mvarStationId = SO.GetValue("StationId", "WWW").ToString()
                SO.Close()
            End If
            Return mvarStationId
        End Get
    End Property
    Public Property Country() As String
        Get
            Return mvarCountry
        End Get
        Set(ByVal value As String)
            mvarCountry = value
        End Set
    End Property
    Public Property SiteName() As String
        Get
            Return mvarSiteName
        End Get
        Set(ByVal value As String)
            mvarSiteName = value
        End Set
    End Property
    Public Property DatagroupId() As String
        Get
            Return mvarDatagroupId
        End Get
        Set(ByVal value As String)
            mvarDatagroupId = value
        End Set
    End Property
    Public Property SiteId() As String
        Get
            Return mvarSiteId
        End Get
        Set(ByVal value As String)
            mvarSiteId = value
        End Set
    End Property
    Public Sub New()
        Open()
    End Sub
    Public Function GetGlobalID() As String
        GetGlobalID = CreateNewGlobalUniqueId(SiteId)
    End Function
    ''' <summary>
    ''' Builds SiteId right-aligned in eight characters, then yyyyMMdd, then milliseconds since
    ''' midnight as eight digits. At 10:15:30.250 the counter is 36000000 + 900000 + 30000 + 250 =
    ''' 36930250; 23:59:59.999 gives 86399999, which still fits.
    ''' </summary>
    Private Function CreateNewGlobalUniqueId(ByVal SiteId As String) As String
        Dim date_time As Date
        ' The last time given, kept between calls so that ids made within one millisecond differ.
        Static time_sec As System.Int64
        Dim cur_time As System.Int64
        date_time = System.DateTime.Now
        cur_time = date_time.Hour * 3600000 + date_time.Minute * 60000 + date_time.Second * 1000 + date_time.Millisecond
        ' When the clock has not moved past the last id, the stored value is bumped by one
        ' instead, so two calls in the same millisecond give 36930250 then 36930251.
        If (cur_time > time_sec) Then
            time_sec = cur_time
        Else
            time_sec = time_sec + 1
            cur_time = time_sec
        End If
        Return String.Format("{0,8}", SiteId) & String.Format("{0:0000}", date_time.Year) & String.Format("{0:00}", date_time.Month) & String.Format("{0:00}", date_time.Day) & String.Format("{0:00000000}", cur_time)
    End Function
    ''' <summary>
    ''' Takes the CompNum characters at index month (1 to 12) and day (1 to 31), so CompNum needs at
    ''' least 32 characters. Six tick digits follow, making eight characters in all.
    ''' </summary>
    Public Function CreateVisibleId() As String
        Dim id, tm As String
        tm = Date.Now.Ticks.ToString("000000")
        id = CompNum.Substring(Date.Now.Month, 1) _
            & CompNum.Substring(Date.Now.Day, 1) _
            & tm.Substring(tm.Length - 6, 6)
        Return id
    End Function

End Class
''' <summary>
''' Holds a logged-in user's rights. Rights decrypts a per-user string into dates and group names,
''' SetRights loads each group's decrypted rights from the database into mvarCSecurity, and HasRight
''' checks against that table.
''' </summary>
Public Class User
    Inherits SOUser
    Protected mvarApplication As Manager
    Private mvarCSecurity As System.Collections.Hashtable
    Private mvarRights As String = ""
    Private mvarSession As String = ""
    Private mvarExpire As String = ""
    Private mvarRenewDate As String = ""
    Private mvarInDays As Short = 0
    Private mvarAdmin As Boolean = False
    Private mvarIsLogged As Boolean = False
    ''' <summary>
    ''' Sets mvarCSecurity to Nothing rather than emptying it, so a later HasRight lookup throws and
    ''' returns False. Leaves mvarIsLogged as it was.
    ''' </summary>
    Private Sub ClearUser()
        Full_name = ""
        Ste_id = ""
        Ste_nm = ""
        Usr_id = ""
        Usr_nm = ""
        mvarCSecurity = Nothing
        mvarRights = ""
        mvarExpire = ""
        mvarRenewDate = ""
        mvarInDays = 0
        mvarAdmin = False
        mvarSession = ""
    End Sub
    Public Property SessionID() As String
        Get
            Return mvarSession
        End Get
        Set(ByVal value As String)
            mvarSession = value
        End Set
    End Property
    Public ReadOnly Property Application() As Manager
        Get
            Application = mvarApplication
        End Get
    End Property
    Public Function IsLogged() As Boolean
        Return mvarIsLogged
    End Function
    Public Sub Rights(ByVal Value As String)
        Dim st2() As String
        Dim tmp() As String
        Dim t As String
        Dim crp As Criptor.Crip
        Try
            mvarCSecurity = Nothing
            mvarCSecurity = New System.Collections.Hashtable
            If Value = "LocalSystem" Then
                mvarAdmin = True
                Exit Sub
            End If
            If Value = "" Then
                ClearUser()
                Exit Sub
            End If
            crp = New Criptor.Crip
            mvarRights = Value
            t = mvarRights
            crp.Reset()
            ' The second key is Usr_id from index 12 onward. A shorter Usr_id throws, and the
            ' exception only reaches debug output.
            If crp.SetKeyPair(crp.String2Bytes("PLACEHOLDER1"), crp.String2Bytes(Usr_id.Substring(12))) Then
                Dim i As Short
                Dim st As String
                st = crp.Bytes2String(crp.TransformBuffer(crp.String2Bytes(t), t.Length))
                st2 = st.Split(ControlChars.Lf)
                mvarExpire = st2(0).Trim
                mvarRenewDate = st2(1).Trim
                mvarInDays = st2(2).Trim
                tmp = st2(4).Split(ControlChars.Tab)
                For i = 0 To tmp.Length - 1
                    SetRights(tmp(i))
                Next i
            End If
            crp.Reset()
            crp = Nothing
            System.GC.Collect()
            ' Reached even when SetKeyPair returns False, in which case the user counts as logged
            ' with no rights loaded.
            mvarIsLogged = True
        Catch ex As Exception
            Debug.Write(ex.ToString & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True whenever the query runs, even when no group row matches, and False only after
    ''' an exception. The RIGHTS column is decrypted with a key built from the row's own GRPNAME and
    ''' split on tabs.
    ''' </summary>
    Private Function SetRights(ByRef Group As String) As Boolean
        Dim rsr As ADODB.CommandClass = New ADODB.CommandClass()
        Dim t, tmpt As String
        Dim crp As Criptor.Crip
        Dim tmp() As String
        Dim i As Short
        Dim st As String
        Dim rs As ADODB.Recordset
        Try
            crp = New Criptor.Crip
            rsr.ActiveConnection = Application.DB_Connection
            rsr.CommandText = "select * from GROUPS where grpname=?"
            ' Passed as a 30-character fixed-length parameter, so the group name is never spliced
            ' into the SQL text.
            rsr.Parameters.Append(rsr.CreateParameter("gname", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 30, Group))
            rs = rsr.Execute()
            If Not rs.EOF Then
                'verify the control
                crp.Reset()
                t = rs.Fields("RIGHTS").Value
                crp.SetKeyPair(crp.String2Bytes("PLACEHOLDER2"), crp.String2Bytes(rs.Fields("GRPNAME").Value))
                st = crp.Bytes2String(crp.TransformBuffer(crp.String2Bytes(t), t.Length))
                Debug.Write(vbCrLf & "Group Name=" & StrNull(rs.Fields("GRPNAME").Value) & " Sec: " & st & vbCrLf)
                tmp = st.Split(ControlChars.Tab)
                Try
                    For i = 0 To tmp.Length - 1
                        tmpt = ""
                        ' A Hashtable returns Nothing for a missing key, and in Visual Basic
                        ' Nothing compares equal to "". So only new rights are added and repeated
                        ' ones are skipped, which avoids the duplicate-key exception from Add.
                        tmpt = mvarCSecurity(tmp(i))
                        If tmpt = "" Then
                            If tmp(i) = "ADMIN" Then mvarAdmin = True
                            mvarCSecurity.Add(tmp(i), tmp(i))
                        End If
                    Next
                Catch ex As Exception
                    Debug.Write(ex.ToString)
                End Try
                crp.Reset()
                crp = Nothing
                System.GC.Collect()
            End If
            rs.Close()
            Return True
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Falls through to the default False when the lookup throws, such as after ClearUser has set
    ''' the table to Nothing.
    ''' </summary>
    Public Function HasRight(ByVal Rights As String) As Boolean
        Dim t As String
        Try
            t = ""
            t = mvarCSecurity(Rights)
            If t <> "" Or mvarAdmin Then Return True
            Return False
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
    End Function
    Public Sub New(ByVal Appl As Manager)
        mvarApplication = Appl
        ' inizialize security
        mvarCSecurity = New System.Collections.Hashtable
        Debug.Write("Open User" & vbCrLf)
    End Sub
    ''' <summary>
    ''' Removes the session from the application's logged-user list only when a session id is set,
    ''' then records a logout entry. The logged flag is cleared only if both steps succeed.
    ''' </summary>
    Public Sub LogOut()
        Try
            If SessionID <> "" Then Application.LoggedUsers.Remove(SessionID)
            LogData("Logout", Application.DB_Connection, Usr_id, Usr_nm, Application.SystemUtility.SiteId, "", "")
            System.GC.Collect()
            mvarIsLogged = False
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
    End Sub
    Public ReadOnly Property InDays() As Short
        Get
            Return mvarInDays
        End Get
    End Property
    ''' <summary>
    ''' Parses mvarRenewDate as yyyyMMdd from its first eight characters; when it is empty, returns
    ''' twelve months from now.
    ''' </summary>
    Public ReadOnly Property RenewDate() As Date
        Get
            Dim d As Date
            If mvarRenewDate <> "" Then
                d = New Date(CType(mvarRenewDate.Substring(0, 4), Integer), CType(mvarRenewDate.Substring(4, 2), Integer), CType(mvarRenewDate.Substring(6, 2), Integer))
                Return d
            Else
                d = DateTime.Now
                Return d.AddMonths(12)
            End If
        End Get
    End Property
    Public ReadOnly Property Expire() As Date
        Get
            Dim d As Date
            ' Both an empty string and "0" mean no expiry date was given, and give twelve months
            ' from now.
            If mvarExpire <> "" And mvarExpire <> "0" Then
                d = New Date(CType(mvarExpire.Substring(0, 4), Integer), CType(mvarExpire.Substring(4, 2), Integer), CType(mvarExpire.Substring(6, 2), Integer))
                Return d
            Else
                d = DateTime.Now
                Return d.AddMonths(12)
            End If
        End Get
    End Property
End Class
