' Stands in for the outside assembly pRoMiSeUtil (SQL literals and escaping, price rounding, document number text, operating day).
Imports System.Globalization
Imports POSTypeClass

Namespace pRoMiSeUtil

    Public Module pRoMiSeUtil

        ''' <summary>The date as a quoted SQL date literal, e.g. '2025-06-30'.</summary>
        Public Function FormatDateForMySQL(ByVal dateValue As Date) As String
            Return "'" & dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>The date and time as a quoted SQL datetime literal, e.g. '2025-06-30 14:05:09'.</summary>
        Public Function FormatDateTimeForMySQL(ByVal dateValue As Date) As String
            Return "'" & dateValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' The text made safe to stand between single quotes in SQL: backslashes and single quotes
        ''' are doubled. Nothing gives "".
        ''' </summary>
        Public Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Rounds a price to the given number of decimals: NoRounding leaves it as it is,
        ''' RoundNormal rounds halves away from zero, RoundUp and RoundDown round away from and
        ''' towards zero. RoundTo.DecimalDigits is the only unit the callers use.
        ''' </summary>
        Public Function RoundingPrice(ByVal price As Decimal, ByVal priceRoundType As RoundType, ByVal priceRoundTo As RoundTo, ByVal digits As Integer) As Decimal
            Dim scale As Decimal = CDec(Math.Pow(10, digits))
            Select Case priceRoundType
                Case RoundType.RoundNormal
                    Return Math.Round(price, digits, MidpointRounding.AwayFromZero)
                Case RoundType.RoundUp
                    Return Math.Sign(price) * Math.Ceiling(Math.Abs(price) * scale) / scale
                Case RoundType.RoundDown
                    Return Math.Sign(price) * Math.Floor(Math.Abs(price) * scale) / scale
                Case Else
                    Return price
            End Select
        End Function

        ''' <summary>
        ''' The document number shown to people: header, two-digit year, two-digit month, "-" and
        ''' the running number with at least four digits, e.g. TR2506-0012 for transfer 12 of
        ''' June 2025. yearType 1 writes the year of the Buddhist Era (the stored Gregorian year +
        ''' 543, TR6806-0012); any other value writes the Gregorian year.
        ''' </summary>
        Public Function GetDocumentHeader(ByVal docHeader As String, ByVal docYear As Integer, ByVal docMonth As Integer, ByVal docNumber As String, ByVal yearType As Integer) As String
            Dim year As Integer = docYear
            If yearType = 1 Then year += 543
            Dim number As Integer
            If Integer.TryParse(docNumber, number) Then docNumber = number.ToString("0000", CultureInfo.InvariantCulture)
            Return docHeader & (year Mod 100).ToString("00", CultureInfo.InvariantCulture) & docMonth.ToString("00", CultureInfo.InvariantCulture) & "-" & docNumber
        End Function

        ''' <summary>The template code put in front of the document number (TPL-TR2506-0012); an empty code leaves the number as it is.</summary>
        Public Function SetTemplateCodeToDocumentNumber(ByVal docNumber As String, ByVal templateCode As String) As String
            If String.IsNullOrEmpty(templateCode) Then Return docNumber
            Return templateCode & "-" & docNumber
        End Function

        ''' <summary>
        ''' The day a shop is working under at curTime, from the time of day of its opening and
        ''' closing hours. A shop that closes after midnight (closing time not after opening time)
        ''' still works under the previous day until its closing time; otherwise it is the
        ''' calendar date.
        ''' </summary>
        Public Function GetOperateDay(ByVal curTime As Date, ByVal openHour As Date, ByVal closeHour As Date) As Date
            If closeHour.TimeOfDay <= openHour.TimeOfDay AndAlso curTime.TimeOfDay < closeHour.TimeOfDay Then
                Return curTime.Date.AddDays(-1)
            End If
            Return curTime.Date
        End Function

    End Module

End Namespace
