Imports System.Security.Cryptography
Imports System.Text

''
'' Classe che fornisce le funzioni di connessione e di crittazione/decrittazione
'' per i dati criptati tipo username / password
'' andrebbe sempre utiulizzata per il login al database
''
Public Class EncryptedCommunicator
    Private localPublicAndPrivateKeyValue As AsymmetricAlgorithm
    Private remotePublicKeyValue As AsymmetricAlgorithm
    Private desKeyValue As Byte()
    Private desIVValue As Byte()
    ''
    '' costruttore
    ''
    Sub New(ByVal LocalPublicAndPrivateKey As String, ByVal RemotePublicKey As String)
        Me.localPublicAndPrivateKeyValue = New RSACryptoServiceProvider
        Me.localPublicAndPrivateKeyValue.FromXmlString(LocalPublicAndPrivateKey)
        Me.remotePublicKeyValue = New RSACryptoServiceProvider
        Me.remotePublicKeyValue.FromXmlString(RemotePublicKey)
    End Sub
    Public Function GenerateInitialKeyExchangeData() As Byte()
        Dim encryptedkey() As Byte, flatkeydata() As Byte
        Dim des As DESCryptoServiceProvider
        Dim rsaFormatter As RSAPKCS1KeyExchangeFormatter
        '' what we do here is build up a byte array with two values (key and initialization vector),
        '' we then encrypt that byte array using RSA (noting that the byte array must be short enough for RSA)
        '' after decrypting the RSA value at the other end we have both values and can send Data using DES
        '' (which is MUCH faster than RSA)
        '' create our DES algorithm
        des = New DESCryptoServiceProvider()
        ' recover the values
        Me.desKeyValue = des.Key
        Me.desIVValue = des.IV
        '' build key exchange data
        ReDim flatkeydata(Me.desKeyValue.Length + Me.desIVValue.Length - 1)
        Me.desKeyValue.CopyTo(flatkeydata, 0)
        Me.desIVValue.CopyTo(flatkeydata, Me.desKeyValue.Length)
        '' encrypt key to send
        rsaFormatter = New RSAPKCS1KeyExchangeFormatter(Me.remotePublicKeyValue)
        encryptedkey = rsaFormatter.CreateKeyExchange(flatkeydata)
        Return encryptedkey
    End Function
    Public Function GetKeyExchangeResponse(ByVal KeyExchangeData As Byte()) As Byte()
        Dim keyExchangeDataDecrypted As Byte()
        Dim rsaDeformatter As RSAPKCS1KeyExchangeDeformatter, rsaFormatter As RSAPKCS1KeyExchangeFormatter
        '' decode input data
        rsaDeformatter = New RSAPKCS1KeyExchangeDeformatter(Me.localPublicAndPrivateKeyValue)
        keyExchangeDataDecrypted = rsaDeformatter.DecryptKeyExchange(KeyExchangeData)
        '' extract the key and initialization vector
        ReDim Me.desKeyValue(7)
        ReDim Me.desIVValue(7)
        Array.Copy(keyExchangeDataDecrypted, 0, Me.desKeyValue, 0, 8)
        Array.Copy(keyExchangeDataDecrypted, 8, Me.desIVValue, 0, 8)
        '' create and return a reply to the server (default reply is simply to echo back data)
        rsaFormatter = New RSAPKCS1KeyExchangeFormatter(Me.remotePublicKeyValue)
        Return rsaFormatter.CreateKeyExchange(keyExchangeDataDecrypted)
    End Function
    Public Sub CheckKeyExchangeResponse(ByVal KeyExchangeDataReply As Byte())
        Dim keyExchangeDataDecrypted As Byte()
        Dim rsaDeformatter As RSAPKCS1KeyExchangeDeformatter
        '' decode input data
        rsaDeformatter = New RSAPKCS1KeyExchangeDeformatter(Me.localPublicAndPrivateKeyValue)
        keyExchangeDataDecrypted = rsaDeformatter.DecryptKeyExchange(KeyExchangeDataReply)
        '' check the reply is what we expect (i.e. just echoed back data)
        For i As Integer = 0 To 7
            If keyExchangeDataDecrypted(i) <> Me.desKeyValue(i) Then Throw New Exception("Invalid Key Exchange Reply")
        Next
        For i As Integer = 0 To 7
            If keyExchangeDataDecrypted(i + 8) <> Me.desIVValue(i) Then Throw New Exception("Invalid Key Exchange Reply")
        Next
    End Sub
    Public Function EncryptData(ByVal Data As Byte()) As Byte()
        Dim mstream As New IO.MemoryStream(Data)
        Dim des As New DESCryptoServiceProvider
        Dim cryptstream As New CryptoStream(mstream, des.CreateEncryptor(Me.desKeyValue, Me.desIVValue), CryptoStreamMode.Read)
        Dim encbuffer As Byte()
        Dim encStream As New IO.MemoryStream
        Dim bytesread As Integer

        '' encrypt the data stream
        ReDim encbuffer(des.BlockSize)
        Do
            bytesread = cryptstream.Read(encbuffer, 0, des.BlockSize)
            If bytesread <> 0 Then encStream.Write(encbuffer, 0, bytesread)
        Loop While bytesread > 0

        '' return as a byte array
        ReDim encbuffer(encStream.Length - 1)
        encStream.Position = 0
        encStream.Read(encbuffer, 0, encStream.Length)
        Return encbuffer
    End Function
    Public Function EncryptData(ByVal Data As String) As Byte()
        Dim bytstream As New UTF8Encoding
        Dim outbyt As Byte() = Me.EncryptData(bytstream.GetBytes(Data))
        Return outbyt
    End Function
    Public Function DecryptAsByteArray(ByVal Data As Byte()) As Byte()
        Dim encStream As New IO.MemoryStream
        encStream.Write(Data, 0, Data.Length)
        Dim des As New DESCryptoServiceProvider
        Dim crStream As New CryptoStream(encStream, des.CreateDecryptor(Me.desKeyValue, Me.desIVValue), CryptoStreamMode.Read)
        Dim sRead As New IO.BinaryReader(crStream)
        encStream.Position = 0
        Return sRead.ReadBytes(encStream.Length)
    End Function
    Public Function DecryptAsString(ByVal Data As Byte()) As String
        Dim bytstream As New UTF8Encoding
        Return bytstream.GetString(Me.DecryptAsByteArray(Data))
    End Function
End Class
