''' <summary>
''' Runs the built updater as its users do: from the folder holding the new program files, whose
''' program folder ("Second Opinion" under Mono) holds settings.ini and version.ini, on a database
''' of FoxPro tables made through ADODB.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable
    ''' <summary>
    ''' MakeSite writes each of these names into the run folder with the text "new &lt;name&gt;".
    ''' After the run, each one must be found with that text in the program folder, so the updater
    ''' is expected to copy the whole list.
    ''' </summary>
    Private Shared ReadOnly ProgramFiles As String() = {"manager.exe", "socf0c0a.dll", "socf0c0c.dll", "socf0409.dll", "soconfig.exe", "somg0409.dll", "FenraVex.dll"}
    ''' <summary>
    ''' Each location is 15 characters long, exactly the width of the old C(15) location column, so
    ''' the upgrade has to keep them whole while it widens the column.
    ''' </summary>
    Private Shared ReadOnly Locations As String() = {"\\server\docs\a", "\\server\docs\b", "\\server\docs\c"}
    ''' <summary>
    ''' Field initializers run in declaration order, so mRoot is set before mDatabase and mProgram
    ''' are built from it. Each test instance gets its own random folder, which Dispose removes.
    ''' </summary>
    Private ReadOnly mRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly mDatabase As String = Path.Combine(mRoot, "database")
    Private ReadOnly mProgram As String = Path.Combine(mRoot, "Second Opinion")

    Private Function Open(ByVal Deleted As String) As ADODB.Connection
        Dim connection As New ADODB.Connection
        ' With Deleted=Yes the driver hides rows flagged deleted. Read passes "No" when it must
        ' see those rows too.
        connection.Open("Driver={Microsoft Visual FoxPro Driver};SourceDB=" & mDatabase & ";SourceType=DBF;Deleted=" & Deleted & ";")
        Return connection
    End Function

    ''' <summary>Makes a table of a site before the upgrade, with its last row marked deleted.</summary>
    Private Sub MakeTable(ByVal Table As String, ByVal Create As String, ByVal Insert As String, ByVal Values As String(), ByVal Version As Integer)
        Dim connection = Open("Yes")
        connection.Execute(Create)
        ' One extra row, "deleted", follows the given values, so it sits at position
        ' Values.Length, counting from zero.
        For Each value In Values.Concat({"deleted"})
            Dim command As New ADODB.Command With {.ActiveConnection = connection, .CommandText = Insert}
            command.Parameters.Append(command.CreateParameter("value", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 0, value))
            command.Execute()
        Next
        Dim dbf = File.ReadAllBytes(Path.Combine(mDatabase, Table & ".dbf"))
        Dim recordLength = BitConverter.ToUInt16(dbf, 10)
        ' In a DBF header, bytes 8-9 hold the header length and bytes 10-11 the record length, and
        ' each record starts with a flag byte; writing "*" there marks the row deleted. For xuser,
        ' Values has two entries, so the flag of the third record, at header length + 2 *
        ' recordLength, is set.
        dbf(BitConverter.ToUInt16(dbf, 8) + Values.Length * recordLength) = AscW("*"c)
        File.WriteAllBytes(Path.Combine(mDatabase, Table & ".dbf"), dbf)
        ' The .cdx holds only marker text; the test only needs its bytes to be backed up
        ' unchanged.
        File.WriteAllText(Path.Combine(mDatabase, Table & ".cdx"), "index of " & Table)
        ' The upgrade is expected to raise this version: 3 to 4 for xuser and 8 to 12 for xdoc.
        File.WriteAllText(Path.Combine(mDatabase, Table & ".ver"), "[Info]" & vbLf & "Version=" & Version & vbLf)
    End Sub

    Private Sub MakeSite()
        Directory.CreateDirectory(mDatabase)
        Directory.CreateDirectory(mProgram)
        MakeTable("xuser", "create table xuser (usr_id C(24), password C(10), security M)", "insert into xuser(password) values(?)", {"short", "pw"}, 3)
        MakeTable("xdoc", "create table xdoc (doc_id C(24), location C(15), comments M)", "insert into xdoc(location) values(?)", Locations, 8)
        ' settings.ini in the program folder is how the updater finds the database folder.
        File.WriteAllText(Path.Combine(mProgram, "settings.ini"), "[Locations]" & vbLf & "DatabasePath=" & mDatabase & vbLf)
        ' The program starts at 156, and the run must leave it at 157.
        File.WriteAllText(Path.Combine(mProgram, "version.ini"), "[VersionInfo]" & vbLf & "CurrentVersion=156" & vbLf)
        For Each name In ProgramFiles
            File.WriteAllText(Path.Combine(mRoot, name), "new " & name)
        Next
    End Sub

    ''' <summary>Starts the updater from the site's folder and waits for it to end by itself.</summary>
    Private Sub RunUpdater()
        ' The updater runs under Mono from the run folder, where the new program files lie. Its
        ' path is quoted so that spaces in the build folder don't split it.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateXUserForLongPass.exe") & """") With {.WorkingDirectory = mRoot, .UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono map the Windows-style paths and letter case the updater uses
        ' onto the file system.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using updater = Process.Start(start)
            ' The wait is two minutes. A process still running after that is killed, so the test
            ' fails instead of hanging.
            If Not updater.WaitForExit(120000) Then
                updater.Kill()
                Assert.Fail("The updater did not end by itself")
            End If
        End Using
    End Sub

    Private Function Read(ByVal Sql As String, ByVal Field As String, Optional ByVal Deleted As String = "Yes") As List(Of String)
        Dim values As New List(Of String)
        ' With the default "Yes", rows flagged deleted are skipped; with "No" they are read too.
        Dim rs = Open(Deleted).Execute(Sql)
        Do While Not rs.EOF
            values.Add(CStr(rs.Fields(Field).Value))
            rs.MoveNext()
        Loop
        Return values
    End Function

    Private Function Version(ByVal IniPath As String, ByVal Section As String, ByVal Key As String) As String
        ' An absent key yields "", so a missing version fails the equality check instead of
        ' throwing.
        Return New IniFile.IniFile(IniPath, True).GetValue(Key, Section, "")
    End Function

    ''' <summary>Every file of the folder with its bytes.</summary>
    Private Function Snapshot() As Dictionary(Of String, String)
        ' Keys are full paths and values are base64 contents, so two snapshots are equal only if
        ' the same files exist with the same bytes.
        Return Directory.GetFiles(mRoot, "*", SearchOption.AllDirectories).ToDictionary(Function(f) f, Function(f) Convert.ToBase64String(File.ReadAllBytes(f)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mRoot) Then Directory.Delete(mRoot, True)
    End Sub

    <Fact>
    Public Sub UpgradesTheTablesOnceAndInstallsTheNewProgramFiles()
        MakeSite()
        Dim before = Snapshot()
        RunUpdater()

        For Each name In {"xuser.dbf", "xuser.cdx", "xuser.fpt", "xuser.ver", "xdoc.dbf", "xdoc.cdx", "xdoc.fpt", "xdoc.ver"}
            ' Every table file must have a "$beforeU157_" copy that is byte-identical to the file
            ' before the run. This includes the .fpt memo file that the M column gives each table.
            Assert.Equal(before(Path.Combine(mDatabase, name)), Convert.ToBase64String(File.ReadAllBytes(Path.Combine(mDatabase, "$beforeU157_" & name))))
        Next
        Assert.Equal("4", Version(Path.Combine(mDatabase, "xuser.ver"), "Info", "Version"))
        Assert.Equal("12", Version(Path.Combine(mDatabase, "xdoc.ver"), "Info", "Version"))
        Assert.Equal("157", Version(Path.Combine(mProgram, "version.ini"), "VersionInfo", "CurrentVersion"))
        For Each name In ProgramFiles
            Assert.Equal("new " & name, File.ReadAllText(Path.Combine(mProgram, name)))
        Next

        ' The deleted rows are packed away; every location is kept in the wider column.
        Assert.Equal({"short", "pw"}, Read("select * from xuser", "password", "No").Select(Function(p) p.Trim()))
        Assert.Equal(Locations, Read("select * from xdoc", "location", "No").Select(Function(l) l.Trim()))
        ' This password is 35 characters, far more than the old C(10) column held, and it must
        ' come back whole after the upgrade.
        Dim longPassword = New String("p"c, 35)
        ' This location is 26 characters. The read below expects the first 25, so the upgraded
        ' location column holds 25.
        Dim longLocation = "\\server\documents\archive"
        Dim rs As New ADODB.Recordset
        rs.Open("xuser", Open("Yes"))
        rs.Fields("password").Value = longPassword
        rs.Update()
        rs.Open("xdoc", Open("Yes"))
        rs.Fields("location").Value = longLocation
        rs.Update()
        Assert.Equal(longPassword, Read("select * from xuser", "password")(0))
        Assert.Equal(longLocation.Substring(0, 25), Read("select * from xdoc", "location")(0))

        ' A second run keeps the first backups and changes nothing.
        Dim upgraded = Snapshot()
        RunUpdater()
        ' Equal snapshots after a second run mean that no table, backup, version file or program
        ' file was rewritten or added.
        Assert.Equal(upgraded, Snapshot())
    End Sub
End Class
