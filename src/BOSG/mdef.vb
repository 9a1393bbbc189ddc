Imports System.Web

Namespace Global.BOSG
    Public Module mdef
        'the code of a combo value "CODE - Name"
        Public Function ExtractCodePart(ByVal value As String) As String
            ' Only the first " - " counts, and text without one is just trimmed: "KH01 - Khách"
            ' gives "KH01", " KH01 " gives "KH01".
            If value Is Nothing Then
                Return ""
            End If
            Dim separator = value.IndexOf(" - ")
            If separator >= 0 Then
                value = value.Substring(0, separator)
            End If
            Return value.Trim()
        End Function

        'the 0-based index of value among choices, -1 when absent
        Public Function SetORIndex(ByVal value As String, ByVal ParamArray choices() As String) As Integer
            ' Array.IndexOf compares with Equals, so matching is case-sensitive, and a duplicated
            ' choice yields its first index.
            Return Array.IndexOf(choices, value)
        End Function

        Public Function isAyInteger(ByVal value As String) As Boolean
            ' The Like pattern matches any string holding a character outside 0-9, so only
            ' non-empty all-digit text passes: "123" is True, "12a" and "-1" are False.
            Return value <> "" AndAlso Not value Like "*[!0-9]*"
        End Function

        Public Function StrNull(ByVal value As Object) As String
            ' Nothing and DBNull both map to "", so recordset fields can be read directly.
            If value Is Nothing OrElse IsDBNull(value) Then
                Return ""
            End If
            Return CStr(value)
        End Function

        Public Function CDblNull(ByVal value As Object) As Double
            If value Is Nothing OrElse IsDBNull(value) Then
                Return 0
            End If
            ' Non-numeric text makes CDbl throw rather than return 0.
            Return CDbl(value)
        End Function

        'the signed-in user's roles: the session's U_ROLES, role codes separated by commas
        Public Function isUserRole(ByVal role As String) As Boolean
            ' Split neither trims nor ignores case: "100, 101" yields " 101", which does not match
            ' "101".
            Return StrNull(HttpContext.Current.Session("U_ROLES")).Split(","c).Contains(role)
        End Function
    End Module
End Namespace
