Imports GoPlusService

' The integer date forms the e-invoicing steps and the procedures exchange (yyyyMMdd, HHmmss).
Public Class GoPlusServiceModuleTests
    <Fact>
    Public Sub DateHelpersConvertBetweenDatesAndTheIntegerForms()
        Assert.Equal(20190307, GoPlusServiceModule.DateToGoData(New Date(2019, 3, 7, 10, 30, 45)))
        Assert.Equal(103045, GoPlusServiceModule.DateToGoTimeLong(New Date(2019, 3, 7, 10, 30, 45)))
        Assert.Equal("2019-03-07", GoPlusServiceModule.GoDataToIso8601(20190307))
        Assert.Equal("07/03/2019", GoPlusServiceModule.GoDataToText(20190307))
    End Sub
End Class
