''' <summary>
''' Round trips of two string coders: cString's StringCode and StringEncode with key 10, and
''' cls_StringCodierenEnkodieren's Encrypt and Decrypt with key 21. Each test asserts that the coded
''' text differs from the input and decodes back unchanged.
''' </summary>
Public Class CodingTests

    <Fact>
    Public Sub StringCodeThenStringEncodeGivesTheTextBack()
        Dim Coder As New cString
        Dim Coded As String = Coder.StringCode("", "Kunde Mustermann GmbH", 10)
        Assert.NotEqual("Kunde Mustermann GmbH", Coded)
        Assert.Equal("Kunde Mustermann GmbH", Coder.StringEncode("", Coded, 10))
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBack()
        Dim Coded As String = cls_StringCodierenEnkodieren.Encrypt("31.12.2030", 21)
        Assert.NotEqual("31.12.2030", Coded)
        Assert.Equal("31.12.2030", cls_StringCodierenEnkodieren.Decrypt(Coded, 21))
    End Sub

End Class
