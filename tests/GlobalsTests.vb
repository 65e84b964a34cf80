Imports Xunit

''' <summary>
''' Job 14: the entry object that COM callers create hands on working ConvLibs.
''' </summary>
Public Class GlobalsTests
    <Fact>
    Public Sub EntryObjectHandsOnWorkingConvLibs()
        Dim Entry As Object = CreateObject("Globals_Renamed_NET.Globals_Renamed")
        Assert.Equal(CObj(-121), Entry.ConvLib.HPSignedNumToVar("12J", 0))
        Assert.Equal(CObj(-121), Entry.HP.Convert.HPSignedNumToVar("12J", 0))

        Dim Created As New Globals_Renamed
        Assert.Equal("123M", Created.ConvLib.VarToHPSignedNum(-12.34, 2, 2))
        Assert.Equal("123M", Created.HP.Convert.VarToHPSignedNum(-12.34, 2, 2))
    End Sub
End Class
