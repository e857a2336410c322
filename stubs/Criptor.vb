' Stand-in for the product's Criptor cipher, which can't be had here: a small cipher of its own.
' After Reset and SetKeyPair, TransformBuffer both encrypts and decrypts: it reflects each printable
' character (! to ~) within that range by a key stream drawn from both keys, and leaves every other
' byte, blanks, tabs and line feeds among them, as it is.
Namespace Criptor
    Public Class Crip
        Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Private mSeed As UInteger
        Private mReady As Boolean

        Public Sub Reset()
            mSeed = 0
            mReady = False
        End Sub

        ''' <summary>
        ''' Returns False, and leaves the cipher unkeyed, when either key is empty.
        ''' </summary>
        Public Function SetKeyPair(ByVal Key1 As Byte(), ByVal Key2 As Byte()) As Boolean
            If Key1.Length = 0 OrElse Key2.Length = 0 Then Return False
            Dim hash As ULong = 2166136261UL
            ' A zero byte between the keys keeps ("ab", "c") apart from ("a", "bc").
            For Each b In Key1.Concat({CByte(0)}).Concat(Key2)
                hash = ((hash Xor b) * 16777619UL) And &HFFFFFFFFUL
            Next
            mSeed = If(hash = 0, 1UI, CUInt(hash))
            mReady = True
            Return True
        End Function

        ''' <summary>
        ''' Transforms the first Count bytes of Data, or all of them when it holds fewer.
        ''' </summary>
        Public Function TransformBuffer(ByVal Data As Byte(), ByVal Count As Integer) As Byte()
            Dim result(Math.Min(Count, Data.Length) - 1) As Byte
            Dim state As UInteger = mSeed
            For i = 0 To result.Length - 1
                state = state Xor (state << 13)
                state = state Xor (state >> 17)
                state = state Xor (state << 5)
                Dim b As Integer = Data(i)
                If mReady AndAlso b >= 33 AndAlso b <= 126 Then b = 33 + (CInt(state Mod 94UI) - (b - 33) + 94) Mod 94
                result(i) = CByte(b)
            Next
            Return result
        End Function

        Public Function String2Bytes(ByVal Value As String) As Byte()
            Return Latin1.GetBytes(Value)
        End Function

        Public Function Bytes2String(ByVal Value As Byte()) As String
            Return Latin1.GetString(Value)
        End Function
    End Class
End Namespace
