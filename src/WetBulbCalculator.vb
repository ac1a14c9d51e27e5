Public Class WetBulbCalculator
    ''' <summary>
    ''' Newton iteration on C, started from a guess weighted toward dew point. It stops when C is
    ''' within 1e-4 of zero or after five updates, returning the last estimate either way.
    ''' </summary>
    Function WBTCalcu(ByVal temp As Single, ByVal rh As Single) As Single
        'Reference: ASHRAE Fundamentals 1985 
        'Convergence function and its derivative respect to the
        'assumed temperature. The convergence function is the 
        'nonlinear equation derived from the phychrometric relation
        'function F(x)=0, and the derivative is F'(x)
        'Variable
        'Input: temp is the dry bulb temperature, in C
        '       rh is the relative humidity, in percentage
        'Output is the wet bulb temperature, in C
        'The other parameters are:
        'SatVPr:   saturation pressure at temp;
        'VPrDP:    vapor pressure at dew point temperature;
        'SatVPrTw: saturation pressure at wet bulb temp;
        'DPTemp:   dow point temperature;
        'VPr:      vapor pressure at given Relative Humidity;
        'C:        value of convergence function;
        'df:       value of the derivative of C;
        'i:        the iteration counter
        Dim VPrDP, C, df As Single
        Dim i As Integer
        Dim SatVPrTw, SatVPr, DPTemp, VPr, Tw1 As Single
        SatVPr = satPrCalcu(temp)
        DPTemp = DPCalcu(temp, rh)

        SatVPr = SatVPr * 10              'Converting to millibar (hPa)
        VPr = SatVPr * rh / 100          'Vapor pressure at given Relative Humidity
        ' temp is ByVal, so this Kelvin value stays local.
        temp = temp + WetBulbConstants.KELVIN            'Converting to Kelvin
        DPTemp = DPTemp + WetBulbConstants.KELVIN        'Converting to Kelvin
        ' Chord slope of vapour pressure between dew point and air temperature, in hPa per kelvin,
        ' weighed against the psychrometric constant. At saturation the two meet, there is no
        ' chord, and a slope of 0 starts from the dry bulb, which is then the wet bulb.
        If DPTemp >= temp Then VPrDP = 0 Else VPrDP = (SatVPr - VPr) / (temp - DPTemp)
        Tw1 = (temp * WetBulbConstants.PsychrometricConstant + DPTemp * VPrDP) / (WetBulbConstants.PsychrometricConstant + VPrDP)
        'i is the iteration counter
        'convergence criterion is |C| < 1.0e-4
        i = 0
        Do
            SatVPrTw = satPrCalcu(Tw1 - WetBulbConstants.KELVIN)    'SatVPrTw is the saturation vapor pressure at the
            SatVPrTw = SatVPrTw * 10        'assumed wbt
            C = WetBulbConstants.PsychrometricConstant * (temp - Tw1) - (SatVPrTw - VPr)
            If C >= 0 Then
                If C < 0.0001 Then Exit Do
            Else
                If C > -0.0001 Then Exit Do
            End If
            df = SatVPrTw * (WetBulbConstants.COEF1_WBT - WetBulbConstants.COEF2_WBT / (Tw1 * Tw1)) - WetBulbConstants.PsychrometricConstant    'df is the derivative of C
            Tw1 = Tw1 - C / df
            i = i + 1
            If i > 4 Then Exit Do
        Loop
        Tw1 = Tw1 - WetBulbConstants.KELVIN        'Return Tw1 in Celsius
        WBTCalcu = Tw1
    End Function
    Private Function DPCalcu(ByVal temp As Single, ByVal rh As Single) As Single
        'Reference: ASHRAE Fundamentals 1985
        'Calculate the dew point temperature by the definition of
        'dew point: In dew point temperature Tdp, saturation pressure equals the vapor
        'pressure at the given relative humidity.
        'Using the ASHRAE saturation temperature function, 
        'Psat=0.61121*exp[17.502*(temp)/(240.97+temp)]
        'We can find the dew point temperature.
        Dim SatVPr, VPr As Single
        SatVPr = satPrCalcu(temp)
        VPr = SatVPr * rh / 100.0                    ' Vapor pressure at given Relative Humidity
        ' Inverse of satPrCalcu: at 100 percent humidity it returns temp. At 0 percent Log gives
        ' -Infinity and the result is -240.97.
        DPCalcu = WetBulbConstants.VaporPressureCoefficientC / (WetBulbConstants.VaporPressureCoefficientB / Math.Log(VPr / WetBulbConstants.VaporPressureBase) - 1)
    End Function
    Private Function satPrCalcu(ByVal temp As Single) As Single
        'Reference: ASHRAE Fundamentals 1985
        'This function determines saturation vapor pressure
        ' Result in kPa; 20 gives about 2.34.
        satPrCalcu = WetBulbConstants.VaporPressureBase * Math.Exp(WetBulbConstants.VaporPressureCoefficientB * temp / (WetBulbConstants.VaporPressureCoefficientC + temp))
    End Function
End Class
