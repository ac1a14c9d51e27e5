''' <summary>
''' Checks ThermalEnvironment with xUnit facts. A shared helper sets the two air temperatures, a
''' 40-degree globe and 0.5 wind speed, then runs Calculate(0), and the facts read the outputs that
''' call fills in. Other facts set properties or call MRT and fTsigma directly, without Calculate.
''' </summary>
Public Class ThermalEnvironmentTests
    ''' <summary>
    ''' Globe and wind are fixed here, so each caller varies only dry bulb and wet bulb.
    ''' </summary>
    Private Shared Function Calculated(ByVal dryBulb As Single, ByVal wetBulb As Single) As ThermalEnvironment
        Dim env As New ThermalEnvironment()
        env.DryBulb = dryBulb
        env.WetBulb = wetBulb
        env.GlobeTemperature = 40
        env.WindSpeed = 0.5
        env.Calculate(0)
        Return env
    End Function

    <Fact>
    Public Sub CalculateGivesThermalWorkLimitAndSweatRate()
        Dim env = Calculated(35, 28)
        Assert.Equal(141.0F, env.ThermalWorkLimit)
        Assert.Equal(0.92F, env.SweatRateKgPerHour)
        Assert.InRange(env.SkinTemperature, 35.48F, 35.5F)
        ' Evaporative heat loss over the heat that the sweat could carry off.
        Assert.InRange(env.SweatEfficiency, 0.5F, 0.52F)
    End Sub

    <Fact>
    Public Sub WetBulbAboveDryBulbGivesMinusOne()
        ' A wet bulb above the dry bulb is expected to make Calculate report -1 in place of both
        ' results.
        Dim env = Calculated(30, 31)
        Assert.Equal(-1.0F, env.ThermalWorkLimit)
        Assert.Equal(-1.0F, env.SweatRateKgPerHour)
    End Sub

    <Fact>
    Public Sub MrtComesFromGlobeWindAndDryBulbOrDryBulbWithoutGlobe()
        Dim env As New ThermalEnvironment()
        env.DryBulb = 35
        env.GlobeTemperature = 40
        env.WindSpeed = 0.5
        Assert.InRange(env.MRT, 46.43F, 46.45F)

        ' With a zero globe reading, MRT is expected to equal the dry bulb, here 35.
        Dim noGlobe As New ThermalEnvironment()
        noGlobe.DryBulb = 35
        noGlobe.GlobeTemperature = 0
        Assert.Equal(35.0F, noGlobe.MRT)
    End Sub

    <Fact>
    Public Sub CalculateStoresCoreTemperatureForTheHeatBalance()
        Dim env = Calculated(35, 28)
        Assert.InRange(env.CoreTemperature, 37.9F, 38.0F)
        ' fFindTsforQbal is called after Calculate, so the core temperature that Calculate stored
        ' is in place.
        Assert.InRange(env.fFindTsforQbal(), 35.7, 35.9)
    End Sub

    <Fact>
    Public Sub SettersKeepTheOldValueForNonPositiveInput()
        Dim env As New ThermalEnvironment()
        ' Each zero or negative value should be ignored, leaving the defaults asserted below.
        env.Baro = 0
        env.MaxSweatRate = -1
        env.ClothingInsulation = 0
        env.ClothingVaporPermeability = 0
        env.Posture = 0
        Assert.Equal(101.0F, env.Baro)
        Assert.Equal(1.2F, env.MaxSweatRate)
        Assert.Equal(0.35F, env.ClothingInsulation)
        Assert.Equal(0.6F, env.ClothingVaporPermeability)
        Assert.Equal(0.73F, env.Posture)
    End Sub

    <Fact>
    Public Sub WindSpeedHasAFloorOfPointTwo()
        Dim env As New ThermalEnvironment()
        env.WindSpeed = 0.05
        Assert.Equal(0.2F, env.WindSpeed)
    End Sub

    <Fact>
    Public Sub TsigmaWeighsCoreAndSkinAndRefusesSkinAboveCore()
        Dim env As New ThermalEnvironment()
        ' If the two weights sum to one, 36.8 means 0.9 on core: 0.9×37 + 0.1×35 = 36.8.
        Assert.Equal(36.8, env.fTsigma(37.0, 35.0), 9)
        Assert.Equal(-1.0, env.fTsigma(35.0, 37.0))
    End Sub
End Class
