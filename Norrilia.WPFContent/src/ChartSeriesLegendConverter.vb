' Converts a bound value into Telerik legend settings whose title is the value when it is a
' string; converting back throws NotImplementedException.
Option Strict On
Option Explicit On
Option Infer Off

Imports LORDATIX.UI.Win
Imports System.Windows.Controls
Imports Telerik.Charting
Imports System.Globalization
Imports System.Windows.Data
Imports Telerik.Windows.Controls.ChartView


Public NotInheritable Class ChartSeriesLegendConverter
    Inherits BaseConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim symbol As New SeriesLegendSettings
        ' Nothing and non-string values give an empty title rather than their ToString text.
        If TypeOf (value) Is String Then symbol.Title = CStr(value) Else symbol.Title = ""
        Return symbol
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
