Imports System.ComponentModel
''' <summary>
''' Makes Visual Studio open this file in the code editor, not a designer view.
''' </summary>
<DesignerCategory("Code")>
Public Class MeasurementPoint
    Public Property Phi As Double
    Public Property Theta As Double
    Public Property Value As Double
    ''' <summary>
    ''' Nothing means the point has no co-polar value, which is distinct from a measured 0.
    ''' </summary>
    Public Property MetricValueCo As Double?
    ''' <summary>
    ''' Same rule for cross-polar; it is set or left Nothing independently of the co-polar value.
    ''' </summary>
    Public Property MetricValueCr As Double?
End Class
''' <summary>
''' Each metric is optional. Nothing marks a figure not computed for this sector, so test HasValue
''' rather than reading it as zero.
''' </summary>
<DesignerCategory("Code")>
Public Class AngularRegionMetrics
    ''' <summary>
    '''     Sector Efficiency metric (γ) is a gain value corresponding to the average power density over all
    '''     [θ, φ] points in the sector divided by the peak gain of the antenna.
    ''' </summary>
    Public Property SectorEfficiency As Double?
    ''' <summary>
    '''     Spatial Efficiency metric (δ) is a normalized gain value corresponding to the
    '''     average power density over all [θ, φ] points in the sector to an isotropic sector.
    ''' </summary>
    Public Property SpatialEfficiency As Double?
    ''' <summary>
    '''     Upper Ratio metric (ρ) is that portion in the sector above 45 degrees elevation angle for
    '''     which the co-polar power density is a maximum for all (θ, φ ) points in the sphere, divided
    '''     by the total average co-polar gain in the sector region.
    ''' </summary>
    Public Property UpperRatio As Double?
    ''' <summary>
    '''     Interference Ratio metric (ζ) is the average cross-polar power density over all (θ, φ ) points in
    '''     the sector region divided by the average co-polar power density over the same sector region.
    ''' </summary>
    Public Property InterferenceRatio As Double?
    ''' <summary>
    '''     Lower Ratio metric (λ) is the portion in the sector below 45 degrees elevation angle for
    '''     which the co-polar power density is a maximum for all (θ, φ ) points in the sphere, divided
    '''     by the total average co-polar gain in the sector region.
    ''' </summary>
    Public Property LowerRatio As Double?
End Class
