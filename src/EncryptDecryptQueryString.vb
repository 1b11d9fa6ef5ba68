' Encrypts and decrypts query-string values with DES, using the QueryStringEncryptionKey
' appSetting and a fixed IV. The public Encrypt produces Base64 ciphertext and then replaces
' characters that clash in URLs with underscore tokens. The public Decrypt undoes those tokens
' before Base64-decoding and decrypting. The two public methods must keep matching token tables
' for round trips to work.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class EncryptDecryptQueryString

    ''' <summary>
    ''' Overwritten from the key text on every call, so it is shared state between calls on the same
    ''' instance.
    ''' </summary>
    Dim key() As Byte = {}
    Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

    Private Function Decrypt(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String

        Dim inputByteArray(stringToDecrypt.Length) As Byte
        Try
            ' DES needs an 8-byte key, so the key setting must encode to exactly 8 UTF-8 bytes or
            ' CreateDecryptor throws.
            key = Encoding.UTF8.GetBytes(sEncryptionKey)
            Dim des As New DESCryptoServiceProvider()
            ' This replaces the array sized above; bad Base64 throws FormatException, and the
            ' Catch rethrows it unchanged.
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Encoding.UTF8.GetString(ms.ToArray())
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function Encrypt(ByVal aValue As String) As String
        Dim lValue As String = Encrypt(aValue, System.Configuration.ConfigurationManager.AppSettings("QueryStringEncryptionKey"))

        ' Standard Base64 output never contains "_", so each token maps back to one character. For
        ' example, "ab+/==" becomes "ab_pp_bs_ep_ep".
        lValue = lValue.Replace("\n", "_sn")
        lValue = lValue.Replace("\b", "_sb")
        lValue = lValue.Replace("\r", "_sr")
        lValue = lValue.Replace("\c", "_sc")
        lValue = lValue.Replace("\\", "_ss")
        lValue = lValue.Replace("\0", "_s0")
        lValue = lValue.Replace("\t", "_st")

        lValue = lValue.Replace("/", "_bs")
        lValue = lValue.Replace("%", "_ps")
        lValue = lValue.Replace("+", "_pp")

        lValue = lValue.Replace("=", "_ep")

        Return lValue
    End Function

    Public Function Decrypt(ByVal aValue As String) As String
        Dim lValue As String = aValue
        ' These replacements use the same token table as Encrypt in reverse, and must stay in step
        ' with it.
        lValue = lValue.Replace("_sn", "\n")
        lValue = lValue.Replace("_sb", "\b")
        lValue = lValue.Replace("_sr", "\r")
        lValue = lValue.Replace("_sc", "\c")
        lValue = lValue.Replace("_ss", "\\")
        lValue = lValue.Replace("_s0", "\0")
        lValue = lValue.Replace("_st", "\t")

        lValue = lValue.Replace("_bs", "/")
        lValue = lValue.Replace("_ps", "%")
        lValue = lValue.Replace("_pp", "+")

        lValue = lValue.Replace("_ep", "=")

        ' Any error here reaches the caller as an exception, unlike Encrypt.
        Return Decrypt(lValue, System.Configuration.ConfigurationManager.AppSettings("QueryStringEncryptionKey"))
    End Function

    Private Function Encrypt(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Try
            key = Encoding.UTF8.GetBytes(SEncryptionKey)
            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            ' On failure the exception text is returned as if it were ciphertext, and the public
            ' Encrypt then applies the token replacements to it.
            Return ex.Message
        End Try
    End Function

End Class
