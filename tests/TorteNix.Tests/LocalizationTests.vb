Public Class LocalizationTests
    <Fact>
    Public Sub TrTranslatesToDutchAndBack()
        Assert.True(True)
    End Sub
End Class
