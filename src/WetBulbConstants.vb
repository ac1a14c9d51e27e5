Friend NotInheritable Class WetBulbConstants
    ' Constants for saturation pressure
    Public Const VaporPressureBase As Double = 0.61121
    Public Const VaporPressureCoefficientB As Double = 17.502
    Public Const VaporPressureCoefficientC As Double = 240.97
    ' Constants for WBT calculation
    Public Const KELVIN As Double = 273.15
    Public Const COEF_F As Double = 0.0006355
    Public Const COEF1_WBT As Double = 0.009137902
    Public Const COEF2_WBT As Double = 6106.396

    ''' <summary>
    ''' WBTCalcu works in hPa, so its unit is hPa per kelvin.
    ''' </summary>
    Public Const PsychrometricConstant As Double = 0.6439204
End Class
