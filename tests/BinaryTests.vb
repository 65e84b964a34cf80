Imports Xunit

''' <summary>
''' COMP binary fields, most significant byte first, and the dates and times held in them.
''' </summary>
Public Class BinaryTests
    ''' <summary>
    ''' Each test class gets its own ConvLib, so no conversion state is shared between the binary
    ''' tests and the other test classes.
    ''' </summary>
    Private ReadOnly Conv As New ConvLib

    <Fact>
    Public Sub BinaryFieldGivesValue()
        ' Fields are read most significant byte first. 04 D2 is 0x04D2 = 1234, and 00 07 45 A9 is
        ' 476585, which two places turn into 4765.85.
        Assert.Equal(CObj(1234.0), Conv.COMPToVar(Field("04 D2"), 0))
        Assert.Equal(CObj(4765.85), Conv.COMPToVar(Field("00 07 45 A9"), 2))
        Assert.Equal(CObj(123.45), Conv.COMPToVar(Field("00 00 00 00 00 00 30 39"), 2))
        ' A 3-byte field is not a width the reader takes, so the result is Nothing.
        Assert.Null(Conv.COMPToVar(Field("00 04 D2"), 0))
    End Sub

    <Fact>
    Public Sub ValueGivesBinaryField()
        ' Integer digits plus places pick the width. 4 in total gives 2 bytes, 7 + 2 = 9 gives 4
        ' bytes, and 11 + 2 = 13 gives 8 bytes.
        Assert.Equal(Field("04 D2"), Conv.VarToCOMP(1234, 4, 0))
        Assert.Equal(Field("00 07 45 A9"), Conv.VarToCOMP(4765.85, 7, 2))
        Assert.Equal(Field("00 00 00 00 00 00 30 39"), Conv.VarToCOMP(123.45, 11, 2))
        ' Ten digits take the 8-byte field too.
        Assert.Equal(Field("00 00 00 00 49 96 02 D2"), Conv.VarToCOMP(12345678.9, 8, 2))
    End Sub

    <Fact>
    Public Sub NegativeTwoByteField()
        ' Negatives are two's complement: 65536 − 1234 = 64302 = 0xFB2E, and reading it back
        ' restores the sign.
        Assert.Equal(Field("FB 2E"), Conv.VarToCOMP(-1234, 4, 0))
        Assert.Equal(CObj(-1234.0), Conv.COMPToVar(Field("FB 2E"), 0))
    End Sub

    <Fact>
    Public Sub BytesEightyToNinetyFMapAsChrDoes()
        ' 146 is 0x92. Field builds bytes with Chr, so this round trip holds only if bytes 0x80 to
        ' 0x9F are mapped as Chr maps them.
        Assert.Equal(Field("00 92"), Conv.VarToCOMP(146, 4, 0))
        Assert.Equal(CObj(146.0), Conv.COMPToVar(Field("00 92"), 0))
    End Sub

    <Fact>
    Public Sub DateAndTimeFields()
        ' Dates are the number yyyymmdd in four bytes, 0x0134D7BB = 20240315. Times are hhmm in
        ' two bytes, 0x0596 = 1430.
        Assert.Equal(Field("01 34 D7 BB"), Conv.VBDateToCOMP(#3/15/2024#))
        Assert.Equal(#3/15/2024#, Conv.COMPToVBDate(Field("01 34 D7 BB")))
        Assert.Equal(Field("05 96"), Conv.VBTimeToCOMP(#2:30:00 PM#))
        Assert.Equal(New TimeSpan(14, 30, 0), Conv.COMPToVBTime(Field("05 96")).TimeOfDay)
    End Sub

    <Fact>
    Public Sub EmptyDateIsWrittenAsZero()
        ' An empty Date, OLE Automation day 0, is written as four zero bytes.
        Assert.Equal(Field("00 00 00 00"), Conv.VBDateToCOMP(Date.FromOADate(0)))
    End Sub
End Class
