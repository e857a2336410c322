Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml
Public Class Licence
    Private mLicence As Integer = 1
    Private mCompanyName As String = ""
    Dim mvarLicence As String = "NONE"

    'local variable(s) to hold property value(s)
    Protected mvarApplication As Manager

    Public WriteOnly Property criptLicence() As String
        Set(ByVal value As String)
            mvarLicence = value
        End Set
    End Property
    Public ReadOnly Property MaxUsers() As Integer
        'used when retrieving value of a property, on the right side of an assignment.
        Get
            MaxUsers = mLicence
        End Get
    End Property
    Public ReadOnly Property Owner() As String
        'used when retrieving value of a property, on the right side of an assignment.
        Get
            Return mCompanyName
        End Get
    End Property
    Public Sub Reload()

        ' define two byte arrays to protect the information.
        Dim DESKey As Byte() = Nothing
        Dim DESIV As Byte() = Nothing
        Dim strDESKey As String = "<DES_KEY>"

        DESKey = Encoding.Default.GetBytes(strDESKey)
        Try
            mCompanyName = "Demo"
            mLicence = 0

            If mvarLicence = "NONE" OrElse mvarLicence = "" Then
                mLicence = 1
                mCompanyName = "Demo Mode"
                Exit Sub
            End If
            Dim bytData() As Byte = Convert.FromBase64String(mvarLicence.Trim)
            DecryptData(bytData, DESIV, DESKey, Encoding.Default.GetBytes("<DES_IV>"))
            Dim xdoc As New XmlDocument
            Dim strOutput As String = Encoding.Default.GetString(DESIV)
            Debug.Write("Licence string " & strOutput.Length & " '" & strOutput & "'" & vbNewLine)
            xdoc.LoadXml(strOutput)
            Dim xnoRoot As XmlElement = xdoc("SO")
            If xnoRoot Is Nothing Then
                mLicence = 1
                mCompanyName = "Licence is mising or corrapted please call to Northwind Labs!"
            Else
                Dim node As XmlElement = xnoRoot("Licence")
                If Not node Is Nothing Then
                    mLicence = node.InnerText
                End If
                node = xnoRoot("CompanyName")
                If Not node Is Nothing Then
                    mCompanyName = node.InnerText
                End If
            End If
            If mLicence = 0 Then mLicence = 1
        Catch ex As Exception
            Debug.Write(ex.ToString & vbNewLine)
        End Try
    End Sub
    Private Shared Sub DecryptData(ByVal inData() As Byte, ByRef outData() As Byte, ByVal desKey() As Byte, ByVal desIV() As Byte)
        Try

            Dim sourceStream As New MemoryStream(inData)
            Dim destStream As New MemoryStream()
            Dim read As Integer
            Dim buff(4096) As Byte

            ' Create DES cryptography object with the key and initial value
            ' fed in via parameters.
            Dim myDES As New DESCryptoServiceProvider()

            ' Create the CryptoStream to Decrypt the incoming stream of encrypted text.
            Dim CryptStream As New CryptoStream(sourceStream, _
                                            myDES.CreateDecryptor(desKey, desIV), _
                                            CryptoStreamMode.Read)

            Debug.Write("Licence Decrypting...")
            ' Read the encrypted text through the 
            ' crypto stream to decrypt it.
            Do
                read = CryptStream.Read(buff, 0, 4096)
                destStream.Write(buff, 0, read)
            Loop While read = 4096

            destStream.Flush()

            ' Copy the data from the destination stream to the 
            ' output array
            ReDim outData(destStream.Length - 1)
            destStream.Seek(0, SeekOrigin.Begin)
            destStream.Read(outData, 0, destStream.Length)

            sourceStream.Close()
            destStream.Close()
        Catch ex As Exception
            MsgBox(ex.ToString & vbNewLine)
        End Try
    End Sub
    Public Sub New(ByVal Appl As Manager, ByVal Licence As String)
        Dim oxmlRoot As XmlDocument
        oxmlRoot = New XmlDocument
        mvarApplication = Appl
        mvarLicence = Licence
        Reload()
    End Sub
End Class
