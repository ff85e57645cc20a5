''' <summary>
''' The envelope of all traffic with the server: UTF-8 text encrypted with AES, under a key made
''' from the APIChecksum with SHA-256, with the random IV in front of the ciphertext, and sent as
''' hex text.
''' </summary>
Public Module Crypto

    Public Function ToHexBytes(HexText As String) As Byte()
        Return Convert.FromHexString(HexText)
    End Function

    Public Function ToHexString(Data As Byte()) As String
        Return Convert.ToHexString(Data)
    End Function

    Public Function AES_Encrypt(PlainText As String) As Byte()
        Using AESAlgorithm As Aes = Aes.Create()
            AESAlgorithm.Key = SHA256.HashData(Encoding.UTF8.GetBytes(APIChecksum))
            Dim CipherText = AESAlgorithm.EncryptCbc(Encoding.UTF8.GetBytes(PlainText), AESAlgorithm.IV)
            Return AESAlgorithm.IV.Concat(CipherText).ToArray()
        End Using
    End Function

    Public Function AES_Decrypt(Data As Byte()) As String
        Using AESAlgorithm As Aes = Aes.Create()
            AESAlgorithm.Key = SHA256.HashData(Encoding.UTF8.GetBytes(APIChecksum))
            Return Encoding.UTF8.GetString(AESAlgorithm.DecryptCbc(Data.Skip(AESAlgorithm.IV.Length).ToArray(), Data.Take(AESAlgorithm.IV.Length).ToArray()))
        End Using
    End Function

End Module
