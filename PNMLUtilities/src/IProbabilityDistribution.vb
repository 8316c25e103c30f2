''' <summary>
''' Describes a distribution by a settable mean and deviation.
''' </summary>
Public Interface IProbabilityDistribution
    Property Mean As Double
    Property Deviation As Double
End Interface
