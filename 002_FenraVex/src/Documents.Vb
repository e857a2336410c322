Imports ADODB

Public Class Documents

    Private mvar_Folder As Folder
    Private mvarDocument As Document
    Private mvar_Col As New System.Collections.ArrayList
    Private mvar_ColHash As New System.Collections.Hashtable
    Public OrderBy As DocumentSortBy = DocumentSortBy.CreationDate
    Public SessionID As String = ""
    Public ViewMode As VMode = VMode.LARGE

    Public Sub New(ByVal Folder As Folder)
        mvar_Folder = Folder
        Me.RefreshDocuments()
    End Sub

#Region "Properties"
    Public Property Folder() As Folder
        Get
            Folder = mvar_Folder
        End Get
        Set(ByVal Value As Folder)
            mvar_Folder = Value
        End Set
    End Property

    Public ReadOnly Property Document() As Document
        Get
            Document = mvarDocument
        End Get
    End Property

    Public ReadOnly Property Document(ByVal Doc_id As String) As Document
        Get
            Document = Item(Doc_id)
        End Get
    End Property


    Public ReadOnly Property Count() As Integer
        Get
            Count = mvar_Col.Count
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal Doc_id As String) As Document
        Get
            If Not (mvarDocument Is Nothing) Then
                mvarDocument.Close()
                mvarDocument = Nothing
            End If

            If Doc_id Is Nothing Then
                mvarDocument = Nothing
                Return Nothing
            End If

            If Doc_id = "" Then
                mvarDocument = Nothing
                Return Nothing
            End If

            Item = Nothing

            Item = CType(mvar_ColHash.Item(Doc_id), Document)

            If Not (Item Is Nothing) Then
                mvarDocument = Item
                Item.Documents = Me
                Item.IsOpen = True

                Me.LogData("open document")
            Else
                mvarDocument = Nothing
            End If

        End Get
    End Property
#End Region

#Region "Methods"
    Public Sub Close()
        If Not (mvarDocument Is Nothing) Then
            mvarDocument.Close()
        End If

        If Not (mvar_Col Is Nothing) Then
            mvar_Col.Clear()
            mvar_ColHash.Clear()
        End If
        mvarDocument = Nothing
        System.GC.Collect()
    End Sub

    Private Sub LogData(ByRef action As String)
        Try
            Dim rs As New ADODB.Recordset
            rs.Open("AUDIT", Me.Folder.Folders.Application.DB_Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdTable)
            rs.AddNew()
            rs.Fields("usr_id").Value = Me.Folder.Folders.Application.SecurityManager.User.Usr_id
            rs.Fields("usr_nm").Value = Me.Folder.Folders.Application.SecurityManager.User.Usr_nm
            rs.Fields("createdate").Value = System.DateTime.Now
            rs.Fields("createtime").Value = System.DateTime.Now.ToString("HH:mm:ss")
            rs.Fields("action").Value = action
            rs.Fields("fld_id").Value = Me.Folder.Folders.Application.Folders.Folder.fld_id
            rs.Fields("doc_id").Value = Me.Document.Doc_id
            rs.Fields("ste_id").Value = Me.Folder.Folders.Application.SecurityManager.User.ste_id
            rs.Update()
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
    End Sub

    ' Add Document
    Public Function Add(ByRef Document As Document) As Document
        Try
            If Me.Folder.Folders.Application.SecurityManager.User.HasRight("CREATEDOCS") Then
            Else
                Return Nothing
            End If
            Dim recSet As New Recordset
            Document.Createdate = System.DateTime.Now
            Document.Createtime = System.DateTime.Now.ToString("HH:mm:ss")
            Document.Session = System.DateTime.Now.ToString("yyyyMMdd")
            Document.Changedate = System.DateTime.Now
            Document.Changetime = System.DateTime.Now.ToString("HH:mm:ss")
            Document.Fld_id = Me.Folder.Fld_id


            recSet.Open("XDOC", Me.Folder.Folders.Application.DB_Connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

            recSet.AddNew()
            recSet.Fields("fld_id").Value = Me.Folder.fld_id
            recSet.Fields("doc_id").Value = Document.Doc_id
            recSet.Fields("visible_id").Value = Document.Visible_id

            recSet.Fields("Usr_ste_id").Value = Me.Folder.folders.Application.SecurityManager.User.ste_id
            recSet.Fields("Usr_ste_nm").Value = Me.Folder.folders.Application.SecurityManager.User.ste_nm
            recSet.Fields("Src_usr_id").Value = Me.Folder.folders.Application.SecurityManager.User.Usr_id
            recSet.Fields("Src_usr_nm").Value = Me.Folder.folders.Application.SecurityManager.User.full_name
            recSet.Fields("Datagroup").Value = Me.Folder.folders.Application.SystemUtility.DatagroupId
            recSet.Fields("Src_ste_id").Value = Me.Folder.folders.Application.SystemUtility.SiteId
            recSet.Fields("Src_ste_nm").Value = Me.Folder.folders.Application.SystemUtility.SiteName
            recSet.Fields("Src_sta_id").Value = Me.Folder.folders.Application.SystemUtility.StationId

            recSet.Fields("Createdate").Value = Document.Createdate
            recSet.Fields("Createtime").Value = Document.Createtime
            recSet.Fields("Changedate").Value = Document.Changedate
            recSet.Fields("Changetime").Value = Document.Changetime
            recSet.Fields("Session").Value = Document.Session
            recSet.Fields("Series").Value = 1
            recSet.Fields("Referenced").Value = False
            recSet.Fields("Noforward").Value = False
            recSet.Fields("Remote").Value = False
            recSet.Fields("Isnew").Value = True
            recSet.Fields("Location").Value = Document.Location
            recSet.Fields("Descript").Value = Document.Descript
            recSet.Fields("Comments").Value = Document.Comments
            recSet.Fields("Keywords").Value = Document.Keywords
            recSet.Fields("Source").Value = Document.Source
            recSet.Fields("Parent_Doc").Value = ""
            recSet.Fields("Status").Value = ""


            recSet.Fields("Arc_Vol").Value = ""
            recSet.Fields("Arc_Ext").Value = ""
            recSet.Fields("Password").Value = ""
            recSet.Fields("Master_doc").Value = ""
            recSet.Fields("Inactive").Value = False
            recSet.Fields("Archived").Value = False
            recSet.Fields("Mag_Power").Value = 0
            recSet.Fields("pxpermm").Value = 0
            recSet.Fields("pxerr").Value = 0
            recSet.Fields("pypermm").Value = 0
            recSet.Fields("pyerr").Value = 0
            recSet.Fields("doctype").Value = Document.DocType
            recSet.Fields("Templateid").Value = Document.Template_id

            recSet.Update()

            mvar_Col.Add(Document)
            mvar_ColHash.Add(Document.Doc_id, Document)

            Add = Me.Item(Document.Doc_id)
            Exit Function
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
        Add = Nothing
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator
        GetEnumerator = mvar_Col.GetEnumerator
    End Function

    Public Enum DocumentSortBy
        Description
        Source
        ID
        Session
        CreationDate
        ChangeDate
        CreatingSite
        CreatingUser
    End Enum

    Public Enum VMode
        DETAIL
        LARGE
        GROUP
        GROUPS
    End Enum

    Public Function RefreshDocuments() As Boolean

        mvar_Col.Clear()
        mvar_ColHash.Clear()
        If Me.Folder.Folders.Application.SecurityManager.User.HasRight("VIEWDOCS") Then
        Else
            Exit Function
        End If
        Dim mCommand As New ADODB.Command
        mCommand.ActiveConnection = Me.Folder.Folders.Application.DB_Connection
        Select Case Me.ViewMode
            Case VMode.DETAIL, VMode.LARGE, VMode.GROUP
                If Me.SessionID = "" Then
                    mCommand.CommandText = "select * from xdoc where fld_id=?"
                    mCommand.Parameters.Append(mCommand.CreateParameter("FLD_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Me.Folder.Fld_id))
                    Select Case Me.OrderBy
                        Case DocumentSortBy.ChangeDate
                            mCommand.CommandText = mCommand.CommandText & " order by Changedate"
                        Case DocumentSortBy.CreatingSite
                            mCommand.CommandText = mCommand.CommandText & " order by Src_ste_nm"
                        Case DocumentSortBy.CreatingUser
                            mCommand.CommandText = mCommand.CommandText & " order by Src_usr_nm"
                        Case DocumentSortBy.CreationDate
                            mCommand.CommandText = mCommand.CommandText & " order by createdate"
                        Case DocumentSortBy.Description
                            mCommand.CommandText = mCommand.CommandText & " order by Descript"
                        Case DocumentSortBy.ID
                            mCommand.CommandText = mCommand.CommandText & " order by Visible_id"
                        Case DocumentSortBy.Session
                            mCommand.CommandText = mCommand.CommandText & " order by Session"
                        Case DocumentSortBy.Source
                            mCommand.CommandText = mCommand.CommandText & " order by Source"
                    End Select
                Else
                    mCommand.CommandText = "select * from xdoc where fld_id=? and session=?"
                    mCommand.Parameters.Append(mCommand.CreateParameter("FLD_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Me.Folder.Fld_id))
                    mCommand.Parameters.Append(mCommand.CreateParameter("Session", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Me.SessionID))
                    Me.ViewMode = VMode.GROUPS
                End If
            Case VMode.GROUPS
                mCommand.CommandText = "select * from xdoc where fld_id=? group by session"
                mCommand.Parameters.Append(mCommand.CreateParameter("FLD_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Me.Folder.Fld_id))
                Me.ViewMode = VMode.GROUP
        End Select

        Dim recSet As ADODB.Recordset
        recSet = mCommand.Execute
        Dim doc As Document
        Do While Not recSet.EOF
            doc = New Document(Me)
            doc.IsOpen = False
            doc.CanEdit = False
            doc.Doc_id = StrNull(recSet.Fields("Doc_id").Value)
            doc.Changedate = StrNull(recSet.Fields("Changedate").Value)
            doc.Changetime = StrNull(recSet.Fields("Changetime").Value)
            doc.Comments = StrNull(recSet.Fields("Comments").Value)
            doc.Createdate = StrNull(recSet.Fields("Createdate").Value)
            doc.Createtime = StrNull(recSet.Fields("Createtime").Value)
            doc.Descript = StrNull(recSet.Fields("Descript").Value)
            doc.Fld_id = Me.Folder.Fld_id
            doc.Keywords = StrNull(recSet.Fields("Keywords").Value)
            doc.Mag_power = StrNull(recSet.Fields("Mag_power").Value)
            doc.Remote = CBool(recSet.Fields("Remote").Value)
            doc.RemoteCanRecalibrate = False
            doc.Series = StrNull(recSet.Fields("Series").Value)
            doc.Session = StrNull(recSet.Fields("Session").Value)
            doc.Source = StrNull(recSet.Fields("Source").Value)
            doc.Src_sta_id = StrNull(recSet.Fields("Src_sta_id").Value)
            doc.Src_ste_id = StrNull(recSet.Fields("Src_ste_id").Value)
            doc.Src_ste_nm = StrNull(recSet.Fields("Src_ste_nm").Value)
            doc.Src_usr_id = StrNull(recSet.Fields("Src_usr_id").Value)
            doc.Src_usr_nm = StrNull(recSet.Fields("Src_usr_nm").Value)
            doc.DocType = StrNull(recSet.Fields("DocType").Value)
            doc.Usr_ste_id = StrNull(recSet.Fields("Usr_ste_id").Value)
            doc.Usr_ste_nm = StrNull(recSet.Fields("Usr_ste_nm").Value)
            doc.Visible_id = StrNull(recSet.Fields("Visible_id").Value)
            doc.Template_id = StrNull(recSet.Fields("Templateid").Value)
            doc.Datagroup = StrNull(recSet.Fields("Datagroup").Value)
            doc.Location = StrNull(recSet.Fields("Location").Value)
            mvar_Col.Add(doc)
            mvar_ColHash.Add(doc.Doc_id, doc)
            recSet.MoveNext()
        Loop
        recSet.Close()
    End Function

    Public Function LocateDoc_id(ByVal id As String) As DocDocument

        Return Me.Item(id)

    End Function

#End Region

End Class
