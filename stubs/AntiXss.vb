' Stand-in for Encoder.LdapFilterEncode of Microsoft's AntiXSS library, which NuGet does not serve
' here. It escapes, as RFC 4515 says, the characters that change an LDAP search filter.
Namespace Microsoft.Security.Application
    Public NotInheritable Class Encoder
        ''' <summary>
        ''' Writes "\", "*", "(", ")" and NUL as "\" and their two hex digits.
        ''' </summary>
        Public Shared Function LdapFilterEncode(ByVal input As String) As String
            Dim encoded As New Text.StringBuilder()
            For Each c As Char In input
                If ("\*()" & ChrW(0)).IndexOf(c) >= 0 Then
                    encoded.AppendFormat("\{0:x2}", AscW(c))
                Else
                    encoded.Append(c)
                End If
            Next
            Return encoded.ToString()
        End Function
    End Class
End Namespace
