Imports System.Security.Cryptography
Imports System.Text

Module RSAEncryption
    ''' <summary>
    ''' Cached for the life of the application domain and shared by every request. Each key is
    ''' loaded lazily on first use.
    ''' </summary>
    Private PublicK As Keypair = Nothing
    Private PrivateK As Keypair = Nothing
    ' Held while a key is checked and loaded, so that no thread sees a half-loaded key and only one
    ' thread generates a new pair.
    Private ReadOnly KeyLock As New Object

#Region "Public Encryption Methods"
    Friend Function RSA_Encrypt(Data() As Byte) As Byte()
        'Uses RSA methods to encrypt the passed bytes and returns the encrypted bytes
        SyncLock KeyLock
            If PublicK Is Nothing Then InitPublicKey()
        End SyncLock
        Return (RSA.Encrypt(Data, PublicK.PublicKey))
    End Function
    Friend Function RSA_Encrypt(UnicodeStr As String) As Byte()
        'Encrypts the unicode string into an RSA encrypted array of encrypted bytes
        Return (RSA_Encrypt(RSA.ConvUnicodeToByte(UnicodeStr)))
    End Function
    ''' <summary>
    ''' Text from this must be decrypted with RSA_DecryptToUnicodeStr or RSA_Decrypt(String).
    ''' </summary>
    Friend Function RSA_EncryptToBase64(UnicodeStr As String) As String
        'Encrypts and returns the encrypted base64 string
        Return (RSA.ConvByteToBase64(RSA_Encrypt(UnicodeStr)))
    End Function
    ''' <summary>
    ''' Text from this must be decrypted with RSA_DecryptAlphaNumToUnicodeStr, as ConvToAN and
    ''' ConvFromAN form a pair.
    ''' </summary>
    Friend Function RSA_EncryptToAlphaNum(UnicodeStr As String) As String
        'Encrypts and returns the URL safe string using custom encoding
        Return (RSA.ConvToAN(RSA_Encrypt(UnicodeStr)))
    End Function
    Friend Function RSA_Decrypt(Data() As Byte) As Byte()
        'Uses RSA methods to decrypt the passed bytes and returns the decrypted bytes
        SyncLock KeyLock
            If PrivateK Is Nothing Then InitPrivateKey()
        End SyncLock
        Return (RSA.Decrypt(Data, PrivateK.PrivateKey))
    End Function
    Friend Function RSA_Decrypt(Base64Str As String) As Byte()
        'Decrypts the passed base64 string retunring the decrypted data bytes
        Return (RSA_Decrypt(RSA.ConvBase64ToByte(Base64Str)))
    End Function
    Friend Function RSA_DecryptToUnicodeStr(Base64Str As String) As String
        'Decrypts the passed base64 string and converts to unicode string
        Return (RSA.ConvByteToUnicode(RSA_Decrypt(Base64Str)))
    End Function
    Friend Function RSA_DecryptAlphaNumToUnicodeStr(AlphaNumStr As String) As String
        'Decrypts the passed URL safe string and converts to unicode string
        Return (RSA.ConvByteToUnicode(RSA_Decrypt(RSA.ConvFromAN(AlphaNumStr))))
    End Function
#End Region

    Friend Sub InitPublicKey()
        'Loads the public RSA key used for secure password packets
        On Error GoTo InitPubKeyErrHandler

        If PublicK Is Nothing Then

            'Init New keyset object
            PublicK = New Keypair

            'Init RSA server-side public key
            Dim PubK As String = Configuration.ConfigurationManager.AppSettings("EncPublicKey")   'Read in Server RSA Public Key from Web.Config file
            ' A missing AppSettings entry returns Nothing, and Len(Nothing) is 0, so both missing
            ' and empty values fall through to the DB lookup.
            If Len(PubK) <= 0 Then
                'NO "EncPublicKey" found in the Web.Config AppSettings section. Try reading from the DB instead
                Dim dt As DataTable = Nothing
                Dim strSQL As String =
                "SELECT Description AS PubK FROM tblMainLookup WHERE LookupCat='RSAEnc' AND LookupKey='PubK'"
                ' Only the first matching row is read. Any further PubK rows are ignored.
                If ExecSQLDR(strSQL, dt) > 0 Then PubK = NZStr(dt.Rows(0).Item("PubK"))

                If Len(PubK) <= 0 Then
                    'NO "EncPublicKey" found in the Web.Config or the DB
                    'Generate New KeyPair and save it to the DB
                    Dim KP As Keypair
                    KP = Keypair.GenKey(2048)    '2048 length key
                    PubK = KP.PublicKeyBase64

                    'Save keys in DB
                    strSQL =
                    "INSERT INTO tblMainLookup (LookupCat, LookupKey, Description, DispOrder) " &
                    "VALUES ('RSAEnc','PubK'," & SQLQuotes(PubK, DBType.DBStringN) & ",1); " &
                    "INSERT INTO tblMainLookup (LookupCat, LookupKey, Description, DispOrder) " &
                    "VALUES ('RSAEnc','PrivK'," & SQLQuotes(KP.PrivateKeyBase64, DBType.DBStringN) & ",1);"
                    ' Both rows are written so InitPrivateKey later finds the private half of this
                    ' same pair in the DB rather than generating another.
                    ExecSQLNonQuery(strSQL)

                    ModuleLog("First time access - generating new Pub/Priv keypair for RSA Encryption.",
                              SeverityLvl.ErrorLogOnly)
                End If
            End If
            ' PubK holds base64 text from config, DB or a new pair. The setter decodes it to the
            ' XML key, and text that is not valid base64 throws, which jumps to the handler below.
            PublicK.PublicKeyBase64 = PubK
        End If

        Exit Sub

InitPubKeyErrHandler:
        ' Resetting to Nothing drops the half-filled Keypair, so the next call tries loading again
        ' instead of keeping an empty key. The caller gets the error that stopped the loading.
        Dim InitErr As Exception = Err.GetException()
        PublicK = Nothing
        ModuleLog("!!! InitPublicKey Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
        Throw InitErr

    End Sub

    Friend Sub InitPrivateKey()
        'Loads the private RSA key used for secure password packets
        On Error GoTo InitPrivKeyErrHandler

        If PrivateK Is Nothing Then

            'Init New keyset object
            PrivateK = New Keypair

            'Init RSA server-side private key
            Dim PrivK As String = Configuration.ConfigurationManager.AppSettings("EncPrivateKey")  'Read in Server RSA Private Key from Web.Config file
            If Len(PrivK) <= 0 Then
                'NO "EncPrivateKey" found in the Web.Config AppSettings section. Try reading from the DB instead
                Dim dt As DataTable = Nothing
                Dim strSQL As String =
                "SELECT Description AS PrivK FROM tblMainLookup WHERE LookupCat='RSAEnc' AND LookupKey='PrivK'"
                ' Only the first matching row is read. Any further PrivK rows are ignored.
                If ExecSQLDR(strSQL, dt) > 0 Then PrivK = NZStr(dt.Rows(0).Item("PrivK"))

                If Len(PrivK) <= 0 Then
                    'NO "EncPrivateKey" found in the Web.Config or the DB
                    'Generate New KeyPair and save it to the DB
                    Dim KP As Keypair
                    KP = Keypair.GenKey(2048)
                    PrivK = KP.PrivateKeyBase64

                    'Save keys in DB
                    strSQL =
                    "INSERT INTO tblMainLookup (LookupCat, LookupKey, Description, DispOrder) " &
                    "VALUES ('RSAEnc','PubK'," & SQLQuotes(KP.PublicKeyBase64, DBType.DBStringN) & ",1); " &
                    "INSERT INTO tblMainLookup (LookupCat, LookupKey, Description, DispOrder) " &
                    "VALUES ('RSAEnc','PrivK'," & SQLQuotes(PrivK, DBType.DBStringN) & ",1);"
                    ' Both rows are written so InitPublicKey later finds the public half of this
                    ' same pair in the DB.
                    ExecSQLNonQuery(strSQL)

                    ModuleLog("First time access - generating new Pub/Priv keypair for RSA Encryption.",
                              SeverityLvl.ErrorLogOnly)
                End If
            End If
            PrivateK.PrivateKeyBase64 = PrivK
        End If

        Exit Sub

InitPrivKeyErrHandler:
        Dim InitErr As Exception = Err.GetException()
        PrivateK = Nothing
        ModuleLog("!!! InitPrivateKey Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
        Throw InitErr

    End Sub

End Module

#Region "Class Keypair"
Friend Class Keypair

    ' Returns/sets the public and private keys 
    Property PublicKey As String = String.Empty
    Property PrivateKey As String = String.Empty

    ' Same as above except values are base64 encoded. The base64 encoding 
    ' roughly reduces the character representation by 50%. This is nice when
    ' displaying the key to a user or storing it in an application field. 
    Public Property PublicKeyBase64 As String
        Get
            Return StrToBase64(PublicKey)
        End Get
        Set(ByVal value As String)
            PublicKey = Base64ToStrASCII(value)
        End Set
    End Property
    Public Property PrivateKeyBase64 As String
        Get
            Return StrToBase64(PrivateKey)
        End Get
        Set(ByVal value As String)
            PrivateKey = Base64ToStrASCII(value)
        End Set
    End Property

    ''' <summary>
    ''' Each 3 ASCII bytes become 4 base64 characters, so a 300-character XML key becomes 400
    ''' characters.
    ''' </summary>
    Private Function StrToBase64(ByVal InputStrASCII As String) As String
        Dim ascii = System.Text.Encoding.ASCII
        Return Convert.ToBase64String(ascii.GetBytes(InputStrASCII))
    End Function

    Private Function Base64ToStrASCII(ByVal InputBase64 As String) As String
        Dim ascii = System.Text.Encoding.ASCII
        ' Non-base64 input throws FormatException. Bytes above 127 decode as "?", so only ASCII
        ' XML survives the round trip.
        Dim bytes() = Convert.FromBase64String(InputBase64)
        Return ascii.GetString(bytes)
    End Function

    Shared Function GenKey(Optional dwKeySize As Integer = 2048) As Keypair

        Try
            ' Both XML strings are read before End Using disposes the provider.
            Using rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider(dwKeySize)
                Dim kp As New Keypair
                ' True exports the private parameters too. False exports only modulus and
                ' exponent.
                kp.PrivateKey = rsa.ToXmlString(True)
                kp.PublicKey = rsa.ToXmlString(False)
                Return kp
            End Using
        Catch ex As Exception
            ' The inner exception is kept so the original stack and type remain available.
            Throw (New Exception("Keypair.GenKey():" & ex.Message, ex))
        End Try
    End Function

    Shared Sub SetKeyFromContainer(ByVal xmlString As String, ByVal ContainerName As String)
        ' Save the passed xml string "publickey" or "privatekey" into a cryptoservice provider 
        ' container specifying a name for the container so it can be referenced later.

        ' First remove the existing key (if it exists) 
        DelKeyFromContainer(ContainerName)

        If Len(xmlString) > 0 Then
            Try
                Dim cspParams As New CspParameters()
                ' The machine key store keeps the container machine-wide, not in the current
                ' user's profile.
                cspParams.Flags = CspProviderFlags.UseMachineKeyStore
                cspParams.KeyContainerName = ContainerName
                Using rsaProvider As New RSACryptoServiceProvider(cspParams)
                    rsaProvider.FromXmlString(xmlString)
                    ' Keeps the imported key in the container after this provider object goes away.
                    rsaProvider.PersistKeyInCsp = True
                End Using
            Catch ex As Exception
                Throw (New Exception("Keypair.SetKeyFromContainer():" & ex.Message, ex))
            End Try
        End If
    End Sub

    Shared Function GetKeyFromContainer(ByVal ContainerName As String) As Keypair
        ' Populate a keypair object from the key in the suppied crypto
        ' service provider container.

        Try
            Dim cspParams = New CspParameters()
            cspParams.Flags = CspProviderFlags.UseMachineKeyStore
            cspParams.KeyContainerName = ContainerName
            Dim kp As Keypair
            ' Opening a named container that does not exist creates it with a new key, so an
            ' unknown name returns a freshly generated pair rather than failing.
            Using rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider(cspParams)
                kp = New Keypair
                kp.PrivateKey = rsa.ToXmlString(True)
                kp.PublicKey = rsa.ToXmlString(False)
                Return kp
            End Using
        Catch ex As Exception
            Throw (New Exception("Keypair.GetKeyFromContainer():" & ex.Message, ex))
        End Try
    End Function

    Shared Sub DelKeyFromContainer(ByVal ContainerName As String)
        ' Remove the key held in the crypto service provider with
        ' the given container name. If the container does not exist
        ' no exception will be thrown. 
        Try
            Dim cspParams As New CspParameters()
            cspParams.Flags = CspProviderFlags.UseMachineKeyStore
            cspParams.KeyContainerName = ContainerName
            Dim rsa As New RSACryptoServiceProvider(cspParams)
            ' Clearing with PersistKeyInCsp off deletes the container. Since the constructor
            ' creates a missing container first, an absent name raises no error.
            rsa.PersistKeyInCsp = False
            rsa.Clear()
        Catch ex As Exception
            Throw (New Exception("Keypair.DelKeyFromContainer():" & ex.Message, ex))
        End Try
    End Sub

End Class
#End Region
