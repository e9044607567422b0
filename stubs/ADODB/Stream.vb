' Stand-in for ADO's Stream (ADODB.Stream), which is a Windows COM class and does not exist here.
' Only what Engine's Files class calls: Charset, Open, LoadFromFile, ReadText, Close.
Imports System.IO
Imports System.Text

Public Class Stream

    Public Charset As String = "Unicode"
    Private Data As Byte()

    Public Sub Open()
        Data = New Byte() {}
    End Sub

    Public Sub LoadFromFile(ByVal FileName As String)
        Data = File.ReadAllBytes(FileName)
    End Sub

    ''' <summary>
    ''' The loaded bytes decoded with Charset; a byte-order mark is left out.
    ''' </summary>
    Public Function ReadText() As String
        Dim Coding As Encoding = Encoding.GetEncoding(Charset)
        Dim Mark As Byte() = Coding.GetPreamble()
        Dim Start As Integer = 0
        If Mark.Length > 0 AndAlso Data.Length >= Mark.Length Then
            Start = Mark.Length
            For i As Integer = 0 To Mark.Length - 1
                If Data(i) <> Mark(i) Then Start = 0
            Next
        End If
        Return Coding.GetString(Data, Start, Data.Length - Start)
    End Function

    Public Sub Close()
        Data = Nothing
    End Sub

End Class
