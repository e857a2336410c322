' Holds the metadata of one document record, with runtime state, in DocDocument; Document extends
' it with a link to its owning Documents collection. Document builds an absolute file path from
' the application's document path, the folder location and its own Location. It writes its fields
' back to the existing XDOC row through an ADODB recordset. A Document built with a collection
' gets a new global ID, while the parameterless constructor leaves Doc_id empty and Update idle
' until Documents is set.
Imports ADODB
Imports System.IO
Imports System.IO.Directory
Public Class DocDocument
    Public Changedate As Date
    Public Changetime As String = ""
    Public Comments As String = ""
    Public Createdate As String = ""
    Public Createtime As String = ""
    Public Descript As String = ""
    Public Fld_id As String = ""
    Public Keywords As String = ""
    Public Location As String = ""
    Public Mag_power As String = ""
    Public Remote As Boolean = False
    Public RemoteCanRecalibrate As Boolean = False
    Public Series As String = ""
    Public Session As String = ""
    Public Source As String = ""
    Public Src_sta_id As String = ""
    Public Src_ste_id As String = ""
    Public Src_ste_nm As String = ""
    Public Src_usr_id As String = ""
    Public Src_usr_nm As String = ""
    Public DocType As String = ""
    Public Usr_ste_id As String = ""
    Public Usr_ste_nm As String = ""
    Public Visible_id As String = ""

    Public Template_id As String = ""
    'Runtime Variables
    Public IsOpen As Boolean = False
    ''' <summary>
    ''' Update saves this flag to the Isnew column; nothing in this code clears it.
    ''' </summary>
    Public IsNew As Boolean = True
    Public Datagroup As String = ""
    Private mvarDoc_id As String = ""
    Public Property AbsLocation() As String
        Get
            Return mvar_AbsLocation
        End Get
        Set(ByVal Value As String)
            mvar_AbsLocation = Value
        End Set
    End Property
    Public Property Doc_id() As String
        Get
            Return mvarDoc_id
        End Get
        Set(ByVal Value As String)
            mvarDoc_id = Value
        End Set
    End Property
    Private mvarTempFile As String = ""
    ''' <summary>
    ''' Setting a different path, or an empty string, deletes any file at the previous path; setting
    ''' the same non-empty path keeps it. A failed delete is only written to debug output, and the
    ''' new value is stored anyway.
    ''' </summary>
    Public Property TempFile() As String
        Get
            Return mvarTempFile
        End Get
        Set(ByVal Value As String)
            Try
                If mvarTempFile <> Value Or Value = "" Then
                    If IO.File.Exists(mvarTempFile) Then IO.File.Delete(mvarTempFile)
                End If
            Catch exc As Exception
                Debug.Write(exc.ToString)
            End Try

            mvarTempFile = Value
        End Set
    End Property
    Private mvar_AbsLocation As String
End Class

Public Class Document
    Inherits DocDocument
    ''' <summary>
    ''' This field is separate from the base class's private field. The property below hides the
    ''' base AbsLocation, so which value is read depends on whether the reference is typed as
    ''' Document or DocDocument.
    ''' </summary>
    Private mvar_AbsLocation As String
    Public Overloads Property AbsLocation() As String
        Get
            ' The path is built on first read and cached, so later changes to Location are not
            ' picked up while the cache is non-empty. No separator is added after DocumentPath;
            ' for example "C:\Data\" + "F1" + "\" + "x.tif" gives "C:\Data\F1\x.tif".
            If mvar_AbsLocation = "" Then
                If Not Location = "" Then mvar_AbsLocation = Documents.Folder.Folders.Application.SystemUtility.DocumentPath + Documents.Folder.Folders.Application.Folders.Folder.Location + "\" + Location
            End If
            Return mvar_AbsLocation
        End Get
        Set(ByVal Value As String)
            mvar_AbsLocation = Value
        End Set
    End Property
    Public Sub New(ByVal Documents As Documents)
        If Not Documents Is Nothing Then
            mvarDocuments = Documents
            ' A new ID is only assigned when a collection is supplied.
            Me.Doc_id = Documents.Folder.Folders.Application.SystemUtility.GetGlobalID
        End If
    End Sub
    Public Sub New()
        'for editor
    End Sub
    Private mvarDocuments As FenraVex.Documents 'local copy

    Public Property Documents() As FenraVex.Documents
        Get
            Return mvarDocuments
        End Get
        Set(ByVal Value As FenraVex.Documents)
            mvarDocuments = Value
        End Set
    End Property
    Private mvarCanEdit As Boolean = False 'local copy
    Public Property CanEdit() As Boolean
        Get
            Return mvarCanEdit
        End Get
        Set(ByVal Value As Boolean)
            mvarCanEdit = Value
        End Set
    End Property
    ''' <summary>
    ''' This starts as an empty string rather than Nothing; Close resets it to Nothing.
    ''' </summary>
    Public Sibling As Object = ""
    Public Sub Close()
        If Not Sibling Is Nothing Then
            Sibling = Nothing
        End If
        IsOpen = False
    End Sub

    Public Sub SetPixPerMM(ByVal pxpermm As Double, ByVal pypermm As Double, ByVal pxerr As Integer, ByVal pyerr As Integer)

    End Sub
    Public Sub Update()
        Try
            ' The database connection is reached through the collection, so without one there is
            ' nothing to write to.
            If mvarDocuments Is Nothing Then Exit Sub
            Dim rs As New Recordset
            ' A keyset cursor with optimistic locking makes the row writable. Single quotes in the
            ' ID are doubled so it stays a literal. There is no AddNew, so the row must already
            ' exist; with no match, the first field assignment raises and control goes to the
            ' Catch block.
            rs.Open("select * from XDOC where DOC_ID='" & Replace(Doc_id, "'", "''") & "'", Me.Documents.Folder.Folders.Application.DB_Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

            rs.Fields("fld_id").Value = Me.Fld_id
            rs.Fields("doc_id").Value = Doc_id
            rs.Fields("visible_id").Value = Me.Visible_id
            rs.Fields("Usr_ste_id").Value = Me.Usr_ste_id
            rs.Fields("Usr_ste_nm").Value = Me.Usr_ste_nm
            rs.Fields("Src_usr_id").Value = Me.Src_usr_id
            rs.Fields("Src_usr_nm").Value = Me.Src_usr_nm
            rs.Fields("Datagroup").Value = Me.Datagroup

            rs.Fields("Src_ste_id").Value = Me.Src_ste_id
            rs.Fields("Src_ste_nm").Value = Me.Src_ste_nm
            rs.Fields("Src_sta_id").Value = Me.Src_sta_id
            rs.Fields("Createdate").Value = Me.Createdate
            rs.Fields("Createtime").Value = Me.Createtime

            ' The change stamp comes from the clock, not from the Changedate and Changetime
            ' fields. Changetime uses the 24-hour form, for example 14:05:09.
            rs.Fields("Changedate").Value = Date.Now
            rs.Fields("Changetime").Value = Date.Now.ToString("HH:mm:ss")
            rs.Fields("Session").Value = Me.Session
            rs.Fields("Series").Value = Me.Series
            rs.Fields("Remote").Value = Me.Remote
            rs.Fields("Isnew").Value = Me.IsNew
            rs.Fields("Location").Value = Me.Location
            rs.Fields("Descript").Value = Me.Descript
            rs.Fields("Comments").Value = Me.Comments
            rs.Fields("Keywords").Value = Me.Keywords
            rs.Fields("Source").Value = Me.Source
            rs.Fields("doctype").Value = Me.DocType
            ' The Template_id property maps to the column named Templateid.
            rs.Fields("Templateid").Value = Me.Template_id
            rs.Update()
            rs.Close()
        Catch exc As Exception
            ' Errors are only printed to debug output, so callers cannot tell whether the row was
            ' saved.
            Debug.Print(exc.ToString)
        End Try
    End Sub

End Class
