' Stand-in for ADO (ADODB) with the Visual FoxPro ODBC driver, neither of which can be had here: the
' members the product calls, working on FoxPro free tables (<table>.dbf and <table>.fpt) in the
' folder that the connection string's SourceDB names. Dbf.vb reads and writes the files, Sql.vb runs
' the statements. The enums keep ADO's own values.
Namespace ADODB
    Public Enum CursorTypeEnum
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
        adCmdTable = 2
    End Enum

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum DataTypeEnum
        adDate = 7
        adBoolean = 11
        adChar = 129
        adDBDate = 133
        adVarChar = 200
        adLongVarChar = 201
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Class Connection
        Friend Folder As String = ""
        Friend ShowDeleted As Boolean = True
        ''' <summary>1 while open (adStateOpen), 0 when closed.</summary>
        Public State As Integer
        Public CursorLocation As CursorLocationEnum

        ''' <summary>
        ''' Takes SourceDB (the folder of the tables) and Deleted (Yes hides rows marked deleted).
        ''' </summary>
        Public Sub Open(ByVal ConnectionString As String)
            For Each part In ConnectionString.Split(";"c)
                Dim pair = part.Split(New Char() {"="c}, 2)
                If pair.Length < 2 Then Continue For
                Select Case pair(0).Trim().ToUpperInvariant()
                    Case "SOURCEDB"
                        Folder = pair(1).Trim()
                    Case "DELETED"
                        ShowDeleted = Not pair(1).Trim().Equals("Yes", StringComparison.OrdinalIgnoreCase)
                End Select
            Next
            If Not IO.Directory.Exists(Folder) Then Throw New IO.DirectoryNotFoundException("SourceDB not found: " & Folder)
            State = 1
        End Sub

        Public Sub Close()
            State = 0
        End Sub

        Public Function Execute(ByVal CommandText As String) As Recordset
            Return Sql.Run(Me, CommandText, New List(Of Object))
        End Function
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    Public Class Parameters
        Friend ReadOnly Values As New List(Of Object)

        Public Sub Append(ByVal Parameter As Parameter)
            Values.Add(Parameter.Value)
        End Sub
    End Class

    ''' <summary>
    ''' Each ? in CommandText takes the next appended parameter's value.
    ''' </summary>
    Public Class Command
        Public ActiveConnection As Object
        Public CommandText As String = ""
        Public ReadOnly Parameters As New Parameters

        Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer, ByVal Value As Object) As Parameter
            Return New Parameter With {.Value = Value}
        End Function

        Public Function Execute() As Recordset
            Return Sql.Run(CType(ActiveConnection, Connection), CommandText, Parameters.Values)
        End Function
    End Class

    Public Class CommandClass
        Inherits Command
    End Class

    Public Class Field
        Private ReadOnly mRecordset As Recordset
        Private ReadOnly mIndex As Integer

        Friend Sub New(ByVal Recordset As Recordset, ByVal Index As Integer)
            mRecordset = Recordset
            mIndex = Index
        End Sub

        Public Property Value() As Object
            Get
                Return mRecordset.Current().Values(mIndex)
            End Get
            Set(ByVal Value As Object)
                mRecordset.Current().Values(mIndex) = DbfTable.Convert(mRecordset.Table.Fields(mIndex), Value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The rows a statement selected from one table. Update writes the current row back into the
    ''' table's file at once.
    ''' </summary>
    Public Class Recordset
        Friend Connection As Connection
        Friend Table As DbfTable
        Friend Rows As New List(Of DbfRecord)
        Private mPosition As Integer

        ''' <summary>
        ''' Source is a Command, a table name or SQL text.
        ''' </summary>
        Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenStatic, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockOptimistic, Optional ByVal Options As Integer = 0)
            Dim result As Recordset
            If TypeOf Source Is Command Then
                result = CType(Source, Command).Execute()
            Else
                Dim text As String = CStr(Source).Trim()
                If Not text.Contains(" ") Then text = "select * from " & text
                result = Sql.Run(CType(ActiveConnection, Connection), text, New List(Of Object))
            End If
            Connection = result.Connection
            Table = result.Table
            Rows = result.Rows
            mPosition = 0
        End Sub

        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                Return New Field(Me, Table.FieldIndex(Name))
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return mPosition >= Rows.Count
            End Get
        End Property

        Friend Function Current() As DbfRecord
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return Rows(mPosition)
        End Function

        Public Sub MoveNext()
            If Not EOF Then mPosition += 1
        End Sub

        Public Sub AddNew()
            Rows.Add(Table.NewRecord())
            mPosition = Rows.Count - 1
        End Sub

        Public Sub Update()
            Dim row = Current()
            Dim fresh = DbfTable.Load(Connection, Table.Name)
            If row.RecNo < 0 Then
                row.RecNo = fresh.Records.Count
                fresh.Records.Add(row)
            Else
                fresh.Records(row.RecNo) = row
            End If
            fresh.Save()
        End Sub

        Public Sub Close()
            Rows = New List(Of DbfRecord)
        End Sub
    End Class
End Namespace
