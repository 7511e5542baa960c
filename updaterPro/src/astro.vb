Module astro

    ''' <summary>
    ''' Julian day of a Gregorian calendar date and time. January and February count as months 13
    ''' and 14 of the year before, and B corrects for the Gregorian leap-year rule.
    ''' </summary>
    Function cal_to_jd(ByVal day As Integer, ByVal month As Integer, ByVal year As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer, ByVal millisecond As Integer) As Double
        If month <= 2 Then
            year -= 1
            month += 12
        End If
        Dim a As Integer = Math.Floor(year / 100)
        Dim b As Integer = 2 - a + Math.Floor(a / 4)
        Dim dayFraction As Double = (hour + minute / 60 + (second + millisecond / 1000) / 3600) / 24
        Return Math.Floor(365.25 * (year + 4716)) + Math.Floor(30.6001 * (month + 1)) + day + b - 1524.5 + dayFraction
    End Function

End Module
