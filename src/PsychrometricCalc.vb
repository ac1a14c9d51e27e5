Option Explicit On
Imports System.Math

Module PsychrometricCalc
    'Public  constants
    Public Const PiValue As Double = 3.14159265358979#
    ''' <summary>
    ''' These specific heats are Integers in J/kgK, while cCpWater, the latent heats and the
    ''' enthalpy functions below work in kJ. Mixing them needs a factor of 1000.
    ''' </summary>
    Public Const cThermalCapBody As Integer = 3490  'J/kg K
    Public Const cCpVair As Integer = 1014          'J/kgK  ' Specific heat of vapor
    Public Const SpecificHeatDryAir As Integer = 1005        'J/kgK
    Public Const cCpWaterVap As Integer = 1884      'J/kgK
    Public Const SpecificHeatVolumeDryAir As Integer = 718         'J/kgK
    Public Const cCvMoistVap As Integer = 1422      'J/kgK
    Public Const cCpWater As Double = 4.183         'kJ/kgK @20degC
    Public Const cLatentHFusionIce As Double = 333.5  'kj/kg  'at 0C:333.55, -5C: 338.31, -10C: 338.43, -15C: 340.02 (Source: http://www1.eere.energy.gov/femp/pdfs/PCMGuide.pdf C.11)
    Public Const cLatentHEvapWater As Double = 2453.7 'kj/kg  from BSR/ASHRAE Addendum e to 55-2004 (used in eq a14)
    Public Const cAdibaticCoeffVair As Double = 1.398 'typical value
    Public Const cAdibaticCoeffDryAir As Double = 1.4 'typical value
    Public Const cAdiabaticCoeffMoistVap As Double = 1.337 'typical value
    Public Const cGrav As Double = 9.80665    'meters per second^2  'From ISO 554:1976
    Public Const cAbsZero As Double = 273.15  'deg C
    Public Const cGasConstMoistVap As Double = 461.5 'J/kg*K (8.31441/0.018016) ' universal gas constant (from Appendix  in Univ Gas Const/Molar Mass)
    Public Const cGasConstDryAir As Double = 287.035 'J/kg*K
    Public Const cMMassAr As Double = 39.944     'http://en.wikipedia.org/wiki/Molar_mass,   20090106
    Public Const cMMassCO2 As Double = 44.01
    Public Const cMMassCO As Double = 28.01
    Public Const cMMassCH4 As Double = 16.042
    Public Const cMMassN2 As Double = 28.016
    Public Const cMMassO2 As Double = 32.0
    Public Const cMMassH20 As Double = 18.016
    Public Const cUnivGasConst As Double = 8.31436 '(20090106) 'from http://en.wikipedia.org/wiki/Gas_constant
    Public Const AvogadroNo As Double = 6.02283E+26   'http://en.wikipedia.org/wiki/Avogadro%27s_constant  20090106
    Public Const cStdAtmosphericP As Double = 101.325         'kPa  ' @20090106 http://en.wikipedia.org/wiki/Atm_(unit)
    Public Const cDiurnalConst As Double = 0.3600349721       'should be 0.361 (20081121)
    Public Const cStdSurfArea As Double = 1.8                 'sq meters
    'Altitude pressure adjustments
    'Alt #1 see http://www.srh.noaa.gov/zhu/wxcalc.html
    'P'=P*[(293-.0065z)/293]^5.256
    'take the average and use fudge polynomials
    Private Const C1 As Double = -5674.359
    Private Const C2 As Double = 6.3925247
    Private Const C3 As Double = -9677.843
    Private Const C4 As Double = 0.00000062215701
    Private Const C5 As Double = 0.0000000020747825
    Private Const C6 As Double = -0.0000000000009484024
    Private Const C7 As Double = 4.1635019
    Private Const C8 As Double = -5800.2206
    Private Const C9 As Double = 1.3914993
    Private Const C10 As Double = -0.048640239
    Private Const C11 As Double = 0.000041764768
    Private Const C12 As Double = -0.000000014452093
    Private Const C13 As Double = 6.5459673
    Private Const C14 As Double = 6.54
    Private Const C15 As Double = 14.526
    Private Const C16 As Double = 0.7389
    Private Const C17 As Double = 0.09486
    Private Const C18 As Double = 0.4569

    Public Const MolarMassWaterF As Single = 18.016
    ''' <summary>
    ''' Divides cUnivGasConst in fPsySpecificVol, giving about 0.287 kJ/kgK for dry air.
    ''' </summary>
    Public Const MolarMassAirF As Single = 28.9664    '28.9586
    ''' <summary>
    ''' Used as a multiplier on vapor pressure in fPsyMoistCont and fPsyVapPress. Both must use the
    ''' same value.
    ''' </summary>
    Public Const EnhancementFactor As Single = 1.0048    'on 1.004812 Change to 1.0048 to agree with ASHRAE F1-Appendix F (20081022)

    ''' <summary>
    ''' At t = 20 this gives 2454.8 kJ/kg, close to cLatentHEvapWater.
    ''' </summary>
    Public Function fPsyLatentHeatEvapWater(ByVal t As Single) As Single
        'valid between 0 and 80 degrees C, inclusive
        'Note that this differs from constant cLatentHEvapWater in that it varies with temperature
        fPsyLatentHeatEvapWater = 2502.5 - 2.386 * t 'kJ/kg @ 101.325 kPa from Huang. JGeoThrm.Eng20 p13. See also note at end of section A.3.4 in 0-2004
    End Function

    ''' <summary>
    ''' At t = 20 this evaluates to about 4.181 kJ/kgK.
    ''' </summary>
    Public Function fPsySpecificHeatWater(ByVal t As Single) As Single
        'valid between 0 and 100 degrees C, inclusive
        'Note that this varies with temperature
        'The specific heat of water in kJ/kg deg C. It decreases from 4.2169 at 20 deg C to 4.1837 at 70 deg C, inclusive (less than 0.8% change)
        fPsySpecificHeatWater = CSng(4.2169 - t / 302.22 + t ^ 2.0# / 11002.4 - t ^ 3.0# / 1242331) 'kJ/kg  from Huang. JGeoThrm.Eng20 p13

    End Function

    Private Function fEnthalpyDryAirAtWB(ByVal WB As Single, DB As Single, BaroP as Single) As Single
        'Enthalpy of dry air at given wet bulb temperature ' Based on Eq 2.2.9 in G&P (page 35)
        fEnthalpyDryAirAtWB = 1.006 * WB         'Used for evaporative cooling
    End Function

    Private Function fEnthalpyDryAirAtDB(ByVal WB, ByVal DB, ByVal BaroP) As Single
        'A Dry Bulb version is offered mostly for checking
        'Enthalpy of dry air at given dry bulb temperature ' Based on Eq 2.2.9 in G&P (page 35)
        fEnthalpyDryAirAtDB = 1.006 * DB     'Used for evaporative cooling
    End Function

    Private Function fEnthalpyLiquidWaterAtWB(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'Use a polynomial approximation instead of table 2-1
        'This polynomial agrees with table 2-1 values to .01 kJ/kg over the range -27 to +60 deg C
        ' This routine produces enthalpies in excess of 140 kJ/kg above 99 degC.  Accurate values are unavailable.
        'from Huang. JGeoThrm.Eng20 p13
        fEnthalpyLiquidWaterAtWB = 0.0000063 * WB ^ 3 - 0.000727 * WB ^ 2 + 4.2508 * WB + 0.03
    End Function

    ''' <summary>
    ''' At 0 °C this gives 2500.83 kJ/kg, the vapor enthalpy at the 0 °C reference.
    ''' </summary>
    Private Function fEnthalpyWaterVapAtWB(ByVal WB As Single) As Single
        fEnthalpyWaterVapAtWB = -0.00000662 * WB ^ 3 - 0.000194 * WB ^ 2 + 1.8375 * WB + 2500.83  'Evaporative Cooling
    End Function

    Private Function fEnthalpyWaterVapAtDB(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        ' This routine produces enthalpies in excess of 2600 kJ/kg below -47 degC.  Accurate values are unavailable.
        fEnthalpyWaterVapAtDB = -0.00000662 * DB ^ 3 - 0.000194 * DB ^ 2 + 1.8375 * DB + 2500.83 'Evaporative Cooling
    End Function

#Region "PsychrometricsOld"

    Public Function fPsyMoistCont(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'Tested 0809
        'Use G & P Eq 2.2.34, (page 36) to calculate water vapor content per kg of _
        'air at given WB and DB.
        'Eq 2.2.34 is based on the assumption that dry air and water vapor are ideal gases, _
        'which is a suitable approximation for calculations needed in the air-conditioning field. _
        'G & P assume date for dry air in Table 2-1 is pressure independent but we need not make this assumption.
        'p_water_vap        saturation pressure of the water vapor at WB
        'MC                 Water vapor content of air in kg/kg

        Dim p_water_vap As Single = 0.6105 * Exp((17.27 * WB) / (237.3 + WB))      'valid for DB -49 to 126 degC
        ' Saturation moisture content at the wet bulb. The vapor pressure is multiplied by
        ' EnhancementFactor, and fPsyVapPress divides by the same factor, so the two stay
        ' exact inverses only while both use it. At WB = 20 and 101.325 kPa the pressure above is
        ' about 2.337 kPa, and this gives about 0.0148 kg/kg.
        Dim MoistContSat As Single = 0.621962! * (EnhancementFactor * p_water_vap / (BaroP - EnhancementFactor * p_water_vap))
        ' Adiabatic-saturation balance solved for the moisture content at DB. When WB = DB the
        ' dry-air difference is zero and the vapor terms cancel, so the result equals
        ' MoistContSat. For WB below DB the result is smaller.
        fPsyMoistCont = (MoistContSat * (fEnthalpyWaterVapAtWB(WB) - fEnthalpyLiquidWaterAtWB(WB, DB, BaroP)) - (fEnthalpyDryAirAtDB(WB, DB, BaroP) - fEnthalpyDryAirAtWB(WB, DB, BaroP))) / (fEnthalpyWaterVapAtDB(WB, DB, BaroP) - fEnthalpyLiquidWaterAtWB(WB, DB, BaroP))
    End Function

    Public Function fPsyVapPress(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single     ' pressure exerted by the water vapor in the air
        Dim MoistCont As Single         'Moisture content of air as kgVapor/kgDryAir at given WB, DB and pressure BaroP.
        MoistCont = fPsyMoistCont(WB, DB, BaroP)
        ' Inverse of the relation at fPsyMoistCont's MoistContSat line. The result is in BaroP's
        ' units.
        fPsyVapPress = MoistCont * BaroP / (EnhancementFactor * (0.621962! + MoistCont))   'Page 26 ASHRAE F1
    End Function

    Public Function fPsySpecificVol(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'Tested 0809
        'I think inaccuracies result if many iterations are done
        'http://www.engineeringtoolbox.com/ideal-perfect-gas-mixtures-d_20.html
        Dim R As Single = cUnivGasConst * (1 - (0.000005307 * BaroP + 0.00000949 - (0.00000008115 * BaroP + _
            0.000002794) * DB))             'Mix_gas_const , in J.mol ^-1K^-1
        Dim TK As Single = DB + cAbsZero                    'Converted to Kelvin
        ' Divides by the dry-air partial pressure, so the volume is per kg of dry air. At DB 20
        ' with 1.4 kPa vapor at 101.325 kPa this is about 0.842 m³/kg.
        fPsySpecificVol = R / MolarMassAirF * (TK / (BaroP - fPsyVapPress(WB, DB, BaroP)))   'M^3/Kg # eq 8a and 14 in ASHRAE F1
    End Function

    Public Function fPsyDensity(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        ' Moist-air mass (1 + W) over the specific volume gives moist-air density.
        fPsyDensity = (1 + fPsyMoistCont(WB, DB, BaroP)) / fPsySpecificVol(WB, DB, BaroP)
    End Function

    ''' <summary>
    ''' Example: DB 20 and W 0.010 give 20.12 + 25.37 ≈ 45.5 kJ/kg.
    ''' </summary>
    Public Function fPsyEnthalpy(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'Enthalpy of humid air at given wet bulb temperature' Based on Eq 2.2.34 in G&P (page 35)
        '0809, tested
        fPsyEnthalpy = fEnthalpyDryAirAtDB(WB, DB, BaroP) + fPsyMoistCont(WB, DB, _
            BaroP) * fEnthalpyWaterVapAtDB(WB, DB, BaroP)
    End Function

    Public Function fPsyEnthalpyFromMoistCont(ByVal DB As Single, ByVal MoistCont As Single, ByVal BaroP As Single) As Single
        'Enthalpy of humid air at given Dry bulb temperature
        fPsyEnthalpyFromMoistCont = fEnthalpyDryAirAtDB(DB, DB, BaroP) + MoistCont * fEnthalpyWaterVapAtDB(DB, DB, BaroP)
    End Function

    Public Function fPsySpecificEntropy(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'Specific entropy (J/kgK)
        Dim H_watervap As Single          'enthalpy of vapor
        Dim SpecEnt_air As Single         'specific entropy of dry air
        Dim TK As Single                  'abs temperature in K
        Dim Spec_H_watervap As Single     'specific enthalpy of vapor
        TK = DB + cAbsZero
        Spec_H_watervap = fEnthalpyWaterVapAtDB(WB, DB, BaroP) / TK
        ' These log terms are zero at 0 °C and 101.325 kPa. BaroP must be positive.
        H_watervap = 4.187 * Log(TK / cAbsZero) - 0.4615 * Log((BaroP) / cStdAtmosphericP)
        SpecEnt_air = 1.005 * Log(TK / cAbsZero) - 0.287035 * Log(BaroP / cStdAtmosphericP)
        Dim sum_H_overTK As Single = H_watervap + Spec_H_watervap
        Dim MC As Single = fPsyMoistCont(WB, DB, BaroP)
        fPsySpecificEntropy = SpecEnt_air + MC * (sum_H_overTK)
    End Function

    ''' <summary>
    ''' Sigma heat is the enthalpy less the enthalpy of liquid water at WB carried by the moisture.
    ''' It depends only on WB, which is why the solvers pass WB for both temperatures and why
    ''' streams can be mixed by averaging it over dry-air mass.
    ''' </summary>
    Public Function fPsySigmaHeat(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single)
        'SigmaHeat (kJ / kg)
        fPsySigmaHeat = fPsyEnthalpy(WB, DB, BaroP) - fPsyMoistCont(WB, DB, BaroP) * fEnthalpyLiquidWaterAtWB(WB, DB, BaroP)
    End Function

    Public Function RelativeHumidity(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'Tested 0809
        'Given dry-bulb temperature in deg C and and WB estimate the realative humidity (0 to 1 => 0 to 100%)
        'units of VP are same units as BaroP (kPa)
        'Based on eqaution 3 in Chapter 6 of ASHRAE 1993
        Dim PVSat As Single = 0.6105 * Exp((17.27 * DB) / (237.3 + DB))
        ' At WB = DB the vapor pressure equals saturation, so the result is 1.
        RelativeHumidity = fPsyVapPress(WB, DB, BaroP) / (PVSat)
    End Function

    Public Function DewPoint(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        'tested 0809
        'The Temperature at which condensation occurs when moist air is cooled to saturation temperature at constant pressure and constant moisture content
        'Given WB and Dry_bulb estimate dew point temperature in degC
        Dim CL As Single = Log(fPsyVapPress(WB, DB, BaroP) / 0.6105)
        ' Inverse of the same Magnus form. A vapor pressure of 0.6105 kPa gives 0 °C, and the
        ' vapor pressure must be positive.
        DewPoint = 237.3 * CL / (17.27 - CL)
    End Function

    Public Function fPsyDewPtFromDBandRH(ByVal DB As Single, ByVal RHasPC As Single) As Single
        Dim CL As Single
        'tested 0809
        'The Temperature at which condensation occurs when moist air is cooled to saturation temperature at constant pressure and constant moisture content
        'Given dry-bulb temperature in deg C and Rel_Hum save as percent estimate dew point temperature in degC
        'US National Weather Service formula
        Dim VP As Single = 0.6105 * Exp((17.27 * DB) / (237.3 + DB))
        ' RHasPC is in percent. 100 returns DB, and 0 makes the Log below non-finite.
        CL = VP * RHasPC / 100
        Dim CLA As Single = Log(CL / 0.6105)
        fPsyDewPtFromDBandRH = 237.3 * CLA / (17.27 - CLA)
    End Function

    Public Function fPsyWBfromSH(ByVal SH As Single, ByVal BaroP As Single, ByVal Start As Single) As Single
        'tested (01292011, using older dll (01252011)
        'Given SH & Baro_P, return WB in Deg_C, iterates about 30 times: Start estimate: Start
        Dim Iterations As Integer
        Dim SHerror As Single
        Dim SHcalc As Single
        Dim WBiterate As Single
        On Error GoTo Failed
        If SH > 150! Then GoTo Failed 'SH<150 for DB<100 degF
        WBiterate = Start ' Starting value
        Do
            ' Sigma heat depends only on the wet bulb, so the same value is passed as WB and DB.
            SHcalc = fPsySigmaHeat(WBiterate, WBiterate, BaroP)
            SHerror = SHcalc - SH
            If Abs(SHerror) > 0.01 Then
                ' This proportional update assumes SH grows with WB. A Start of 0 stays at 0.
                WBiterate = WBiterate * SH / SHcalc
            End If
            Iterations = Iterations + 1
        Loop Until Abs(SHerror) < 0.01 Or Iterations > 50
        fPsyWBfromSH = WBiterate
        Exit Function
Failed:
        fPsyWBfromSH = -1
    End Function

    Public Function fPsyWBfromEnthalpyDB(ByVal Enthalpy As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal Start As Single) As Single
        'Solve for the root by iterating 0 = H_calc(WB) - Enthalpy
        'Given Enthalpy, DB (dry bulb), & Baro_P, return WB in Deg_C
        'iterates about 30 times: Start estimate: Start
        'Tested 0809
        Dim Iterations As Integer
        Dim EnthError As Single
        Dim EnthCalc As Single
        Dim WBiterate As Single
        On Error GoTo Failed
        ' Returns -1 for Enthalpy above 150 or on a runtime error. Non-convergence after 51 passes
        ' returns the last iterate.
        If Enthalpy > 150! Then GoTo Failed 'Enthalpy < 150 for DB < 100 degC
        WBiterate = Start 'Starting value
        Do
            EnthCalc = fPsyEnthalpy(WBiterate, DB, BaroP)
            EnthError = EnthCalc - Enthalpy
            If Abs(EnthError) > 0.01 Then WBiterate = WBiterate * Enthalpy / EnthCalc
            Iterations = Iterations + 1
        Loop Until Abs(EnthError) < 0.01 Or Iterations > 50
        fPsyWBfromEnthalpyDB = WBiterate
        Exit Function
Failed:
        fPsyWBfromEnthalpyDB = -1
    End Function

    ''' <summary>
    ''' Solves for the DB at which fPsyMoistCont(WB, DB) matches MoistCont, to within 1% of
    ''' MoistCont. Returns -1 only on a runtime error. After 51 passes the last estimate is
    ''' returned.
    ''' </summary>
    Public Function DryBulbFromWetBulbAndMoisture(ByVal WB As Single, ByVal MoistCont As Single, ByVal BaroP As Single, ByVal Start As Single) As Single
        'tested 0809
        Dim Iterations As Integer
        Dim MCerror As Single
        Dim MCest As Single
        Dim MCstep As Single
        Dim DryBulbAdjusted As Single
        On Error GoTo Failed
        DryBulbAdjusted = Start 'Start value
        Do
            MCest = fPsyMoistCont(WB, DryBulbAdjusted, BaroP)
            MCerror = MCest - MoistCont
            MCstep = MCerror / 3.0!
            If Abs(MCerror) > 0.01 * MoistCont Then
                ' At fixed WB the moisture content falls as DB rises, so a positive error (too
                ' moist) raises DB. The step is a third of the relative error, scaled by the
                ' current DB: at DB 30, an error of 0.003 on a target of 0.010 moves DB by 3.
                DryBulbAdjusted = DryBulbAdjusted + MCstep / MoistCont * DryBulbAdjusted
            End If
            Iterations = Iterations + 1
        Loop Until Abs(MCerror) < 0.01 * MoistCont Or Iterations > 50
        DryBulbFromWetBulbAndMoisture = DryBulbAdjusted
        Exit Function
Failed:
        'If code gets to this point, it failed to solve for a root
        DryBulbFromWetBulbAndMoisture = -1
    End Function

    ''' <summary>
    ''' Streams are mixed by dry-air mass. Returns -1 on rejected arguments, and 0 if a runtime
    ''' error reaches Failed, since nothing is assigned there.
    ''' </summary>
    Public Function fPsyCombineAir(ByVal Qty1 As Single, ByVal WB1 As Single, ByVal DB1 As Single, ByVal Qty2 As Single, ByVal WB2 As Single, ByVal DB2 As Single, ByVal BaroP As Single, ByVal WB0DB1kWr2 As Single, Optional ByVal kgs As Boolean = False) As Single
        'tested 08120
        '      A11     mixing equation for two air streams for air-conditioning applications
        'Given Qty1 (which may be m^3/Sec or kg/Sec),
        '          WB1 (deg C),
        '          DB1 (deg C),
        '          Qty2 (which may be m^3/sec or kg/sec),
        '          WB2 (deg C),
        '          DB2 (deg C),
        '          BaroP (kPa)
        '          WB0DB1kWr2 -- (float scalar):
        '          output WB if WB0DB1kWr2 =0;
        '          output DB if WB0DB1kWr2 =1;
        '          output refrig capacity kWr if WB0DB1kWr2 =2
        '          kgs -- if False (default), Qty1 Qty2 are m^3/sec;
        '                 else,               Qty1 Qty2 are kg/sec;
        Dim MoistCont1 As Single, MoistCont2 As Single

        'Check arguments
        On Error GoTo Failed
        If DB1 < 0! Or WB1 < 0! Or DB2 < 0! Or WB2 < 0! Or WB0DB1kWr2 < 0 Or WB0DB1kWr2 > 2 Or BaroP < 80! Or BaroP > 120! Then
            MsgBox("Error: m3/s or kg/s must be greater than zero. BaroP must be between 80 and 120 kPa and WB0DB1kWr2 either 0 (for WB), 1 (for DB) or 2 (for refrig in kWr)")
            Return -1
        End If

        'Get specific volumes
        Dim Vol_specific1 As Single = fPsySpecificVol(WB1, DB1, BaroP)     'm^3/kg
        Dim Vol_specific2 As Single = fPsySpecificVol(WB2, DB2, BaroP)     'm^3/kg

        'Moisture content in kg water vapor//kg dry air
        MoistCont1 = fPsyMoistCont(WB1, DB1, BaroP)
        MoistCont2 = fPsyMoistCont(WB2, DB2, BaroP)
        Dim SH1 As Single = fPsySigmaHeat(WB1, DB1, BaroP)     'enthalpy (kJ / kg) of air stream 1, in eq A11
        Dim SH2 As Single = fPsySigmaHeat(WB2, DB2, BaroP)     'enthalpy (kJ / kg) of air stream 2, in eq A11
        Dim TotalDryAir1 As Single, TotalDryAir2 As Single, TotalDryAir As Single
        Dim CombinedMoistCont As Single, CombinedSH As Single, CombinedDB As Single, CombinedWB As Single
        'Get dry air per sec
        If kgs Then
            TotalDryAir1 = Qty1
        Else       '(m^3/s)
            ' Volumetric flow becomes dry-air mass flow through each stream's own specific volume,
            ' which is per kg of dry air.
            TotalDryAir1 = Qty1 / Vol_specific1   'kg/s
        End If
        If WB0DB1kWr2 = 2 Then  ' Do not solve for outlet, just get loss in kW
            ' Mode 2 uses only stream 1's flow, and Qty2 is not read. kg/s times kJ/kg gives kW: 2
            ' kg/s with sigma heats of 60 and 40 kJ/kg returns 40.
            CombinedSH = TotalDryAir1 * Abs(SH1 - SH2)  'Only supply argument 1; argument 2 has been supplied as outlet air wb
            Return CombinedSH
        End If

        If kgs Then
            TotalDryAir2 = Qty2
        Else
            TotalDryAir2 = Qty2 / Vol_specific2   'kg/s
        End If
        TotalDryAir = TotalDryAir1 + TotalDryAir2

        'Mixing of the two air streams
        CombinedMoistCont = (TotalDryAir1 * MoistCont1 + TotalDryAir2 * MoistCont2) / TotalDryAir      'A11 expressed in kg/s
        CombinedSH = (TotalDryAir1 * SH1 + TotalDryAir2 * SH2) / TotalDryAir                           'A11 expressed in kJ/s

        'Getting WB & DB from SH and total moist content
        CombinedWB = fPsyWBfromSH(CombinedSH, BaroP, 30.0!)             'Get WB for the combined air streams
        CombinedDB = DryBulbFromWetBulbAndMoisture(CombinedWB, CombinedMoistCont, BaroP, 30.0!)    'Get DB for the combined air streams
        If WB0DB1kWr2 = 0 Then
            Return CombinedWB
        ElseIf WB0DB1kWr2 = 1 Then
            Return CombinedDB
        Else
            MsgBox("ERROR: WB0DB1kWr2 must be 0 (for WB) or 1 (for DB)")
            Return -1
        End If
Failed:
    End Function

    ''' <summary>
    ''' Iterates a wick balance with convective coefficient 48·Vel^0.6 + 5, using a slope taken from
    ''' a 1 °C offset. It returns once |Delta| &lt; 0.1, or -1 after 100 steps without that.
    ''' </summary>
    Public Function fPsyNaturalWBold(ByVal AspiratedWB As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal Vel As Single) As Single
        Dim Deriv As Single 'this is the derivative varables for MC/DB
        Dim Delta As Single
        If Vel < 0.1 Then Vel = 0.1!
        Dim VP As Single = fPsyVapPress(AspiratedWB, DB, BaroP)
        'WB first guess
        Dim DBterm_RHS As Single = (48.0! * Vel ^ 0.6 + 5) * (DB - (AspiratedWB + 1.0!))
        Dim MCterm_RHS As Single = 82050.0! * Vel ^ 0.6 * (fPsyVapPress(AspiratedWB + 1.0!, AspiratedWB + 1.0!, BaroP) - VP) / BaroP
        Dim DBterm_LHS As Single = (48.0! * Vel ^ 0.6 + 5.0!) * (DB - AspiratedWB)
        Dim MCterm_LHS As Single = 82050.0! * Vel ^ 0.6 * (fPsyVapPress(AspiratedWB, AspiratedWB, BaroP) - VP) / BaroP
        Deriv = (DBterm_LHS - DBterm_RHS) / (MCterm_RHS - MCterm_LHS)

        Dim WBiterate As Single = AspiratedWB
        Dim DBterm As Single, MCterm As Single
        Dim Iterations As Integer
        Do
            DBterm = (48.0! * Vel ^ 0.6 + 5.0!) * (DB - WBiterate)
            MCterm = 82050.0! * Vel ^ 0.6 * (fPsyVapPress(WBiterate, WBiterate, BaroP) - VP) / BaroP
            Delta = DBterm - MCterm
            WBiterate = WBiterate + Delta * Deriv / (48.0! * Vel ^ 0.6 + 5.0!)
            Iterations = Iterations + 1
        Loop Until Abs(Delta) < 0.1 Or Iterations = 100
        If Abs(Delta) < 0.1 Then fPsyNaturalWBold = WBiterate Else fPsyNaturalWBold = -1
    End Function

    ''' <summary>
    ''' Irradiance is evaluated with SolarAngleToZenith = 0. With zero irradiance and wind at 1 m/s
    ''' the result is AspiratedWB + 1.51.
    ''' </summary>
    Public Function fPsyNaturalWBfromMET(ByVal AspiratedWB As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal WindSpeed As Single, ByVal GT As Single) As Single
        'Given basic parameters, return natural wet bulb
        'based on a (somewhat?) generalized version of A3.23 ASHRAE 0-2004
        'AspiratedWB: Dry netural bulb (C)
        'DB: dry bulb (C)
        'BaroP: Barometric pressure (kPa)
        'WindSpeed: Local Wind speed (m/s)
        'GT: Globe_T: Globe temperature (C)
        fPsyNaturalWBfromMET = AspiratedWB + 0.021 * fPsySolarIrradianceFromGT(AspiratedWB, DB, BaroP, WindSpeed, _
            GT, 0) - 0.42 * WindSpeed + 1.93
    End Function

    Public Function fPsySolarIrradianceFromGT(ByVal AspiratedWB As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal _
        WindSpeed As Single, ByVal GT As Single, ByVal SolarAngleToZenith As Single) As Single
        'Given basic parameters, return solar irradiance
        'based on table A2, A3 and eq A9 of ASHRAE 0-2004
        'AspiratedWB: Dry netural bulb (C)
        'DB: dry bulb (C)
        'BaroP: Barometric pressure (kPa)
        'WindSpeed: Local Wind speed (m/s)
        'GT: Globe_T: Globe temperature (C)
        'SolarAngleToZenith: The angle between the direct solar radiation and the zenith of the sphere in Rads (directly overhead = PiValue / 2)
        Dim view_factor_diff_solar1 As Object = 0.67
        Dim view_factor_diff_solar2 As Object = 0.33
        Dim StefanBoltzmann As Object = 0.0000000567   'stephan-boltzmann constant
        Dim reflectance_factor As Object = 0.2         'reflectance_factor
        Dim Aprojected_to_Asphere As Object = 0.05     'Aprojected_to_Asphere, for low wind speed
        Dim Emissivity As Object = 0.05                'this was called AlphaGlobe; for low wind speed
        Dim alpha_solar1 As Object = 0.95
        Dim ConvectionHeatTransfer As Object
        Dim RadiativeHeatTransfer As Object
        Dim EffectiveViewFactor As Object
        Dim SkyEmissivity As Object
        Dim ViewFactor As Object
        ' With SolarAngleToZenith = 0, as fPsyNaturalWBfromMET passes, ViewFactor is 0.25 and
        ' EffectiveViewFactor is 0.95 × (0.67 × 0.25 + 1.2 × 0.33) ≈ 0.535.
        ViewFactor = 1 / (4 * Cos(SolarAngleToZenith))
        SkyEmissivity = 0.575 * (fPsyVapPress(AspiratedWB, DB, BaroP) * 10) ^ (1 / 7)
        ConvectionHeatTransfer = alpha_solar1 * StefanBoltzmann * (GT + cAbsZero) ^ 4 + 0.115 * WindSpeed ^ 0.58 * (GT - DB)
        RadiativeHeatTransfer = SkyEmissivity * (1 - Aprojected_to_Asphere) * StefanBoltzmann * (DB + cAbsZero) ^ 4    ' vapor pressure is in hPa & may not describe total sink area
        EffectiveViewFactor = (1 - Emissivity) * (view_factor_diff_solar1 * ViewFactor + (1 + reflectance_factor) * view_factor_diff_solar2)
        fPsySolarIrradianceFromGT = (ConvectionHeatTransfer - RadiativeHeatTransfer) / EffectiveViewFactor

    End Function
    Public Function fPsyNaturalWB(ByVal AspiratedWB As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal WindSpeed As Single, ByVal MRT As Single) As Single
        'Erickson, CL, RR Fox, DA Etzel. 1985. User Modifications to the 1979 ASHRAE Thermal Comfort Standard. ASHRAE Trans. V 91 part 2B pp2036-2055
        'Given AspiratedWB (deg C), DBtemp (deg C),
        '   BaroP in kPa, WindSpeed (wind speed 1 m above ground in m/S),
        '   MRT (deg C)
        'return NWB (natural WB in deg C), or -1 if the inputs are invalid or the iteration does not converge
        'REF: ASHRAE Handbook- HVAC Applications (2011), Ch. 9, 'Natural WB from Unshaded Globe Temp and Wind Speed, p. 9.12
        Dim Iterations As Integer
        On Error GoTo Failed
        ' A zero MRT is taken as no radiant load, that is, MRT equal to DB.
        If MRT = 0 Then MRT = DB
        ' Limits are checked in kPa before the conversion below, so BaroP must arrive in kPa.
        If AspiratedWB > DB Or WindSpeed < 0 Or (BaroP < 70 Or BaroP > 140) Then GoTo Failed
        If WindSpeed < 0.1 Then WindSpeed = 0.1
        ' A saturated aspirated reading needs no iteration.
        If AspiratedWB = DB Then Return AspiratedWB
        ' fPsyVapPressLessAcc takes and returns Pa, so this conversion must come before every call
        ' to it.
        BaroP = BaroP * 1000 '(convert to Pa as required in the computations below)
        Dim VP As Single = fPsyVapPressLessAcc(AspiratedWB, DB, BaroP)

        Dim MC As Single = (0.622 * VP) / (BaroP - VP)
        ' Moist-air volume per kg of dry air, with the dry-air partial pressure back in kPa; rho
        ' below is moist-air density. At DB 30 and 99 kPa dry-air pressure: 0.287 × 303.15 / 99 ≈
        ' 0.879 m³/kg.
        Dim R As Single = 0.287 * (273.15! + DB) / ((BaroP - VP) / 1000)
        Dim rho As Single = (1 + MC) / R
        ' Starting at or below DB keeps DB - Tfilm non-negative for the cube root in h.
        Dim Tfilm As Single = Math.Min(AspiratedWB + 2, DB)

        ' Takes the larger of natural and forced convection. WindSpeed was raised to at least 0.1
        ' above, so the forced term never vanishes.
        Dim h As Single = Math.Max(cAdibaticCoeffDryAir * (DB - Tfilm) ^ (1 / 3), 0.2 * (67000 * WindSpeed * 0.004! * rho / 1.2) ^ 0.6 * 0.028! / 0.004!) 'Modified Hilpert correlation Eq 24
        Dim hr As Single = 1.7236799010333925E-07 * ((Tfilm + MRT) / 2 + 273.15!) ^ 3      'radiative coefficient
        Dim he As Single = 0.0007 * h * 2455000.0 / BaroP                                    'evaporative coefficient

        'Numerical derivative from the first guess
        Dim DerivNum As Single = h * (DB - AspiratedWB) - h * (DB - Tfilm) + (hr * (MRT - AspiratedWB) - hr * (MRT - Tfilm))
        Dim DerivDen As Single = he * (fPsyVapPressLessAcc(Tfilm, Tfilm, BaroP) - VP) - he * (fPsyVapPressLessAcc(AspiratedWB, AspiratedWB, BaroP) - VP)
        ' Secant slope between AspiratedWB and the starting Tfilm. It is computed once and reused
        ' for every step.
        Dim Deriv As Single = DerivNum / DerivDen
        Dim Delta As Single
        Do
            ' Residual of the wick balance: convective plus radiant gain minus evaporative loss.
            ' It is zero at the natural wet bulb.
            Delta = h * (DB - Tfilm) + hr * (MRT - Tfilm) - he * (fPsyVapPressLessAcc(Tfilm, Tfilm, BaroP) - VP)
            Tfilm = Tfilm + Delta * Deriv / (h + hr)
            Iterations = Iterations + 1
        Loop While Abs(Delta) > 0.02! And Iterations < 100
        ' Reaching 100 iterations falls through to Failed and returns -1.
        If Iterations < 100 Then Return Tfilm
Failed:
        fPsyNaturalWB = -1
    End Function

    Public Function fPsyNatWBMalchaireStillAir(ByVal DB As Single, ByVal WB As Single, ByVal GlobeT As Single) As Single
        'Given DB (deg C), WB (deg C) and GlobeT (deg C) estimate natural wet bulb temperature (deg C)
        'REF: Malchaire, J B, M Mehnert, V Gaggeiotti, A Piette, F Pieck and J Moren. 2001. Cooling Worker in Hot Conditions. Int Arch Occup Environ Health 2001, V 74 pp. 131-143
        '     A simple formula to compute the globe temperature when air velocity is less than 0.25 m/s is proposed in ISO 7243 standard
        'GlobeT is not compared to WB, if Globe> WB, this formula would be less accurate
        Dim rh As Single = 100! * RelativeHumidity(WB, DB, 101.0!)            'ASSUMES atm 'average BP
        ' Example: DB 30, RH 50 and GlobeT = DB give WB + 0.44.
        fPsyNatWBMalchaireStillAir = WB - 0.8 + (0.16 * (GlobeT - DB) + 0.8) * (560 - 2 * rh - 5 * DB) / 200 'Bristol IM, Niinimaa V. 1994. Simple Climate Heat Stress Index.
    End Function
    ''' <summary>
    ''' Psychrometer-equation vapor pressure with BaroP in Pa; the result is in Pa. With WB = DB it
    ''' is the saturation pressure, about 2337 Pa at 20 °C.
    ''' </summary>
    Private Function fPsyVapPressLessAcc(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single) As Single
        Dim PVsat As Single = 0.6105 * Exp((17.27 * WB) / (237.3 + WB))
        fPsyVapPressLessAcc = (PVsat - 0.000644! * (BaroP / 1000) * (DB - WB)) * 1000 'DEGREES C, RETURNS in Pa
    End Function

    Public Function fPsyDBwithRadLoad(ByVal DB As Single, ByVal MRT As Single, ByVal WindSpeed As Single) As Single
        ' G&P equation 5.6, Modified to have a minimum hc that can be used for test and comparison with chamber calculations
        Dim hc As Single
        ' Air density is fixed at 1.2 here, so the rho/1.2 factor used in fPsyNaturalWB equals 1.
        hc = Math.Max(cAdibaticCoeffDryAir * Abs(MRT - DB) ^ (1 / 3), 0.2 * (67000 * WindSpeed * 0.004! * 1.2! / 1.2) ^ 0.6 * 0.028! / 0.004!)
        Dim hr As Single = 1.7236799010333925E-07 * ((MRT + DB) / 2 + 273.15!) ^ 3
        ' The result lies between DB and MRT; the larger hc is, the closer it sits to DB.
        fPsyDBwithRadLoad = DB + 1 / (1 + hc / (0.76! * hr)) * (MRT - DB)
    End Function
    Private Function fRH(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal RH As Single) As Single
        fRH = RelativeHumidity(WB, DB, BaroP) - RH
    End Function
    ''' <summary>
    ''' RelHum is a fraction from 0 to 1, the scale RelativeHumidity returns. The start is 50
    ''' regardless of DB. The value returned is WBTempOld, the estimate before the final update, and
    ''' non-convergence is not signalled.
    ''' </summary>
    Public Function WetBulbFromDBAndRH(ByVal DB As Single, ByVal RelHum As Single, ByVal BaroP As Single) As Single
        'Given Dry bulb, Relative Humidity and Barometric Pressure, return the wet bulb temperature
        'REF: Erickson, C L. 1981. 'Thermal comfort, RH and AH for laymen). ASHRAE Journal 23(2): 71-73; p. 72
        'We can solve for the wet bulb temperature using Newton-Raphson iteration with an offset used for the initial estimate of the derivative
        Dim DeltaTemp As Single
        Dim Fest As Single
        Dim M As Single
        Dim FirstDeriv As Single
        Dim WBTemp As Single
        Dim WBTempOld As Single

        Dim cTolerance As Single = 0.000001!        'User Must optimize for speed, accuracy and convergence failure
        Dim cMinDelta As Single = 0.01!
        Const cMaxIterations As Integer = 1000              'Allowed number of itterations

        'Make initial guess
        WBTemp = 50.0!
        'Make the derivative of WB (DeltaTemp) non-zero
        If WBTemp = 0.0! Then
            DeltaTemp = 0.0001
        Else
            DeltaTemp = 0.0001 * WBTemp
        End If
        M = 1.0!     'number of iterations

        'Numerically solve for the first derivative
        WBTempOld = WBTemp            'you need the old value to begin the numerical derivative
        ' The first slope comes from a forward step of 0.0001 times the guess. Later slopes use
        ' the last step as the offset, which makes this a secant iteration.
        FirstDeriv = (fRH(WBTempOld + DeltaTemp, DB, BaroP, RelHum) - fRH(WBTempOld, DB, BaroP, RelHum)) / DeltaTemp

        Do
            Fest = fRH(WBTemp, DB, BaroP, RelHum)            ' Starting Function Value     (this iterate variable will solve for the root)
            WBTempOld = WBTemp                  'set the old T value to the current value
            WBTemp = WBTempOld - Fest / FirstDeriv     'Calculate a new T value
            DeltaTemp = WBTempOld - WBTemp
            ' A zero step would make the next slope divide by zero, so the loop ends here.
            If DeltaTemp = 0 Then Exit Do
            FirstDeriv = (fRH(WBTemp + DeltaTemp, DB, BaroP, RelHum) - fRH(WBTemp, DB, BaroP, RelHum)) / DeltaTemp   'Calculate the first derivative
            M = M + 1.0!            'Increment the iteration counter and repeat until a solution is found or the maximum iterations executed
        Loop Until M = cMaxIterations Or Abs((WBTemp - WBTempOld) / WBTempOld) < cTolerance Or (Abs(WBTemp - WBTempOld) = 0 And Abs(WBTempOld) <> 0 And Abs(DeltaTemp) < cMinDelta)

        'Set the iterations exhaust function calculated T value
        WetBulbFromDBAndRH = WBTempOld

    End Function
    Private Function fMoist(ByVal WB As Single, ByVal DB As Single, ByVal BaroP As Single, ByVal Moist As Single) As Single
        ' Residual in g/kg; the scale does not move the root.
        fMoist = (fPsyMoistCont(WB, DB, BaroP) - Moist) * 1000          'returns kgVapor/kgDryAirx1000
    End Function

    ''' <summary>
    ''' Starts at 0.75 × DB. At DB = 0 the first offset becomes the fixed 0.0001.
    ''' </summary>
    Public Function WetBulbFromDBAndMoisture(ByVal DB As Single, ByVal Moist As Single, ByVal BaroP As Single) As Single
        'Given Dry bulb, Moisture content and Barometric Pressure, return the wet bulb temperature
        'We can solve for the wet bulb temperature using Newton-Raphson iteration with an offset used for the initial estimate of the derivative
        Dim DeltaTemp As Single
        Dim Fest As Single
        Dim M As Single
        Dim FirstDeriv As Single
        Dim WBTemp As Single
        Dim WBTempOld As Single

        Dim cTolerance As Single = 0.000001!        'User Must optimize for speed, accuracy and convergence failure
        Dim cMinDelta As Single = 0.01!
        Const cMaxIterations As Integer = 1000          'Allowed number of itterations

        'Make initial guess
        WBTemp = DB * 0.75
        'Make the derivative of WB (DeltaTemp) non-zero
        If WBTemp = 0.0# Then
            DeltaTemp = 0.0001!
        Else
            DeltaTemp = 0.0001 * WBTemp
        End If
        M = 1.0!     'number of iterations

        'Numerically solve for the first derivative
        WBTempOld = WBTemp            'you need the old value to begin the numerical derivative
        FirstDeriv = (fMoist(WBTempOld + DeltaTemp, DB, BaroP, Moist) - fMoist(WBTempOld, DB, BaroP, Moist)) / DeltaTemp

        'Iterate over the first derivative until a solution to F(t) convergence is found
        Do
            Fest = fMoist(WBTemp, DB, BaroP, Moist)            ' Starting Function Value     (this iterate variable will solve for the root)
            'Set the old T value to the current value
            WBTempOld = WBTemp
            'Calculate a new T value
            WBTemp = WBTempOld - Fest / FirstDeriv
            DeltaTemp = WBTempOld - WBTemp
            If DeltaTemp = 0.0! Then
                Exit Do
            End If
            'Calculate the first derivative
            FirstDeriv = (fMoist(WBTemp + DeltaTemp, DB, BaroP, Moist) - fMoist(WBTemp, DB, BaroP, Moist)) / DeltaTemp
            'Increment the iteration counter and repeat until a solution is found or the maximum iterations executed
            M = M + 1.0!
        Loop Until M = cMaxIterations Or
            Abs((WBTemp - WBTempOld) / WBTempOld) < cTolerance Or
            (Abs(WBTemp - WBTempOld) = 0 And Abs(WBTempOld) <> 0 And Abs(DeltaTemp) < cMinDelta)

        'Set the iterations exhaust function calculated T value
        WetBulbFromDBAndMoisture = WBTempOld

    End Function

    ''' <summary>
    ''' Same secant scheme as WetBulbFromDBAndRH, applied to the sigma-heat residual in J/kg and
    ''' starting at 20 °C. Returns the estimate before the final update and never signals
    ''' non-convergence.
    ''' </summary>
    Public Function fPsyWBfromSHnew(ByVal SH As Single, ByVal BaroP As Single) As Single
        'Given SH, Baro_P, Return WB
        Dim DeltaTemp As Single
        Dim Fest As Single
        Dim M As Single
        Dim FirstDeriv As Single
        Dim WBTemp As Single
        Dim WBTempOld As Single

        Dim cTolerance As Single = 0.000001!        'User Must optimize for speed, accuracy and convergence failure
        Dim cMinDelta As Single = 0.01!
        Const cMaxIterations As Integer = 1000           'Allowed number of iterations

        'Make initial guess
        WBTemp = 20.0!

        'Make the derivative of WB (DeltaTemp) non-zero
        If WBTemp = 0.0# Then
            DeltaTemp = 0.0001!
        Else
            DeltaTemp = 0.0001 * WBTemp
        End If

        M = 1.0!     'number of iterations

        'Numerically solve for the first derivative
        WBTempOld = WBTemp            'you need the old value to begin the numerical derivative
        FirstDeriv = (fSHerror(WBTempOld + DeltaTemp, BaroP, SH) - fSHerror(WBTempOld, BaroP, SH)) / DeltaTemp

        'Iterate over the first derivative until a solution to F(t) convergence is found
        Do
            Fest = fSHerror(WBTemp, BaroP, SH)
            'Set the old T value to the current value
            WBTempOld = WBTemp
            'Calculate a new T value
            WBTemp = WBTempOld - Fest / FirstDeriv
            DeltaTemp = WBTempOld - WBTemp
            If DeltaTemp = 0.0! Then
                Exit Do
            End If
            'Calculate the first derivative
            FirstDeriv = (fSHerror(WBTemp + DeltaTemp, BaroP, SH) - fSHerror(WBTemp, BaroP, SH)) / DeltaTemp
            'Increment the iteration counter and repeat until a solution is found or the max th iterations is executed
            M = M + 1
        Loop Until M = cMaxIterations Or
            Abs((WBTemp - WBTempOld) / WBTempOld) < cTolerance Or
            (Abs(WBTemp - WBTempOld) = 0 And Abs(WBTempOld) <> 0 And Abs(DeltaTemp) < cMinDelta)           'Set the iterations exhaust function calculated T value
        fPsyWBfromSHnew = WBTempOld
    End Function
    Private Function fSHerror(ByVal WB As Single, ByVal BaroP As Single, ByVal SH As Single) As Single
        ' Sigma heat depends only on WB, so WB is passed as both temperatures.
        fSHerror = (fPsySigmaHeat(WB, WB, BaroP) - SH) * 1000        'convert from kJ to J
    End Function

    ''' <summary>
    ''' The start is 5 above WB because the dry bulb is never below the wet bulb.
    ''' </summary>
    Public Function DryBulbFromWetBulbAndMoistureNew(ByVal WB As Single, ByVal MC As Single, ByVal BaroP As Single) As Single
        'Given WB, MC & BaroP, Return DB
        Dim DeltaTemp As Single
        Dim Fest As Single
        Dim M As Single
        Dim FirstDeriv As Single
        Dim DBTemp As Single
        Dim DBTempOld As Single

        Dim cTolerance As Single = 0.000001!        'User Must optimize for speed, accuracy and convergence failure
        Dim cMinDelta As Single = 0.01!
        Const cMaxIterations As Integer = 1000           'Allowed number of iterations
        DBTemp = WB + 5           'Make initial guess
        'Make the derivative of DB (DeltaTemp) non-zero
        If DBTemp = 0.0# Then
            DeltaTemp = 0.0001!
        Else
            DeltaTemp = 0.0001 * DBTemp
        End If
        M = 1.0!     'number of iterations
        'Numerically solve for the first derivative
        DBTempOld = DBTemp            'you need the old value to begin the numerical derivative
        FirstDeriv = (fMCerror(DBTempOld + DeltaTemp, WB, MC, BaroP) - fMCerror(DBTempOld, WB, MC, BaroP)) / DeltaTemp
        Do
            Fest = fMCerror(DBTemp, WB, MC, BaroP)                     'Calculate the new  status of the test function
            'Set the old T value to the current value
            DBTempOld = DBTemp
            DBTemp = DBTempOld - Fest / FirstDeriv         'Calculate a new T value
            DeltaTemp = DBTempOld - DBTemp
            If DeltaTemp = 0.0# Then
                Exit Do
            End If
            FirstDeriv = (fMCerror(DBTemp + DeltaTemp, WB, MC, BaroP) - fMCerror(DBTemp, WB, MC, BaroP)) / DeltaTemp    'Calculate the first derivative
            M = M + 1
        Loop Until M = cMaxIterations Or
            Abs((DBTemp - DBTempOld) / DBTempOld) < cTolerance Or
            (Abs(DBTemp - DBTempOld) = 0 And Abs(DBTempOld) <> 0 And Abs(DeltaTemp) < cMinDelta)      'Increment the iteration counter and repeat until a solution is found or the max th iterations are executed
        DryBulbFromWetBulbAndMoistureNew = DBTempOld
    End Function

    ''' <summary>
    ''' The first argument is the dry bulb, which is the reverse of fPsyMoistCont(WB, DB, ...). The
    ''' result is in g/kg.
    ''' </summary>
    Private Function fMCerror(ByVal DB As Single, ByVal WB As Single, ByVal MC As Single, ByVal BaroP As Single) As Single
        fMCerror = (fPsyMoistCont(WB, DB, BaroP) - MC) * 1000           'returns kgVapor/kgDryAirx1000
    End Function

#End Region

#Region "Rad-Conv"
    ''' <summary>
    ''' Temperatures go to kelvin for the fourth power and come back to Celsius. With GlobeT = DB
    ''' the convective term vanishes and MRT equals GlobeT. GlobeDiaInm must be positive.
    ''' </summary>
    Public Function fPsyMRTfromGlobe(ByVal GlobeT As Single, ByVal WindSpeed As Single, ByVal GlobeDiaInm As Single, ByVal DB As Single, Optional ByVal Emissivity As Single = 0.95!) As Single
        'Given basic parameters, return MRT
        'based on eq 2 of data of EN 27243?
        'temperature difference    Difference between globe and air temperature, in  K
        fPsyMRTfromGlobe = (((GlobeT + cAbsZero) ^ 4.0# + 110000000.0# * WindSpeed ^ 0.6 * (GlobeT - DB) / (Emissivity * GlobeDiaInm ^ 0.4)) ^ 0.25 - cAbsZero)
    End Function

    Public Function fPsyOperativeTemp(ByVal DB As Single, ByVal MRT As Single, ByVal hr As Single, ByVal hc As Single) As Single
        ' Weighted mean of MRT and DB; equal coefficients give the plain average. hr + hc = 0
        ' gives NaN.
        fPsyOperativeTemp = (hr * MRT + hc * DB) / (hr + hc)
    End Function
#End Region

#Region "Transport"
    ''' <summary>
    ''' By operator precedence, only the moisture term is divided by (1 + 0.8536·MoistCont). Dry air
    ''' at 20 °C gives 0.0256 W/mK.
    ''' </summary>
    Public Function fPsyThermalCondAir(ByVal DB As Single, ByVal MoistCont As Single) As Single
        'Tested 0809  W / mK
        fPsyThermalCondAir = 0.024 +
            (DB / 12500.0!) +
            (MoistCont * (0.0152 +
            (DB / 18300.0!))) / (1.0# + (0.8536 * MoistCont))
        'W/mK
    End Function

    ''' <summary>
    ''' By operator precedence, the 0.000001 factor and the divisor apply only to the moisture term.
    ''' Dry air at 20 °C gives 18.1 µPa·s.
    ''' </summary>
    Public Function fPsyViscosityAir(ByVal DB As Single, ByVal MoistCont As Single) As Single
        'Tested 0809   MUs
        'Micropascal seconds (MUs)
        fPsyViscosityAir = 17.1 +
            (DB / 20.0!) +
            (MoistCont * (6.94 +
            (DB / 39.62))) * 0.000001 / (1.0# + (0.7887 * MoistCont))
    End Function

    ''' <summary>
    ''' At 20 °C this gives about 0.00100 Pa·s. t = -31.766 divides by zero.
    ''' </summary>
    Public Function fPsyViscosityWater(ByVal t As Single) As Single
        'valid between 0 and 100 degrees C
        'http://www.wolfram.com/infocenter/Articles/5144/
        fPsyViscosityWater = ((64.72 / (t + 31.766) - 0.2455) * 0.001)     'Pa*s
    End Function
#End Region

#Region "Biometrics"
    ''' <summary>
    ''' Bounded by tanh: the range is -0.02 to 0.86, with 0.42 at tSigma = 37.4.
    ''' </summary>
    Public Function fPhySweatRateCurve(ByVal tSigma As Double) As Double
        'Given tSigma, return ws
        'reference:  Absorption and evaporation of
        'water by the clothing microenviroment from the Analytic Method
        'Institute for Occupational Physiology of the University of Dortmund / Germany (2003)
        'Guidelines for using Perspiration rate curve
        'Condition           Evaporation    Sweat Rate, 24 hour
        'Light Activity      100  W / m2  to    1.5 L / m2 - hr  2.5 L / (m2 - hr)
        'Moderate Work       300  W / m2        4 L / m2 - hr  3.5 L / (m2 - hr)
        'Hard Work           450  W / m2        8 L / m2 - hr  6.0 L / (m2 - hr)
        fPhySweatRateCurve = 0.42 + 0.44 * Math.Tanh(1.16 * (tSigma - 37.4))
    End Function

    Public Function fPhyConductanceCurve(ByVal tSigma As Double) As Double
        ' The range is 12 to 156, with 84 at tSigma = 37.9.
        fPhyConductanceCurve = 84 + 72 * Math.Tanh(1.3 * (tSigma - 37.9))
    End Function

    Public Function fPhyConductanceCurve1(ByVal tSigma As Double) As Double
        ' The range is 6 to 134, with 70 at tSigma = 37.9.
        fPhyConductanceCurve1 = 70 + 64 * Math.Tanh(1.1 * (tSigma - 37.9))
    End Function

    Public Function fPhySweatRateCurve1(ByVal tSigma As Double) As Double
        ' The range is 0 to 1.48, with 0.74 at tSigma = 37.5.
        fPhySweatRateCurve1 = 0.74 + 0.74 * Math.Tanh(1.19 * (tSigma - 37.5))
    End Function

    ''' <summary>
    ''' Units must agree: W/mK, kg/m³ and J/kgK give m²/s. A specific heat in kJ would make the
    ''' result 1000 times too large.
    ''' </summary>
    Public Function fPsyThermalDiffusivityAir(ByVal ThermalCond As Single, ByVal Density As Single, ByVal SpecificHeat As Single) As Single
        'Tested 0809 formerly called, fDiffusivity
        'Define m^2 / unit time
        fPsyThermalDiffusivityAir = ThermalCond / (Density * SpecificHeat)
    End Function

    'Physiology

    Public Function fPsyTempGradG(ByVal Fourier As Single, ByVal Biot As Single) As Single
        'Tested 0809
        'Solves 1-D Unsteady Heat Conduction Equation for Rectangular,
        '         Cylindrical, or Spherical Coordinate Systems
        'Inputs: Fourier, Biot
        '     Biot = hr / k for a cylinder [see "Biot Number"]
        '     Fourier = (thermal diffusivity * time) / (s ^ 2) for a cylinder
        Dim Z As Single
        Dim D As Single
        Dim Y As Single
        Dim X As Single
        'Calulate 3 coefficents
        Y = CSng(Log(Fourier) / Log(10.0#))       'Y = log10(Fourier)
        X = CSng(Log(Biot) / Log(10.0#))          'X = log10(Biot)
        Z = CSng(Y * (0.104E-3 * Y + 0.997E-3) - 1.419E-3)
        Z = CSng(-(Y * (Y * (Y * Z - 46.223E-3) + 315.553E-3) + 6.003E-3))
        D = X - (((4.0! * Y - 34.0!) * Y - 5.0!) / 120.0!)
        D = CSng(0.949 + (0.1 * Exp(-2.69035 * (D ^ 2.0#))))        'D = 0.949 + 0.1*(Exp(-2.69035*D^2))
        Dim fTheta2 As Single = CSng(((X - Z) ^ 2.0# + (216.0! + 5.0! * Y) / 70.0! * (72.5E-3 + (10.0E-3 * Atan(Y / 0.7048)))) ^ 0.5)
        Dim Zeta As Single = (X + Z - fTheta2) / 2.0!           'Zeta = (X + Z - fTheta2) / 2
        Dim fThetaOne As Single = CSng(10.0# ^ Zeta / D)      'fThetaOne = 10.0 ^ Zeta / D
        Return fThetaOne
    End Function

    ''' <summary>
    ''' Arguments are late-bound: ThisRowValue must expose Row, and RowList, Qty, WB, DB and BaroP
    ''' are read at indexes 1 to NumRows. Qty is always volumetric here. WB0DB1BP2 selects 0 for WB,
    ''' 1 for DB, 2 for mixed pressure; other values return 99, and a runtime error or a mix with no
    ''' dry air returns -1.
    ''' </summary>
    Public Function fPsyCombineManyAir(ByVal NumRows As Object, ByVal ThisRowValue As Object, ByVal RowList As Object, ByVal Qty As Object, ByVal WB As Object, ByVal DB As Object, ByVal BaroP As Object, ByVal WB0DB1BP2 As Object) As Single
        Dim MoistCont As Single
        Dim TotalDryAir As Single
        Dim DryAirCurrent As Single
        Dim MoistContTotal As Single
        Dim SHtotal As Single
        Dim WBcalc As Single
        Dim DBcalc As Single

        Dim Vol_specific As Single
        Dim SH As Single
        Dim BaroPtotal As Single
        Dim RowIndex As Integer
        Dim MixedAir As Boolean
        Dim Qtytotal As Single
        Dim RowOffset As Single
        Dim WBCurrentTemp As Single
        Dim BaroPCurrent As Single
        Dim QtyCurrent As Single
        Dim DryBulbTempCurrentRow As Single

        On Error GoTo Failed
        RowOffset = ThisRowValue.Row - 2 'This row is the last row alphabetically so let it skip to the top so it calculates consistently (otherwise it's massflow is calculated as zero)
        MixedAir = False
        TotalDryAir = 0.0!
        SHtotal = 0.0!
        MoistContTotal = 0.0!
        Qtytotal = 0.0!
        BaroPtotal = 0

        'Pass the number of rows in the mix and the desired mixed output and the objects (rows)
        For RowIndex = 1 To NumRows
            If RowOffset = RowIndex Then
                If MixedAir Then Continue For
                MixedAir = True
            End If

            'Only rows that belong to this mix are summed
            If ThisRowValue <> RowList(RowIndex) Then Continue For

            WBCurrentTemp = WB(RowIndex)
            DryBulbTempCurrentRow = DB(RowIndex)
            BaroPCurrent = BaroP(RowIndex)
            QtyCurrent = Qty(RowIndex)
            ' Zero-flow rows, and rows failing the next checks, are skipped without a message. The
            ' pressure window here is 75 to 125 kPa, wider than the 80 to 120 kPa in
            ' fPsyCombineAir.
            If QtyCurrent = 0 Then Continue For
            If QtyCurrent < 0 Or WBCurrentTemp < 0 Or WBCurrentTemp > DryBulbTempCurrentRow Or BaroPCurrent < 75! Or BaroPCurrent > 125! Then Continue For

            'Get specific volumes
            Vol_specific = fPsySpecificVol(WBCurrentTemp, DryBulbTempCurrentRow, BaroPCurrent)     'm^3/kg

            'Moisture content in kg water vapor//kg dry air
            MoistCont = fPsyMoistCont(WBCurrentTemp, DryBulbTempCurrentRow, BaroPCurrent)
            DryAirCurrent = QtyCurrent / Vol_specific
            TotalDryAir = TotalDryAir + DryAirCurrent
            SH = CSng(fPsySigmaHeat(WBCurrentTemp, DryBulbTempCurrentRow, BaroPCurrent))     'enthalpy (kJ / kg) of this air stream, in eq A11

            'Sum All to get an average
            SHtotal = SHtotal + (SH * DryAirCurrent)
            MoistContTotal = MoistContTotal + (MoistCont * DryAirCurrent)
            Qtytotal = Qtytotal + QtyCurrent
            ' Pressure is also weighted by dry-air mass, so mode 2 returns the
            ' dry-air-mass-weighted mean pressure.
            BaroPtotal = BaroPtotal + (BaroPCurrent * DryAirCurrent)

        Next


        'Getting WB And DB from sh And total moist content
        If TotalDryAir = 0 Then GoTo Failed
        WBcalc = fPsyWBfromSH(SHtotal / TotalDryAir, BaroPtotal / TotalDryAir, 30.0!)     'Get WB for the combined air streams
        DBcalc = DryBulbFromWetBulbAndMoisture(WBcalc, MoistContTotal / TotalDryAir, BaroPtotal / TotalDryAir, 30.0!)    'Get DB for the combined air streams

        BaroPtotal = BaroPtotal / TotalDryAir

        Select Case WB0DB1BP2
            Case 0
                Return WBcalc
            Case 1
                Return DBcalc
            Case 2
                Return BaroPtotal
            Case Else
                Return 99
        End Select
Failed:
        fPsyCombineManyAir = -1
    End Function

#End Region

End Module
