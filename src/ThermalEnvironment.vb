''' <summary>
''' Estimates a thermal work limit, sweat rate, sweat efficiency, and core and skin temperatures
''' from wet bulb, dry bulb, globe temperature, wind speed, pressure and clothing inputs. Callers
''' set the properties (DryBulb before a zero GlobeTemperature), call Calculate, and then read the
''' read-only results. fHstTWLorig iterates a metabolic rate until it matches the heat the body can
''' shed by convection, radiation and sweat evaporation, and it solves an inner loop for core
''' temperature at each step. It leaves clothing factors, core temperature and ambient vapour
''' pressure in fields that fQbalError and fFindTsforQbal read, so those need a prior Calculate.
''' </summary>
Public Class ThermalEnvironment
    Private DewPt As Double
    Private MetRate As Double
    Private B As Double
    Private LSREmax As Double
    Private Emax As Double
    Private tSigma As Double
    ''' <summary>
    ''' Clothing area factor, clothing resistance and ambient vapour pressure. fHstTWLorig sets them
    ''' and fQbalError reads them, so they stay zero until a calculation has run.
    ''' </summary>
    Private fcl, Rcl, pAir As Double
    Private MRok As Double
    ''' <summary>
    ''' Working values that fQbalError and the outer loop of fHstTWLorig both overwrite. In
    ''' fHstTWLorig, Eskin holds the saturation vapour pressure at the skin and Psatskin the ambient
    ''' vapour pressure. In fQbalError, Eskin is evaporative heat loss and Psatskin the skin vapour
    ''' pressure.
    ''' </summary>
    Private SweatRate, Qcoretoskin, Psatskin, hr, hc, h, tOper, Fcle, CplusR, he, Recl, Fpcl, Eskin, Qskintoenv As Double

    Private m_WB As Single
    Private m_DB As Single
    Private m_GT As Single
    Private m_WS As Single
    ''' <summary>
    ''' Pressure in kPa, matching the vapour pressures in fHstTWLorig, which are computed in Pa and
    ''' divided by 1000.
    ''' </summary>
    Private m_Baro As Single = 101.0F
    Private m_iclo As Single = 0.35F
    Private m_vap As Single = 0.6F
    Private m_MaxSweatRate As Single = 1.2F
    Private m_MRT As Single
    Private m_Posture As Single = 0.73F
    ''' <summary>
    ''' Thermal work limit in the same heat units as MetRate, or -1 when the wet bulb exceeds the
    ''' dry bulb.
    ''' </summary>
    Private m_PRIVINEX As Single
    Private m_SRkghr As Single
    Private m_SweatEfficiency As Single
    Private m_Tc As Single
    Private m_Ts As Single

    Public Property WetBulb() As Single
        Get
            WetBulb = m_WB
        End Get
        Set(ByVal value As Single)
            m_WB = value
        End Set
    End Property
    Public Property DryBulb() As Single
        Get
            DryBulb = m_DB
        End Get
        Set(ByVal value As Single)
            m_DB = value
        End Set
    End Property
    Public Property GlobeTemperature() As Single
        Get
            GlobeTemperature = m_GT
        End Get
        Set(ByVal value As Single)
            ' Zero means use the current dry bulb, so DryBulb must be set first. A later DryBulb
            ' change does not update it.
            If (value = 0.0F) Then
                m_GT = m_DB
            Else
                m_GT = value
            End If
        End Set
    End Property
    Public Property Baro() As Single
        Get
            Baro = m_Baro
        End Get
        Set(ByVal value As Single)
            ' Non-positive values are ignored and the previous value kept. MaxSweatRate,
            ' ClothingInsulation and ClothingVaporPermeability follow the same rule.
            If value > 0.0F Then
                m_Baro = value
            End If
        End Set
    End Property
    Public Property WindSpeed() As Single
        Get
            WindSpeed = m_WS
        End Get
        Set(ByVal value As Single)
            m_WS = value
            ' Any speed below 0.2, including zero and negatives, is raised to 0.2.
            If m_WS < 0.2F Then : m_WS = 0.2F : End If
        End Set
    End Property
    Public Property MaxSweatRate() As Single
        Get
            MaxSweatRate = m_MaxSweatRate
        End Get
        Set(ByVal value As Single)
            If value > 0.0F Then
                m_MaxSweatRate = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so it is Object. A value is converted to Single when stored, and
    ''' values not above zero are ignored.
    ''' </summary>
    Public Property Posture()
        Get
            Posture = m_Posture
        End Get
        Set(ByVal value)
            If value > 0 Then
                m_Posture = value
            End If
        End Set
    End Property
    Public Property ClothingInsulation() As Single
        Get
            ClothingInsulation = m_iclo
        End Get
        Set(ByVal value As Single)
            If value > 0.0F Then
                m_iclo = value
            End If
        End Set
    End Property
    Public Property ClothingVaporPermeability() As Single
        Get
            ClothingVaporPermeability = m_vap
        End Get
        Set(ByVal value As Single)
            If value > 0.0F Then
                m_vap = value
            End If
        End Set
    End Property
    Public Property MRT() As Single
        Get
            ' With neither globe nor radiant temperature given, both take the dry bulb, so this
            ' getter also changes m_GT.
            If (m_GT = 0.0F And m_MRT = 0.0F) Then
                m_MRT = m_DB
                m_GT = m_DB
            ElseIf (m_MRT = 0.0F) Then
                ' Works in absolute temperature to the fourth power, corrected for wind and the
                ' globe-air difference. When globe equals dry bulb, the result is the globe
                ' temperature. The value is cached, so later globe or wind changes are ignored
                ' until MRT is set to 0 again.
                m_MRT = CSng((((m_GT + PsychrometricCalc.cAbsZero) ^ 4 + (1.1E+8 * m_WS ^ 0.6 * (m_GT - m_DB)) / (0.95 * 0.15 ^ 0.4)) ^ 0.25) - PsychrometricCalc.cAbsZero)
            End If
            MRT = m_MRT
        End Get
        Set(ByVal value As Single)
            m_MRT = value
        End Set
    End Property
    Public ReadOnly Property ThermalWorkLimit() As Single
        Get
            ' CInt rounds to the nearest whole number with halves to even, so 140.5 reads as 140.
            ThermalWorkLimit = CInt(m_PRIVINEX)
        End Get
    End Property
    Public ReadOnly Property SweatRateKgPerHour() As Single
        Get
            ' Rounded to two decimals: 0.876 gives CInt(87.6) = 88, then 0.88.
            SweatRateKgPerHour = CInt(m_SRkghr * 100.0F) / 100.0
        End Get
    End Property
    Public ReadOnly Property SweatEfficiency() As Single
        Get
            SweatEfficiency = m_SweatEfficiency
        End Get
    End Property
    Public ReadOnly Property CoreTemperature() As Single
        Get
            CoreTemperature = m_Tc
        End Get
    End Property
    Public ReadOnly Property SkinTemperature() As Single
        Get
            SkinTemperature = m_Ts
        End Get
    End Property

    ''' <summary>
    ''' Weights core 90% and skin 10%, so core 37 and skin 35 give 36.8. A core below the skin
    ''' returns -1 instead.
    ''' </summary>
    Public Function fTsigma(ByVal aTc, ByVal aTs) As Double
        If aTc < aTs Then : fTsigma = -1.0
        Else : fTsigma = 0.1 * aTs + 0.9 * aTc
        End If
    End Function
    ''' <summary>
    ''' Secant-style Newton search from 35 for the skin temperature where fQbalError is zero.
    ''' Returns -1 at 1000 iterations, or otherwise the previous estimate once the relative step
    ''' falls below 5e-5.
    ''' </summary>
    Public Function fFindTsforQbal() As Double
        Dim tol As Double = 0.00005
        Dim IterCount As Double
        Dim Tsprev, Tsnext, Deriv, FTs, deltaTs As Double
        Dim errorFunc, FTsTolerance As Double

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Find Ts where Qcoretoskin = Qskintoenv, that is, Qbal = Qcoretoskin - Qskintoenv = 0
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        FTsTolerance = 0.001
        'convergence parameter (watts)

        Tsprev = 35.0
        'starting guess for quasi-Newton solution

        deltaTs = 1.0E-05 * Tsprev
        'differential for computing the derivative

        IterCount = 1
        'counts Newton iterations

        FTs = fQbalError(CSng(Tsprev + deltaTs))
        ' Evaluated after the offset point, so the first derivative is a forward difference with a
        ' step of 1e-5 times Ts, which is 0.00035 at the start.
        errorFunc = fQbalError(CSng(Tsprev))
        Deriv = (FTs - errorFunc) / deltaTs
        'initial estimate of the derivative, Qbal, at Tsprev

        '''''''''''''''''''''''''''''
        StartFTSLoop:
        '''''''''''''''''''''''''''''
        Tsnext = Tsprev - errorFunc / Deriv
        'new (current) estimate of where fQbalError is zero

        deltaTs = Tsprev - Tsnext
        'step size as before

        FTs = fQbalError(CSng(Tsnext + deltaTs))
        errorFunc = fQbalError(CSng(Tsnext))
        ' Since Tsnext + deltaTs equals Tsprev, this is the secant slope through the two latest
        ' estimates.
        Deriv = (FTs - errorFunc) / deltaTs
        'current estimate of the derivative, Qbal, at Tsnext

        IterCount = IterCount + 1
        'increment counter of iterations

        If IterCount = 1000 Or Math.Abs((Tsnext - Tsprev) / Tsprev) < tol Or Math.Abs(Tsnext - Tsprev) = 0.0 And Math.Abs(Tsprev) <> 0.0 And fQbalError(CSng(Tsprev)) < FTsTolerance Then
            If IterCount = 1000 Then : fFindTsforQbal = -1.0
            Else : fFindTsforQbal = Tsprev
            End If

            '''''''''''''''''''''''''''
            FindTsforQbal_Exit:
            '''''''''''''''''''''''''''
            Exit Function
        End If

        '''''''''''''''''''''''''''''''''''''''''  
        'do another iteration of the Newton method
        ''''''''''''''''''''''''''''''''''''''''' 

        Tsprev = Tsnext
        GoTo StartFTSLoop

    End Function
    ''' <summary>
    ''' Heat-balance residual at skin temperature aTs: heat leaving the skin by dry exchange and
    ''' evaporation minus heat conducted from the core. Reads m_Tc, fcl, Rcl and pAir from the last
    ''' fHstTWLorig and goes through the property getters, so MRT may be computed here.
    ''' </summary>
    Private Function fQbalError(ByVal aTs) As Double
        Dim meanBodyTemp As Double
        meanBodyTemp = fTsigma(m_Tc, aTs)

        Qcoretoskin = PsychrometricCalc.fPhyConductanceCurve(meanBodyTemp) * (m_Tc - aTs)
        Psatskin = PsychrometricCalc.fPsyVapPress(aTs, aTs, Baro)

        hr = (4.61 * Posture * (1.0 + ((MRT + aTs) / 546.3)) ^ 3)
        hc = 0.608 * Baro ^ 0.6 * WindSpeed ^ 0.6
        h = hc + hr
        tOper = PsychrometricCalc.fPsyOperativeTemp(DryBulb, MRT, CSng(hr), CSng(hc))

        ' With zero clothing resistance, Fcle equals fcl. Resistance lowers it as h grows.
        Fcle = fcl / (fcl * h * Rcl + 1.0)

        CplusR = Fcle * h * (aTs - tOper)
        he = 1587 * hc * Baro / ((Baro - pAir) ^ 2)
        Recl = Rcl / (16.5 * ClothingVaporPermeability)

        Fpcl = 1.0 / (fcl * he * Recl + 1.0)
        Eskin = Fpcl * fcl * he * (Psatskin - pAir)

        Qskintoenv = CplusR + Eskin
        fQbalError = Qskintoenv - Qcoretoskin

    End Function
    ''' <summary>
    ''' Outer fixed-point loop on MetRate with an inner false-position loop on core temperature.
    ''' Results go to the m_ output fields and pAir.
    ''' </summary>
    Public Sub fHstTWLorig()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Calculates PRIVINEX vis a vis thermal balance between the body core
        ' and the environment.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Check to see if WB sensible, if not set output PRIVINEX and SR to -1

        Dim err1, Tcore, Emaxnew As Double
        ' PRIVINEX and sweat rate become -1, and the other outputs keep their earlier values.
        If WetBulb > DryBulb Then
            m_PRIVINEX = -1.0 : m_SRkghr = -1.0
        Else
            ' Same globe-to-radiant conversion as the MRT getter, but here m_GT stays 0 in the
            ' first case.
            If (m_GT = 0.0F And m_MRT = 0.0F) Then
                m_MRT = m_DB
            ElseIf (m_MRT = 0.0F) Then
                m_MRT = CSng((((m_GT + PsychrometricCalc.cAbsZero) ^ 4 + (1.1E+8 * m_WS ^ 0.6 * (m_GT - m_DB)) / (0.95 * 0.15 ^ 0.4)) ^ 0.25) - PsychrometricCalc.cAbsZero)
            End If
            ' metabolic rate
            MetRate = 25 * (36 - m_WB)

            fcl = 1 + 0.3 * m_iclo
            Rcl = 0.155 * m_iclo
            ' The setter floors at 0.2, so this only catches the initial 0 when WindSpeed was
            ' never set. The change persists in m_WS.
            If m_WS < 0.1 Then : m_WS = 0.1 : End If
            ' MetRate starts at 25*(36 - WB), so a wet bulb of 28 gives 200. Each pass moves it
            ' halfway toward the computed PRIVINEX, and the loop ends only once they differ by less
            ' than 0.1.
            Do
                ' Skin temperature falls with workload: MetRate 200 gives 36.45 - 0.8 - 0.8 =
                ' 34.85.
                m_Ts = CSng(36.45 - 0.004 * MetRate - 0.00002 * MetRate ^ 2)
                Eskin = 610.162 * Math.Exp(17.27 * m_Ts / (237.481 + m_Ts)) / 1000.0
                ' Ambient vapour pressure from wet and dry bulb. It is later copied into pAir.
                Psatskin = 610.162 * Math.Exp(17.27 * m_WB / (237.481 + m_WB)) / 1000.0 - 6.44E-04 * m_Baro * (m_DB - m_WB)
                hr = 4.61 * Posture * (1.0 + (m_MRT + m_Ts) / 546.3) ^ 3.0
                hc = 0.608 * m_Baro ^ 0.6 * m_WS ^ 0.6
                h = hc + hr
                tOper = (hr * m_MRT + hc * m_DB) / (hr + hc)
                CplusR = (m_Ts - tOper) / (Rcl + 1.0 / (fcl * h))
                he = 1587 * hc * m_Baro / (m_Baro - Psatskin) ^ 2
                Recl = Rcl / (16.5 * m_vap)
                Fpcl = 1.0 / (1.0 + fcl * he * Recl)
                ' Largest evaporative loss the air allows through the clothing, driven by the
                ' skin-to-air vapour pressure difference.
                Emax = Fpcl * fcl * he * (Eskin - Psatskin)

                Dim QcoreLo, QcoreHi, TsigmaLo, TsigmaHi, TsigmaEst, Qcore, MetSweat As Double
                ' TsigmaHi is the mean body temperature at a core of 39 (0.1*Ts + 0.9*39), with
                ' QcoreHi the flow there. TsigmaLo starts at Ts, where core equals skin and the
                ' flow is 0.
                TsigmaHi = 0.1 * m_Ts + 35.1 : QcoreHi = PsychrometricCalc.fPhyConductanceCurve1(TsigmaHi) * (39 - m_Ts)
                QcoreLo = 0.0
                TsigmaLo = m_Ts
                Do
                    ' False position: interpolates the mean body temperature at which core-to-skin
                    ' flow equals MetRate, then replaces whichever bracket the new flow falls on.
                    TsigmaEst = (((MetRate - QcoreLo) / (QcoreHi - QcoreLo)) * (TsigmaHi - TsigmaLo)) + TsigmaLo
                    ' Inverts fTsigma's 0.1/0.9 weighting to get core temperature from the mean
                    ' body temperature.
                    Tcore = ((TsigmaEst - (0.1 * m_Ts)) / 0.9)
                    Qcore = PsychrometricCalc.fPhyConductanceCurve1(TsigmaEst) * (Tcore - m_Ts)

                    If Qcore < MetRate Then
                        TsigmaLo = TsigmaEst
                        QcoreLo = Qcore
                    Else
                        TsigmaHi = TsigmaEst
                        QcoreHi = Qcore
                    End If
                Loop Until (Math.Abs(Qcore - MetRate) < 0.1)

                SweatRate = PsychrometricCalc.fPhySweatRateCurve1(TsigmaEst)

                'prevent zero sweat rate
                If SweatRate < 0.6 Then : SweatRate = 0.6 : End If

                ' maximum sweat rate
                If SweatRate > MaxSweatRate Then : SweatRate = MaxSweatRate : End If
                ' Dividing 2430 * SweatRate by 3.6 turns kg per hour into watts at 2430 kJ per kg,
                ' the same figure as 2.43E+6 J/kg below. The result is then divided by surface
                ' area.
                MetSweat = 2430 * SweatRate / 3.6 / PsychrometricCalc.cStdSurfArea

                'Boomerang-shaped relationship between sweating rate and evaporative heat loss
                'See Kenney and Munce, 2003

                'This will prevent negative evaporative heat transfer (systole cooling)
                'Which results in physically unrealistic fall and then rise in PRIVINEX
                'As sweat rate drops to 0.6

                ' evaporative heat loss
                Dim Epratio As Double
                ' Ratio of sweat heat to the evaporative maximum selects the branch. Below 0.46,
                ' all sweat evaporates.
                Epratio = MetSweat / Emax
                If Epratio < 0.46 Then
                    Emaxnew = MetSweat
                ElseIf Epratio >= 0.46 And Epratio <= 1.7 Then
                    ' Evaporation falls off with surplus sweat. At a ratio of 1.0 it is about 0.82
                    ' of MetSweat. At 1.7 it is about 0.59 of MetSweat, roughly Emax, so it meets
                    ' the top branch.
                    Emaxnew = MetSweat * Math.Exp(-0.4127 * ((Epratio - 0.46) ^ 1.168))
                ElseIf Epratio > 1.7 Then
                    Emaxnew = Emax
                End If

                m_PRIVINEX = CSng(CplusR + Emaxnew)    ' thermal work limit
                err1 = Math.Abs((MetRate - m_PRIVINEX))
                If (err1 >= 0.1) Then : MetRate = MetRate + (m_PRIVINEX - MetRate) / 2.0 : End If
            Loop Until (err1 < 0.1)

            m_SRkghr = CSng(SweatRate)     ' sweat rate
            m_Tc = CSng(Tcore)     ' core temperature
            pAir = Psatskin     ' ambient vapour pressure, read by fQbalError

            ' Fraction of sweat heat that evaporates. It is exactly 1 when the ratio was below
            ' 0.46, since Emaxnew then equals MetSweat.
            m_SweatEfficiency = CSng(Emaxnew * PsychrometricCalc.cStdSurfArea / (2.43E+6 * (SweatRate / 3600.0)))
        End If
        Return
    End Sub
    ''' <summary>
    ''' Runs the thermal work limit solve. Results are then read from the read-only properties.
    ''' </summary>
    Public Sub Calculate(ByVal method As Byte)
        fHstTWLorig()
    End Sub
End Class
