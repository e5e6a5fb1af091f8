Imports Xunit

Public Class TimeTests

    <Fact>
    Public Sub FormatsDateEastOfUtc()
        Dim dUtc As New Date(2003, 9, 3, 6, 0, 0, DateTimeKind.Utc)
        ' The offset is in minutes, positive to the west: -330 is UTC+5:30, so 06:00 UTC shows as
        ' 11:30 +0530.
        Assert.Equal("Wed, 3 Sep 2003 11:30:00 +0530", FormatMessageMailTime(dUtc, -330))
    End Sub

    <Fact>
    Public Sub FormatsDateWestOfUtcAcrossMidnight()
        Dim dUtc As New Date(2003, 9, 3, 1, 0, 0, DateTimeKind.Utc)
        ' 210 is UTC-3:30, so 01:00 UTC moves back across midnight to 21:30 on Tuesday.
        Assert.Equal("Tue, 2 Sep 2003 21:30:00 -0330", FormatMessageMailTime(dUtc, 210))
    End Sub

    <Fact>
    Public Sub OffsetIsAppliedOnlyWhenNumeric()
        Dim dUtc As New Date(2003, 12, 28, 6, 0, 0, DateTimeKind.Utc)
        ' A non-numeric or empty offset leaves the date unchanged.
        Assert.Equal(dUtc, ApplyTimeZoneToDate(dUtc, "abc"))
        Assert.Equal(dUtc, ApplyTimeZoneToDate(dUtc, ""))
        ' "300" subtracts five hours.
        Assert.Equal(New Date(2003, 12, 28, 1, 0, 0), ApplyTimeZoneToDate(dUtc, "300"))
        Assert.Equal("Sun", GetWeekDay(dUtc))
        Assert.Equal("Dec", GetMonth(dUtc))
    End Sub

End Class
