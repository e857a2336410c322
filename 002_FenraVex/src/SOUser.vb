Option Strict On
Public Class SOUser
    ''' <summary>
    ''' Every backing field starts as an empty string, so each property getter returns "" rather
    ''' than Nothing until a value is assigned.
    ''' </summary>
    Private mvarFull_name As String = ""
    Private mvarSte_id As String = ""
    Private mvarSte_nm As String = ""
    Private mvarUsr_id As String = ""
    Private mvarUsr_nm As String = ""
    Private mvarUserLogin As String = ""

    ''' <summary>
    ''' Unlike the properties, EMail is a bare public field with no initializer, so it stays Nothing
    ''' until a loader such as SOUsers.RefreshUsers sets it from the EMAIL column.
    ''' </summary>
    Public EMail As String

#Region " PROPERTIES "

    Public Property UserLogin() As String
        Get
            UserLogin = mvarUserLogin
        End Get
        Set(ByVal Value As String)
            mvarUserLogin = Value
        End Set
    End Property

    ''' <summary>
    ''' Usr_nm and Full_name are kept separately, but SOUsers.RefreshUsers fills both from the same
    ''' FULL_NAME column, so after a refresh they hold the same text.
    ''' </summary>
    Public Property Usr_nm() As String
        Get
            Usr_nm = mvarUsr_nm
        End Get
        Set(ByVal Value As String)
            mvarUsr_nm = Value
        End Set
    End Property

    Public Property Usr_id() As String
        Get
            Usr_id = mvarUsr_id
        End Get
        Set(ByVal Value As String)
            mvarUsr_id = Value
        End Set
    End Property

    Public Property Ste_nm() As String
        Get
            Ste_nm = mvarSte_nm
        End Get
        Set(ByVal Value As String)
            mvarSte_nm = Value
        End Set
    End Property


    Public Property Ste_id() As String
        Get
            Ste_id = mvarSte_id
        End Get
        Set(ByVal Value As String)
            mvarSte_id = Value
        End Set
    End Property

    Public Property Full_name() As String
        Get
            Full_name = mvarFull_name
        End Get
        Set(ByVal Value As String)
            mvarFull_name = Value
        End Set
    End Property

#End Region

End Class
