Imports System.Security.Cryptography
Imports AUTS_SeviceControler.UTSModule.License
Imports Xunit

''' <summary>
''' Only refusals: no licence text that CheckLicense accepts is built here.
''' </summary>
Public Class LicenseTests
    ''' <summary>
    ''' Writes text encrypted as the licence file is read: AES-128 ECB with the key text that License holds.
    ''' </summary>
    Private Shared Function LicenseFile(content As String) As String
        ' Only the first 16 UTF-8 bytes of the key text are used, matching the cut that
        ' Aes128.DecryptStr applies. The text is longer than 16 bytes, so Array.Copy with a count
        ' of 16 does not run past its end.
        Dim key(15) As Byte
        Array.Copy(Text.Encoding.UTF8.GetBytes("YOUR_LICENSE_AES_KEY"), key, 16)
        Dim plain = Text.Encoding.UTF8.GetBytes(content)
        Dim path = IO.Path.GetTempFileName()
        Using aes As Aes = Aes.Create()
            ' Padding is left at the Aes default, PKCS7, which is the padding the decrypting side
            ' sets.
            aes.Mode = CipherMode.ECB
            aes.Key = key
            ' The file holds Base64 text because the reader passes it through
            ' Convert.FromBase64String.
            IO.File.WriteAllText(path, Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)))
        End Using
        Return path
    End Function

    <Fact>
    Public Sub ReadingRefusesMissingUndecryptableAndMalformedFiles()
        Assert.Equal("ReadLicense Error:NoLicense", Assert.ThrowsAny(Of Exception)(Function() New License(IO.Path.Combine(IO.Path.GetTempPath(), "no-such.lic"))).Message)

        ' Text that was never encrypted cannot be Base64-decoded and decrypted, so only the fact
        ' that it throws is checked, not the message.
        Dim plainText = IO.Path.GetTempFileName()
        IO.File.WriteAllText(plainText, "VendorName=someone")
        Assert.ThrowsAny(Of Exception)(Function() New License(plainText))

        ' A decrypted line with no '=' makes the whole file invalid, even though the line before
        ' it is well formed.
        Dim noEquals = LicenseFile("VendorName=someone" & vbCrLf & "Remark")
        Assert.Equal("ReadLicense Error:InvalidLicense", Assert.ThrowsAny(Of Exception)(Function() New License(noEquals)).Message)
    End Sub

    <Fact>
    Public Sub CheckLicenseRefusesPastExpirationDate()
        ' Reading succeeds even though the expiration date is long past: only CheckLicense refuses
        ' it, and the vendor name is still readable.
        Dim licence As New License(LicenseFile("VendorName=someone" & vbCrLf & "ExpirationDate=2000-01-01 00:00:00"))

        Assert.Equal("someone", licence.VendorName)
        Assert.Equal("CheckLicense Error:InvalidExpirationDate", Assert.ThrowsAny(Of Exception)(Function() licence.CheckLicense()).Message)
    End Sub
End Class
