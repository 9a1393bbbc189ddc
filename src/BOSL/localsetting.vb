Imports System.Globalization

Namespace Global.BOSL
    'number and date formats of the forms: "," between thousands, "." before decimals, dates dd/MM/yyyy HH:mm,
    'stored dates as Long seconds since 1970-01-01 00:00
    Public Module localsetting
        ''' <summary>
        ''' Kind is Unspecified, so neither conversion below shifts values by any time zone.
        ''' </summary>
        Private ReadOnly Epoch As New Date(1970, 1, 1)

        Public Function RemNumSepr(ByVal value As String) As String
            If value Is Nothing Then
                Return Nothing
            End If
            ' Only commas are removed: "9,000" gives "9000", and a decimal point stays.
            Return value.Replace(",", "")
        End Function

        Public Function FMN(ByVal value As Double, ByVal decimals As Integer) As String
            ' The N format with invariant culture gives FMN(9500, 2) = "9,500.00", which is the
            ' shape the test messages expect.
            Return value.ToString("N" & decimals, CultureInfo.InvariantCulture)
        End Function

        Public Function FMNull(ByVal value As Object, ByVal decimals As Integer) As String
            ' Nothing or DBNull prints as zero in the same format.
            Return FMN(BOSG.CDblNull(value), decimals)
        End Function

        Public Function DateTimeStrVN(ByVal value As Long) As String
            ' This is the inverse of DateParse. Each 86400 added moves the result one day on.
            Return Epoch.AddSeconds(value).ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture)
        End Function

        Public Function ExtractDatePart(ByVal value As String) As String
            ' This keeps the text before the first space, dropping any HH:mm part.
            Return value.Split(" "c)(0)
        End Function

        Public Function ConvDate(ByVal value As String) As Date
            ' Text in any other shape throws FormatException.
            Return Date.ParseExact(value, "dd/MM/yyyy", CultureInfo.InvariantCulture)
        End Function

        Public Function AyDate(ByVal value As Date) As String
            Return value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End Function

        Public Function DateParse(ByVal value As String) As Long
            ' Either shape is accepted, and a date without a time counts from midnight. Because
            ' neither format carries seconds, the result is a whole number.
            Dim parsed = Date.ParseExact(value, {"dd/MM/yyyy", "dd/MM/yyyy HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
            Return CLng((parsed - Epoch).TotalSeconds)
        End Function
    End Module
End Namespace
