Option Strict On

''' <summary>
''' An XOR cipher whose keystream comes from System.Random seeded with the key. Decoding restores
''' the bytes only with the same key and the same Random sequence.
''' </summary>
Public Class cls_StringCodierenEnkodieren

    ''' <summary>
    ''' Base64-decodes the source, XORs each byte with the seeded stream and reads the result as
    ''' UTF-8. Malformed Base64 raises FormatException.
    ''' </summary>
    Public Shared Function Decrypt(ByVal source As String, ByVal theKey As Integer) As String
      Dim rng As New Random(theKey)
      Dim bSrc As Byte() = Convert.FromBase64String(source)
      Dim bKey As Byte() = New Byte(bSrc.Length - 1) {}
      rng.NextBytes(bKey)
      Dim i As Integer
      For i = 0 To bSrc.Length - 1
        bSrc(i) = CByte(bSrc(i) Xor bKey(i))
      Next i
      Return System.Text.Encoding.UTF8.GetString(bSrc)
    End Function

    ''' <summary>
    ''' The mirror of Decrypt: the UTF-8 bytes are XORed with the same stream and then
    ''' Base64-encoded, so Decrypt with the same key returns the input.
    ''' </summary>
    Public Shared Function Encrypt(ByVal source As String, ByVal theKey As Integer) As String
      Dim i As Integer
      Dim rng As New Random(theKey)
      Dim bKey As Byte() = New Byte(System.Text.Encoding.UTF8.GetByteCount(source) - 1) {}
      Dim bSrc As Byte() = System.Text.Encoding.UTF8.GetBytes(source)
      rng.NextBytes(bKey)
      For i = 0 To bSrc.Length - 1
        bSrc(i) = CByte(bSrc(i) Xor bKey(i))
      Next i

      Return Convert.ToBase64String(bSrc)
    End Function

End Class
