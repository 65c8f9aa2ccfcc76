Imports System.Text

Namespace MyLib

    ''' <summary>String helpers for file names, CSV fields and byte-limited columns.</summary>
    Public Class Tool

        ''' <summary>strValue without the characters of strTrimChars, as Integer; blank gives 0.</summary>
        Public Shared Function TrimCInt(ByVal strValue As String, ByVal strTrimChars As String) As Integer
            Dim strDigits As String = New String(("" & strValue).Where(Function(ch) strTrimChars.IndexOf(ch) < 0).ToArray())
            If strDigits.Trim() = "" Then Return 0
            Return CInt(strDigits)
        End Function

        ''' <summary>strValue cut to at most intByte Shift_JIS bytes, never inside a double-byte character.</summary>
        Public Shared Function GetByteSizeStr(ByVal strValue As String, ByVal intByte As Integer) As String
            Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")
            Dim intTotal As Integer = 0
            Dim strText As String = "" & strValue
            For i As Integer = 0 To strText.Length - 1
                intTotal += enc.GetByteCount(strText(i))
                If intTotal > intByte Then Return strText.Substring(0, i)
            Next
            Return strText
        End Function

    End Class

End Namespace
