Imports ADODB
Imports System.IO

Public Class FldFilter
    Public AllFld As Boolean
    Public Description As String
    Public SourceSite As String
    Public InActive As Boolean
    Public Active As Boolean
    Public AfterDate As String
    Public BeforeDate As String
    Public VisualID As String
    Public Filled As Boolean
    Public Status As String
    Public DocDescription As String
    Public DocKeyWords As String
    Public Sub New()
        AllFld = False
        Description = ""
        SourceSite = ""
        InActive = False
        Active = True
        AfterDate = ""
        BeforeDate = ""
        VisualID = ""
        Filled = False
        Status = ""
    End Sub

    Public Sub Clear()
        AllFld = False
        Description = ""
        SourceSite = ""
        InActive = False
        Active = True
        AfterDate = ""
        BeforeDate = ""
        VisualID = ""
        Filled = False
        Status = ""
        DocDescription = ""
        DocKeyWords = ""
    End Sub
End Class

Public Class FldDocument
    Public Createdate As String = ""
    Public Createtime As String = ""
    Public Changedate As String = ""
    Public Changetime As String = ""
    Public Descript As String = ""
    Public Inactive As Boolean = False
    Public Src_ste_id As String = ""
    Public Src_ste_nm As String = ""
    Public Usr_ste_id As String = ""
    Public Usr_ste_nm As String = ""
    Public Visible_id As String = ""
    Public Notes As String = ""
    Public FirstName As String = ""
    Public MiddleName As String = ""
    Public LastName As String = ""
    Public ToCreate As Boolean = False
    Public Remote As Boolean = False
    
    Public DataGroup As String = ""
    Private mvarFld_id As String = ""
    Private mvarIsOpen As Boolean = False

    Public Property IsOpen() As Boolean
        Get
            IsOpen = mvarIsOpen
        End Get
        Set(ByVal Value As Boolean)
            mvarIsOpen = Value
        End Set
    End Property
    Public Property Fld_id() As String
        Get
            Fld_id = mvarFld_id
        End Get
        Set(ByVal Value As String)
            mvarFld_id = Value
        End Set
    End Property

    Private mvarLocation As String
    Public Property Location() As String
        Get
            Location = mvarLocation
        End Get
        Set(ByVal Value As String)
            mvarLocation = Value
        End Set
    End Property
    
End Class

Public Class Folder
    Inherits FldDocument

    Private mvarDocuments As Documents
    Private mvarLocation As String
    Private mvarFolders As Folders

    Public Sub New(ByVal Folders As Folders)
        MyBase.New()
        If Not (Folders Is Nothing) Then
            mvarFolders = Folders
            Me.Fld_id = mvarFolders.Application.SystemUtility.GetGlobalID
        End If
    End Sub

    Public Property Folders() As Folders
        Get
            Folders = mvarFolders
        End Get
        Set(ByVal Value As Folders)
            mvarFolders = Value
        End Set
    End Property

    Public Overloads Property Location() As String
        Get
            If mvarLocation = "" And Not (Me.Folders Is Nothing) Then
                mvarLocation = "P" & Base32(System.DateTime.Now.Year + System.DateTime.Now.Month + System.DateTime.Now.Day + System.DateTime.Now.Hour + System.DateTime.Now.Minute + System.DateTime.Now.Second + System.DateTime.Now.Millisecond)
                Do While System.IO.File.Exists(Me.Folders.Application.SystemUtility.DocumentPath & mvarLocation)
                    mvarLocation = "P" & Base32(System.DateTime.Now.Year + System.DateTime.Now.Month + System.DateTime.Now.Day + System.DateTime.Now.Hour + System.DateTime.Now.Minute + System.DateTime.Now.Second + System.DateTime.Now.Millisecond)
                Loop
                System.IO.Directory.CreateDirectory(Me.Folders.Application.SystemUtility.DocumentPath & mvarLocation)
            End If
            Location = mvarLocation
        End Get
        Set(ByVal Value As String)
            mvarLocation = Value
        End Set
    End Property

    Public Sub Close()
        If Not (mvarDocuments Is Nothing) Then
            mvarDocuments.Close()
            mvarDocuments = Nothing
        End If
        Me.IsOpen = False
        System.GC.Collect()
    End Sub

    Public ReadOnly Property Documents() As Documents
        Get
            If mvarDocuments Is Nothing And Not (Me.Folders Is Nothing) Then
                mvarDocuments = New Documents(Me)
            End If
            Return mvarDocuments
        End Get
    End Property

    Public Function Update() As Boolean
        Dim rs As New Recordset
        Try

            If Not (Me.Folders Is Nothing) Then
                If Me.Folders.Application.SecurityManager.User.HasRight("EDITFOLDER") Then
                    Dim cmd As New ADODB.Command
                    cmd.ActiveConnection = Me.Folders.Application.DB_Connection
                    cmd.CommandText = "select * from FOLDER where FLD_ID=?"
                    cmd.Parameters.Append(cmd.CreateParameter("FLD_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Me.Fld_id))
                    rs.Open(cmd, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    If Not rs.EOF Then
                        rs.Fields("visible_id").Value = Me.Visible_id
                        rs.Fields("Descript").Value = Me.Descript
                        rs.Fields("Comments").Value = Me.Notes
                        rs.Fields("Inactive").Value = Me.Inactive
                        rs.Fields("Changedate").Value = System.DateTime.Now
                        rs.Fields("Changetime").Value = System.DateTime.Now.ToString("HH:mm:ss")
                        rs.Update()
                        Return True
                    End If
                End If
            End If

            Return False
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
        Return False
    End Function

End Class
