' Stand-in for the IniFile library, which can't be had here: reads and writes Windows INI files
' through the ini-parser-netstandard package. Names of sections and keys ignore case.

Namespace IniFile
    Public Class IniKey
        Public Name As String
        Public Value As String
    End Class

    Public Class IniFile
        Private ReadOnly mParser As New IniParser.FileIniDataParser()
        Private ReadOnly mData As IniParser.Model.IniData

        ''' <summary>
        ''' Reads the file where it exists. With MustExist, a missing file throws instead of giving
        ''' an empty one.
        ''' </summary>
        Public Sub New(ByVal FileName As String, ByVal MustExist As Boolean)
            mParser.Parser.Configuration.CaseInsensitive = True
            mParser.Parser.Configuration.AssigmentSpacer = ""
            If IO.File.Exists(FileName) Then
                mData = mParser.ReadFile(FileName)
            ElseIf MustExist Then
                Throw New IO.FileNotFoundException("INI file not found", FileName)
            Else
                mData = New IniParser.Model.IniDataCaseInsensitive()
            End If
        End Sub

        Public Function GetKeys(ByVal Section As String) As List(Of IniKey)
            Dim keys As New List(Of IniKey)
            If mData.Sections.ContainsSection(Section) Then
                For Each key As IniParser.Model.KeyData In mData(Section)
                    keys.Add(New IniKey With {.Name = key.KeyName, .Value = key.Value})
                Next
            End If
            Return keys
        End Function

        Public Function GetValue(ByVal Key As String, ByVal Section As String, ByVal DefValue As String) As String
            If mData.Sections.ContainsSection(Section) AndAlso mData(Section).ContainsKey(Key) Then Return mData(Section)(Key)
            Return DefValue
        End Function

        Public Sub SaveValue(ByVal Key As String, ByVal Section As String, ByVal Value As String)
            mData.Sections.AddSection(Section)
            mData(Section)(Key) = Value
        End Sub

        Public Sub Save(ByVal FileName As String)
            mParser.WriteFile(FileName, mData, New Text.UTF8Encoding(False))
        End Sub
    End Class
End Namespace
