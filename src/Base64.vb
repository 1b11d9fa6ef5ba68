Imports Microsoft.VisualBasic
Imports System
Imports System.Text

Public Class Base64

    ''' <summary>
    ''' Converts the text to UTF-8 bytes before Base64, so non-ASCII characters survive and
    ''' Base64Decode restores them.
    ''' </summary>
    Public Shared Function Base64Encode(ByVal plainText As String) As String
        Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return System.Convert.ToBase64String(plainTextBytes)
    End Function

    Public Shared Function Base64Decode(ByVal base64EncodedData As String) As String
        ' FromBase64String throws a FormatException when the input is not valid Base64.
        Dim base64EncodedBytes As Byte() = System.Convert.FromBase64String(base64EncodedData)
        Return System.Text.Encoding.UTF8.GetString(base64EncodedBytes)
    End Function

    Public Shared Function Encrypt(ByVal Name As String) As String
        Dim i As Long
        Dim a As String
        Dim b As String
        Dim c As String
        Dim Key As Long = 73

        ' Shifts each character code up by 73, e.g. "A" (Asc 65) becomes Chr(138); an empty string
        ' skips the loop and returns Nothing.
        For i = 1 To Len(Name)
            b = Asc(Mid(Name, i, 1))
            c = Chr(b + Key)
            a = a & c
        Next
        Encrypt = a

    End Function

    Public Shared Function Decrypt(ByVal Name As String) As String

        Dim i As Long
        Dim a As String
        Dim b As String
        Dim c As String
        Dim Key As Long = 73

        ' Subtracts the same 73 from each character code, reversing Encrypt's shift.
        For i = 1 To Len(Name)
            b = Asc(Mid(Name, i, 1))
            c = Chr(b - Key)
            a = a & c
        Next
        Decrypt = a

    End Function
End Class
