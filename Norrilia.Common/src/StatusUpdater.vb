Imports Norrilia.Languages

''' <summary>
''' Holds four text parts that Update joins into one status message, so set them before calling
''' Update.
''' </summary>
Class StatusUpdater

#Region " Properties "
  Friend Property MachineType() As String = String.Empty

  Friend Property FilterGroup() As String = String.Empty

  ''' <summary>
  ''' Shown before Measurement on the third line, separated by ": ".
  ''' </summary>
  Friend Property Analysis() As String = String.Empty

  Friend Property Measurement() As String = String.Empty

#End Region
#Region " Methods "

  ''' <summary>
  ''' Formats with the current culture and passes the text to Utils.UpdateStatus. An unset property
  ''' adds an empty string, so the first line can be just "Analyzing: ".
  ''' </summary>
  Friend Sub Update()
    ' Produces three lines: "Analyzing: <machine type>", then the filter group, then "<analysis>:
    ' <measurement>".
    Utils.UpdateStatus(String.Format(Globalization.CultureInfo.CurrentCulture,
                                     "{0}: {1}{2}{3}{4}{5}: {6}",
                                      Strings.Analyzing,
                                      MachineType,
                                      vbNewLine,
                                      FilterGroup,
                                      vbNewLine,
                                      Analysis,
                                      Measurement))


  End Sub

#End Region
End Class
