''' <summary>
''' List of report types.
''' </summary>
Public Enum eReportType
  ''' <summary>
  ''' Undefined is 0, the default, and names no report format.
  ''' </summary>
  Undefined
  PDF
  Excel
  Text
End Enum
