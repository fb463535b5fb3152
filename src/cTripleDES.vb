Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' cTripleDES : Encrypts/Decrypts a string using the Triple DES Algorithm
''' </summary>
Class cTripleDES
    Private m_des As New TripleDESCryptoServiceProvider
    Private m_utf8 As New UTF8Encoding
    Private m_key() As Byte
    Private m_iv() As Byte

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="iv"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Key() As Byte, ByVal iv() As Byte)
        m_key = Key
        m_iv = iv
    End Sub

    ''' <summary>
    ''' Constructor for this class
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="iv"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Key As String, ByVal iv As String)
        ' Initialize the crypto provider.
        On Error GoTo L0
        m_key = ConvToBytLen(ConvFromAN(Key), 24)
        m_iv = ConvToBytLen(ConvFromAN(iv), 8)
        Return
L0:
        m_key = ConvToBytLen(m_utf8.GetBytes(Key), 24)
        m_iv = ConvToBytLen(m_utf8.GetBytes(iv), 8)
    End Sub

    Public Sub New(ByVal Passphrase As String)
        While Len(Passphrase) < 32 AndAlso Len(Passphrase) > 0
            Passphrase &= Passphrase
        End While
        m_key = ConvToBytLen(m_utf8.GetBytes(Left(Passphrase, 24)), 24)
        m_iv = ConvToBytLen(m_utf8.GetBytes(Right(Passphrase, 8)), 8)
    End Sub

    ''' <summary>
    ''' Encrypts a string using the supplied key. Returns an array of bytes.
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Encrypt(ByVal input() As Byte) As Byte()
        On Error GoTo L0
        Return Transform(input, m_des.CreateEncryptor(m_key, m_iv))
L0:
        Dim Ex As Exception = Err.GetException()
        ModuleLog("cTripleDES.Encrypt Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        Throw Ex
    End Function

    ''' <summary>
    ''' Decrypts a string using the supplied key. Returns an array of bytes.
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Decrypt(ByVal input() As Byte) As Byte()
        On Error GoTo L0
        Return Transform(input, m_des.CreateDecryptor(m_key, m_iv))
L0:
        Dim Ex As Exception = Err.GetException()
        ModuleLog("cTripleDES.Decrypt Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        Throw Ex
    End Function

    Public Function EncryptToB64(ByVal text As String) As String
        Dim enc() As Byte = m_utf8.GetBytes(text)
        Return Convert.ToBase64String(Encrypt(enc))
    End Function

    Public Function DecryptFrB64(ByVal text As String) As String
        Dim dec() As Byte = Convert.FromBase64String(text)
        Return m_utf8.GetString(Decrypt(dec))
    End Function

    Public Function EncryptToAlphaNum(ByVal text As String) As String
        Dim enc() As Byte = m_utf8.GetBytes(text)
        Return ConvToAN(Encrypt(enc))
    End Function

    Public Function DecryptFrAlphaNum(ByVal text As String) As String
        Dim dec() As Byte = ConvFromAN(text)
        Return m_utf8.GetString(Decrypt(dec))
    End Function

    ''' <summary>
    ''' Used to Encrypt and Decrypt
    ''' </summary>
    ''' <param name="input"></param>
    ''' <param name="CryptoTransform"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Transform(ByVal input() As Byte, _
            ByVal CryptoTransform As ICryptoTransform) As Byte()
        ' create the necessary streams
        On Error GoTo L0
        Dim memStream As MemoryStream = New MemoryStream
        Dim cryptStream As CryptoStream = New CryptoStream(memStream, CryptoTransform, CryptoStreamMode.Write)
        ' transform the bytes as requested
        cryptStream.Write(input, 0, input.Length)
        cryptStream.FlushFinalBlock()
        ' Read the memory stream and convert it back into byte array
        memStream.Position = 0
        Dim result(CInt(memStream.Length - 1)) As Byte
        memStream.Read(result, 0, result.Length)
        ' close and release the streams
        memStream.Close()
        cryptStream.Close()
        ' hand back the transformed buffer
        Return result
L0:
        Dim Ex As Exception = Err.GetException()
        ModuleLog("cTripleDES.Transform Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        Throw Ex
    End Function

    ''' <summary>
    ''' Converts a byte array to a length specified by Len
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="Len"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvToBytLen(ByVal data() As Byte, ByVal Len As Integer) As Byte()
        Dim rData(Len - 1) As Byte
        For i As Integer = LBound(data) To UBound(data)
            If i < Len Then
                rData(i) = data(i)
            Else
                rData(i Mod Len) = rData(i Mod Len) Xor data(i)
            End If
        Next
        Return rData
    End Function

    ''' <summary>
    ''' Convert a Byte() array to a string consisting of the Alphabets and Numbers
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvToAN(ByVal Data() As Byte) As String
        Dim sData As String = ""
        For i As Integer = LBound(Data) To UBound(Data)
            Dim strTmp As String = ConvLongToB62(Data(i))
            sData &= IIf(Len(strTmp) Mod 2 > 0, "0", "") & strTmp
        Next
        Return sData
    End Function

    ''' <summary>
    ''' Converts Data consisting of Alphabets and Numbers to a Byte() array
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvFromAN(ByVal Data As String) As Byte()
        Dim rData() As Byte
        Dim x As Integer = Len(Data) \ 2 + Len(Data) Mod 2 - 1
        ReDim Preserve rData(x)
        Dim j As Integer
        For i As Integer = 1 To Len(Data) Step 2
            rData(j) = ConvB62ToLong(Mid(Data, i, 2)) Mod 256
            j += 1
        Next
        Return rData
    End Function

    ''' <summary>
    ''' Converts a Base62 rep of alphabets and numbers to Long
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvB62ToLong(ByVal s As String) As Long
        Dim lng As Long = 0
        If Len(s) > 0 Then
            While Len(s) > 0
                lng = ConvB62ToB10(Mid(s, 1, 1)) + lng * 62
                s = Mid(s, 2)
            End While
        Else
            lng = -1
        End If
        Return lng
    End Function

    ''' <summary>
    ''' Converts an Int32 to Base62 rep of The Alphabets and Numbers
    ''' </summary>
    ''' <param name="lng"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvLongToB62(ByVal lng As Long) As String
        Dim s As String = String.Empty
        If lng > 0 Then
            While lng > 0
                s = ConvB10ToB62(lng Mod 62) & s
                lng \= 62
            End While
        ElseIf lng = 0 Then
            s = "0"
        Else
            s = "-1"
        End If
        Return s
    End Function

    ''' <summary>
    ''' Converts Base10 to Base62
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvB10ToB62(ByVal i As Integer) As String
        Dim strAns As String = ""
        If i >= 0 Then
            If i < 10 Then
                strAns = i
            ElseIf i < 36 Then
                strAns = Chr(i + 55)
            ElseIf i < 62 Then
                strAns = Chr(i + 61)
            End If
        End If
        Return strAns
    End Function

    ''' <summary>
    ''' Converts Base62 to Base10
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvB62ToB10(ByVal s As String) As Integer
        Dim intAns As Integer = -1
        Dim AscS As Integer = Asc(s)
        Select Case AscS
            Case 48 To 57
                intAns = AscS - 48
            Case 65 To 90
                intAns = AscS - 55
            Case 97 To 122
                intAns = AscS - 61
        End Select
        Return intAns
    End Function

End Class
