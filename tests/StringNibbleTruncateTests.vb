Imports Xunit
Imports TELTANORConstants

''' <summary>
''' Strings, packed nibbles and truncation toward zero.
''' </summary>
Public Class StringNibbleTruncateTests
    Private ReadOnly Conv As New ConvLib

    <Fact>
    Public Sub StringsLoseAndGainTrailingSpaces()
        Assert.Equal("AB", Conv.HPStrToVBStr("AB   "))
        Assert.Equal("AB   ", Conv.VBStrToHPStr("AB", 5))
        Assert.Equal("ABC", Conv.VBStrToHPStr("ABCDEF", 3))
    End Sub

    <Fact>
    Public Sub NibblesPackAndUnpack()
        Dim HiNib, LoNib As Byte
        ' Each byte's low nibble is kept. &H35 and &H37 give 5 and 7, packed high then low as
        ' &H57.
        Assert.Equal(CByte(&H57), Conv.PackBytes(&H35, &H37))
        Conv.UnpackByte(&H93, HiNib, LoNib)
        ' Unpacking adds &H30 to each nibble, so &H93 gives 57 and 51, the codes of "9" and "3".
        Assert.Equal({57, 51}, {CInt(HiNib), CInt(LoNib)})
        Assert.Equal(CByte(52), Conv.PackedByteToByte(&H47, HP_Nibble.Hi))
        Assert.Equal("4", Conv.PackedByteToChar(&H47, HP_Nibble.Hi))
        Assert.Equal("7", Conv.PackedCharToChar(Chr(&H47), HP_Nibble.Lo))
        ' The position is 1-based. Character 2 is G, &H47, whose high nibble is 4.
        Assert.Equal("4", Conv.PackedStrCharToChar("xG", 2, HP_Nibble.Hi))
    End Sub

    <Fact>
    Public Sub TruncationGoesTowardZero()
        ' Digits past the places are dropped, so -12.3456 becomes -12.34, not -12.35.
        Assert.Equal(-12.34D, Conv.TruncateCur(-12.3456D, 2))
        Assert.Equal(-12.34D, Conv.TruncateCur_2(-12.3456D))
        Assert.Equal(-12.3456D, Conv.TruncateCur_4(-12.345678D))
        Assert.Equal(12.345D, Conv.TruncateCur(12.3456D, 3))
    End Sub

    <Fact>
    Public Sub TruncationPastNinePlacesGivesZero()
        ' Asking for more than nine places gives 0 rather than the value.
        Assert.Equal(0D, Conv.TruncateCur(-12.3456D, 10))
    End Sub
End Class
