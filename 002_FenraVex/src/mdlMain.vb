' mdlMain holds module-level helpers used across the program. ConfigPath resolves the
' configuration folder from a stored value, the registry or the application folder. SetIniSetting
' and GetIniSetting wrap the IniFile library. The remaining functions convert database field
' values, format numbers, write audit rows and generate IDs.
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Imports IniFile.IniFile
Imports System.Reflection
Imports Microsoft.Win32
Module mdlMain
    Public Enum SOImgType
        SO = 0
        JPEG = 1
        JP2 = 2
        J2K = 3
    End Enum

    Dim mvar_ConfigPath As String
    Public mvarLoggedUsers As LoggedUsers

    Public Const CompNum = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    Public Property ConfigPath() As String
        Get
            Dim str As String = ""
            ' With no stored value, the path comes from the default value of an HKLM registry key,
            ' or from the application folder when the key is missing. Any registry error yields
            ' "".
            If mvar_ConfigPath = "" Then
                Try
                    Dim rgKey As Microsoft.Win32.RegistryKey
                    rgKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Second Opinion\NetManager")
                    If Not (rgKey Is Nothing) Then
                        str = rgKey.GetValue("", "").ToString
                        rgKey.Close()
                    Else
                        str = My.Application.Info.DirectoryPath
                    End If
                Catch ex As Exception
                    Debug.Write(ex.StackTrace & vbCrLf & ex.Message & vbCrLf)
                    str = ""
                End Try
            Else
                str = mvar_ConfigPath
            End If
            ' A backslash is added only to strings longer than one character, so an empty result
            ' stays "".
            If str.Length > 1 AndAlso str.Substring(str.Length - 1) <> "\" Then
                str &= "\"
            End If
            Return str
        End Get
        Set(ByVal value As String)
            mvar_ConfigPath = value
            ' The setter reads the last character, so it expects a non-empty path.
            If mvar_ConfigPath.Substring(mvar_ConfigPath.Length - 1) <> "\" Then
                mvar_ConfigPath &= "\"
            End If
        End Set
    End Property

    Public Function SetIniSetting(ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal FileName As String) As Boolean
        Try
            ' An empty file is created first, so the IniFile object has an existing file to load
            ' before the value is saved.
            If Not File.Exists(FileName) Then
                Dim objstream As Stream = File.Open(FileName, FileMode.OpenOrCreate)
                objstream.Close()
            End If
            Dim Updater As New IniFile.IniFile(FileName, True)
            If Not Updater Is Nothing Then
                Updater.SaveValue(Key, Section, Value)
                Updater.Save(FileName)
            End If
            Return True
        Catch ex As Exception
            Debug.Write(ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function
    Public Function GetIniSetting(ByRef Section As String, ByRef Key As String, ByRef FileName As String, ByRef DefValue As String) As String
        Try
            Dim Updater As New IniFile.IniFile(FileName, True)
            If Not Updater Is Nothing Then
                ' Any exception while loading or reading makes the function return the caller's
                ' default instead.
                Return Updater.GetValue(Key, Section, DefValue)
            Else
                Return DefValue
            End If
        Catch ex As Exception
            Debug.Write(ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return DefValue
        End Try
    End Function
    Public Function GetStr(ByRef Value As Object) As String
        ' Returns the value through implicit late-bound conversion to String.
        Return Value
    End Function
    Public Function Base32(ByVal Value As Integer) As String
        Dim digits = "0123456789ABCDEFGHIKJLMNOPQRSTUV"
        Dim div As Integer = 33
        Dim res As String = ""
        ' The first pass always runs because div starts at 33, so the result has at least two
        ' characters. For example, 31 gives "0V", and 100 gives div 3, remainder 4, "34". For 1024
        ' the loop runs twice and gives "100".
        While div > 31
            div = Int(Value / 32)
            res = digits.Substring(Value - (div * 32), 1) + res
            Value = div
        End While
        res = digits.Substring(Value, 1) + res
        Return res
    End Function
    Public Sub LogData(ByRef action As String, ByVal DB As ADODB.Connection, ByVal Usr_id As String, ByVal Usr_nm As String, _
                        ByVal Ste_id As String, Optional ByVal fld_id As String = "", Optional ByVal doc_id As String = "")
        Try
            Dim Rs As New ADODB.Recordset
            ' The AUDIT table is opened as a dynamic, optimistically locked table recordset so
            ' that a new row can be appended.
            Rs.Open("AUDIT", DB, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdTable)
            Rs.AddNew()
            Rs.Fields("usr_id").Value = Usr_id
            Rs.Fields("usr_nm").Value = Usr_nm
            ' The date column receives the full DateTime. The time column separately receives a
            ' 24-hour "HH:mm:ss" string.
            Rs.Fields("createdate").Value = DateTime.Now
            Rs.Fields("createtime").Value = DateTime.Now.ToString("HH:mm:ss")
            Rs.Fields("action").Value = action
            Rs.Fields("fld_id").Value = fld_id
            Rs.Fields("doc_id").Value = doc_id
            Rs.Fields("ste_id").Value = Ste_id
            Rs.Update()
            Rs.Close()
        Catch ex As Exception
            ' Failures are only written to the debug output, so a missing audit row does not
            ' interrupt the caller.
            Debug.Write(ex.ToString)
        End Try
    End Sub
    Public Function StrNull(ByVal Val As Object) As String
        If Not Val Is System.DBNull.Value Then
            ' Non-null values are converted and trimmed, and a database NULL becomes "".
            Return CStr(Val).Trim
        End If
        Return ""
    End Function
    Public Function IntNull(ByVal Val As Object) As Integer
        If Not Val Is System.DBNull.Value Then
            ' Non-null values are converted implicitly to Integer, and a database NULL becomes 0.
            Return Val
        End If
        Return 0
    End Function
    Public Function StrDate(ByVal Val As Object) As String
        If Not Val Is System.DBNull.Value Then
            ' The "d" format gives the short date pattern of the current culture.
            Return CDate(Val).ToString("d")
        End If
        Return ""
    End Function

    Public Function UID() As String
        ' The "N" format gives 32 hexadecimal digits with no hyphens or braces.
        Return System.Guid.NewGuid().ToString("N")
    End Function

End Module
