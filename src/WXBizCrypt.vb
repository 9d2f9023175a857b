''' <summary>
''' WeChat Work's callback-URL check: a GET whose msg_signature fits gets its decrypted echostr back.
''' </summary>
Public Class WXBizCrypt

    Private ReadOnly CorpId As String
    Private ReadOnly Token As String
    Private ReadOnly EncodingAESKey As String

    Public Sub New(ByVal corpId As String, ByVal token As String, ByVal encodingAESKey As String)
        Me.CorpId = corpId
        Me.Token = token
        Me.EncodingAESKey = encodingAESKey
    End Sub

    Public Sub CheckQYSignature(ByVal e As Foxtable.RequestEventArgs)
        Dim query = e.Request.QueryString
        Dim echo = query("echostr")
        Dim parts = {Token, query("timestamp"), query("nonce"), echo}
        Array.Sort(parts, StringComparer.Ordinal)
        Dim hash = Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(String.Concat(parts)))
        If BitConverter.ToString(hash).Replace("-", "").ToLower() <> query("msg_signature") Then Return

        ' AES-256-CBC; the key is the base64 EncodingAESKey and the IV its first 16 bytes. WeChat pads to
        ' 32-byte blocks, so the pad is stripped by its last byte.
        Dim key = Convert.FromBase64String(EncodingAESKey & "=")
        Dim plain As Byte()
        Using aes = Security.Cryptography.Aes.Create()
            aes.Key = key
            aes.IV = key.Take(16).ToArray()
            aes.Padding = Security.Cryptography.PaddingMode.None
            Dim data = Convert.FromBase64String(echo)
            plain = aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)
        End Using
        ' 16 random bytes, the message's length (4 bytes, big-endian), the message, the corp id.
        Dim length = Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(plain, 16))
        Dim corp = Text.Encoding.UTF8.GetString(plain, 20 + length, plain.Length - plain(plain.Length - 1) - 20 - length)
        If corp = CorpId Then e.WriteString(Text.Encoding.UTF8.GetString(plain, 20, length))
    End Sub

End Class
