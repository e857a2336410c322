Option Strict Off
Option Explicit On 
Imports ADODB
''' <summary>
''' Keeps an in-memory list of folder rows read from the FOLDER table and tracks one current folder,
''' chosen through Item. New folders and audit rows are written through the Manager's ADO
''' connection.
''' </summary>
Public Class Folders
    'local variable(s) to hold property value(s)
    Public Enum FolderSortBy
        Name
        ID
        CreatedBY
        Created
    End Enum
    ''' <summary>
    ''' Manager that supplies the database connection, security user, site data and XLink used by
    ''' every query here.
    ''' </summary>
    Protected mvarApplication As Manager
    ''' <summary>
    ''' The current folder. Item replaces it and closes the previous one first, and Close clears it.
    ''' </summary>
    Protected mvarFolder As Folder
    Protected mvarFilter As FldFilter
    ''' <summary>
    ''' Read only inside RefreshFolders, so a new value takes effect on the next refresh rather than
    ''' at once.
    ''' </summary>
    Public SortBy As FolderSortBy = FolderSortBy.Name
    'local variable to hold collection
    Private mvar_Col As New ArrayList

    ''' <summary>
    ''' Loads folders at once, so Manager must already hold its connection and user. If there is no
    ''' security user, the list stays empty.
    ''' </summary>
    Public Sub New(ByVal Appl As Manager)
        mvarApplication = Appl
        RefreshFolders()
    End Sub

    ''' <summary>
    ''' Reading never gives Nothing, because an empty FldFilter is created on first access.
    ''' Assigning a filter reruns the query immediately.
    ''' </summary>
    Public Property Filter() As FldFilter
        Get
            If mvarFilter Is Nothing Then
                mvarFilter = New FldFilter
            End If
            Filter = mvarFilter
        End Get
        Set(ByVal value As FldFilter)
            If Not mvarFilter Is Nothing Then
                mvarFilter = Nothing
            End If
            mvarFilter = value
            RefreshFolders()
        End Set
    End Property

    Public ReadOnly Property Application() As Manager
        'used when retrieving value of a property, on the right side of an assignment.
        Get
            Application = mvarApplication
        End Get
    End Property

    ''' <summary>
    ''' When no folder is current, a new empty Folder is created and kept, so callers never receive
    ''' Nothing here.
    ''' </summary>
    Public ReadOnly Property Folder() As Folder
        'used when retrieving value of a property, on the right side of an assignment.
        Get
            If mvarFolder Is Nothing Then
                mvarFolder = New Folder(Nothing)
            End If
            Folder = mvarFolder
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        'used when retrieving the number of elements in the
        'collection. Syntax: Debug.Print x.Count
        Get
            Count = mvar_Col.Count
        End Get
    End Property


    ''' <summary>
    ''' Empties the list and closes the current folder. RefreshFolders must run again before the
    ''' collection holds folders.
    ''' </summary>
    Public Sub Close()
        If Not mvar_Col Is Nothing Then
            mvar_Col.Clear()
        End If
        If Not mvarFolder Is Nothing Then mvarFolder.Close()
        mvarFolder = Nothing
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Inserts a FOLDER row built from the given folder plus site, user and time data, appends the
    ''' same object to the list and returns it as the new current folder. The caller must fill
    ''' Fld_id, because it is written as given and used to find the folder again.
    ''' </summary>
    Public Function Add(ByVal Folder As Folder) As Folder
        Dim rs As New Recordset

        Try

            ' Without the CREATEFOLDER right nothing is written and Nothing is returned. Any
            ' database error goes only to the debug output and also yields Nothing.
            If Application.SecurityManager.User.HasRight("CREATEFOLDER") Then

                rs.Open("FOLDER", Application.DB_Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdTable)
                rs.AddNew()
                rs.Fields("fld_id").Value = Folder.Fld_id
                rs.Fields("Src_ste_id").Value = Application.SystemUtility.SiteId
                rs.Fields("Src_ste_nm").Value = Application.SystemUtility.SiteName
                rs.Fields("Src_sta_id").Value = Application.SystemUtility.StationId
                ' Date and time are stored in separate columns, with the time as 24-hour text such
                ' as 14:05:09.
                rs.Fields("Changedate").Value = Date.Now
                rs.Fields("Changetime").Value = Date.Now.ToString("HH:mm:ss")
                rs.Fields("Location").Value = Folder.Location
                rs.Fields("visible_id").Value = Folder.Visible_id
                rs.Fields("Descript").Value = Folder.Descript
                rs.Fields("Createdate").Value = Date.Now
                rs.Fields("Createtime").Value = Date.Now.ToString("HH:mm:ss")
                rs.Fields("Password").Value = ""
                rs.Fields("Status").Value = ""
                rs.Fields("Inactive").Value = False
                rs.Fields("Remote").Value = Folder.Remote
                rs.Fields("Archived").Value = False
                rs.Fields("Arc_Vol").Value = ""
                rs.Fields("Arc_Ext").Value = ""
                rs.Fields("Comments").value = Folder.Notes
                rs.Fields("Src_usr_id").Value = Application.SecurityManager.User.Usr_id
                rs.Fields("Src_usr_nm").Value = Application.SecurityManager.User.Full_name
                rs.Fields("Usr_ste_id").Value = Application.SecurityManager.User.Ste_id
                rs.Fields("Usr_ste_nm").Value = Application.SecurityManager.User.Ste_nm
                rs.Fields("Datagroup").Value = Application.SystemUtility.DatagroupId
                rs.Fields("rcv_ste_id").Value = Application.SystemUtility.SiteId
                rs.Fields("org_ste_id").Value = ""
                rs.Fields("org_ste_nm").Value = ""

                rs.Update()
                rs.Close()
                ' The result comes back through Item, so the new folder becomes current and gets
                ' its back-reference and IsOpen flag. If the list already held a folder with the
                ' same Fld_id, that earlier one is found first and returned.
                mvar_Col.Add(Folder)
                'return the object created
                Return Me.Item(Folder.Fld_id)
            Else
                Return Nothing
            End If
        Catch ex As Exception

            Debug.Write(ex.ToString)

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Linear search by Fld_id, with side effects. The previous current folder is closed even when
    ''' the id is not found. A match becomes current, gets this collection as its Folders and is
    ''' marked open; a missing id leaves no current folder.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Fld_id As String) As Folder
        'used when referencing an element in the collection
        Get
            ' An empty or Nothing id returns before the search and leaves the current folder
            ' untouched.
            If Fld_id Is Nothing OrElse Fld_id = "" Then
                Return Nothing
            End If

            Dim Fld As Folder
            Dim mvarFld As Folder = Nothing

            For Each Fld In mvar_Col
                If Fld_id = Fld.Fld_id Then
                    mvarFld = Fld
                    Exit For

                End If
            Next
            Fld = Nothing
            ' Closing happens before reassignment, so asking for the folder that is already
            ' current closes it and then marks it open again.
            If Not mvarFolder Is Nothing Then mvarFolder.Close()
            If Not mvarFld Is Nothing Then
                mvarFolder = mvarFld
                mvarFld.Folders = Me
                mvarFld.IsOpen = True
            Else
                mvarFolder = Nothing
            End If

            Return mvarFld

        End Get
    End Property


    ''' <summary>
    ''' Appends one AUDIT row for the signed-in user. The folder id comes from
    ''' Application.Folders.Folder, which yields an empty new folder when none is current. Errors
    ''' reach only the debug output.
    ''' </summary>
    Private Sub LogData(ByRef action As String)
        Try
            Dim rs As New Recordset
            rs.Open("AUDIT", Application.DB_Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdTable)
            rs.AddNew()
            rs.Fields("usr_id").Value = Application.SecurityManager.User.Usr_id
            rs.Fields("usr_nm").Value = Application.SecurityManager.User.Usr_nm
            rs.Fields("createdate").Value = Date.Now
            rs.Fields("createtime").Value = Date.Now.ToString("HH:mm:ss")
            rs.Fields("action").Value = action
            rs.Fields("fld_id").Value = Application.Folders.Folder.Fld_id
            rs.Fields("doc_id").Value = ""
            rs.Fields("ste_id").Value = Application.SecurityManager.User.Ste_id
            rs.Update()
            rs.Close()
        Catch ex As Exception
            Debug.Write(ex.ToString)

        End Try

    End Sub
    ''' <summary>
    ''' Hands out the list's own enumerator, so calling Add or RefreshFolders inside a For Each over
    ''' this collection makes the next step throw InvalidOperationException.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        'this procedure allows the object to be enumerated using the for...each

        Return mvar_Col.GetEnumerator

    End Function


    ''' <summary>
    ''' Rebuilds the list from a parameterised query made of a rights clause, then the filter
    ''' clauses, then a sort. With XLink set, only that one folder id is read, and rights, filter
    ''' and sort are skipped.
    ''' </summary>
    Public Sub RefreshFolders()
        Dim Cmd As New Command
        Dim rs As Recordset
        Dim strSQL As String = ""

        Try
            ' Clearing first means an early exit leaves an empty list. An error leaves only the
            ' rows read before it, never stale folders from an earlier refresh.
            mvar_Col.Clear()
            If Application.SecurityManager.User Is Nothing Then Exit Sub


            ' Every ? placeholder is positional, so parameters must be appended in the same order
            ' as their ? appears in the final text. Each block below adds its text and its
            ' parameter together to keep that order.
            Cmd.ActiveConnection = Application.DB_Connection


            ' An empty XLink means a search. VIEWALLFOLDER skips the rights clause entirely;
            ' otherwise the rights below build it.
            If Application.XLink = "" Then
                'Search menu

                'Select all with no rights
                If Application.SecurityManager.User.HasRight("VIEWALLFOLDER") Then

                Else

                    ' Own folders: VIEWDATAGROUP matches the whole datagroup and takes precedence
                    ' over VIEWFOLDER, which matches only the user's site.
                    If Application.SecurityManager.User.HasRight("VIEWDATAGROUP") Then
                        'Select by site within Datagroup
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "DATAGROUP=?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("DATAGROUP", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 8, Application.SystemUtility.DatagroupId))

                    ElseIf Application.SecurityManager.User.HasRight("VIEWFOLDER") Then
                        If strSQL <> "" Then strSQL = strSQL & " or "
                        strSQL = strSQL & "USR_STE_ID=?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("USR_STE_ID", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 8, Application.SecurityManager.User.Ste_id))


                    End If
                    ' Other folders are or-ed on. VIEWALLREMOTE adds every folder outside the
                    ' datagroup, while VIEWREMOTE adds folders received at the user's site but
                    ' created at another. For example, VIEWFOLDER plus VIEWREMOTE gives
                    ' USR_STE_ID=? or RCV_STE_ID=? and USR_STE_ID<>?.
                    If Application.SecurityManager.User.HasRight("VIEWALLREMOTE") Then
                        'Select folders outside the Datagroup
                        If strSQL <> "" Then strSQL = strSQL & " or "
                        strSQL = strSQL & "DATAGROUP<>?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("DATAGROUP", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 8, Application.SystemUtility.DatagroupId))

                    ElseIf Application.SecurityManager.User.HasRight("VIEWREMOTE") Then
                        If strSQL <> "" Then strSQL = strSQL & " or "
                        strSQL = strSQL & "RCV_STE_ID=?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("RCV_STE_ID", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 8, Application.SecurityManager.User.Ste_id))
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "USR_STE_ID<>?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("USR_STE_ID", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 8, Application.SecurityManager.User.Ste_id))

                    End If
                    ' A user with none of these rights gets no query and an empty list. The
                    ' parentheses added next keep the or-ed rights terms together, so the query
                    ' reads (A or B) and C rather than A or B and C.
                    If strSQL = "" Then Exit Sub
                    ' The filters below apply to every folder that the rights allow.
                    strSQL = "(" & strSQL & ")"


                End If

                ' AllFld bypasses every filter condition, leaving only the rights clause.
                If Not Filter.AllFld Then
                    'Select by Site
                    If Filter.SourceSite <> "" Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "src_ste_nm = ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("src_ste_nm", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 35, Filter.SourceSite))
                    End If
                    ' InActive and Active both test the Inactive column, against True and False
                    ' respectively.
                    If Filter.InActive Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "Inactive = ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("Inactive", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, Filter.InActive))
                    End If
                    If Filter.Active Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "Inactive = ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("Inactive", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, Not Filter.Active))
                    End If

                    ' Dates that IsDate rejects are skipped silently rather than reported.
                    If Filter.AfterDate <> "" Then
                        If IsDate(Filter.AfterDate) Then
                            If strSQL <> "" Then strSQL = strSQL & " and "
                            strSQL = strSQL & "createdate >= ?"
                            Cmd.Parameters.Append(Cmd.CreateParameter("createdatea", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 8, CDate(Filter.AfterDate)))
                        End If
                    End If

                    If Filter.BeforeDate <> "" Then
                        If IsDate(Filter.BeforeDate) Then
                            If strSQL <> "" Then strSQL = strSQL & " and "
                            strSQL = strSQL & "createdate <= ?"
                            Cmd.Parameters.Append(Cmd.CreateParameter("createdateB", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 8, CDate(Filter.BeforeDate)))
                        End If
                    End If

                    ' Matches are case-insensitive substrings: both column and value are
                    ' uppercased and the value is wrapped in %, so VisualID "ab12" is sent as
                    ' %AB12%.
                    If Filter.VisualID <> "" Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "upper(Visible_id) like ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("Visible_id", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 15, "%" & Filter.VisualID.ToUpper & "%"))
                    End If

                    If Filter.Description <> "" Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "upper(Descript) like ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("Descript", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 60, "%" & Filter.Description.ToUpper & "%"))
                    End If
                    If Filter.Status <> "" Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "upper(Status) = ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("Status", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 25, Filter.Status.ToUpper))
                    End If

                    ' Document conditions are collected separately and joined into one XDOC
                    ' subquery. strDoc stays Nothing unless a document condition applies, and a
                    ' Nothing string compares equal to "", so the first term gets no leading
                    ' "and".
                    Dim strDoc As String = Nothing
                    If Filter.DocDescription <> "" Then
                        If strDoc <> "" Then strDoc = strDoc & " and "
                        strDoc = strDoc & "upper(DESCRIPT) like ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("DocDescript", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 60, "%" & Filter.DocDescription.ToUpper & "%"))
                    End If
                    If Filter.DocKeyWords <> "" Then
                        If strDoc <> "" Then strDoc = strDoc & " and "
                        strDoc = strDoc & "upper(KEYWORDS) like ?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("DocKeyWords", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 60, "%" & Filter.DocKeyWords.ToUpper & "%"))
                    End If

                    ' The subquery text goes last, matching its parameters, which were appended
                    ' after all folder parameters.
                    If Not strDoc Is Nothing Then
                        If strSQL <> "" Then strSQL = strSQL & " and "
                        strSQL = strSQL & "FLD_ID in (select FLD_ID from XDOC where " & strDoc & ")"
                    End If

                End If
                If strSQL <> "" Then strSQL = " where " & strSQL

                Cmd.CommandText = "select * from folder " & strSQL
                ' The sort order comes from SortBy; for example, Created gives "select * from
                ' folder where ... order by Createdate".
                Select Case SortBy
                    Case FolderSortBy.Name
                        Cmd.CommandText = Cmd.CommandText & " order by Descript"
                    Case FolderSortBy.ID
                        Cmd.CommandText = Cmd.CommandText & " order by Visible_id"
                    Case FolderSortBy.CreatedBY
                        Cmd.CommandText = Cmd.CommandText & " order by Src_ste_nm"
                    Case FolderSortBy.Created
                        Cmd.CommandText = Cmd.CommandText & " order by Createdate"
                End Select

            Else
                ' Reads the single folder named by XLink, skipping rights, filter and sort.
                Cmd.CommandText = "select * from folder where fld_id=?"
                Cmd.Parameters.Append(Cmd.CreateParameter("fld_id", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 24, Application.XLink))

            End If

            rs = Cmd.Execute
            Dim F As Folder
            Do While Not rs.EOF
                ' Each row becomes a closed Folder without a back-reference. Item sets both when
                ' the folder is selected.
                F = New Folder(Nothing)
                F.IsOpen = False
                F.Fld_id = StrNull(rs.Fields("fld_id").Value)
                F.Createdate = StrDate(rs.Fields("Createdate").Value)
                F.Createtime = StrNull(rs.Fields("Createtime").Value)
                F.Changedate = StrDate(rs.Fields("Changedate").Value)
                F.Changetime = StrNull(rs.Fields("Changetime").Value)
                F.Descript = StrNull(rs.Fields("Descript").Value)
                F.Inactive = Trim(rs.Fields("Inactive").Value)
                F.Src_ste_id = StrNull(rs.Fields("Src_ste_id").Value)
                F.Src_ste_nm = StrNull(rs.Fields("Src_ste_nm").Value)
                F.Usr_ste_id = StrNull(rs.Fields("Usr_ste_id").Value)
                F.Usr_ste_nm = StrNull(rs.Fields("Usr_ste_nm").Value)
                F.Visible_id = StrNull(rs.Fields("Visible_id").Value)
                F.Location = StrNull(rs.Fields("Location").Value)
                F.IsOpen = False
                F.Notes = StrNull(rs.Fields("Comments").Value)
                ' Descriptions of the form "Last,First M" are split into name parts. A description
                ' with no comma leaves the name fields unset.
                If F.Descript <> "" And F.Descript.IndexOf(","c) >= 0 Then
                    Dim tmpStr() As String = F.Descript.Split(","c)
                    ' The first name ends before a single trailing initial when the second-to-last
                    ' character is a space. "Smith,John Q" gives FirstName John, MiddleName Q and
                    ' LastName Smith, while "Smith, John" only trims to FirstName John. Text after
                    ' a second comma is ignored.
                    If tmpStr(1).Length > 3 AndAlso tmpStr(1).Substring(tmpStr(1).Length - 2, 1) = " " Then
                        F.FirstName = tmpStr(1).Substring(0, tmpStr(1).Length - 2)
                        F.MiddleName = tmpStr(1).Substring(tmpStr(1).Length - 1)
                    Else
                        F.FirstName = tmpStr(1).Trim
                    End If

                    F.LastName = Trim(tmpStr(0))

                Else

                End If


                mvar_Col.Add(F)
                rs.MoveNext()
            Loop
            rs.Close()

        Catch ex As Exception
            Debug.Write(ex.ToString & vbNewLine)

        End Try

    End Sub

End Class
