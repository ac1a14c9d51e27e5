Module Program
    ' Four numbers (dry bulb, wet bulb, globe, wind speed) give the thermal work limit and the
    ' outputs beside it; two numbers (dry bulb, relative humidity in percent) give the wet bulb.
    Function Main(ByVal args() As String) As Integer
        If args.Length = 4 Then
            Dim env As New ThermalEnvironment()
            env.DryBulb = Val(args(0))
            env.WetBulb = Val(args(1))
            env.GlobeTemperature = Val(args(2))
            env.WindSpeed = Val(args(3))
            env.Calculate(0)
            Console.WriteLine("ThermalWorkLimit: " & env.ThermalWorkLimit)
            Console.WriteLine("SweatRateKgPerHour: " & env.SweatRateKgPerHour)
            Console.WriteLine("SweatEfficiency: " & env.SweatEfficiency)
            Console.WriteLine("SkinTemperature: " & env.SkinTemperature)
            Console.WriteLine("CoreTemperature: " & env.CoreTemperature)
            Console.WriteLine("MRT: " & env.MRT)
            Console.WriteLine("fFindTsforQbal: " & env.fFindTsforQbal())
        ElseIf args.Length = 2 Then
            Console.WriteLine("WetBulb: " & New WetBulbCalculator().WBTCalcu(Val(args(0)), Val(args(1))))
        Else
            Console.Error.WriteLine("usage: PRIVINEX.Example.exe dryBulb wetBulb globe windSpeed | dryBulb relativeHumidity")
            Return 1
        End If
        Return 0
    End Function
End Module
