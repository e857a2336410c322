Imports ADODB


Public Class SecurityManager
    Protected mvarApplication As Manager

    Public ReadOnly Property Application() As Manager
        Get
            Application = mvarApplication
        End Get
    End Property


    Protected mvarUser As User


    ''' <summary>
    ''' Reading User when no one is logged in creates an empty User for the Manager and keeps it, so
    ''' the getter never returns Nothing; CreateWebUser relies on this when it writes the creator
    ''' into descript.
    ''' </summary>
    Public Property User() As User
        Get
            If mvarUser Is Nothing Then mvarUser = New User(Application)
            User = mvarUser
        End Get
        Set(ByVal Value As User)
            mvarUser = Value
        End Set
    End Property


    ''' <summary>
    ''' Keeps only the text before the first space: "abc   " gives "abc" and "ab cd" gives "ab",
    ''' while an empty input yields an empty string. Login and Authenticate apply it to the decoded
    ''' password before comparing.
    ''' </summary>
    Public Function FixDecryptedPassword(ByVal pwd As String) As String
        Return pwd.Split(New [Char]() {" "c})(0)
    End Function

    ''' <summary>
    ''' Returned by Login; Problem is what Login falls back to when it catches an exception.
    ''' </summary>
    Public Enum LoginStatus
        Success 'log in 
        NoDB 'missing db connection
        Expire 'user is expired
        TooManyUsers
        Problem
        WrongPassword
    End Enum
    ''' <summary>
    ''' LoginId and Password are ByRef and trimmed in place, so the caller sees the trimmed values
    ''' afterwards. On success mvarUser holds the new user and the session is registered in
    ''' Application.LoggedUsers. The previous user is logged out first, so every other outcome
    ''' leaves mvarUser as Nothing.
    ''' </summary>
    Public Function Login(ByRef LoginId As String, ByRef Password As String, Optional ByRef LogType As String = "", Optional ByVal SessionID As String = "", Optional ByVal IPAddress As String = "", Optional ByVal Host As String = "") As LoginStatus
        Dim cmdUsers As New Command
        Dim Crip As Criptor.Crip
        Dim User As User
        Try


            LoginId = LoginId.Trim
            Password = Password.Trim


            Dim Security As String
            ' Any current user is logged out before the new credentials are checked, so even a
            ' failed attempt ends the session this manager was holding.
            If Not mvarUser Is Nothing Then
                mvarUser.LogOut()
                mvarUser = Nothing
            End If


            ' Callers that pass no session id get a fresh one from UID(), and that value then keys
            ' the LoggedUsers entry and is stored on the user.
            If SessionID = "" Then SessionID = UID()

            ' The LocalSystem pair is matched before the licence check and without reading the
            ' database. It builds the user from the site settings, grants the LocalSystem rights,
            ' registers the session and returns Success.
            If LoginId = "LocalSystem" AndAlso Password = "LocalSystem" Then
                User = New User(Application)
                User.Full_name = "LocalSystem"
                User.Ste_id = Application.SystemUtility.SiteId.Trim
                User.Ste_nm = Application.SystemUtility.SiteName.Trim
                User.Usr_id = "LocalSystem"
                User.Usr_nm = "LocalSystem"
                User.Rights("LocalSystem")
                mvarUser = User
                'Log system login
                Dim loggedUser As New FenraVex.LoggedUser
                loggedUser.Usr_nm = User.Usr_nm
                loggedUser.Usr_id = User.Usr_id
                loggedUser.UserLogin = LoginId
                loggedUser.IPAddress = IPAddress
                loggedUser.SessionKey = SessionID
                loggedUser.IPHostName = Host
                loggedUser.Ste_id = User.Ste_id
                loggedUser.Ste_nm = User.Ste_nm
                ' A session already present in LoggedUsers is not replaced, so logging in twice
                ' with the same SessionID keeps the first entry.
                If Application.LoggedUsers.Item(SessionID) Is Nothing Then
                    Application.LoggedUsers.Add(SessionID, loggedUser)
                End If
                LogData("login", CType(Application.DB_Connection, Connection), loggedUser.Usr_id, loggedUser.Usr_nm, Application.SystemUtility.SiteId, "", "")
                Return LoginStatus.Success
            End If

            Diagnostics.Debug.Write("Active users " & Application.LoggedUsers.Count)
            ' The comparison is strictly greater, so with MaxUsers = 5 a login still proceeds
            ' while 5 sessions are registered and is refused only once 6 are.
            If Application.LoggedUsers.Count > Application.Licence.MaxUsers Then
                Return LoginStatus.TooManyUsers
            End If

            Crip = New Criptor.Crip


            ' Without a connection the method returns NoDB before any query is built.
            If Application.DB_Connection Is Nothing Then
                Diagnostics.Debug.Write("Missing DB Connection" & Chr(13) & Chr(10))
                Return LoginStatus.NoDB

            Else


                cmdUsers.ActiveConnection = CType(Application.DB_Connection, Connection)

                ' Web logins, or any call while XLink is non-empty, search XWEBUSER instead of
                ' XUSER; rows from both tables are decoded with the same key scheme below.
                If LogType = "WWW" Or Application.XLink <> "" Then
                    cmdUsers.CommandText = "select * from XWEBUSER"
                    Diagnostics.Debug.Write("Login WEB User")
                Else
                    cmdUsers.CommandText = "select * from XUSER"
                    Diagnostics.Debug.Write("Login Regular User")
                End If


                Dim Dec_pwd As String
                Dim Dec_login As String
                Dim Enc_value As String
                Dim rec As ADODB.Recordset
                rec = cmdUsers.Execute

                Dim Key As String


                ' The stored LOGIN is transformed with a key that differs per row, so matching
                ' happens here row by row, in the order the query returns them, rather than in the
                ' SQL.
                Do While Not rec.EOF


                    ' The key for both transforms is USR_ID from its 13th character on
                    ' (Substring(12)); an id shorter than 12 characters throws, and the Catch
                    ' turns that into Problem.
                    Key = CType(rec.Fields("USR_ID").Value, String)
                    Key = Key.Substring(12)
                    Crip.Reset()
                    Crip.SetKeyPair(Crip.String2Bytes("Open Sesames"), Crip.String2Bytes(Key))
                    Enc_value = CType(rec.Fields("PASSWORD").Value, String)
                    ' The password is decoded under its own key pair with 35 as the count
                    ' argument, while the login below uses another key pair with 15, the same way
                    ' RefreshUsers and Authenticate decode the login.
                    Dec_pwd = Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(Enc_value), 35))
                    Enc_value = CType(rec.Fields("LOGIN").Value, String)
                    Crip.Reset()
                    Crip.SetKeyPair(Crip.String2Bytes("Good Morning"), Crip.String2Bytes(Key))
                    Dec_login = Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(Enc_value), 15))


                    ' Logins match case-insensitively after the decoded value is trimmed; the
                    ' password comparison below is case-sensitive.
                    If LoginId.ToUpper = Dec_login.Trim.ToUpper Then

                        Dec_pwd = FixDecryptedPassword(Dec_pwd)

                        ' Only the first row whose login matches is considered: a wrong password
                        ' on that row returns WrongPassword at once, without looking at later
                        ' rows.
                        If Password = Dec_pwd.Trim Then

                            User = New User(Application)
                            Security = StrNull(rec.Fields("SECURITY").Value)
                            User.Full_name = StrNull(rec.Fields("FULL_NAME").Value)
                            User.Ste_id = StrNull(rec.Fields("STE_ID").Value)
                            User.Ste_nm = StrNull(rec.Fields("STE_NM").Value)
                            User.Usr_id = StrNull(rec.Fields("USR_ID").Value)
                            User.Usr_nm = StrNull(rec.Fields("FULL_NAME").Value)
                            User.EMail = StrNull(rec.Fields("EMAIL").Value)
                            User.SessionID = SessionID
                            User.Rights(Security)
                            Crip = Nothing
                            GC.Collect()

                            ' Expiry is checked against the current date and time after the user
                            ' object is built; an expired user gets Expire and is neither
                            ' registered in LoggedUsers nor kept as mvarUser.
                            If User.Expire > Date.Now Then
                                Diagnostics.Debug.Write("Login success")

                                'Log the user
                                Dim loggedUser As New FenraVex.LoggedUser
                                loggedUser.Usr_nm = User.Usr_nm
                                loggedUser.Usr_id = User.Usr_id
                                loggedUser.UserLogin = LoginId
                                loggedUser.IPAddress = IPAddress
                                loggedUser.SessionKey = SessionID
                                loggedUser.IPHostName = Host
                                loggedUser.Ste_id = User.Ste_id
                                loggedUser.Ste_nm = User.Ste_nm
                                If Application.LoggedUsers.Item(SessionID) Is Nothing Then
                                    Application.LoggedUsers.Add(SessionID, loggedUser)
                                End If
                                ' The login event is written through LogData with the manager's
                                ' site id, the same call the LocalSystem path makes.
                                LogData("login", CType(Application.DB_Connection, Connection), loggedUser.Usr_id, loggedUser.Usr_nm, Application.SystemUtility.SiteId, "", "")
                                ' mvarUser is set only after the session is registered, so from
                                ' here on the User property returns this user.
                                mvarUser = User
                            Else
                                Crip = Nothing
                                rec.Close()
                                rec = Nothing
                                GC.Collect()
                                Diagnostics.Debug.Write("User expire")
                                User = Nothing
                                Return LoginStatus.Expire
                            End If


                            Crip = Nothing
                            rec.Close()
                            rec = Nothing
                            GC.Collect()

                            Return LoginStatus.Success
                        Else
                            rec.Close()
                            Return LoginStatus.WrongPassword
                        End If

                    End If
                    rec.MoveNext()
                Loop
                rec.Close()
                rec = Nothing
                Crip = Nothing
                GC.Collect()
                ' Reaching the end of the table means no login matched; this is reported as
                ' WrongPassword, as there is no separate unknown-user status.
                Return LoginStatus.WrongPassword
            End If
        Catch ex As Exception
            ' Any exception is written to debug output and shown in a message box, and control
            ' then falls through to return Problem.
            Diagnostics.Debug.Write("Login Error:" & Chr(13) & Chr(10) & ex.ToString)
            MsgBox(ex.ToString)
        End Try
        Return LoginStatus.Problem
    End Function

    ''' <summary>
    ''' Checks the credentials against XUSER only and returns the matching User, or Nothing for a
    ''' missing connection, an unknown login, a wrong password, expiry or any exception. Unlike
    ''' Login, it does not log out the current user, set mvarUser, check the licence or register a
    ''' session.
    ''' </summary>
    Public Function Authenticate(ByRef LoginId As String, ByRef Password As String) As User
        Dim cmnd As New Command
        Dim recUsers As Recordset
        Dim Crip As Criptor.Crip
        Dim UserLogin As String
        Dim Key As String
        Dim Dec_login As String
        Dim Dec_pwd As String
        Dim User As User
        Dim Security As String

        Try
            Crip = New Criptor.Crip

            If Application.DB_Connection Is Nothing Then
                Diagnostics.Debug.Write("Missing DB Connection")
                Return Nothing
            Else



                cmnd.ActiveConnection = CType(Application.DB_Connection, Connection)


                cmnd.CommandText = "select * from XUSER"

                recUsers = cmnd.Execute

                Do While Not recUsers.EOF

                    Key = CType(recUsers.Fields("USR_ID").Value, String)
                    UserLogin = CType(recUsers.Fields("LOGIN").Value, String)

                    Crip.Reset()
                    ' Uses the same key scheme as Login: the fixed login key paired with USR_ID
                    ' from its 13th character on.
                    Crip.SetKeyPair(Crip.String2Bytes("Good Morning"), Crip.String2Bytes(Key.Substring(12)))
                    Dec_login = Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(UserLogin), 15))


                    ' The password is decoded only for a row whose login matches. A wrong password
                    ' here moves on to the next row instead of ending the search, so a later row
                    ' with the same login can still succeed.
                    If LoginId.ToUpper = Dec_login.Trim.ToUpper Then

                        Crip.Reset()
                        Crip.SetKeyPair(Crip.String2Bytes("Open Sesames"), Crip.String2Bytes(Key.Substring(12)))
                        UserLogin = CType(recUsers.Fields("PASSWORD").Value, String)
                        ' The count argument here is the stored password's own length rather than
                        ' a fixed number.
                        Dec_pwd = Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(UserLogin), Len(UserLogin)))
                        Dec_pwd = FixDecryptedPassword(Dec_pwd)

                        If Password = Dec_pwd.Trim Then
                            Security = StrNull(recUsers.Fields("SECURITY").Value)
                            User = New User(Application)
                            User.Full_name = StrNull(recUsers.Fields("FULL_NAME").Value)
                            User.Ste_id = StrNull(recUsers.Fields("STE_ID").Value)
                            User.Ste_nm = StrNull(recUsers.Fields("STE_NM").Value)
                            User.Usr_id = StrNull(recUsers.Fields("USR_ID").Value)
                            User.Usr_nm = StrNull(recUsers.Fields("FULL_NAME").Value)
                            User.Rights(Security)
                            Crip = Nothing
                            recUsers.Close()
                            GC.Collect()
                            ' Expiry is compared with Date.Today, the start of the current day,
                            ' whereas Login compares with Date.Now.
                            If User.Expire > Date.Today Then Return User
                            Diagnostics.Debug.Write("User expire")
                            Return Nothing
                        End If
                    End If
                    recUsers.MoveNext()
                Loop
                recUsers.Close()
                recUsers = Nothing
                Crip = Nothing
                GC.Collect()
            End If
        Catch ex As Exception
            Diagnostics.Debug.Write("Authenticate Error:" & Chr(13) & Chr(10) & ex.ToString)
        End Try
        Return Nothing


    End Function

    ''' <summary>
    ''' Creates an XWEBUSER row for the given email, login and password, after making sure the WEB
    ''' USERS group exists. expireIndays sets how far ahead the stored expiry lies, and 0 means 100
    ''' years. Returns False if the group step or the insert fails; the exception is only written to
    ''' debug output.
    ''' </summary>
    Public Function CreateWebUser(ByVal email As String, ByVal UID As String, ByVal PWD As String, Optional ByVal expireIndays As Integer = 1) As Boolean
        Dim Security As String
        Dim Enc_login As String
        Dim cmdUsers As New Command
        Dim Password As String
        If Not SetWebGroup() Then Return False

        Try

            Dim Enc_pwd As String
            Dim Crip As Criptor.Crip

            Crip = New Criptor.Crip


            cmdUsers.ActiveConnection = CType(Application.DB_Connection, Connection)


            Dim Key As String

            ' One new id from GetGlobalID serves as usr_id and, from its 13th character on, as the
            ' key for every transform in this method, matching what Login derives from the stored
            ' USR_ID.
            Key = Application.SystemUtility.GetGlobalID

            Crip.Reset()
            Crip.SetKeyPair(Crip.String2Bytes("Good Morning"), Crip.String2Bytes(Key.Substring(12)))

            ' The login is padded with 20 spaces before the transform and trimmed after it, so
            ' "bob" goes in as 23 characters; Login trims the decoded value, so the padding does
            ' not affect matching.
            Password = UID + Space(20)
            Enc_login = Trim(Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(Password), 15)))

            Crip.Reset()
            Crip.SetKeyPair(Crip.String2Bytes("Open Sesames"), Crip.String2Bytes(Key.Substring(12)))
            ' The password gets the same padding; when it is read back, FixDecryptedPassword in
            ' Login and Authenticate keeps only the text before the first space.
            Password = PWD + Space(20)
            Enc_pwd = Trim(Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(Password), 10)))
            Dim expire As Date
            Crip.Reset()
            Crip.SetKeyPair(Crip.String2Bytes("PLACEHOLDER1"), Crip.String2Bytes(Key.Substring(12)))
            ' The security text is five vbLf-separated lines: the expiry as yyyyMMdd, a blank
            ' field, "000", "0" and the group name. Only the date differs between the branches:
            ' expireIndays = 30 stores the date 30 days from now, and 0 stores the date 100 years
            ' from now.
            If expireIndays = 0 Then
                expire = Date.Now
                expire = expire.AddYears(100)
                Password = expire.ToString("yyyyMMdd") & vbLf & _
                    "        " & vbLf & _
                    "000" & vbLf & _
                    "0" & vbLf & _
                    "WEB USERS"
            Else
                expire = Date.Now.AddDays(expireIndays)
                Password = expire.ToString("yyyyMMdd") & vbLf & _
                    "        " & vbLf & _
                    "000" & vbLf & _
                    "0" & vbLf & _
                    "WEB USERS"
            End If

            ' The whole security block is transformed over its full length under a third key pair,
            ' again paired with the id suffix.
            Security = Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(Password), Password.Length))


            ' The parameters are positional, so the 29 Append calls below must stay in the same
            ' order as the 29 columns listed here.
            cmdUsers.CommandText = "insert into xwebuser(usr_id,first_name,m_initial,last_name,full_name,generation,title,degree,position,department,descript,voice_area,voice_num,voice_ext,fax_area,fax_num,password,login,email,ste_id,ste_nm,createdate,createtime,changedate,changetime,security,sta_id,sta_nm,ilsaddress) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("usr_id", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Key))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("first_name", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 15, "Web User"))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("m_initial", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 1, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("last_name", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, "Web User"))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("full_name", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 35, "Web User for " & email))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("generation", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 4, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("title", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 5, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("degree", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 15, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("position", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("department", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, ""))
            ' User here is this manager's User property, so with no one logged in it creates an
            ' empty User; Left caps the text at the 50-character parameter size.
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("descript", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, Left("Created by " & User.Usr_id & " " & Trim(User.Usr_nm), 50)))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("voice_area", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 5, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("voice_num", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 10, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("voice_ext", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 6, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("fax_area", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 5, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("fax_num", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 10, ""))
            ' The transformed password and login are sent as fixed-width char parameters of 10 and
            ' 15 characters.
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("password", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 10, Enc_pwd))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("login", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 15, Enc_login))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("email", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, email))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("ste_id", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 8, Application.SystemUtility.SiteId))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("ste_nm", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 35, Application.SystemUtility.SiteName))
            ' The date and the time are stored separately: the date as adDBDate and the time as
            ' HH:mm:ss text.
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("createdate", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 8, Date.Now))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("createtime", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 14, Date.Now.ToString("HH:mm:ss")))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("changedate", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 8, Date.Now))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("changetime", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 14, Date.Now.ToString("HH:mm:ss")))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("security", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, 512, Security))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("sta_id", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 8, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("sta_nm", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 35, ""))
            cmdUsers.Parameters.Append(cmdUsers.CreateParameter("ilsaddress", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, ""))

            cmdUsers.Execute()

            Crip = Nothing
            GC.Collect()
            Return True
        Catch ex As Exception
            Diagnostics.Debug.Write(ex.ToString)
        End Try
        Return False
    End Function
    Public Sub New(ByVal Appl As Manager)
        mvarApplication = Appl
        Diagnostics.Debug.Write("Open Security")
    End Sub

    ''' <summary>
    ''' Makes sure a GROUPS row for WEB USERS exists, and inserts it with transformed rights if the
    ''' lookup finds nothing; an existing row is left as it is. Returns True unless an exception
    ''' occurs.
    ''' </summary>
    Private Function SetWebGroup() As Boolean

        Dim cmnd As New Command
        Dim group_name As String
        Dim rstGroups As ADODB.Recordset
        Dim rights As String
        Dim objCrypter As Criptor.Crip
        Dim save_rights As String

        Try
            ' The name carries trailing spaces to fill the fixed-width char parameter. The same
            ' padded text is used both to look up the row and as the key for the rights.
            group_name = "WEB USERS                     "
            ' The rights are stored as one tab-separated list of two entries.
            rights = "VIEWDOCS" & Chr(9) & "CREATEDOCS"
            objCrypter = New Criptor.Crip

            cmnd.ActiveConnection = CType(Application.DB_Connection, Connection)

            cmnd.CommandText = "select * from GROUPS where grpname=?"
            cmnd.Parameters.Append(cmnd.CreateParameter("gname", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, group_name))
            rstGroups = cmnd.Execute()
            If rstGroups.EOF Then
                'NOT FOUND, SO ADD IT**************************************************************
                objCrypter.Reset()
                objCrypter.SetKeyPair(objCrypter.String2Bytes("PLACEHOLDER2"), objCrypter.String2Bytes(group_name))
                save_rights = objCrypter.Bytes2String(objCrypter.TransformBuffer(objCrypter.String2Bytes(rights), rights.Length))

                objCrypter.Reset()

                ' A fresh Command is built because the first one already carries the lookup
                ' parameter, and the insert needs its own six parameters in column order.
                cmnd = Nothing
                cmnd = New Command

                cmnd.ActiveConnection = CType(Application.DB_Connection, Connection)

                cmnd.CommandText = "insert into GROUPS(GRPNAME,CHANGEDATE,CREATEDATE,DESCRIPT,DEPARTMENT,RIGHTS) values(?,?,?,?,?,?)"
                cmnd.Parameters.Append(cmnd.CreateParameter("GRPNAME", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, group_name))
                cmnd.Parameters.Append(cmnd.CreateParameter("CHANGEDATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 8, Date.Now))
                cmnd.Parameters.Append(cmnd.CreateParameter("CREATEDATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 8, Date.Now))
                cmnd.Parameters.Append(cmnd.CreateParameter("DESCRIPT", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 100, "Web users"))
                cmnd.Parameters.Append(cmnd.CreateParameter("DEPARTMENT", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, "Web"))
                cmnd.Parameters.Append(cmnd.CreateParameter("RIGHTS", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 1024, save_rights))
                rstGroups = cmnd.Execute()

            End If
            objCrypter = Nothing
            GC.Collect()
            Return True
        Catch ex As Exception
            Diagnostics.Debug.Write(ex.ToString & Chr(13) & Chr(10))
        End Try
        Return False
    End Function
End Class
