Imports System.Security.Cryptography
Module cTripleDES_Simple
    ''' <summary>
    ''' Wraps cTripleDES alphanumeric encryption; any error raised while building the key or
    ''' encrypting yields an empty string instead of an exception.
    ''' </summary>
    Friend Function SimpleEncrypt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim objTripleDES As New cTripleDES(Passphrase)
        'INPUT ASSIGNMENT
        Return objTripleDES.EncryptToAlphaNum(Data)
L0:     Return ""
    End Function

    Friend Function SimpleDecrypt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim objTripleDES As New cTripleDES(Passphrase)
        'INPUT ASSIGNMENT
        Return objTripleDES.DecryptFrAlphaNum(Data)
L0:     Return ""
    End Function

    Friend Function SimpleEncrypt_URLSafe(ByVal Data As String, ByVal Passphrase As String, Optional ByVal ExpiresAfter As Date = #12:00:00 AM#) As String
        'Relies on cTripleDES
        'Outputs:  Returns encrypted and URLsafe string
        On Error GoTo L0
        Dim objTripleDES As New cTripleDES(Passphrase)
        ' The default midnight date means no expiry, so only an explicit date is written in front
        ' of the payload.
        If ExpiresAfter <> #12:00:00 AM# Then
            Data = Format(ExpiresAfter, "d MMM yyyy HH:mm:ss") & "|" & Data
        Else
            ' The leading separator is kept even without a date, so decryption always finds an
            ' expiry field, here empty.
            Data = "|" & Data
        End If
        'Obfuscate the password by marrying each encryption with a different passphrase variant
        Dim rtn As String = ""
        Dim ppref As String = ""
        ' Up to 51 attempts; each failed round-trip check adds a random letter to the key prefix
        ' before retrying.
        For i As Integer = 0 To 50
            rtn = _SimpleEncryptInt(Data, ppref & Passphrase)
            If Len(rtn) > 0 Then Exit For
            ppref = ppref & _GetRndAlphabet()
        Next
        ' The letter-only prefix leads the output in clear, so decryption can split it off at the
        ' first separator.
        Return ppref & "|" & rtn
L0:     Return ""
    End Function

    '[B62Long Prefixed by seed] for faster decryption
    Private Function _SimpleEncryptInt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim objTripleDES As New cTripleDES(Passphrase)
        'INPUT ASSIGNMENT
        'Verify that the Data can be substantiated
        Dim rtn As String = MakeURLSafe(objTripleDES.EncryptToB64(Data))
        ' Decrypting the result and comparing it with the input confirms the text survives the
        ' round trip before it is accepted.
        If objTripleDES.DecryptFrB64(ReverseURLSafe(rtn)) = Data Then
            Return rtn
        Else
            Return ""
        End If
L0:     Return ""
    End Function

    Private Function _SimpleDecryptInt(ByVal EncStr As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim objTripleDES As New cTripleDES(Passphrase)
        'INPUT ASSIGNMENT
        Return objTripleDES.DecryptFrB64(ReverseURLSafe(EncStr))
L0:     Return ""
    End Function

    Private Function _GetRndAlphabet() As String
        ' Static keeps one generator across calls, so successive calls draw from one sequence
        ' instead of re-creating the generator.
        Static rndgen As New Random
        Dim alphbt As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Return alphbt.Chars(rndgen.Next(0, alphbt.Length))
    End Function

    Friend Function SimpleDecrypt_URLSafe(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim strTmpD2, strTmpD1 As String
        Dim b As Integer = InStr(Data, "|")
        ' For "ab|XYZ", ppref is "ab" and the key becomes "ab" followed by the passphrase.
        Dim ppref As String = Left(Data, b - 1)
        Data = Mid(Data, b + 1)
        Dim objTripleDES2 As New cTripleDES(ppref & Passphrase)
        strTmpD2 = objTripleDES2.DecryptFrB64(ReverseURLSafe(Data))
        Dim a As Integer = InStr(strTmpD2, "|")
        ' The decrypted text before its first separator is the expiry field; empty means no
        ' expiry.
        strTmpD1 = Left(strTmpD2, a - 1)
        Dim rtn As String = Mid(strTmpD2, a + 1)
        If Len(strTmpD1) > 0 Then
            ' A non-date or past expiry falls through to the label below and yields an empty
            ' string.
            If IsDate(strTmpD1) Then
                'Has an expiry and has not expired
                If Now() <= CDate(strTmpD1) Then Return rtn
            End If
        Else
            'Does not expire
            Return rtn
        End If
L0:     Return ""
    End Function

    Private Function MakeURLSafe(ByVal Base64 As String) As String
        ' Swaps the Base64 characters "+", "/" and "=" for "-", "_" and "*"; ReverseURLSafe undoes
        ' it.
        Return Replace(Replace(Replace(Base64, "+", "-"), "/", "_"), "=", "*")
    End Function

    Private Function ReverseURLSafe(ByVal URLSafeBase64 As String) As String
        Return Replace(Replace(Replace(URLSafeBase64, "-", "+"), "_", "/"), "*", "=")
    End Function
End Module
