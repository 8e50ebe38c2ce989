' Stores an eReportType in an integer-backed property and maps Excel, PDF and Text to localized
' report labels, returning an empty string for any other value.
Imports LORDATIX.Properties

Public NotInheritable Class ReportType
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As eReportType
        Return CType(MyBase.InternalValue, eReportType)
    End Function

    ''' <summary>
    ''' Declared Overloads, not Overrides, so a base or Object reference calls the inherited
    ''' ToString instead.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As eReportType) As String
        Select Case Value
            Case eReportType.Excel
                Return Languages.Strings.ReportExcel
            Case eReportType.PDF
                Return Languages.Strings.ReportPDF
            Case eReportType.Text
                Return Languages.Strings.ReportText
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
