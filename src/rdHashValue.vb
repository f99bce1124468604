Namespace Global.rdHash

    ''' <summary>
    ''' The digest behind rdBD.GenerateHash.
    ''' </summary>
    Public Class rdHashValue

        ''' <summary>
        ''' SHA-256 over the UTF-8 bytes of sValue: 32 bytes.
        ''' </summary>
        Public Function HashToByteArray(ByVal sValue As String) As Byte()
            Using oSha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Return oSha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sValue))
            End Using
        End Function

    End Class

End Namespace
