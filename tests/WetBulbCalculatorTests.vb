''' <summary>
''' Checks WBTCalcu at dry bulb 35 for three humidities; at 100 percent it returns the dry bulb.
''' </summary>
Public Class WetBulbCalculatorTests
    <Fact>
    Public Sub WetBulbFromDryBulbAndHumidity()
        Dim calc As New WetBulbCalculator()
        Assert.Equal(26.12, calc.WBTCalcu(35, 50), 2)
        Assert.Equal(18.8, calc.WBTCalcu(35, 20), 2)
        Assert.Equal(35.0, calc.WBTCalcu(35, 100), 2)
    End Sub
End Class
