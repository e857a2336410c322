''' <summary>
''' Extends SOUser with a session key, client address, current folder and document, last action and
''' login time.
''' </summary>
Public Class LoggedUser
    Inherits SOUser
    Public SessionKey As String = ""
    Public IPAddress As String = ""
    Public IPHostName As String = ""
    Public Fld_id As String = ""
    Public Doc_id As String = ""
    Public Action As String = ""
    Public LoginAt As Date = Now

End Class
