' When the form loads, it finds settings.ini and version.ini, reads the database folder from
' settings, and starts a background thread that upgrades two Visual FoxPro tables. That thread
' first backs up the xuser and xdoc files. It then uses an exclusive ODBC connection to widen
' xuser's password column and rebuild xdoc's location column. Each table's upgrade runs only when
' its .ver file holds the expected version. If both tables reach their target versions and the
' product version is 156, it copies new program files and sets the product version to 157.
' Progress text reaches Label1 through SetLabel, and the worker ends the process with End.
Imports System.IO
Imports System.Threading
Imports ADODB
Imports IniFile

Public Class Form1
    ''' <summary>
    ''' Filled from the Locations section in Load. The connection strings and every .ver path depend
    ''' on it, so it stays empty if the databasepath key is missing.
    ''' </summary>
    Private databasePath As String = ""
    Private progDir As String = ""
    Private userPublicSecondOpinionDir As String = ""
    Private versionINIPath As String = ""
    Private settingsINIPath As String = ""

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        GetSettingsAndVersionINIPath()
        ' An empty path is how GetSettingsAndVersionINIPath signals that neither candidate folder
        ' held settings.ini, so the program quits before touching the database.
        If String.IsNullOrEmpty(settingsINIPath) Then
            MsgBox("Settings.ini could not be located. Please verifiy Second Opinion Professional is installed, then try again.")
            End
        End If

        Dim settingsIniFile = New IniFile.IniFile(settingsINIPath, False)

        'Get database path
        Dim documentPath As String = ""
        For Each key In settingsIniFile.GetKeys("Locations")
            ' Key names are lower-cased before matching, so DatabasePath, DATABASEPATH and similar
            ' spellings all match.
            Select Case LCase(key.Name)
                Case "databasepath"
                    databasePath = key.value
                Case "documentpath"
                    documentPath = key.value
            End Select
        Next

        'Start backgroumd worker that goes through and updates the database
        Dim workerThread As New Thread(AddressOf DoTheWork)
        ' As a background thread it cannot keep the process alive by itself. Running the work off
        ' the UI thread lets the form keep repainting while the label changes.
        workerThread.IsBackground = True
        workerThread.Start()
    End Sub

    Delegate Sub SetLabelCallback(ByVal val As String)
    ''' <summary>
    ''' The worker thread calls this method. When Label1 belongs to another thread, the method
    ''' re-enters itself through Me.Invoke on the UI thread. Invoke is synchronous, so the worker
    ''' waits until the text is set.
    ''' </summary>
    Private Sub SetLabel(ByVal val As String)
        If Label1.InvokeRequired Then
            Dim d As New SetLabelCallback(AddressOf SetLabel)
            Me.Invoke(d, New Object() {val})
        Else
            Label1.Text = val
        End If
    End Sub

    ''' <summary>
    ''' Both upgrade routines show this text for any failure. It assumes a lock problem and appends
    ''' the exception message as debug info.
    ''' </summary>
    Private Function GetErroMessage(ByVal ex As Exception) As String
        Dim msg As String = "Unable to proceed without an exclusive lock on the database. Please ensure that no users are running Second Opinion Document Manager before retrying." & vbCrLf & vbCrLf & "Debug info: " & vbCrLf & ex.Message
        Return msg
    End Function

    ''' <summary>
    ''' Rebuilds location as C(25) by adding location2, copying the values, dropping location and
    ''' renaming location2. The copy must come before the drop, or the column's data would be lost.
    ''' Returns True only when every statement and the xdoc.ver update succeed.
    ''' </summary>
    Private Function UpgradeXDOCWithLocationAsChar25() As Boolean
        Dim objConn As ADODB.Connection = Nothing
        Try
            ' Exclusive=yes is needed because PACK physically removes records marked deleted,
            ' which requires sole use of the table. Deleted=Yes hides deleted records from
            ' queries.
            Dim sConnString As String = "Driver={Microsoft Visual FoxPro Driver};UID=;PWD=;SourceDB=" & databasePath & ";SourceType=DBF;Exclusive=yes;BackgroundFetch=Yes;Collate=Machine;Null=No;Deleted=Yes;"

            If objConn Is Nothing Then
                objConn = New ADODB.Connection
                objConn.Open(sConnString)
            End If

            'Set exclusive mode on xdoc
            objConn.Execute("Set Exclusive On;")

            'Pack xdoc
            SetLabel("Packing xdoc")
            objConn.Execute("PACK XDOC.DBF;")

            'Create new field location2 and set to char(25)
            SetLabel("Adding location2 to xdoc")
            objConn.Execute("alter table xdoc add column location2 C(25)")

            'Move values from location to lcoation2
            SetLabel("Copying location to location2 in xdoc")
            objConn.Execute("UPDATE xdoc SET location2=location")

            'Drop location
            SetLabel("Droping location in xdoc")
            objConn.Execute("ALTER TABLE xdoc DROP COLUMN location")

            'Rename location2
            SetLabel("Renaming location2 to location in xdoc")
            objConn.Execute("alter table xdoc rename column location2 to location")

            ' The version changes from 8 to 12 only after all the ALTER and UPDATE statements have
            ' run without error.
            Return UpdateTableVersion("xdoc", 12)
        Catch ex As Exception
            MessageBox.Show(GetErroMessage(ex))
        Finally
            ' State 1 is adStateOpen: the exclusive connection is closed on success and on error.
            If objConn IsNot Nothing AndAlso objConn.State = 1 Then objConn.Close()
        End Try
        ' Reached only after an exception has been caught and shown.
        Return False
    End Function

    ''' <summary>
    ''' Same connection and pack steps as the xdoc upgrade, but the password column is altered in
    ''' place to C(35), and xuser.ver moves from 3 to 4.
    ''' </summary>
    Private Function UpgradeXUSERWithPasswordAsChar35() As Boolean
        Dim objConn As ADODB.Connection = Nothing
        Try
            Dim sConnString As String = "Driver={Microsoft Visual FoxPro Driver};UID=;PWD=;SourceDB=" & databasePath & ";SourceType=DBF;Exclusive=yes;BackgroundFetch=Yes;Collate=Machine;Null=No;Deleted=Yes;"

            If objConn Is Nothing Then
                objConn = New ADODB.Connection
                objConn.Open(sConnString)
            End If

            'Set exclusive mode on xuser
            objConn.Execute("Set Exclusive On;")

            'Pack xuser
            SetLabel("Packing xuser")
            objConn.Execute("PACK xuser.DBF;")

            'set field to char35
            SetLabel("Set password field to 35 chars in xuser")
            objConn.Execute("alter table xuser alter column password C(35)")

            Return UpdateTableVersion("xuser", 4)
        Catch ex As Exception
            MessageBox.Show(GetErroMessage(ex))
        Finally
            ' State 1 is adStateOpen: the exclusive connection is closed on success and on error.
            If objConn IsNot Nothing AndAlso objConn.State = 1 Then objConn.Close()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the version key in the Info section of &lt;table&gt;.ver in the database folder.
    ''' tableVersion starts at -1, so a missing key fails any check for a real version. For example,
    ''' xuser.ver holding version=3 makes IsVersion("xuser", 3) True. A value that cannot convert to
    ''' Integer throws, the message is shown, and False is returned.
    ''' </summary>
    Private Function IsVersion(ByVal table As String, ByVal version As Integer)
        Try
            Dim versionPath = System.IO.Path.Combine(databasePath, table & ".ver")
            Dim tableVersion As Integer = -1

            Dim versionIniFile = New IniFile.IniFile(versionPath, False)

            For Each key In versionIniFile.GetKeys("Info")
                Select Case LCase(key.Name)
                    Case "version"
                        tableVersion = key.value
                End Select
            Next

            Return (tableVersion = version)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' SaveValue takes the key, then the section, then the value, so this writes Version=&lt;n&gt;
    ''' under Info. Save then writes the file back to the same path.
    ''' </summary>
    Private Function UpdateTableVersion(ByVal table As String, ByVal version As Integer)
        Try
            SetLabel("Updating " & table & " version")
            Dim versionPath = System.IO.Path.Combine(databasePath, table & ".ver")

            Dim versionIniFile = New IniFile.IniFile(versionPath, False)
            versionIniFile.SaveValue("Version", "Info", version.ToString())
            versionIniFile.Save(versionPath)

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns -1 when VersionInfo has no currentversion key. After a caught exception the function
    ''' falls off its end, so VB returns the Integer default of 0.
    ''' </summary>
    Private Function GetSOCurrentVersion() As Integer
        Try
            SetLabel("Getting Second Opinion version info")

            Dim versionIniFile = New IniFile.IniFile(versionINIPath, False)
            Dim currentVersion As Integer = -1

            For Each key In versionIniFile.GetKeys("VersionInfo")
                Select Case LCase(key.Name)
                    Case "currentversion"
                        currentVersion = key.value
                End Select
            Next

            Return currentVersion
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function

    Private Sub UpdateVersionINI()
        Try
            Dim version As Integer = GetSOCurrentVersion()
            ' The version is checked again here, so the value moves to 157 only from exactly 156.
            If version = 156 Then
                SetLabel("Updating Second Opinion version info")

                Dim versionIniFile = New IniFile.IniFile(versionINIPath, False)
                versionIniFile.SaveValue("CurrentVersion", "VersionInfo", "157")
                versionIniFile.Save(versionINIPath)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub DoTheWork()
        ' Captured before any other work, because the new program files are copied from the folder
        ' the process was started in.
        Dim currentRunningDir As String = Environment.CurrentDirectory
        Dim progPath As String = GetProgFileDirectory()

        'Make backups of xuser and xdoc
        Try
            ' Only the .dbf backup's existence is checked. On a rerun, an existing backup set is
            ' left alone and keeps the pre-upgrade files.
            If Not File.Exists(Path.Combine(databasePath, "$beforeU157_xuser.dbf")) Then
                File.Copy(Path.Combine(databasePath, "xuser.dbf"), Path.Combine(databasePath, "$beforeU157_xuser.dbf"))
                File.Copy(Path.Combine(databasePath, "xuser.cdx"), Path.Combine(databasePath, "$beforeU157_xuser.cdx"))
                File.Copy(Path.Combine(databasePath, "xuser.fpt"), Path.Combine(databasePath, "$beforeU157_xuser.fpt"))
                File.Copy(Path.Combine(databasePath, "xuser.ver"), Path.Combine(databasePath, "$beforeU157_xuser.ver"))
            End If

            If Not File.Exists(Path.Combine(databasePath, "$beforeU157_xdoc.dbf")) Then
                File.Copy(Path.Combine(databasePath, "xdoc.dbf"), Path.Combine(databasePath, "$beforeU157_xdoc.dbf"))
                File.Copy(Path.Combine(databasePath, "xdoc.cdx"), Path.Combine(databasePath, "$beforeU157_xdoc.cdx"))
                File.Copy(Path.Combine(databasePath, "xdoc.fpt"), Path.Combine(databasePath, "$beforeU157_xdoc.fpt"))
                File.Copy(Path.Combine(databasePath, "xdoc.ver"), Path.Combine(databasePath, "$beforeU157_xdoc.ver"))
            End If
        Catch ex As Exception
            ' Any failed backup copy ends the process before any table is changed.
            MessageBox.Show(ex.Message)
            End
        End Try


        'Upgrade database
        If IsVersion("xuser", 3) Then
            UpgradeXUSERWithPasswordAsChar35()
        End If
        If IsVersion("xdoc", 8) Then
            UpgradeXDOCWithLocationAsChar25()
        End If
        ' And, unlike AndAlso, evaluates all three checks, so every version file is read even if
        ' an earlier check fails. All three must hold; for example, xuser at 4, xdoc at 12 and
        ' product version 156 leads to the copy.
        If IsVersion("xuser", 4) And IsVersion("xdoc", 12) And GetSOCurrentVersion() = 156 Then
            Try
                ' The True argument overwrites the installed files. If any copy throws, the rest
                ' are skipped and the version stays at 156.
                File.Copy(Path.Combine(currentRunningDir, "manager.exe"), Path.Combine(progPath, "manager.exe"), True)
                File.Copy(Path.Combine(currentRunningDir, "socf0c0a.dll"), Path.Combine(progPath, "socf0c0a.dll"), True)
                File.Copy(Path.Combine(currentRunningDir, "socf0c0c.dll"), Path.Combine(progPath, "socf0c0c.dll"), True)
                File.Copy(Path.Combine(currentRunningDir, "socf0409.dll"), Path.Combine(progPath, "socf0409.dll"), True)
                File.Copy(Path.Combine(currentRunningDir, "soconfig.exe"), Path.Combine(progPath, "soconfig.exe"), True)
                File.Copy(Path.Combine(currentRunningDir, "somg0409.dll"), Path.Combine(progPath, "somg0409.dll"), True)
                File.Copy(Path.Combine(currentRunningDir, "FenraVex.dll"), Path.Combine(progPath, "FenraVex.dll"), True)
                UpdateVersionINI()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

        End If

        End
    End Sub


    Public Function GetProgFileDirectory() As String
        ' Combines the machine's Program Files folder with "Second Opinion". It is the fallback
        ' location for both ini files and the target of the copied program files.
        Return Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles), "Second Opinion")
    End Function

    ''' <summary>
    ''' Blocks until the started program exits, and returns True whenever Start does not throw.
    ''' </summary>
    Public Function RunProcess(ByVal filePath As String) As Boolean
        Dim worker As New Process
        worker.StartInfo.FileName = filePath
        worker.StartInfo.UseShellExecute = False
        worker.StartInfo.RedirectStandardOutput = True
        worker.StartInfo.RedirectStandardError = True
        worker.Start()
        worker.WaitForExit()
        worker.Close()
        Return True
    End Function

    Public Sub GetSettingsAndVersionINIPath()
        progDir = GetProgFileDirectory()
        ' The public folder is checked first. The Program Files folder is used only when the file
        ' is absent there, and an empty string means neither place has it.
        userPublicSecondOpinionDir = "c:\users\public\second opinion\"
        settingsINIPath = System.IO.Path.Combine(userPublicSecondOpinionDir, "settings.ini")
        If Not File.Exists(settingsINIPath) Then
            settingsINIPath = System.IO.Path.Combine(progDir, "settings.ini")
            If Not File.Exists(settingsINIPath) Then
                settingsINIPath = ""
            End If
        End If
        versionINIPath = System.IO.Path.Combine(userPublicSecondOpinionDir, "version.ini")
        If Not File.Exists(versionINIPath) Then
            versionINIPath = System.IO.Path.Combine(progDir, "version.ini")
            If Not File.Exists(versionINIPath) Then
                versionINIPath = ""
            End If
        End If
    End Sub
End Class
