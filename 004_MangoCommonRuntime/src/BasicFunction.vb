Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Class BasicFunction
    ''' <summary>
    ''' DES加密算法
    ''' </summary>
    ''' <param name="pToEncrypt">加密字串</param>
    ''' <param name="sKey">密钥（8位）</param>
    ''' <returns>密文</returns>
    Public Shared Function Encrypt(ByVal pToEncrypt As String, ByVal sKey As String) As String
        Dim des As New DESCryptoServiceProvider()
        Dim inputByteArray() As Byte
        Dim mStream As MemoryStream
        Dim cStream As CryptoStream
        ' Text becomes bytes in the system default encoding, and Decrypt decodes with the same
        ' encoding, so a round trip needs both ends to share it.
        inputByteArray = Encoding.Default.GetBytes(pToEncrypt)
        ' The ASCII bytes of sKey serve as both key and IV; DES needs exactly 8 bytes for each, so
        ' any other length makes one of these assignments throw.
        des.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        des.IV = System.Text.Encoding.ASCII.GetBytes(sKey)
        mStream = New MemoryStream()
        cStream = New CryptoStream(mStream, des.CreateEncryptor(), CryptoStreamMode.Write)
        cStream.Write(inputByteArray, 0, inputByteArray.Length)
        ' FlushFinalBlock pads the final block, so the cipher is always whole 8-byte blocks: an
        ' empty string gives 8 bytes and an 8-byte input gives 16.
        cStream.FlushFinalBlock()
        Dim ret As New StringBuilder()
        ' Each cipher byte becomes two uppercase hex digits, e.g. 16 bytes give 32 characters, the
        ' form Decrypt parses.
        For Each b As Byte In mStream.ToArray()
            ret.AppendFormat("{0:X2}", b)
        Next
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' DES解密算法
    ''' </summary>
    ''' <param name="pToDecrypt">解密字串</param>
    ''' <param name="sKey">密钥（8位）</param>
    ''' <returns>明文</returns>
    Public Shared Function Decrypt(ByVal pToDecrypt As String, ByVal sKey As String) As String
        Try
            Dim des As New DESCryptoServiceProvider()
            ' CInt rounds halves to even, so odd lengths behave unevenly: length 5 gives 1.5,
            ' which rounds to 2, so the array holds 3 bytes and Substring(4, 2) overruns into the
            ' Catch; length 7 gives 2.5, also 2, so the last character is ignored.
            Dim inputByteArray(CInt(pToDecrypt.Length / 2 - 1)) As Byte
            Dim x As Integer
            For x = 0 To CInt(pToDecrypt.Length / 2 - 1)
                Dim y As Integer = Convert.ToInt32(pToDecrypt.Substring(x * 2, 2), 16)
                inputByteArray(x) = CType(y, Byte)
            Next
            ' 把str转一下换成byte 
            des.Key = Encoding.ASCII.GetBytes(sKey)
            des.IV = Encoding.ASCII.GetBytes(sKey)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Encoding.Default.GetString(ms.ToArray())
        Catch ex As Exception
            ' Any exception, such as bad hex, a wrong-size key, bad padding or Nothing input,
            ' yields "", which is indistinguishable from an empty plaintext.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 将传入的字符串转换成Unicode字符串: "%C4%E3" = "你"
    ''' </summary>
    ''' <param name="SrcText">欲编码的字符串</param>
    ''' <returns>编码后的字符串</returns>
    Public Shared Function StringToUnicode(ByVal SrcText As String) As String
        ' Len treats Nothing as 0, so both Nothing and "" come back unchanged.
        If Len(SrcText) > 0 Then
            Dim MyByte() As Byte = Encoding.Default.GetBytes(SrcText)
            Dim Index As Integer
            Dim MyString As String = ""
            For Index = 0 To UBound(MyByte)
                ' Each default-encoding byte becomes %XX, e.g. "A" gives "%41", and a multibyte
                ' character gives several groups.
                MyString = MyString & "%" & MyByte(Index).ToString("X2")
            Next 'Index
            Return MyString.ToUpper
        Else
            Return SrcText
        End If
    End Function
End Class
