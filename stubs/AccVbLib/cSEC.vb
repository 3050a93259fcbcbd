' Stand-in for the maker's shared library (AccVbLib): keyed symmetric encoding with a check (own design, as the
' maker's algorithm is not known). The encoded form is Base64 text of IV + AES-256-CBC(plain text); the IV is
' the first 16 bytes of HMAC-SHA256(plain text), so equal input and key give equal output (both ends of an RCP
' connection derive the same AES key from it), and Decode checks it: a wrong key or damaged text gives False.
' Strings are taken as Windows-1252; an encoded byte array holds the ASCII bytes of the Base64 text.
Imports System.Security.Cryptography
Imports System.Text

Public Class cSEC
    Implements IDisposable

    Private m_abyEncKey() As Byte
    Private m_abyMacKey() As Byte

    Public Sub New(ByVal sKey As String)
        Using sha As SHA256 = SHA256.Create()
            m_abyEncKey = sha.ComputeHash(AccVbLib.AccVb_Encoding.GetBytes("enc:" & sKey))
            m_abyMacKey = sha.ComputeHash(AccVbLib.AccVb_Encoding.GetBytes("mac:" & sKey))
        End Using
    End Sub

    ''' <summary>
    ''' Replaces s by its encoded form.
    ''' </summary>
    Public Function Encode(ByRef s As String) As Boolean
        Dim aby() As Byte = EncodeBytes(AccVbLib.AccVb_Encoding.GetBytes(If(s, "")))
        If aby Is Nothing Then Return False
        s = Convert.ToBase64String(aby)
        Return True
    End Function

    ''' <summary>
    ''' Replaces aby by its encoded form (ASCII bytes of the Base64 text).
    ''' </summary>
    Public Function Encode(ByRef aby As Byte()) As Boolean
        Dim abyEnc() As Byte = EncodeBytes(If(aby, New Byte() {}))
        If abyEnc Is Nothing Then Return False
        aby = Encoding.ASCII.GetBytes(Convert.ToBase64String(abyEnc))
        Return True
    End Function

    ''' <summary>
    ''' Replaces the encoded s by its plain text; False (s unchanged) on a wrong key or a damaged text.
    ''' bLogErrors: a failure is also logged.
    ''' </summary>
    Public Function Decode(ByRef s As String, Optional ByVal bLogErrors As Boolean = False) As Boolean
        Dim aby() As Byte = DecodeText(s, bLogErrors)
        If aby Is Nothing Then Return False
        s = AccVbLib.AccVb_Encoding.GetString(aby)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the encoded aby by its plain bytes; False (aby unchanged) on a wrong key or damaged data.
    ''' </summary>
    Public Function Decode(ByRef aby As Byte(), Optional ByVal bLogErrors As Boolean = False) As Boolean
        If aby Is Nothing Then Return False
        Dim abyPlain() As Byte = DecodeText(Encoding.ASCII.GetString(aby), bLogErrors)
        If abyPlain Is Nothing Then Return False
        aby = abyPlain
        Return True
    End Function

    Private Function EncodeBytes(ByVal abyPlain() As Byte) As Byte()
        Try
            Dim abyIv() As Byte = Check(abyPlain)
            Using aes As Aes = CreateAes(abyIv), enc As ICryptoTransform = aes.CreateEncryptor()
                Dim abyCipher() As Byte = enc.TransformFinalBlock(abyPlain, 0, abyPlain.Length)
                Dim abyOut(abyIv.Length + abyCipher.Length - 1) As Byte
                abyIv.CopyTo(abyOut, 0)
                abyCipher.CopyTo(abyOut, abyIv.Length)
                Return abyOut
            End Using
        Catch ex As Exception
            AccVbLib.LogMgr.LogMsg("AccVbLib", "cSEC.Encode: " & ex.Message, cLogMgr.LT_ERROR)
            Return Nothing
        End Try
    End Function

    Private Function DecodeText(ByVal s As String, ByVal bLogErrors As Boolean) As Byte()
        Try
            ' the text may come from a file with blanks, line ends or NULs around it
            Dim abyIn() As Byte = Convert.FromBase64String(If(s, "").Trim(" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, ControlChars.NullChar, ChrW(&HFEFF)))
            If abyIn.Length < 32 OrElse abyIn.Length Mod 16 <> 0 Then Throw New CryptographicException("wrong length " & abyIn.Length)
            Dim abyIv(15) As Byte
            Array.Copy(abyIn, abyIv, 16)
            Using aes As Aes = CreateAes(abyIv), dec As ICryptoTransform = aes.CreateDecryptor()
                Dim abyPlain() As Byte = dec.TransformFinalBlock(abyIn, 16, abyIn.Length - 16)
                Dim abyCheck() As Byte = Check(abyPlain)
                For i As Integer = 0 To 15
                    If abyCheck(i) <> abyIv(i) Then Throw New CryptographicException("check failed")
                Next
                Return abyPlain
            End Using
        Catch ex As Exception
            If bLogErrors Then AccVbLib.LogMgr.LogMsg("AccVbLib", "cSEC.Decode: wrong key or damaged text (" & ex.Message & ")", cLogMgr.LT_WARNING)
            Return Nothing
        End Try
    End Function

    Private Function Check(ByVal abyPlain() As Byte) As Byte()
        Using hmac As New HMACSHA256(m_abyMacKey)
            Dim abyHash() As Byte = hmac.ComputeHash(abyPlain)
            Dim abyIv(15) As Byte
            Array.Copy(abyHash, abyIv, 16)
            Return abyIv
        End Using
    End Function

    Private Function CreateAes(ByVal abyIv() As Byte) As Aes
        Dim aes As Aes = Aes.Create()
        aes.Mode = CipherMode.CBC
        aes.Padding = PaddingMode.PKCS7
        aes.Key = m_abyEncKey
        aes.IV = abyIv
        Return aes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_abyEncKey IsNot Nothing Then Array.Clear(m_abyEncKey, 0, m_abyEncKey.Length)
        If m_abyMacKey IsNot Nothing Then Array.Clear(m_abyMacKey, 0, m_abyMacKey.Length)
    End Sub

End Class
