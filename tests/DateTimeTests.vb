Imports Xunit

''' <summary>
''' HP dates and times as display numbers to Dates and back.
''' </summary>
Public Class DateTimeTests
    Private ReadOnly Conv As New ConvLib
    ''' <summary>
    ''' Carries a time of day, so the date writers are seen to drop it and the time writer to use
    ''' it.
    ''' </summary>
    Private ReadOnly March15 As Date = #3/15/2024 2:30:00 PM#

    <Fact>
    Public Sub HPDateGivesDate()
        Assert.Equal(#3/15/2024#, Conv.HPStrToVBDate("20240315"))
        Assert.Equal(#3/15/2024#, Conv.HPStrToVBDate("240315"))
        Assert.Equal(#3/15/2024#, Conv.HPUnsignedNumToVBDate("20240315"))
    End Sub

    <Fact>
    Public Sub BlankWrongLengthAndUnreadableDates()
        ' Blank input gives day 0. Wrong length, all zeros or non-digits give day 1, a second,
        ' distinct result.
        Assert.Equal(Date.FromOADate(0), Conv.HPStrToVBDate(""))
        Assert.Equal(Date.FromOADate(1), Conv.HPStrToVBDate("2024"))
        Assert.Equal(Date.FromOADate(1), Conv.HPStrToVBDate("00000000"))
        Assert.Equal(Date.FromOADate(1), Conv.HPStrToVBDate("2024AB15"))
        ' Month 13 is not refused but rolls over into January of the next year.
        Assert.Equal(#1/15/2025#, Conv.HPStrToVBDate("20241315"))
        ' Two-digit year 50 is read as 1950, while 24 above is read as 2024.
        Assert.Equal(#3/15/1950#, Conv.HPStrToVBDate("500315"))
    End Sub

    <Fact>
    Public Sub DateGivesHPDate()
        Assert.Equal("20240315", Conv.VBDateToHPStr(March15, 8))
        Assert.Equal("240315", Conv.VBDateToHPStr(March15, 6))
        Assert.Equal("20240315", Conv.VBDateToHPUnsignedNum(March15))
    End Sub

    <Fact>
    Public Sub EmptyDateIsWrittenAsZero()
        Assert.Equal("0", Conv.VBDateToHPStr(Date.FromOADate(0), 8))
        ' Day 1, the result for unreadable input, is written as "0" just as day 0 is.
        Assert.Equal("0", Conv.VBDateToHPUnsignedNum(Date.FromOADate(1)))
    End Sub

    <Fact>
    Public Sub HPTimeGivesTime()
        Assert.Equal(New TimeSpan(14, 30, 0), Conv.HPUnsignedNumToVBTime("1430").TimeOfDay)
    End Sub

    <Fact>
    Public Sub BlankBadAndWrongLengthTimes()
        Dim HPStr As String = "12x4"
        Assert.Equal(Date.FromOADate(0), Conv.HPUnsignedNumToVBTime(HPStr))
        ' The argument is checked after the call to show it is not changed in place.
        Assert.Equal("12x4", HPStr)
        Assert.Equal(Date.FromOADate(0), Conv.HPUnsignedNumToVBTime("  "))
        ' A three-digit time gives New Date, a different value from the day-0 result that blank
        ' and non-digit times give.
        Assert.Equal(New Date, Conv.HPUnsignedNumToVBTime("143"))
    End Sub

    <Fact>
    Public Sub TimeGivesHPTime()
        Assert.Equal("1430", Conv.VBTimeToHPUnsignedNum(March15))
    End Sub
End Class
