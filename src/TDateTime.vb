Namespace Global.GARNEREX.Utility

    ''' <summary>
    ''' English date names, whatever the current culture.
    ''' </summary>
    Public NotInheritable Class TDateTime

        ''' <summary>
        ''' Gets the English three-letter weekday name.
        ''' </summary>
        ''' <param name="weekday">1 for Sunday to 7 for Saturday.</param>
        ''' <returns>"Sun" to "Sat".</returns>
        Public Shared Function GetEnglishWeekdayName(ByVal weekday As Integer) As String
            Return Globalization.CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedDayNames(weekday - 1)
        End Function

        ''' <summary>
        ''' Gets the English three-letter month name.
        ''' </summary>
        ''' <param name="month">1 for January to 12 for December.</param>
        ''' <returns>"Jan" to "Dec".</returns>
        Public Shared Function GetEnglishMonthName(ByVal month As Integer) As String
            Return Globalization.CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedMonthNames(month - 1)
        End Function
    End Class
End Namespace
