Imports Xunit

''' <summary>
''' COMP-3 packed fields, two digits a byte and the sign in the last low nibble.
''' </summary>
Public Class PackedTests
    Private ReadOnly Conv As New ConvLib

    <Fact>
    Public Sub PackedFieldGivesValue()
        ' The third argument is places as a string. Digits plus places fill the digit nibbles and
        ' one nibble holds the sign: 11 + 2 = 13 digits, 0005297571194, then D for negative.
        Assert.Equal(CObj(-52975711.94), Conv.COMP3ToVar(Field("00 05 29 75 71 19 4D"), 11, "2"))
        Assert.Equal(CObj(123), Conv.COMP3ToVar(Field("12 3C"), 3, "0"))
        ' With an even digit count, four here, a spare 0 nibble sits between the last digit and
        ' the sign, giving 12 34 0C.
        Assert.Equal(CObj(12.34), Conv.COMP3ToVar(Field("12 34 0C"), 2, "2"))
    End Sub

    <Fact>
    Public Sub ValueGivesPackedField()
        Assert.Equal(Field("00 05 29 75 71 19 4D"), Conv.VarToCOMP3(-52975711.94, 11, 2))
        Assert.Equal(Field("12 3C"), Conv.VarToCOMP3(123, 3, 0))
        Assert.Equal(Field("12 34 0C"), Conv.VarToCOMP3(12.34, 2, 2))
    End Sub

    <Fact>
    Public Sub SignNibbleForOddAndEvenDigitCounts()
        Assert.Equal(Field("12 3D"), Conv.VarToCOMP3(-123, 3, 0))
        Assert.Equal(CObj(-123), Conv.COMP3ToVar(Field("12 3D"), 3, "0"))
        Assert.Equal(Field("12 34 0D"), Conv.VarToCOMP3(-12.34, 2, 2))
        Assert.Equal(CObj(-12.34), Conv.COMP3ToVar(Field("12 34 0D"), 2, "2"))
        ' Only D is negative.
        Assert.Equal(CObj(123), Conv.COMP3ToVar(Field("12 3F"), 3, "0"))
    End Sub

    <Fact>
    Public Sub MoreThanNineDigitsGiveDecimal()
        Assert.Equal(CObj(-1234567890D), Conv.COMP3ToVar(Field("12 34 56 78 90 0D"), 10, "0"))
    End Sub

    <Fact>
    Public Sub NonNumericValuePacksAsZero()
        ' Non-numeric input packs as zero: three digits and a C sign in two bytes.
        Assert.Equal(Field("00 0C"), Conv.VarToCOMP3("abc", 3, 0))
    End Sub

    <Fact>
    Public Sub UnreadableFieldGivesNothing()
        ' A field longer than the digits and places call for, or an F in a digit nibble, reads as
        ' Nothing.
        Assert.Null(Conv.COMP3ToVar(Field("00 00 05 29 75 71 19 00 4D"), 11, "2"))
        Assert.Null(Conv.COMP3ToVar(Field("1F 3C"), 3, "0"))
    End Sub
End Class
