' Stand-in for the maker's pRoMiSeUtil library: only the members that this library calls.
Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ''' <summary>A quoted SQL date literal, e.g. '2026-12-01'.</summary>
        Public Shared Function FormatDateForMySQL(ByVal dateValue As Date) As String
            Return "'" & dateValue.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A quoted SQL date and time literal, e.g. '2026-12-01 13:05:00'.</summary>
        Public Shared Function FormatDateTimeForMySQL(ByVal dateValue As Date) As String
            Return "'" & dateValue.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>Escapes backslashes and quotes for use inside a SQL string literal.</summary>
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function

        Public Shared Function CalculateProductVAT(ByVal amountExcludeVAT As Decimal, ByVal vatPercent As Decimal) As Decimal
            Return amountExcludeVAT * vatPercent / 100
        End Function

        ''' <summary>
        ''' The printed document number: header, year (four digits when docYearSettingType is 1,
        ''' else its last two), two-digit month, "/" and the number padded to four digits.
        ''' </summary>
        Public Shared Function GetDocumentHeader(ByVal typeHeader As String, ByVal docYear As Integer, ByVal docMonth As Integer, _
                                                 ByVal docNumber As String, ByVal docYearSettingType As Integer) As String
            Dim yearText As String = docYear.ToString("0000")
            If docYearSettingType <> 1 Then yearText = yearText.Substring(yearText.Length - 2)
            Return typeHeader & yearText & docMonth.ToString("00") & "/" & docNumber.PadLeft(4, "0"c)
        End Function

        Public Shared Function SetTemplateCodeToDocumentNumber(ByVal docNumber As String, ByVal templateCode As String) As String
            If templateCode = "" Then Return docNumber
            Return templateCode & "-" & docNumber
        End Function
    End Class
End Namespace
