Option Strict Off
''' <summary>
''' Hashtable of logged users that leaves a reserved "LocalSystem" entry out of Count.
''' </summary>
Public Class LoggedUsers
    Inherits System.Collections.Hashtable

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Duplicate keys are ignored and the first value is kept, where Hashtable.Add would throw.
    ''' </summary>
    Public Overrides Sub Add(ByVal key As Object, ByVal value As Object)
        If Not MyBase.ContainsKey(key) Then
            MyBase.Add(key, value)
        End If
    End Sub
    ''' <summary>
    ''' Returns a snapshot of the values, so For Each yields users rather than DictionaryEntry
    ''' pairs, and the table may change during the loop. A non-String key makes the loop throw, and
    ''' then Nothing is returned.
    ''' </summary>
    Public Shadows Function GetEnumerator() As System.Collections.IEnumerator
        Try
            Dim NewArray As New Collections.ArrayList
            Dim strKey As String
            For Each strKey In MyBase.Keys
                NewArray.Add(MyBase.Item(strKey))
            Next

            Return NewArray.GetEnumerator
        Catch ex As Exception
            Debug.Write(ex.ToString)
        End Try
        Return Nothing
    End Function

    Public Overrides Default Property Item(ByVal key As Object) As Object
        Get
            Return MyBase.Item(key)
        End Get
        Set(ByVal value As Object)
            MyBase.Item(key) = value
        End Set
    End Property


    ''' <summary>
    ''' The "LocalSystem" key is not counted, so three entries including it give 2.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            If MyBase.ContainsKey("LocalSystem") Then
                Count = MyBase.Count - 1
            Else
                Count = MyBase.Count
            End If
        End Get
    End Property

End Class
