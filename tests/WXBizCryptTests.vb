''' <summary>
''' Builds an echo string the way the callback check reads it: 16 leading bytes, a big-endian length
''' of 9 at offset 16, the 9-byte message and then the corp id, padded with the value 30 up to 64
''' bytes, and AES-encrypted with the key's first 16 bytes as the IV. Only the SHA-1 of the
''' ordinally sorted token, timestamp, nonce and echo gets the message back. A wrong signature gets
''' an empty reply, and so does the fzwx page.
''' </summary>
Public Class WXBizCryptTests
    <Fact>
    Public Sub OnlyARightSignatureGetsTheMessage()
        Dim key(31) As Byte, plain(63) As Byte
        Call New Random().NextBytes(key)
        Dim message = Text.Encoding.UTF8.GetBytes("echo-1234corp1")
        BitConverter.GetBytes(Net.IPAddress.HostToNetworkOrder(9)).CopyTo(plain, 16)
        message.CopyTo(plain, 20)
        For i = 34 To 63
            plain(i) = 30 ' WeChat's pad: 30 bytes up to a 32-byte block
        Next
        Dim aes = Security.Cryptography.Aes.Create()
        aes.Key = key
        aes.IV = key.Take(16).ToArray
        aes.Padding = Security.Cryptography.PaddingMode.None
        Dim echo = Convert.ToBase64String(aes.CreateEncryptor.TransformFinalBlock(plain, 0, 64))
        Dim query = $"?timestamp=1&nonce=2&echostr={Uri.EscapeDataString(echo)}&msg_signature="
        Dim check As Action(Of RequestEventArgs) = Sub(e) Call New WXBizCrypt("corp1", "tok", Convert.ToBase64String(key).TrimEnd("="c)).CheckQYSignature(e)
        Assert.Equal("echo-1234", Serve(check, "cb" & query & Sha1(String.Concat({"tok", "1", "2", echo}.OrderBy(Function(s) s, StringComparer.Ordinal)))))
        Assert.Equal("", Serve(check, "cb" & query & "0"))
        Assert.Equal("", Page("fzwx" & query & "0"))
    End Sub
End Class
