Imports Xunit

''' <summary>
''' The COBOL picture helpers, which run on RegExLib.
''' </summary>
Public Class PictureTests
    <Fact>
    Public Sub PictureGivesDecimalPlacesAndMask()
        ' Places are the 9s after V, with 9(n) counting n, and V is found in either case.
        Assert.Equal(3, IntelToHPConv.DecimalPlacesFromPIC("S9(5)V9(3)"))
        Assert.Equal(2, IntelToHPConv.DecimalPlacesFromPIC("9(5)v99"))
        Assert.Equal(0, IntelToHPConv.DecimalPlacesFromPIC("9(5)"))
        ' S is dropped, each 9 becomes 0 and V becomes the decimal point.
        Assert.Equal("00000.00", IntelToHPConv.HPFmtStrFromPIC("S9(5)V99"))
        Assert.True(IntelToHPConv.PICHasDecPlaces("9V99"))
    End Sub

    <Fact>
    Public Sub MaskAndDecimalPointTestsKeepTheirCase()
        ' Repeat counts and plain 9s after V add up, 2 + 2 giving four places.
        Assert.Equal("000.0000", IntelToHPConv.HPFmtStrFromPIC("9(3)V9(2)99"))
        ' Lowercase s and v are copied as they stand, and PICHasDecPlaces finds only an uppercase
        ' V.
        Assert.Equal("s000v00", IntelToHPConv.HPFmtStrFromPIC("s999v99"))
        Assert.False(IntelToHPConv.PICHasDecPlaces("9v99"))
    End Sub

    <Fact>
    Public Sub RegExprKeepsGroupsAndSubstitutes()
        ' The match's groups are kept for RegExprResult and RegExprSubst, which here puts X in
        ' place of group 2.
        Assert.True(RegExLib.RegExpr("ab123cd", "([a-z]+)(\d+)"))
        Assert.Equal("ab", RegExLib.RegExprResult(RegExLib.ERegExprResultType.reMatch01))
        Assert.Equal("123", RegExLib.RegExprResult(RegExLib.ERegExprResultType.reMatch02))
        Assert.Equal("abXcd", RegExLib.RegExprSubst("X", RegExLib.ERegExprResultType.reMatch02))
        Assert.False(RegExLib.RegExpr("abc", "^b"))
    End Sub

    <Fact>
    Public Sub EscapesMatchTheirCharacters()
        Assert.True(RegExLib.RegExpr("a" & vbTab & "b", "a\tb"))
        ' \0101 and \012 are octal escapes for A (65) and line feed (10).
        Assert.True(RegExLib.RegExpr("A" & vbLf & "B", "\0101\012B"))
    End Sub
End Class
