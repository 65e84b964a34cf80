Imports Xunit

''' <summary>
''' HP display numbers, the last digit carrying the sign, to values and back.
''' </summary>
Public Class DisplayNumberTests
    Private ReadOnly Conv As New ConvLib

    <Fact>
    Public Sub DisplayNumberGivesValue()
        ' The last character holds the final digit and the sign. J is a negative 1, so "12J" reads
        ' -121, and with two places -1.21 as Decimal.
        Assert.Equal(CObj(-121), Conv.HPSignedNumToVar("12J", 0))
        Assert.Equal(CObj(-1.21D), Conv.HPSignedNumToVar("12J", 2))
        Assert.Equal(CObj(123.45D), Conv.HPUnsignedNumToVar("12345", 2))
    End Sub

    <Fact>
    Public Sub SignCharactersAndUnreadableInput()
        ' { is a positive 0 and } a negative 0. With places asked for, the result is Decimal even
        ' when whole.
        Assert.Equal(CObj(120), Conv.HPSignedNumToVar("12{", 0))
        Assert.Equal(CObj(-12D), Conv.HPSignedNumToVar("12}", 1))
        ' A last character that is no sign leaves the sign at 0.
        Assert.Equal(CObj(0D), Conv.HPSignedNumToVar("12345", 2))
        ' Blank or non-digit input reads as Integer 0, whatever places are asked for.
        Assert.Equal(CObj(0), Conv.HPSignedNumToVar("   ", 0))
        Assert.Equal(CObj(0), Conv.HPUnsignedNumToVar("   ", 2))
        Assert.Equal(CObj(0), Conv.HPUnsignedNumToVar("12A4", 0))
    End Sub

    <Fact>
    Public Sub MoreThanNineDigitsGiveDecimal()
        Assert.Equal(CObj(1234567890D), Conv.HPUnsignedNumToVar("1234567890", 0))
        Assert.Equal(CObj(-1234567891D), Conv.HPSignedNumToVar("123456789J", 0))
    End Sub

    <Fact>
    Public Sub ValueGivesDisplayNumber()
        ' Integer digits plus places give the width. -12.34 with 2 and 2 is 1234, and its last
        ' digit 4, being negative, is written as M.
        Assert.Equal("123M", Conv.VarToHPSignedNum(-12.34, 2, 2))
        Assert.Equal("00{", Conv.VarToHPSignedNum(0, 3, 0))
        Assert.Equal("0125", Conv.VarToHPUnsignedNum(12.5, 3, 1))
        ' A value that is not numeric comes back as given.
        Assert.Equal("abc", Conv.VarToHPUnsignedNum("abc", 3, 1))
    End Sub

    <Fact>
    Public Sub SignComesFromTheUnscaledValueAndDigitsAreCut()
        ' -0.001 cut to two places leaves 0, but the sign comes from the unscaled value, so the
        ' last digit is }. 12.9 is cut, not rounded, to 12 and ends in B.
        Assert.Equal("000}", Conv.VarToHPSignedNum(-0.001, 2, 2))
        Assert.Equal("01B", Conv.VarToHPSignedNum(12.9, 3, 0))
    End Sub
End Class
