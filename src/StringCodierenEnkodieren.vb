Imports System
Imports System.Runtime.InteropServices
Imports System.ValueType
Imports System.Security
Imports System.BitConverter
Imports System.Convert
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Compression
Imports System.text

Module StringCodierenEnkodieren
    ''' <summary>
    ''' Reverses CodeString: a Random seeded with the same theKey yields the same byte sequence, so
    ''' XORing the Base64-decoded bytes again restores the original UTF-8 text.
    ''' </summary>
    Public Function EncodeString(ByVal source As String, ByVal theKey As Integer) As String
        Dim iCount As Integer
        'erstellt einen Zufallsgenerator
        Dim theRandom As New Random(theKey)

        ' Wandelt Base64-String in Daten um und Puffterung
        Dim encryptedBytes As Byte() = Convert.FromBase64String(source)
        Dim randomKey(0 To encryptedBytes.Length - 1) As Byte

        theRandom.NextBytes(randomKey)

        For iCount = 0 To encryptedBytes.Length - 1
            encryptedBytes(iCount) = encryptedBytes(iCount) Xor randomKey(iCount)
        Next

        ' Wandelt die Bytedaten in UTF8-Zeichen um (utf8)
        EncodeString = System.Text.Encoding.UTF8.GetString(encryptedBytes)
    End Function

    ''' <summary>
    ''' Turns source into UTF-8 bytes, XORs each with a byte from a Random seeded by theKey, and
    ''' returns Base64 so the binary result stays printable; e.g. "AB" gives 2 bytes, 2 key bytes
    ''' and 4 Base64 characters.
    ''' </summary>
    Public Function CodeString(ByVal source As String, ByVal theKey As Integer) As String
        Dim iCount As Integer
        ' create a Random generator
        Dim theRandom As New Random(theKey)

        ' Buffer to hold the correct length of emptiness...
        Dim randomKey(0 To System.Text.Encoding.UTF8.GetBytes(source).Length - 1) As Byte

        Dim noiseBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(source)

        ' NextBytes fills one key byte per data byte, so index iCount lines up in both arrays.
        theRandom.NextBytes(randomKey)

        For iCount = 0 To noiseBytes.Length - 1
            noiseBytes(iCount) = noiseBytes(iCount) Xor randomKey(iCount)
        Next
        CodeString = Convert.ToBase64String(noiseBytes)
    End Function





End Module
