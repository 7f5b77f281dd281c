''' <summary>
''' Text to and from the bytes of the AMI fixed-width fields. The registry's code page (874, Thai
''' TIS-620) keeps one byte per character, so a 13-character PID fills the 13-byte field.
''' </summary>
Public Module AMI_UTILS
    Private ReadOnly FieldEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(874)

    Public Function STR2BYTE(ByVal text As String) As Byte()
        Return FieldEncoding.GetBytes(text)
    End Function

    ''' <summary>
    ''' A reply field back to text. An unfilled field is zero bytes, so the text ends at the first
    ''' NUL; padding spaces are kept.
    ''' </summary>
    Public Function BYTE2STR(ByVal data As Byte()) As String
        Return FieldEncoding.GetString(data).Split(Chr(0))(0)
    End Function

    ''' <summary>
    ''' Binary text to hex, two characters for each of the first size characters of BinIn.
    ''' </summary>
    Public Function Bin2Str(ByVal BinIn As String, ByVal size As Integer) As String
        Dim StrOut As String = ""
        SCAPI_UTILS.BinToStr(BinIn, StrOut, size)
        Return StrOut
    End Function

    ''' <summary>
    ''' count UTF-8 bytes of a raw reply from offset, clipped to the reply, without trailing NULs.
    ''' </summary>
    Friend Function ReplyText(ByVal data As Byte(), ByVal offset As Integer, ByVal count As Integer) As String
        If offset >= data.Length Then Return ""
        Return System.Text.Encoding.UTF8.GetString(data, offset, Math.Min(count, data.Length - offset)).TrimEnd(Chr(0))
    End Function
End Module

''' <summary>
''' Texts of AMI_REQUEST's transport status and of the ReturnStatus5 of a 5000/6000 reply.
''' </summary>
Public Class AMI_STATUS
    Public Function GetStatus3Description(ByVal status As Integer) As String
        Return SCAPI_STATUS.ShowErrRenlanex(status.ToString)
    End Function

    Public Function GetReturnStatus5(ByVal ReturnStatus5 As String) As String
        Return SCAPI_STATUS.ShowErrIkno(ReturnStatus5)
    End Function
End Class

''' <summary>
''' Reply of the one-string requests 5000 and 6000: the 4-character request code, the 5-character
''' ReturnStatus5 ("00000" when the data is found), then the JSON data to the end of the reply.
''' </summary>
Public Class Recive5000
    Public Code As String
    Public ReturnStatus5 As String
    Public DataJSON As String

    Public Sub New(ByVal RetData As Byte())
        Code = ReplyText(RetData, 0, 4)
        ReturnStatus5 = ReplyText(RetData, 4, 5)
        DataJSON = ReplyText(RetData, 9, RetData.Length)
    End Sub

    ''' <summary>
    ''' For the log: the codes and the size of the data, not the data.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Code = " & Code & "; ReturnStatus5 = " & ReturnStatus5 & "; DataJSON length = " & DataJSON.Length
    End Function
End Class

''' <summary>
''' Reply of request 9080 in ReplyGetRandomX's layout, read from a raw reply.
''' </summary>
Public Class Recive9080
    Public Code As String
    Public Returnx As String
    Public xxx As String

    Public Sub New(ByVal RetData As Byte())
        Code = ReplyText(RetData, 0, 4)
        Returnx = ReplyText(RetData, 4, 5)
        xxx = ReplyText(RetData, 9, 32)
    End Sub
End Class

''' <summary>
''' Reply of request 9081 in ReplyGet9081's layout, read from a raw reply.
''' </summary>
Public Class Recive9081
    Public Codey As String
    Public Returnx As String
    Public xxx As String
    Public token As String

    Public Sub New(ByVal RetData As Byte())
        Codey = ReplyText(RetData, 0, 4)
        Returnx = ReplyText(RetData, 4, 5)
        xxx = ReplyText(RetData, 9, 32)
        token = ReplyText(RetData, 41, 32)
    End Sub
End Class
