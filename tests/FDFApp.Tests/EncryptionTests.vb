Imports System.Security.Cryptography
Imports FDFApp

Public Class EncryptionTests

    <Fact>
    Public Sub EncryptedDataDecryptsOnlyWithItsKey()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("secret", "42")
        ' Encrypts the document's FDF text with the key string.
        Dim encrypted As Byte() = doc.FDFEncryptData2Byte(FDFDoc_Class.FDFType.FDF, "right key")

        Assert.DoesNotContain("secret", doc.DefaultEncoding.GetString(encrypted))
        Assert.Equal(doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF), doc.FDFDecryptData2String(encrypted, "right key"))
        ' A wrong key must fail with a CryptographicException or a subtype of it, not return
        ' garbled text.
        Assert.ThrowsAny(Of CryptographicException)(Function() doc.FDFDecryptData2String(encrypted, "wrong key"))
    End Sub

End Class
