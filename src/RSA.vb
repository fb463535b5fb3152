Imports System.Security.Cryptography

''' <summary>
''' RSA encryption with the XML key strings held by Keypair, and the byte/string conversions that
''' RSAEncryption uses. PKCS#1 v1.5 padding, so text encrypted by a browser library with the public
''' key decrypts here.
''' </summary>
Friend Class RSA
    Friend Shared Function Encrypt(ByVal Data() As Byte, ByVal PublicKeyXml As String) As Byte()
        Using Provider As New RSACryptoServiceProvider()
            Provider.FromXmlString(PublicKeyXml)
            Return Provider.Encrypt(Data, False)
        End Using
    End Function

    Friend Shared Function Decrypt(ByVal Data() As Byte, ByVal PrivateKeyXml As String) As Byte()
        Using Provider As New RSACryptoServiceProvider()
            Provider.FromXmlString(PrivateKeyXml)
            Return Provider.Decrypt(Data, False)
        End Using
    End Function

    Friend Shared Function ConvUnicodeToByte(ByVal Data As String) As Byte()
        Return Encoding.Unicode.GetBytes(Data)
    End Function

    Friend Shared Function ConvByteToUnicode(ByVal Data() As Byte) As String
        Return Encoding.Unicode.GetString(Data)
    End Function

    Friend Shared Function ConvByteToBase64(ByVal Data() As Byte) As String
        Return Convert.ToBase64String(Data)
    End Function

    Friend Shared Function ConvBase64ToByte(ByVal Data As String) As Byte()
        Return Convert.FromBase64String(Data)
    End Function

    Friend Shared Function ConvToAN(ByVal Data() As Byte) As String
        Return MainP.ConvToAN(Data)
    End Function

    Friend Shared Function ConvFromAN(ByVal Data As String) As Byte()
        Return MainP.ConvFromAN(Data)
    End Function
End Class
