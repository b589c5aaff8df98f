' Stand-in for the outside library Password_Encrypt_ASC, which the web application uses to read
' back the staff passwords stored in wc_user and the log-in token of the mobile app. Its stored
' form here: each character as its four hex digits of UTF-16 code, e.g. "ab1" -> "006100620031".
Namespace Password_Encrypt_ASC
Public Class Password_Encrypt_ASC
    ''' <summary>Turns a stored value back into its text; throws FormatException on anything else.</summary>
    Public Function get_password_ASC(ByVal stored As String) As String
        If stored Is Nothing OrElse stored.Length Mod 4 <> 0 Then Throw New FormatException("not a stored password")
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To stored.Length - 1 Step 4
            sb.Append(ChrW(Convert.ToInt32(stored.Substring(i, 4), 16)))
        Next
        Return sb.ToString()
    End Function
End Class
End Namespace
