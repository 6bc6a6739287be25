Public Class Security

    ' Sets the Key and IV values used to encrypt/decrypt the
    ' information. These values must be kept constant between
    ' Encrypt and Decrypt steps.
    Private Shared ByteConverter As New System.Text.ASCIIEncoding

    ' These values must be 8 bytes
    Private Shared mCSPKey As Byte() = ByteConverter.GetBytes("KEY_8CHR")
    Private Shared mCSPIV As Byte() = ByteConverter.GetBytes("IV_8CHAR")

    ' Represents the interface for a simmetric encryption.  The name is misleading,
    ' but the are not only DES-related encryption algorithm
    Private Shared mCSP As System.Security.Cryptography.SymmetricAlgorithm

    ' The named key container keeps one RSA key pair, so RSADecrypt has the key RSAEncrypt used
    Private Shared mRSAParams As New System.Security.Cryptography.CspParameters With {.KeyContainerName = "FentaNex"}


    ' encrypt given a string with DES encryption algorithm
    Public Shared Function DESEncryptString(strData As String) As String
        Dim memStream As IO.MemoryStream
        Dim cryptoStream As System.Security.Cryptography.CryptoStream

        Dim result As String

        Try
            mCSP = SetEnc(False)
            mCSP.Key = mCSPKey
            mCSP.IV = mCSPIV

            Dim transformation As System.Security.Cryptography.ICryptoTransform = _
                mCSP.CreateEncryptor(mCSP.Key, mCSP.IV)

            Dim inputArray As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)

            memStream = New IO.MemoryStream

            cryptoStream = New System.Security.Cryptography.CryptoStream( _
                memStream, transformation, System.Security.Cryptography.CryptoStreamMode.Write)

            cryptoStream.Write(inputArray, 0, inputArray.Length)
            cryptoStream.FlushFinalBlock()
            cryptoStream.Close()

            result = Convert.ToBase64String(memStream.ToArray)

        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

    ' decript given a string with DES encryption algorithm
    Public Shared Function DESDecryptString(strData As String) As String
        Dim memStream As IO.MemoryStream
        Dim cryptoStream As System.Security.Cryptography.CryptoStream

        Dim result As String

        Try

            mCSP = SetEnc(False)
            mCSP.Key = mCSPKey
            mCSP.IV = mCSPIV

            Dim transformation As System.Security.Cryptography.ICryptoTransform = _
                mCSP.CreateDecryptor(mCSP.Key, mCSP.IV)

            Dim inputArray As Byte() = Convert.FromBase64String(strData)

            memStream = New IO.MemoryStream

            cryptoStream = New System.Security.Cryptography.CryptoStream( _
                memStream, transformation, System.Security.Cryptography.CryptoStreamMode.Write)

            cryptoStream.Write(inputArray, 0, inputArray.Length)
            cryptoStream.FlushFinalBlock()
            cryptoStream.Close()

            result = System.Text.Encoding.UTF8.GetString(memStream.ToArray)

        Catch ex As Exception
            Throw ex

        End Try

        Return result

    End Function


    ' Set the encrypter/decrypter based on the blnTripleDES parameter.
    ' Provide shared (common) methods for encryption/decryption
    Private Shared Function SetEnc(ByVal blnTripleDES As Boolean) As System.Security.Cryptography.SymmetricAlgorithm
        Try
            If blnTripleDES = False Then
                ' enables the basic DES Encryption algorithm
                ' This creates an object with the default properties assigned
                Return New System.Security.Cryptography.DESCryptoServiceProvider
            Else
                ' enables the triple Encryption algorithm
                Return New System.Security.Cryptography.TripleDESCryptoServiceProvider
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function


    'Simple RSA encryption
    ' Public Key Encrypt - Private Key Decrypt
    Public Shared Function RSAEncrypt(ByVal strData As String) As String
        Try
            Dim ByteConverter As New System.Text.UTF8Encoding

            Dim bytToEncrypt As Byte()
            Dim bytEncrypted As Byte()

            bytToEncrypt = ByteConverter.GetBytes(strData)

            Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider(mRSAParams)

            bytEncrypted = rsa.Encrypt(bytToEncrypt, False)
            Return Convert.ToBase64String(bytEncrypted)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Public Key Encrypt - Private Key Decrypt
    Public Shared Function RSADecrypt(ByVal strData As String) As String
        Try
            Dim ByteConverter As New System.Text.UTF8Encoding

            Dim bytToDecrypt As Byte()
            Dim bytDecrypted As Byte()

            bytToDecrypt = Convert.FromBase64String(strData)

            Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider(mRSAParams)

            bytDecrypted = rsa.Decrypt(bytToDecrypt, False)
            Return ByteConverter.GetString(bytDecrypted)

        Catch ex As Exception
            Throw ex
        End Try

    End Function


End Class
