Imports Xunit

''' <summary>
''' The entry object that COM callers create hands on working ConvLibs.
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

    ''' <summary>
    ''' An HPLib that is the first object a program creates: a new AppDomain, where nothing has
    ''' run LibMain.Main before it.
    ''' </summary>
    <Fact>
    Public Sub HPLibCreatedFirstHandsOnWorkingConvLib()
        Dim Domain As AppDomain = AppDomain.CreateDomain("HPLibFirst", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Domain.DoCallBack(AddressOf ConvertThroughFirstHPLib)
            Assert.Equal(CObj(-121), Domain.GetData("Converted"))
        Finally
            AppDomain.Unload(Domain)
        End Try
    End Sub

    Private Shared Sub ConvertThroughFirstHPLib()
        Dim Convert As Object = CreateObject("HPLib_NET.HPLib").Convert
        AppDomain.CurrentDomain.SetData("Converted", Convert.HPSignedNumToVar("12J", 0))
    End Sub
End Class
