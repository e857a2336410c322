Imports ADODB

Public Class SOUsers

    ''' <summary>
    ''' Holds the SOUser objects built by RefreshUsers; Count and GetEnumerator both read this list
    ''' directly.
    ''' </summary>
    Private mvar_Col As New ArrayList
    Protected mvarApplication As Manager

    Public ReadOnly Property Application() As Manager
        Get
            Application = mvarApplication
        End Get
    End Property
    ''' <summary>
    ''' The user list is loaded at once, so the Manager must already have a working DB_Connection;
    ''' RefreshUsers has no handler, so a query error propagates out of the constructor.
    ''' </summary>
    Public Sub New(ByVal Appl As Manager)
        mvarApplication = Appl
        RefreshUsers()
    End Sub


    ''' <summary>
    ''' Returns the ArrayList's own enumerator, so calling RefreshUsers while a loop is still
    ''' running invalidates it.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator

        Return (mvar_Col.GetEnumerator)
    End Function

#Region "PROPERTIES"
    Public ReadOnly Property Count() As Integer
        Get
            Count = mvar_Col.Count
        End Get
    End Property


#End Region

#Region "Methods"
    Public Sub RefreshUsers()
        Dim cmnd As New Command
        Dim rstUsers As Recordset
        Dim Crip As New Criptor.Crip
        Dim User As SOUser
        Dim Login As String
        ' Clearing first makes a refresh replace the list rather than add a second copy of every
        ' row.
        mvar_Col.Clear()
        cmnd.ActiveConnection = CType(Application.DB_Connection, Connection)
        cmnd.CommandText = "select * from XUSER"
        Diagnostics.Debug.Write("Login Regular User")
        rstUsers = cmnd.Execute()
        Do While Not rstUsers.EOF
            User = New SOUser
            ' Usr_id is read before the login is decoded because the key comes from it:
            ' Mid(...,13) takes the text from the 13th character on, so a 16-character id yields
            ' its last 4 characters.
            User.Usr_id = StrNull(rstUsers.Fields("USR_ID").Value)
            Login = StrNull(rstUsers.Fields("LOGIN").Value)
            Crip.Reset()
            Crip.SetKeyPair(Crip.String2Bytes("Good Morning"), Crip.String2Bytes(Mid(User.Usr_id, 13)))
            User.UserLogin = Crip.Bytes2String(Crip.TransformBuffer(Crip.String2Bytes(Login), 15)).Trim




            User.Full_name = StrNull(rstUsers.Fields("FULL_NAME").Value)
            User.Ste_id = StrNull(rstUsers.Fields("STE_ID").Value)
            User.Ste_nm = StrNull(rstUsers.Fields("STE_NM").Value)
            User.Usr_id = StrNull(rstUsers.Fields("USR_ID").Value)
            User.Usr_nm = StrNull(rstUsers.Fields("FULL_NAME").Value)
            User.EMail = StrNull(rstUsers.Fields("EMAIL").Value)
            mvar_Col.Add(User)
            rstUsers.MoveNext()
        Loop
        rstUsers.Close()
        rstUsers = Nothing
        Crip = Nothing
        GC.Collect()
    End Sub
#End Region

End Class
