' Part of the ADODB stand-in: FoxPro free tables in the FoxPro 2 layout, <table>.dbf with its memo
' fields in <table>.fpt. Every statement reads the whole table from its files and every change
' writes it back whole. No index (.cdx) is kept.
Namespace ADODB
    Friend Class DbfField
        Public Name As String
        Public Type As Char
        Public Length As Integer
        Public Decimals As Integer
    End Class

    Friend Class DbfRecord
        ''' <summary>The record's place in the file, -1 until a new record is written.</summary>
        Public RecNo As Integer = -1
        Public Deleted As Boolean
        Public Values As New List(Of Object)
    End Class

    Friend Class DbfTable
        ''' <summary>
        ''' The block size is fixed at 64, and the size an .fpt header holds at bytes 6 and 7 is
        ''' never read, so a memo file written with another block size is misread here. FoxPro takes
        ''' the block size from that header.
        ''' </summary>
        Private Const BlockSize As Integer = 64
        Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Public Name As String
        Public DbfPath As String
        Public Fields As New List(Of DbfField)
        Public Records As New List(Of DbfRecord)

        Public Sub New(ByVal Connection As Connection, ByVal TableName As String)
            Name = TableName.Trim().ToLowerInvariant()
            If Name.EndsWith(".dbf") Then Name = Name.Substring(0, Name.Length - 4)
            DbfPath = Path.Combine(Connection.Folder, Name & ".dbf")
        End Sub

        Private ReadOnly Property FptPath() As String
            Get
                Return Path.ChangeExtension(DbfPath, ".fpt")
            End Get
        End Property

        Public Shared Function Load(ByVal Connection As Connection, ByVal TableName As String) As DbfTable
            Dim table As New DbfTable(Connection, TableName)
            If Not File.Exists(table.DbfPath) Then Throw New FileNotFoundException("Table not found: " & TableName, table.DbfPath)
            Dim data = File.ReadAllBytes(table.DbfPath)
            Dim memo = If(File.Exists(table.FptPath), File.ReadAllBytes(table.FptPath), New Byte() {})
            Dim pos As Integer = 32
            While data(pos) <> &HD
                table.Fields.Add(New DbfField With {.Name = Latin1.GetString(data, pos, 11).TrimEnd(ChrW(0)).ToUpperInvariant(),
                                 .Type = ChrW(data(pos + 11)), .Length = data(pos + 16), .Decimals = data(pos + 17)})
                pos += 32
            End While
            Dim headerLength = BitConverter.ToUInt16(data, 8), recordLength = BitConverter.ToUInt16(data, 10)
            For r = 0 To BitConverter.ToInt32(data, 4) - 1
                pos = headerLength + r * recordLength
                Dim record As New DbfRecord With {.RecNo = r, .Deleted = data(pos) = AscW("*"c)}
                pos += 1
                For Each field In table.Fields
                    record.Values.Add(Decode(field, Latin1.GetString(data, pos, field.Length), memo))
                    pos += field.Length
                Next
                table.Records.Add(record)
            Next
            Return table
        End Function

        Private Shared Function Decode(ByVal Field As DbfField, ByVal Text As String, ByVal Memo As Byte()) As Object
            Select Case Field.Type
                Case "D"c
                    If Text.Trim() = "" Then Return DBNull.Value
                    Return Date.ParseExact(Text, "yyyyMMdd", CultureInfo.InvariantCulture)
                Case "L"c
                    ' Only an upper-case T or Y reads as true here. FoxPro also takes t and y, and
                    ' a ? marks a logical that was never set.
                    Return Text = "T" OrElse Text = "Y"
                Case "N"c
                    If Text.Trim() = "" Then Return 0D
                    Return Decimal.Parse(Text, NumberStyles.Float, CultureInfo.InvariantCulture)
                Case "M"c
                    If Text.Trim() = "" Then Return ""
                    Dim block = CInt(Text) * BlockSize
                    Return Latin1.GetString(Memo, block + 8, BigEndian(Memo, block + 4))
                Case Else
                    Return Text
            End Select
        End Function

        Private Shared Function BigEndian(ByVal Data As Byte(), ByVal Offset As Integer) As Integer
            Return (CInt(Data(Offset)) << 24) Or (CInt(Data(Offset + 1)) << 16) Or (CInt(Data(Offset + 2)) << 8) Or Data(Offset + 3)
        End Function

        Private Shared Sub WriteBigEndian(ByVal Stream As Stream, ByVal Value As Integer)
            Stream.Write(New Byte() {CByte(Value >> 24 And &HFF), CByte(Value >> 16 And &HFF), CByte(Value >> 8 And &HFF), CByte(Value And &HFF)}, 0, 4)
        End Sub

        ''' <summary>
        ''' The value a field holds once Value is stored in it: C is cut or padded with blanks to its
        ''' width, D takes a date or its text (an empty one gives DBNull), L a Boolean or its text, N a
        ''' number or its text.
        ''' </summary>
        Public Shared Function Convert(ByVal Field As DbfField, ByVal Value As Object) As Object
            If Value Is DBNull.Value Then Value = Nothing
            Select Case Field.Type
                Case "C"c
                    Dim text As String = If(CStr(Value), "")
                    If text.Length > Field.Length Then text = text.Substring(0, Field.Length)
                    Return text.PadRight(Field.Length)
                Case "D"c
                    If Value Is Nothing OrElse (TypeOf Value Is String AndAlso CStr(Value).Trim() = "") Then Return DBNull.Value
                    Return CDate(Value).Date
                Case "L"c
                    Return CBool(Value)
                Case "N"c
                    Return CDec(Value)
                Case Else
                    Return If(CStr(Value), "")
            End Select
        End Function

        Public Function FieldIndex(ByVal FieldName As String) As Integer
            Dim index = Fields.FindIndex(Function(f) f.Name = FieldName.Trim().ToUpperInvariant())
            If index < 0 Then Throw New ArgumentException("Field not found: " & FieldName & " in " & Name)
            Return index
        End Function

        Public Function NewRecord() As DbfRecord
            Dim record As New DbfRecord
            For Each field In Fields
                record.Values.Add(Convert(field, Nothing))
            Next
            Return record
        End Function

        Public Sub Save()
            Dim hasMemo = Fields.Exists(Function(f) f.Type = "M"c)
            Dim memo As New MemoryStream
            memo.Write(New Byte(511) {}, 0, 512)
            Dim dbf As New MemoryStream
            Dim recordLength = 1 + Fields.Sum(Function(f) f.Length)
            Dim headerLength = 32 + 32 * Fields.Count + 1
            Dim header(31) As Byte
            header(0) = If(hasMemo, CByte(&HF5), CByte(3))
            header(1) = CByte(Date.Today.Year - 1900)
            header(2) = CByte(Date.Today.Month)
            header(3) = CByte(Date.Today.Day)
            BitConverter.GetBytes(Records.Count).CopyTo(header, 4)
            BitConverter.GetBytes(CUShort(headerLength)).CopyTo(header, 8)
            BitConverter.GetBytes(CUShort(recordLength)).CopyTo(header, 10)
            dbf.Write(header, 0, 32)
            Dim offset = 1
            For Each field In Fields
                Dim descriptor(31) As Byte
                Latin1.GetBytes(field.Name, 0, Math.Min(field.Name.Length, 10), descriptor, 0)
                descriptor(11) = CByte(AscW(field.Type))
                BitConverter.GetBytes(offset).CopyTo(descriptor, 12)
                descriptor(16) = CByte(field.Length)
                descriptor(17) = CByte(field.Decimals)
                dbf.Write(descriptor, 0, 32)
                offset += field.Length
            Next
            dbf.WriteByte(&HD)
            For Each record In Records
                Dim line As New Text.StringBuilder(If(record.Deleted, "*", " "))
                For i = 0 To Fields.Count - 1
                    line.Append(Encode(Fields(i), record.Values(i), memo))
                Next
                dbf.Write(Latin1.GetBytes(line.ToString()), 0, recordLength)
            Next
            dbf.WriteByte(&H1A)
            File.WriteAllBytes(DbfPath, dbf.ToArray())
            If hasMemo Then
                memo.Position = 0
                WriteBigEndian(memo, CInt(memo.Length \ BlockSize))
                memo.Write(New Byte() {0, 0, 0, BlockSize}, 0, 4)
                File.WriteAllBytes(FptPath, memo.ToArray())
            End If
        End Sub

        ''' <summary>
        ''' A field's text in the record; a memo's text goes to the end of Memo, in whole blocks.
        ''' </summary>
        Private Shared Function Encode(ByVal Field As DbfField, ByVal Value As Object, ByVal Memo As MemoryStream) As String
            Select Case Field.Type
                Case "D"c
                    If Value Is DBNull.Value Then Return Space(8)
                    Return CDate(Value).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                Case "L"c
                    Return If(CBool(Value), "T", "F")
                Case "N"c
                    Dim text = CDec(Value).ToString("F" & Field.Decimals, CultureInfo.InvariantCulture)
                    If text.Length > Field.Length Then Throw New OverflowException("Numeric overflow in " & Field.Name)
                    Return text.PadLeft(Field.Length)
                Case "M"c
                    Dim text As String = CStr(Value)
                    If text = "" Then Return Space(Field.Length)
                    Dim block = CInt(Memo.Length \ BlockSize)
                    WriteBigEndian(Memo, 1)
                    WriteBigEndian(Memo, text.Length)
                    Memo.Write(Latin1.GetBytes(text), 0, text.Length)
                    Memo.SetLength(((Memo.Length + BlockSize - 1) \ BlockSize) * BlockSize)
                    Memo.Position = Memo.Length
                    Return block.ToString().PadLeft(Field.Length)
                Case Else
                    Return CStr(Value)
            End Select
        End Function
    End Class
End Namespace
