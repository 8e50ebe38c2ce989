' Describes one Bing map mode, keyed by the mode's name, and creates a caching Bing provider for
' that mode when asked.
Imports Telerik.Windows.Controls.Map
Imports Telerik.Windows.Controls

Friend NotInheritable Class ProviderManagerBing
  Inherits Map.ProviderManager

  Public ReadOnly Property Labels As Boolean

  Public ReadOnly Property Mode As MapMode

  Const csBingKey = "YOUR_BING_MAPS_KEY"

  Public Sub New(aiMode As MapMode, asName As String, abLabels As Boolean)
    MyBase.New
    Me.Key = aiMode.ToString
    Me.Name = asName
    Me._Labels = abLabels
    Me._Mode = aiMode
  End Sub

  Public Overrides Function CreateProvider() As MapProviderBase
    Dim loProvider As New BingRestMapProvider2(Me.Mode, Me.Labels, csBingKey, True)

    ' If this changes the property's value, BingRestMapProvider2's override runs and sets up the
    ' local cache folder.
    loProvider.IsTileCachingEnabled = True

    Return loProvider
  End Function

End Class
