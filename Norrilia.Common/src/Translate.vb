Imports System.Globalization
Imports System.Windows.Markup

''' <summary>
''' XAML markup extension giving the localized text of a resource key (Header); the key itself
''' when no text is found.
''' </summary>
Public Class Translate
  Inherits MarkupExtension

  Public Sub New()
  End Sub

  Public Sub New(asKey As String)
    Header = asKey
  End Sub

  Public Property Header As String

  Public Overrides Function ProvideValue(aoServiceProvider As IServiceProvider) As Object
    If String.IsNullOrEmpty(Header) Then Return String.Empty
    Dim lsText = Languages.Strings.ResourceManager.GetString(Header, CultureInfo.CurrentUICulture)
    Return If(String.IsNullOrEmpty(lsText), Header, lsText)
  End Function
End Class
