Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class EncryptData
    Implements IDisposable
    ''' <summary>
    ''' key, iv, Size, Mode and cMode are Shared, so every EncryptData instance and every AESclass
    ''' reads and writes one common set of values. They are reached only through AESclass and play
    ''' no part in the password-derived sKey.
    ''' </summary>
    Private Shared key As [Byte]()
    Private Shared iv As [Byte]()
    Private Shared Size As Integer
    Private Shared Mode As String
    Private Shared cMode As CipherMode

    Private disposedValue As Boolean
    ''' <summary>
    ''' Holds the padded password that EncryptString and DecryptString turn into the AES key. GenKey
    ''' must run first, or the key becomes 32 spaces.
    ''' </summary>
    Private sKey As String = String.Empty
    Public AES As New AESclass()

    ''' <summary>
    ''' Pads the password up to 16, 24 or 32 characters, whichever bracket it first fits, or cuts it
    ''' to 32. For example, "abc" gains 13 "Ê" characters to reach 16, and a 20-character password
    ''' gains four "Ô" to reach 24.
    ''' </summary>
    Private Sub GenKey(e As String)
        sKey = e
        If sKey.Length <= 16 Then
            Dim i = sKey.Length
            While i <= 15
                sKey += "Ê"
                i += 1
            End While
        ElseIf sKey.Length <= 24 Then
            Dim i = sKey.Length
            While i <= 23
                sKey += "Ô"
                i += 1
            End While
        ElseIf sKey.Length <= 32 Then
            Dim i = sKey.Length
            While i <= 31
                sKey += "â"
                i += 1
            End While
        Else
            sKey = sKey.Substring(0, 32)
        End If
    End Sub

    Private Function EncryptString(strText As String) As String
        Dim ReturnString As String = String.Empty
        Using aesAlg As Aes = System.Security.Cryptography.Aes.Create()
            ' PadRight followed by Substring always gives 32 characters, so a 16-character sKey
            ' gains 16 spaces. Code page 28591 then encodes each character as one byte, giving the
            ' 32-byte key.
            aesAlg.Key = Encoding.GetEncoding(28591).GetBytes(sKey.PadRight(32).Substring(0, 32))
            ' AES-256 key
            aesAlg.IV = New Byte(16 - 1) {}
            ' AES needs IV of length BlockSize / 8
            ' Encrypt the string to an array of bytes
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
            ' The CryptoStream must be closed before msEncrypt is read, because closing flushes
            ' the final padded block; that is why ToArray comes after the inner Using blocks end.
            Using msEncrypt As New MemoryStream()
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)
                        swEncrypt.Write(strText)
                    End Using
                End Using
                ' Trailing "=" padding is stripped here and restored by DecryptString. A 16-byte
                ' ciphertext, such as an empty input after PKCS7 padding, gives 24 Base64
                ' characters ending in "==", which are returned as 22.
                ReturnString = Convert.ToBase64String(msEncrypt.ToArray()).TrimEnd("="c)
            End Using
        End Using
        Return ReturnString
    End Function

    Private Function DecryptString(strText As String) As String
        Try
            ' Restores the padding that EncryptString removed: a 22-character input leaves
            ' remainder 2, so two "=" are added to reach 24.
            Dim i As Integer = strText.Length Mod 4
            If i > 0 Then
                strText = strText.PadRight(strText.Length + (4 - i), "="c)
            End If
            Using aesAlg As Aes = System.Security.Cryptography.Aes.Create()
                aesAlg.Key = Encoding.GetEncoding(28591).GetBytes(sKey.PadRight(32).Substring(0, 32))
                ' AES-256 key
                aesAlg.IV = New Byte(16 - 1) {}
                ' AES needs IV of length BlockSize / 8
                ' Decrypt the bytes to a string.
                Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
                Using msDecrypt As New MemoryStream(Convert.FromBase64String(strText))
                    Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                        Using srDecrypt As New StreamReader(csDecrypt)
                            Return srDecrypt.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including a wrong password or malformed Base64, is logged and returned
            ' as an empty string, so callers cannot tell it apart from an empty plaintext.
            Debug.Print("E01- " & ex.Message)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds a throwaway instance so the padded key lives only in that instance's sKey. The same
    ''' password must later be passed to DecryptText.
    ''' </summary>
    Shared Function EncryptText(ByVal strText As String, ByVal strPwd As String) As String
        With New EncryptData
            .GenKey(strPwd)
            Return .EncryptString(strText)
        End With
    End Function

    ''' <summary>
    ''' Decryption failures already come back from DecryptString as String.Empty, because
    ''' DecryptString catches its own exceptions.
    ''' </summary>
    Shared Function DecryptText(ByVal strText As String, ByVal strPwd As String) As String
        Dim e As New EncryptData
        Try
            e.GenKey(strPwd)
            Return e.DecryptString(strText)
        Catch ex As CryptographicException
            Debug.Print("E02- " & ex.Message)
            Return String.Empty
        End Try
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Only drops this instance's reference to its AESclass; the Shared key, iv and Size it
            ' exposes stay set for all instances.
            AES = Nothing
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Reads and writes EncryptData's Shared fields, so Size, key and iv must be set through it
    ''' before CreateDecryptor is called.
    ''' </summary>
    Public Class AESclass
        Public Property Size As Integer
            Get
                Return EncryptData.Size
            End Get
            Set(value As Integer)
                EncryptData.Size = value
            End Set
        End Property

        Public Property key As Byte()
            Get
                Return EncryptData.key
            End Get
            Set(value As Byte())
                EncryptData.key = value
            End Set
        End Property

        Public Property iv As Byte()
            Get
                Return EncryptData.iv
            End Get
            Set(value As Byte())
                EncryptData.iv = value
            End Set
        End Property

        Public Property Mode As String
            Get
                Return EncryptData.Mode
            End Get
            Set(value As String)
                ' The value is upper-cased before matching, so "cbc" selects CBC. Anything other
                ' than the four listed names falls to ECB, and Mode is rewritten to "ECB".
                EncryptData.Mode = value.ToUpper()
                Select Case EncryptData.Mode
                    Case "CBC"
                        cMode = CipherMode.CBC
                    Case "CFB"
                        cMode = CipherMode.CFB
                    Case "CTS"
                        cMode = CipherMode.CTS
                    Case "OFB"
                        cMode = CipherMode.OFB
                    Case Else
                        cMode = CipherMode.ECB
                        EncryptData.Mode = "ECB"
                End Select
            End Set
        End Property

        ''' <summary>
        ''' The mode argument, CBC by default, decides the cipher mode here; the value chosen
        ''' through the Mode property is not used.
        ''' </summary>
        Public Function CreateDecryptor(Optional mode As CipherMode = CipherMode.CBC) As ICryptoTransform
            Try
                Using AES As Object = New AesCryptoServiceProvider()
                    ' AES has one block size, 128 bits; Size is the key's (128, 192 or 256).
                    AES.BlockSize = 128
                    AES.KeySize = EncryptData.Size
                    AES.IV = EncryptData.iv
                    ' Assigning Key after KeySize means the key's own length sets the final key
                    ' size. A key that is not 16, 24 or 32 bytes long throws at this point.
                    AES.Key = EncryptData.key
                    AES.Mode = mode
                    AES.Padding = PaddingMode.PKCS7
                    ' The transform is created before the Using block disposes the provider. Any
                    ' error along the way is logged and returns Nothing instead of throwing.
                    Return AES.CreateDecryptor()
                End Using
            Catch ex As Exception
                Debug.Print(ex.Message)
                Return Nothing
            End Try
        End Function
    End Class

End Class
