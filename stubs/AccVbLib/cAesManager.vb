' Stand-in for the maker's shared library (AccVbLib): AES encryption of the packets of a TCP connection.
' AES-256-CBC with PKCS7; the key is the SHA-256 of the key bytes; each packet is a fresh random IV + cipher text.
Imports System.Security.Cryptography

Public Class cAesManager
    Implements IDisposable

    Private m_aes As Aes
    Private m_sLastError As String = ""

    Public Sub New(ByVal abyKey As Byte())
        m_aes = Aes.Create()
        m_aes.Mode = CipherMode.CBC
        m_aes.Padding = PaddingMode.PKCS7
        Using sha As SHA256 = SHA256.Create()
            m_aes.Key = sha.ComputeHash(If(abyKey, New Byte() {}))
        End Using
    End Sub

    ''' <summary>
    ''' Reason of the last failed Encrypt/Decrypt.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return m_sLastError
        End Get
    End Property

    ''' <summary>
    ''' IV + cipher text of aby; Nothing on failure (LastError).
    ''' </summary>
    Public Function Encrypt(ByVal aby As Byte()) As Byte()
        Try
            If m_aes Is Nothing Then Throw New ObjectDisposedException("cAesManager")
            m_aes.GenerateIV()
            Dim abyIv() As Byte = m_aes.IV
            Using enc As ICryptoTransform = m_aes.CreateEncryptor()
                Dim abyCipher() As Byte = enc.TransformFinalBlock(aby, 0, aby.Length)
                Dim abyOut(abyIv.Length + abyCipher.Length - 1) As Byte
                abyIv.CopyTo(abyOut, 0)
                abyCipher.CopyTo(abyOut, abyIv.Length)
                Return abyOut
            End Using
        Catch ex As Exception
            m_sLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Plain bytes of one Encrypt output; Nothing on failure (LastError).
    ''' </summary>
    Public Function Decrypt(ByVal aby As Byte()) As Byte()
        Try
            If m_aes Is Nothing Then Throw New ObjectDisposedException("cAesManager")
            If aby Is Nothing OrElse aby.Length < 32 OrElse aby.Length Mod 16 <> 0 Then Throw New CryptographicException("invalid length " & If(aby Is Nothing, 0, aby.Length))
            Dim abyIv(15) As Byte
            Array.Copy(aby, abyIv, 16)
            Using dec As ICryptoTransform = m_aes.CreateDecryptor(m_aes.Key, abyIv)
                Return dec.TransformFinalBlock(aby, 16, aby.Length - 16)
            End Using
        Catch ex As Exception
            m_sLastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_aes IsNot Nothing Then m_aes.Dispose()
        m_aes = Nothing
    End Sub

End Class
