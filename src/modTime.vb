Public Module modTime

    ''' <summary>
    ''' Apply the client timezone offset to a date/time
    ''' JavaScript offset is in minutes WEST of UTC, which is positive minutes_up west of UK time zone.
    ''' That is, if you displace 30 minutes east to India, your score is negative
    ''' Need to subtract minutes to bring UTC up to local... that is, SUBTRACT a +30
    ''' Need to add minutes to bring a local time down to St. Johns which is called adding a "negative 150 minutes"
    ''' </summary>
    ''' <param name="InDate">The date to apply the timezone offset to.</param>
    ''' <param name="TZOffset">The offset (a string in minutes, positive west of UK, negative east of UK).</param>
    Public Function ApplyTimeZoneToDate(ByVal InDate As Date, ByVal TZOffset As String) As Date

        Dim TZOffsetMinutes As Double

        ' Empty, Nothing or non-numeric offsets return InDate unchanged.
        If Len(TZOffset) = 0 Or Not IsNumeric(TZOffset) Then
            ApplyTimeZoneToDate = InDate
        Else
            TZOffsetMinutes = CDbl(TZOffset)
            ' The offset counts minutes west of UTC, so it is subtracted. "-330" turns 06:00 UTC
            ' into 11:30, and "300" turns it into 01:00.
            ApplyTimeZoneToDate = DateAdd(DateInterval.Minute, -1 * TZOffsetMinutes, InDate)
        End If

    End Function
    ''' <summary>
    ''' Returns the formatted weekday string (Sun, Mon, etc) from a date.
    ''' </summary>
    ''' <param name="InDate">The datetime from which to generate the weekday</param>
    Public Function GetWeekDay(ByRef InDate As Date) As String

        GetWeekDay = ""

        ' With Sunday as the first day, Weekday returns 1 for Sunday through 7 for Saturday.
        Select Case Weekday(InDate, FirstDayOfWeek.Sunday)
            Case 1
                GetWeekDay = "Sun"
            Case 2
                GetWeekDay = "Mon"
            Case 3
                GetWeekDay = "Tue"
            Case 4
                GetWeekDay = "Wed"
            Case 5
                GetWeekDay = "Thu"
            Case 6
                GetWeekDay = "Fri"
            Case 7
                GetWeekDay = "Sat"
        End Select

    End Function

    ''' <summary>
    ''' Returns the three-letter English month name whatever the current culture, as mail header
    ''' dates expect.
    ''' </summary>
    Public Function GetMonth(ByRef InDate As Date) As String

        GetMonth = ""

        Select Case Month(InDate)
            Case 1
                GetMonth = "Jan"
            Case 2
                GetMonth = "Feb"
            Case 3
                GetMonth = "Mar"
            Case 4
                GetMonth = "Apr"
            Case 5
                GetMonth = "May"
            Case 6
                GetMonth = "Jun"
            Case 7
                GetMonth = "Jul"
            Case 8
                GetMonth = "Aug"
            Case 9
                GetMonth = "Sep"
            Case 10
                GetMonth = "Oct"
            Case 11
                GetMonth = "Nov"
            Case 12
                GetMonth = "Dec"
        End Select

    End Function

    ''' <summary>
    ''' Normally, looking at available online web clients that show time values which 
    ''' are relative to the mail recipient's time zone, I used the following format:
    ''' Tue, 23 Sep 2003 06:00:00 +08:00
    ''' Tue, 23 Sep 2003 06:00:00 -03:30
    ''' 
    ''' If you look in the headers, they will be stored as something like:
    ''' Thu 12/23/2005 4:30:00 PM -0700
    ''' Thu 12/23/2005 4:30:00 PM +0500
    ''' </summary>
    ''' <remarks></remarks>
    Public Function FormatMessageMailTime(ByRef CurrentDateTime As Date, Optional ByVal lMinutes As Long = 0) As String

        Dim dTempTime As Date
        Dim sTempTime As String
        Dim dUniversalTime As Date
        ' Converts to UTC first. A Local or Unspecified Date is treated as local time, and a Utc
        ' one is left as it is.
        dUniversalTime = CurrentDateTime.ToUniversalTime
        dTempTime = ApplyTimeZoneToDate(dUniversalTime, CStr(lMinutes))

        ' Negative minutes lie east of UTC and are written with "+", so -330 yields " +0530" and
        ' 210 yields " -0330". The offset carries no colon.
        If lMinutes < 0 Then
            ' The day is not zero-padded, so the 3rd gives "Tue, 3 Sep 2003". Hours use the
            ' 24-hour "HH" format.
            sTempTime = GetWeekDay(dTempTime) & ", " & _
                         dTempTime.Day & " " & _
                         GetMonth(dTempTime) & " " & _
                         dTempTime.Year & " " & _
                         Format(dTempTime, "HH") & ":" &
                         Format(dTempTime, "mm") & ":" &
                         Format(dTempTime, "ss") &
                         " +" &
                         Format(Int((-1 * lMinutes) / 60), "00") &
                         Format(((-1 * lMinutes) Mod 60), "00")
        Else
            sTempTime = GetWeekDay(dTempTime) & ", " & _
                         dTempTime.Day & " " & _
                         GetMonth(dTempTime) & " " & _
                         dTempTime.Year & " " & _
                         Format(dTempTime, "HH") & ":" &
                         Format(dTempTime, "mm") & ":" &
                         Format(dTempTime, "ss") &
                         " -" &
                         Format(Int(lMinutes / 60), "00") &
                         Format((lMinutes Mod 60), "00")
        End If

        FormatMessageMailTime = sTempTime

    End Function

End Module
