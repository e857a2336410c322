' Part of the ADODB stand-in: the FoxPro SQL that the product sends, run on the tables of Dbf.vb.
' select (with where, group by, order by), insert, update, alter table, create table, pack and set.
' Comparisons ignore trailing blanks and are case-sensitive; and binds tighter than or; each ? takes
' the next parameter's value in the order of the text.
Namespace ADODB
    Friend Class Sql
        ''' <summary>
        ''' Strings are read only in single quotes. FoxPro's double-quoted and bracketed strings and
        ''' its {^...} date literals match no token here, so the statement fails as a syntax error.
        ''' </summary>
        Private Shared ReadOnly TokenPattern As New Regex("\s*('(?:[^']|'')*'|[A-Za-z_$][\w$.]*|\d+(?:\.\d+)?|<>|>=|<=|!=|[=<>?(),;*])")
        Private ReadOnly mConnection As Connection
        Private ReadOnly mParameters As IList(Of Object)
        Private ReadOnly mTokens As New List(Of String)
        Private mPosition As Integer
        Private mNextParameter As Integer

        Private Sub New(ByVal Connection As Connection, ByVal Text As String, ByVal Parameters As IList(Of Object))
            mConnection = Connection
            mParameters = Parameters
            Dim match = TokenPattern.Match(Text)
            Dim consumed = 0
            While match.Success AndAlso match.Index = consumed
                mTokens.Add(match.Groups(1).Value)
                consumed += match.Length
                match = match.NextMatch()
            End While
            If Text.Substring(consumed).Trim() <> "" Then Throw New FormatException("Syntax error near: " & Text.Substring(consumed))
        End Sub

        Public Shared Function Run(ByVal Connection As Connection, ByVal Text As String, ByVal Parameters As IList(Of Object)) As Recordset
            If Connection Is Nothing OrElse Connection.State <> 1 Then Throw New InvalidOperationException("The connection is not open.")
            Dim statement As New Sql(Connection, Text, Parameters)
            Dim result = statement.Statement()
            statement.Accept(";")
            If statement.mPosition < statement.mTokens.Count Then Throw New FormatException("Syntax error near: " & statement.Peek())
            Return result
        End Function

        Private Function Peek() As String
            Return If(mPosition < mTokens.Count, mTokens(mPosition), "")
        End Function

        Private Function Take() As String
            If mPosition >= mTokens.Count Then Throw New FormatException("Unexpected end of statement")
            mPosition += 1
            Return mTokens(mPosition - 1)
        End Function

        Private Function Accept(ByVal Word As String) As Boolean
            If Not Peek().Equals(Word, StringComparison.OrdinalIgnoreCase) Then Return False
            mPosition += 1
            Return True
        End Function

        Private Sub Expect(ByVal Word As String)
            If Not Accept(Word) Then Throw New FormatException("Expected " & Word & " near: " & Peek())
        End Sub

        Private Function Statement() As Recordset
            Dim table As DbfTable
            Select Case Take().ToUpperInvariant()
                Case "SELECT"
                    Return SelectRows().Result
                Case "INSERT"
                    Expect("into")
                    table = DbfTable.Load(mConnection, Take())
                    Dim columns As New List(Of Integer)
                    ' The field list is required here, while FoxPro's INSERT may leave it out and
                    ' fill the fields in table order.
                    Expect("(")
                    Do
                        columns.Add(table.FieldIndex(Take()))
                    Loop While Accept(",")
                    Expect(")")
                    Expect("values")
                    Expect("(")
                    Dim record = table.NewRecord()
                    For i = 0 To columns.Count - 1
                        If i > 0 Then Expect(",")
                        record.Values(columns(i)) = DbfTable.Convert(table.Fields(columns(i)), Operand(table)(Nothing))
                    Next
                    Expect(")")
                    table.Records.Add(record)
                Case "UPDATE"
                    table = DbfTable.Load(mConnection, Take())
                    Expect("set")
                    Dim assignments As New List(Of KeyValuePair(Of Integer, Func(Of DbfRecord, Object)))
                    Do
                        Dim column = table.FieldIndex(Take())
                        Expect("=")
                        assignments.Add(New KeyValuePair(Of Integer, Func(Of DbfRecord, Object))(column, Operand(table)))
                    Loop While Accept(",")
                    Dim where As Func(Of DbfRecord, Boolean) = If(Accept("where"), Condition(table), Function(r) True)
                    For Each record In Visible(table).Where(where).ToList()
                        Dim values = assignments.Select(Function(a) a.Value(record)).ToList()
                        For i = 0 To assignments.Count - 1
                            record.Values(assignments(i).Key) = DbfTable.Convert(table.Fields(assignments(i).Key), values(i))
                        Next
                    Next
                Case "ALTER"
                    Expect("table")
                    table = DbfTable.Load(mConnection, Take())
                    AlterTable(table)
                Case "CREATE"
                    Expect("table")
                    table = New DbfTable(mConnection, Take())
                    If IO.File.Exists(table.DbfPath) Then Throw New IO.IOException("Table already exists: " & table.Name)
                    Expect("(")
                    Do
                        table.Fields.Add(FieldType(Take()))
                    Loop While Accept(",")
                    Expect(")")
                Case "PACK"
                    table = DbfTable.Load(mConnection, Take())
                    table.Records.RemoveAll(Function(r) r.Deleted)
                Case "SET"
                    ' A SET statement is read to its end and changes nothing, so SET DELETED, for
                    ' one, has no effect here. Only the connection string's Deleted decides which
                    ' rows Visible shows.
                    While Peek() <> "" AndAlso Peek() <> ";"
                        Take()
                    End While
                    Return New Recordset
                ' DELETE and the other statements that the Visual FoxPro driver also runs throw
                ' here.
                Case Else
                    Throw New FormatException("Unknown statement: " & mTokens(0))
            End Select
            table.Save()
            Return New Recordset
        End Function

        Private Sub AlterTable(ByVal Table As DbfTable)
            Dim action = Take().ToUpperInvariant()
            Accept("column")
            Select Case action
                Case "ADD"
                    Dim field = FieldType(Take())
                    Table.Fields.Add(field)
                    For Each record In Table.Records
                        record.Values.Add(DbfTable.Convert(field, Nothing))
                    Next
                Case "DROP"
                    Dim index = Table.FieldIndex(Take())
                    Table.Fields.RemoveAt(index)
                    For Each record In Table.Records
                        record.Values.RemoveAt(index)
                    Next
                Case "RENAME"
                    Dim field = Table.Fields(Table.FieldIndex(Take()))
                    Expect("to")
                    field.Name = Take().ToUpperInvariant()
                Case "ALTER"
                    Dim index = Table.FieldIndex(Peek())
                    Dim field = FieldType(Take())
                    Table.Fields(index) = field
                    For Each record In Table.Records
                        record.Values(index) = DbfTable.Convert(field, record.Values(index))
                    Next
                Case Else
                    Throw New FormatException("Unknown alter table action: " & action)
            End Select
        End Sub

        ''' <summary>
        ''' A field from its name and the type that follows: C(n), D, L, N(n,d) or M.
        ''' </summary>
        Private Function FieldType(ByVal Name As String) As DbfField
            Dim field As New DbfField With {.Name = Name.ToUpperInvariant(), .Type = Take().ToUpperInvariant()(0)}
            field.Length = If(field.Type = "D"c, 8, If(field.Type = "L"c, 1, 10))
            If Accept("(") Then
                field.Length = CInt(Take())
                If Accept(",") Then field.Decimals = CInt(Take())
                Expect(")")
            End If
            ' Only these five types are known. FoxPro's others, such as I, Y, T, B and F, are
            ' refused.
            If Not "CDLNM".Contains(field.Type) Then Throw New FormatException("Unknown field type: " & field.Type)
            Return field
        End Function

        Private Function Visible(ByVal Table As DbfTable) As IEnumerable(Of DbfRecord)
            Return Table.Records.Where(Function(r) mConnection.ShowDeleted OrElse Not r.Deleted)
        End Function

        ''' <summary>
        ''' select * (or a list of fields, whose first one an IN takes) from a table [where ...]
        ''' [group by field] [order by field]. Group by keeps the first row of each group.
        ''' </summary>
        Private Function SelectRows() As (Result As Recordset, Column As String)
            ' The field list is skipped up to FROM, so every field of the table comes back
            ' whatever was listed, and aggregates such as COUNT are not computed.
            Dim column = Take()
            While Not Accept("from")
                Take()
            End While
            Dim table = DbfTable.Load(mConnection, Take())
            Dim rows = Visible(table)
            If Accept("where") Then rows = rows.Where(Condition(table))
            If Accept("group") Then
                Expect("by")
                Dim index = table.FieldIndex(Take())
                rows = rows.GroupBy(Function(r) System.Convert.ToString(r.Values(index)).TrimEnd()).Select(Function(g) g.First())
            End If
            If Accept("order") Then
                Expect("by")
                Dim index = table.FieldIndex(Take())
                ' Rows are ordered by one field, ascending only. A second field or a DESC after it
                ' is left unread, and Run then reports it as a syntax error.
                rows = rows.OrderBy(Function(r) r.Values(index), Comparer(Of Object).Create(Function(a, b) If(Compare(a, b), (b Is DBNull.Value).CompareTo(a Is DBNull.Value))))
            End If
            Dim result As New Recordset With {.Connection = mConnection, .Table = table, .Rows = rows.ToList()}
            Return (result, column)
        End Function

        Private Function Condition(ByVal Table As DbfTable) As Func(Of DbfRecord, Boolean)
            Dim result = Conjunction(Table)
            While Accept("or")
                Dim left = result, right = Conjunction(Table)
                result = Function(r) left(r) OrElse right(r)
            End While
            Return result
        End Function

        Private Function Conjunction(ByVal Table As DbfTable) As Func(Of DbfRecord, Boolean)
            Dim result = Comparison(Table)
            While Accept("and")
                Dim left = result, right = Comparison(Table)
                result = Function(r) left(r) AndAlso right(r)
            End While
            Return result
        End Function

        Private Function Comparison(ByVal Table As DbfTable) As Func(Of DbfRecord, Boolean)
            ' NOT, BETWEEN and IS NULL, which FoxPro SQL has, are not read here.
            If Accept("(") Then
                Dim grouped = Condition(Table)
                Expect(")")
                Return grouped
            End If
            Dim left = Operand(Table)
            Dim op = Take().ToUpperInvariant()
            If op = "IN" Then
                ' IN takes only a sub-select here, not the list of values that FoxPro also allows.
                Expect("(")
                Expect("select")
                Dim subquery = SelectRows()
                Expect(")")
                Dim index = subquery.Result.Table.FieldIndex(subquery.Column)
                Dim values = subquery.Result.Rows.Select(Function(r) r.Values(index)).ToList()
                Return Function(r) values.Exists(Function(v) Compare(left(r), v) = 0)
            End If
            Dim right = Operand(Table)
            If op = "LIKE" Then
                Return Function(r) Matches(left(r), right(r))
            End If
            Dim accepts As Func(Of Integer, Boolean)
            Select Case op
                Case "=" : accepts = Function(c) c = 0
                Case "<>", "!=" : accepts = Function(c) c <> 0
                Case ">=" : accepts = Function(c) c >= 0
                Case "<=" : accepts = Function(c) c <= 0
                Case ">" : accepts = Function(c) c > 0
                Case "<" : accepts = Function(c) c < 0
                Case Else : Throw New FormatException("Unknown operator: " & op)
            End Select
            Return Function(r)
                       Dim c = Compare(left(r), right(r))
                       Return c.HasValue AndAlso accepts(c.Value)
                   End Function
        End Function

        ''' <summary>
        ''' A field, upper(operand), ?, a 'quoted' literal or a number.
        ''' </summary>
        Private Function Operand(ByVal Table As DbfTable) As Func(Of DbfRecord, Object)
            Dim token = Take()
            If token = "?" Then
                If mNextParameter >= mParameters.Count Then Throw New ArgumentException("No value given for parameter " & (mNextParameter + 1))
                Dim value = mParameters(mNextParameter)
                mNextParameter += 1
                Return Function(r) value
            End If
            If token.StartsWith("'") Then
                Dim literal = token.Substring(1, token.Length - 2).Replace("''", "'")
                Return Function(r) literal
            End If
            If Char.IsDigit(token(0)) Then
                Dim number = Decimal.Parse(token, Globalization.CultureInfo.InvariantCulture)
                Return Function(r) number
            End If
            If Accept("(") Then
                ' UPPER is the only function known here.
                If Not token.Equals("upper", StringComparison.OrdinalIgnoreCase) Then Throw New FormatException("Unknown function: " & token)
                Dim inner = Operand(Table)
                Expect(")")
                Return Function(r)
                           Dim value = inner(r)
                           Return If(TypeOf value Is String, CStr(value).ToUpperInvariant(), value)
                       End Function
            End If
            Dim index = Table.FieldIndex(token)
            Return Function(r) r.Values(index)
        End Function

        ''' <summary>
        ''' Nothing when either side is null; texts compare without their trailing blanks.
        ''' </summary>
        Private Shared Function Compare(ByVal Left As Object, ByVal Right As Object) As Integer?
            If Left Is Nothing OrElse Right Is Nothing OrElse Left Is DBNull.Value OrElse Right Is DBNull.Value Then Return Nothing
            If TypeOf Left Is String AndAlso TypeOf Right Is String Then Return String.CompareOrdinal(CStr(Left).TrimEnd(), CStr(Right).TrimEnd())
            If TypeOf Left Is Date OrElse TypeOf Right Is Date Then Return Date.Compare(CDate(Left), CDate(Right))
            If TypeOf Left Is Boolean OrElse TypeOf Right Is Boolean Then Return CBool(Left).CompareTo(CBool(Right))
            Return CDec(Left).CompareTo(CDec(Right))
        End Function

        ''' <summary>
        ''' % stands for any run of characters and _ for one.
        ''' </summary>
        Private Shared Function Matches(ByVal Value As Object, ByVal Pattern As Object) As Boolean
            If Value Is DBNull.Value OrElse Pattern Is DBNull.Value Then Return False
            Dim expression = "^" & Regex.Escape(CStr(Pattern).TrimEnd()).Replace("%", ".*").Replace("_", ".") & "$"
            Return Regex.IsMatch(CStr(Value).TrimEnd(), expression, RegexOptions.Singleline)
        End Function
    End Class
End Namespace
