''' <summary>
''' One-way text encryption: the same text always gives the same result, and none can be undone.
''' </summary>
Public Class Encryption
    Public Shared Function Encrypt(ByVal sText As String) As String
        Using oHash As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(oHash.ComputeHash(Encoding.UTF8.GetBytes(sText)))
        End Using
    End Function
End Class
