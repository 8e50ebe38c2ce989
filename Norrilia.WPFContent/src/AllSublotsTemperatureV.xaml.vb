''' <summary>
''' Code-behind for the control used to view the summary statistics for a set of analysis results. 
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class AllSublotsTemperatureV

End Class
