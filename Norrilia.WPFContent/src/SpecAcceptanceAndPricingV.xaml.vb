''' <summary>
''' Declares a view class that adds no members or behavior.
''' </summary>
Public Class SpecAcceptanceAndPricingV
 End Class
