' Turns per-sublot analysis results into DataTables for reports and draws C1 charts from them. The
' table builders either create a new table or build the schema on a caller's table when it lacks
' columns. They then append one row per sublot, and the overloads that take filter strings label
' only the rows they appended, found from the row count taken beforehand. The chart methods take
' their data from a builder, or compute midpoints themselves, and rebuild a ChartEx between
' SuspendPainting and ResumePainting. Columns are found by name, by eAcceptanceTableColumn
' position or by the ColumnMeasurement extended property, so the order and keys set at creation
' must match what the fillers read.
Imports Norrilia.Common
Imports Norrilia.Readers
Imports LORDATIX.Common
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports LORDATIX.Reports
Imports Norrilia.Languages
Imports System.Globalization
Imports C1.Win.C1Chart

''' <summary>
''' Holds only Shared members and keeps no state of its own; calls share nothing but the DataTable
''' or chart passed in.
''' </summary>
Public NotInheritable Class SublotReports

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so every member is reached
    ''' through the type.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Keys of the extended properties of the tables built here: a measurement column carries its
    ''' eDataSource under eDataSource, the same Integer key as ExtendedPropertyName.ColumnMeasurement
    ''' (kept an Integer, not an Enum, so that both names find the same Hashtable entry).
    ''' </summary>
    Public NotInheritable Class eKey
        Public Const eDataSource As Integer = ExtendedPropertyName.ColumnMeasurement
    End Class

    ''' <summary>
    ''' Builds a new three-column table of location, length and acceptance percentage, with one row
    ''' per sublot that has results, in the order of aoSublots. Location is not the sublot start but
    ''' its index times the settings' sublot length, plus half a length when abForChart is set. With
    ''' a length of 50, the third sublot gets 125 for a chart and 100 otherwise. The caller owns the
    ''' returned table; on failure it is disposed here, and the exception is logged and rethrown.
    ''' </summary>
    Public Shared Function AcceptanceToTable(ByVal aoAnalysis As MachineAnalysisSettings,
                                             ByVal aoSublots As IReadOnlyCollection(Of Sublot),
                                             ByVal aoResults As AnalysisResultsCollection,
                                             ByVal abForChart As Boolean) As DataTable
        Dim loTable As DataTable = Nothing
        Dim lfStartLocationFactor As Single
        Dim lfSublotMidpoint As Single
        Dim lfSublotLength As Single
        Dim loSubLots As Sublot
        Dim loRow As DataRow

        Try
            loTable = New DataTable
            loTable.Locale = CultureInfo.CurrentCulture

            ' Columns are added in eAcceptanceTableColumn order, because the caption lines below
            ' and DrawAcceptance index them by that position.
            loTable.Columns.Add("Location", GetType(System.Single))
            loTable.Columns.Add("Length", GetType(System.Single))
            loTable.Columns.Add("AcceptancePercentage", GetType(System.Single))
            loTable.Columns(eAcceptanceTableColumn.Location).Caption = Strings.Location & aoAnalysis.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
            loTable.Columns(eAcceptanceTableColumn.Length).Caption = Strings.Length & aoAnalysis.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
            loTable.Columns(eAcceptanceTableColumn.AcceptancePercentage).Caption = Strings.AcceptancePercentage
            ' The percentage column stores a one-decimal NumberFormatInfo under the NumberFormat
            ' extended property key.
            loTable.Columns(eAcceptanceTableColumn.AcceptancePercentage).ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, ReportUtils.CreateNumberFormatInfo(1))
            ' MinimumCapacity only presizes storage for the expected number of rows; it adds no
            ' rows.
            loTable.MinimumCapacity = aoSublots.Count

            ' The factor starts at 0 unless charting, where 0.5 puts each value at the centre of
            ' its bar instead of its leading edge.
            If abForChart Then
                lfStartLocationFactor = 0.5
            End If
            lfSublotLength = aoAnalysis.SublotLength.GetValue

            ' The factor grows for every sublot, including those skipped for lacking results, so
            ' each row keeps its sublot's index position and a gap stays where results are
            ' missing.
            For Each loSubLots In aoSublots
                If aoResults.ContainsTag(loSubLots.Key.GetValue) Then
                    loRow = loTable.Rows.Add()

                    ' Uses the uniform length from the settings, not the sublot's own Length, so
                    ' positions assume equal-length sublots even though the Length column shows
                    ' each actual length.
                    lfSublotMidpoint = lfSublotLength * lfStartLocationFactor

                    loRow(eAcceptanceTableColumn.Location) = lfSublotMidpoint
                    loRow(eAcceptanceTableColumn.Length) = loSubLots.Length.GetValue

                    ' GetItem uses the same key that ContainsTag has just confirmed, so an item is
                    ' expected here.
                    loRow(eAcceptanceTableColumn.AcceptancePercentage) = aoResults.GetItem(loSubLots.Key.GetValue).Statistics.AcceptancePercentage.GetValue()
                End If

                lfStartLocationFactor += 1.0
            Next loSubLots

        Catch e As Exception
            ' Disposes the partly built table before rethrowing, since the caller never receives
            ' it.
            If loTable IsNot Nothing Then loTable.Dispose()

            Instrumentation.AddException(Of SublotReports)(e)
            Throw
        End Try

        Return loTable
    End Function

    ''' <summary>
    ''' Adds the filter-group and operation-filter columns if they are absent, calls the plain
    ''' overload, then writes both labels onto only the rows that call appended. Those rows start at
    ''' the count recorded before the call. On an empty table the two added columns leave the count
    ''' at 2, below the threshold of 3, so the plain overload still builds its schema after them. A
    ''' null results collection returns before any column is added.
    ''' </summary>
    Public Shared Sub SummaryToTable(ByVal asFilterGroup As String,
                                     ByVal asOperationFilter As String,
                                     ByVal aoAnalysisSettings As MachineAnalysisSettings,
                                     ByVal abIncludeAcceptance As Boolean,
                                     ByVal aoSublots As IReadOnlyCollection(Of Sublot),
                                     ByVal aoSublotResults As AnalysisResultsCollection,
                                     ByVal aoTable As DataTable,
                                     ByVal abSingleLineCaption As Boolean)
        If aoSublotResults Is Nothing Then Exit Sub
        If aoTable.Columns("FilterGroup") Is Nothing Then aoTable.Columns.Add("FilterGroup", GetType(String)).Caption = "Filter group"
        If aoTable.Columns("OperationFilter") Is Nothing Then aoTable.Columns.Add("OperationFilter", GetType(String)).Caption = Strings.OperationFilter

        Dim lnBefore As Integer = aoTable.Rows.Count

        ' Rows are labelled only when the overload reports success; an empty results collection
        ' returns False and appends nothing.
        If SummaryToTable(aoAnalysisSettings,
                          abIncludeAcceptance,
                          aoSublots,
                          aoSublotResults,
                          aoTable,
                          abSingleLineCaption) Then
            For lnIndex As Integer = lnBefore To aoTable.Rows.Count - 1
                aoTable.Rows(lnIndex)("FilterGroup") = asFilterGroup
                aoTable.Rows(lnIndex)("OperationFilter") = asOperationFilter
            Next lnIndex
        End If
    End Sub

    ''' <summary>
    ''' Appends one statistics row per sublot that has a result, first creating the schema when the
    ''' table has fewer than three columns. Display formats and units come from the first result's
    ''' statistics, so later batches appended to the same table reuse the formats of the batch that
    ''' created it. Rows written with abIncludeAcceptance need the two acceptance columns, which
    ''' exist only if the schema was created with that flag. Null or empty results return False
    ''' without touching the table; exceptions are logged and rethrown.
    ''' </summary>
    Public Shared Function SummaryToTable(ByVal aoAnalysisSettings As MachineAnalysisSettings,
                                          ByVal abIncludeAcceptance As Boolean,
                                          ByVal aoSublots As IReadOnlyCollection(Of Sublot),
                                          ByVal aoSublotResults As AnalysisResultsCollection,
                                          ByVal aoTable As DataTable,
                                          ByVal abSingleLineCaption As Boolean) As Boolean
        If (aoSublotResults Is Nothing) OrElse
           aoSublotResults.Count = 0 Then
            Return False
        End If

        Dim lsCaptionSeparator As String

        ' A single-line caption joins label and unit with a space; otherwise CR LF splits them
        ' across two lines.
        If abSingleLineCaption Then
            lsCaptionSeparator = " "
        Else
            lsCaptionSeparator = vbCrLf
        End If

        Dim loRow As DataRow
        Dim loColumn As DataColumn
        Dim loStats As Statistics
        Dim lnRow As Integer

        Try
            If aoTable.Columns.Count < 3 Then ' MinMinMean needs a column for the tag, location, and length.
                aoTable.Locale = CultureInfo.CurrentCulture
                ' The first result's statistics supply number formats and units for every value
                ' column; the Count check above ensures First has an element.
                loStats = aoSublotResults.First.Statistics
                ' No caption is set, so this column's caption stays its column name.
                loColumn = aoTable.Columns.Add("SublotKey", GetType(String))

                loColumn = aoTable.Columns.Add("Location", GetType(System.Single))
                loColumn.Caption = Strings.Location & lsCaptionSeparator & aoAnalysisSettings.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoAnalysisSettings.SublotLength.NumericInfo.DisplayFormat)

                loColumn = aoTable.Columns.Add("Length", GetType(System.Single))
                loColumn.Caption = Strings.Length & lsCaptionSeparator & aoAnalysisSettings.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoAnalysisSettings.SublotLength.NumericInfo.DisplayFormat)

                If abIncludeAcceptance Then
                    loColumn = aoTable.Columns.Add("AcceptanceStatus", GetType(String))
                    loColumn.Caption = Strings.AcceptanceStatus

                    loColumn = aoTable.Columns.Add("AcceptancePercentage", GetType(System.Single))
                    loColumn.Caption = Strings.AcceptancePercentage
                    loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, ReportUtils.CreateNumberFormatInfo(1))
                End If

                ' Min, Mean and Max get a caption only when they have units; without units the
                ' DataColumn caption defaults to the column name, such as "Mean".
                loColumn = aoTable.Columns.Add("Min", GetType(System.Single))
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loStats.Min.NumericInfo.DisplayFormat)
                If loStats.Min.NumericInfo.HasUnits Then
                    loColumn.Caption = String.Format(CultureInfo.CurrentCulture, "{0}{1}({2})", Strings.Min, lsCaptionSeparator, loStats.Min.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

                loColumn = aoTable.Columns.Add("Mean", GetType(System.Single))
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loStats.Mean.NumericInfo.DisplayFormat)
                If loStats.Mean.NumericInfo.HasUnits Then
                    loColumn.Caption = String.Format(CultureInfo.CurrentCulture, "{0}{1}({2})", Strings.Mean, lsCaptionSeparator, loStats.Mean.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

                loColumn = aoTable.Columns.Add("Max", GetType(System.Single))
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loStats.Max.NumericInfo.DisplayFormat)
                If loStats.Max.NumericInfo.HasUnits Then
                    loColumn.Caption = String.Format(CultureInfo.CurrentCulture, "{0}{1}({2})", Strings.Max, lsCaptionSeparator, loStats.Max.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

                ' Standard deviation uses the full unit name, unlike the abbreviated units on Min,
                ' Mean and Max, and falls back to the plain label when it has no unit.
                loColumn = aoTable.Columns.Add("Deviation", GetType(System.Single))
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loStats.StandardDeviation.NumericInfo.DisplayFormat)
                If loStats.StandardDeviation.NumericInfo.HasUnits Then
                    loColumn.Caption = Strings.StandardDeviation & lsCaptionSeparator & loStats.StandardDeviation.NumericInfo.Unit.ToString(UnitFormat.Full)
                Else
                    loColumn.Caption = Strings.StandardDeviation
                End If

                ' Variance gets only a number format, so its caption stays the column name
                ' "Variance".
                loColumn = aoTable.Columns.Add("Variance", GetType(System.Single))
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loStats.Variance.NumericInfo.DisplayFormat)

                loColumn = aoTable.Columns.Add("Variation", GetType(System.Single))
                loColumn.Caption = Strings.CoefficientOfVariation
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loStats.CoefficientOfVariation.NumericInfo.DisplayFormat)

                loColumn = aoTable.Columns.Add("SampleSize", GetType(Integer))
                loColumn.Caption = Strings.SampleSize
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, ReportUtils.CreateNumberFormatInfo(0))
            End If

            ' Rows follow aoSublots order; a sublot with no entry in the results is skipped, so
            ' there can be fewer rows than sublots.
            For Each loSublot In aoSublots
                Dim loAnalysis As AnalysisResults = aoSublotResults.GetItem(loSublot.Key.GetValue)

                If loAnalysis IsNot Nothing Then
                    loRow = aoTable.Rows.Add()
                    ' Location here is the sublot's start distance, not the midpoint used by the
                    ' chart tables.
                    loRow("Location") = loSublot.StartDistance.GetValue
                    loRow("Length") = loSublot.Length.GetValue
                    loRow("SublotKey") = loSublot.Key.GetValue

                    If abIncludeAcceptance Then
                        ' Passed or Failed is taken from the stored AcceptancePassed flag, and the
                        ' percentage is written next to it.
                        If loAnalysis.Statistics.AcceptancePassed.GetValue Then
                            loRow("AcceptanceStatus") = Strings.Passed
                        Else
                            loRow("AcceptanceStatus") = Strings.Failed
                        End If

                        loRow("AcceptancePercentage") = loAnalysis.Statistics.AcceptancePercentage.GetValue
                    End If

                    loRow("Min") = loAnalysis.Statistics.Min.GetValue
                    loRow("Mean") = loAnalysis.Statistics.Mean.GetValue
                    loRow("Max") = loAnalysis.Statistics.Max.GetValue
                    loRow("Deviation") = loAnalysis.Statistics.StandardDeviation.GetValue
                    loRow("Variance") = loAnalysis.Statistics.Variance.GetValue
                    loRow("Variation") = loAnalysis.Statistics.CoefficientOfVariation.GetValue
                    loRow("SampleSize") = loAnalysis.Statistics.SampleSize.GetValue
                End If

                lnRow += 1
            Next loSublot

            Return True

        Catch e As Exception
            Instrumentation.AddException(Of SublotReports)(e)
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the filtered SummaryToTable: it ensures the two filter columns,
    ''' calls the plain DetailsToTable, then writes both labels onto the rows appended from the row
    ''' count taken before the call. The plain overload either returns True or throws, so the labels
    ''' are written whenever it completes.
    ''' </summary>
    Public Shared Sub DetailsToTable(ByVal asFilterGroup As String,
                                     ByVal asOperationFilter As String,
                                     ByVal aoMachine As MachineProject,
                                     ByVal aoSublots As Sublots,
                                     ByVal aoTable As DataTable,
                                     ByVal abSingleLineCaption As Boolean)
        If aoTable.Columns("FilterGroup") Is Nothing Then aoTable.Columns.Add("FilterGroup", GetType(String)).Caption = "Filter group"
        If aoTable.Columns("OperationFilter") Is Nothing Then aoTable.Columns.Add("OperationFilter", GetType(String)).Caption = Strings.OperationFilter

        Dim lnBefore As Integer = aoTable.Rows.Count

        If DetailsToTable(aoMachine,
                          aoSublots,
                          aoTable,
                          abSingleLineCaption) Then
            For lnIndex As Integer = lnBefore To aoTable.Rows.Count - 1
                aoTable.Rows(lnIndex)("FilterGroup") = asFilterGroup
                aoTable.Rows(lnIndex)("OperationFilter") = asOperationFilter
            Next lnIndex
        End If
    End Sub

    ''' <summary>
    ''' Adds one row per sublot definition with key, location and length. For each measurement that
    ''' has an analysis, it adds a value column, holding Passed/Failed text when the specification
    ''' is active and the mean otherwise, and a coverage column in percent or area. Measurement
    ''' columns are created only while the table has fewer than three columns. Later calls fill
    ''' whatever measurement columns already exist, found by their ColumnMeasurement extended
    ''' property and told apart by name suffix.
    ''' </summary>
    Public Shared Function DetailsToTable(ByVal aoMachine As MachineProject,
                                          ByVal aoSublots As Sublots,
                                          ByVal aoTable As DataTable,
                                          ByVal abSingleLineCaption As Boolean) As Boolean
        Dim loSpec As DataSpec = Nothing
        Dim loResult As AnalysisResultsCollection = Nothing
        Dim lsStatText As String
        Dim loFormat As NumberFormatInfo
        Dim leMeasurement As eDataSource
        Dim loAnalysis As AnalysisResults = Nothing
        Dim lsColumn As String
        Dim lsCaptionSeparator As String

        If abSingleLineCaption Then
            lsCaptionSeparator = " "
        Else
            lsCaptionSeparator = vbCrLf
        End If

        Try
            ' Because the schema is built only on a table with fewer than three columns, appended
            ' batches reuse the measurement columns chosen by the first call. A measurement that
            ' appears only in a later batch gets no column.
            If aoTable.Columns.Count < 3 Then
                ' MinMinMean needs a column for the tag, location, and length.
                Dim loColumn As DataColumn

                aoTable.Locale = CultureInfo.CurrentCulture

                aoTable.Columns.Add("SublotKey", GetType(String))

                loColumn = aoTable.Columns.Add("Location", GetType(System.Single))
                loColumn.Caption = Strings.Location & lsCaptionSeparator & aoMachine.AnalysisSettings.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoMachine.AnalysisSettings.SublotLength.NumericInfo.DisplayFormat)

                loColumn = aoTable.Columns.Add("Length", GetType(System.Single))
                loColumn.Caption = Strings.Length & lsCaptionSeparator & aoMachine.AnalysisSettings.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoMachine.AnalysisSettings.SublotLength.NumericInfo.DisplayFormat)

                ' Distinct drops the repeats that Enum.GetValues returns when several enum names
                ' share one value; a repeat would add a duplicate column name and throw.
                For Each leMeasurement In [Enum].GetValues(GetType(eDataSource)).Cast(Of eDataSource)().Distinct()
                    ' A normal coverage analysis is preferred, and spot coverage is tried only
                    ' when none exists for the measurement. loResult receives whichever collection
                    ' was found.
                    If aoSublots.TryGetAnalysis(eCoverageType.Normal, leMeasurement, loResult) OrElse
                       aoSublots.TryGetAnalysis(eCoverageType.SpotCoverage, leMeasurement, loResult) Then
                        ' An active overall specification makes the value column a Passed/Failed
                        ' text column; otherwise it holds the mean as a Single.
                        If aoMachine.AnalysisSettings.Specification.TryGetValue(leMeasurement, loSpec) AndAlso loSpec.Overall.IsActive Then
                            ' Take the first successful acceptance test result and use the current state. This is
                            ' arbitrary. The most likely reason for a sublot to run multiple tests is to see the
                            ' effect of filtering, but in this aspect of the report, we always use the final
                            ' results.
                            lsColumn = leMeasurement.ToString & "-acceptance"
                            loColumn = aoTable.Columns.Add(lsColumn, GetType(String))
                            loColumn.Caption = MachineProject.MeasurementToString(leMeasurement)
                        Else
                            ' Units and number format come from the first result of the
                            ' collection. When the collection is empty, the caption is just the
                            ' measurement name and no format is stored.
                            loAnalysis = loResult.FirstOrDefault
                            lsColumn = leMeasurement.ToString & "-average"
                            loColumn = aoTable.Columns.Add(lsColumn, GetType(System.Single))

                            lsStatText = MachineProject.MeasurementToString(leMeasurement)

                            If loAnalysis IsNot Nothing Then
                                If loAnalysis.Statistics.Mean.NumericInfo.HasUnits Then
                                    lsStatText += lsCaptionSeparator & loAnalysis.Statistics.Mean.NumericInfo.Unit.ToString(UnitFormat.Full)
                                End If

                                loFormat = loAnalysis.Statistics.Mean.NumericInfo.DisplayFormat
                                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
                            End If

                            loColumn.Caption = lsStatText
                        End If

                        ' This tag is what lets the filling loop below find the column and repeat
                        ' the analysis lookup; a column without it is never filled.
                        loColumn.ExtendedProperties.Add(ExtendedPropertyName.ColumnMeasurement, leMeasurement)

                        ' Find the first non-ROI area with runs.
                        loAnalysis = loResult.FirstOrDefault(Function(item) item.Coverage.Count > 0)

                        ' No coverage column is added when no result has any coverage entries.
                        If loAnalysis IsNot Nothing Then
                            ' A positive selection area in any coverage entry of that result
                            ' selects a one-decimal percentage column. Otherwise the column holds
                            ' covered area in square metres or square feet, following the
                            ' workspace metric option, and ends up with a zero-decimal format.
                            If loAnalysis.Coverage.Any(Function(item) item.Value.SelectionArea.GetValue > 0.0) Then
                                lsColumn = leMeasurement.ToString & "-coverage-percent"
                                loColumn = aoTable.Columns.Add(lsColumn, GetType(System.Single))
                                lsStatText = "Covered" & lsCaptionSeparator & "(%)"
                                loFormat = ReportUtils.CreateNumberFormatInfo(1)
                            Else
                                lsColumn = leMeasurement.ToString & "-coverage-area"
                                loColumn = aoTable.Columns.Add(lsColumn, GetType(System.Single))

                                loFormat = loResult.First.Statistics.Mean.NumericInfo.DisplayFormat

                                lsStatText = Strings.CoverageCoveredArea & lsCaptionSeparator

                                If Workspace.Options.UseMetric Then
                                    lsStatText += LORDATIX.Units.UnitConversion.Units(eUnit.Meter2).ToString(UnitFormat.Full)
                                Else
                                    lsStatText += LORDATIX.Units.UnitConversion.Units(eUnit.Foot2).ToString(UnitFormat.Full)
                                End If
                                loFormat = ReportUtils.CreateNumberFormatInfo(0)
                            End If

                            loColumn.Caption = lsStatText
                            loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
                            loColumn.ExtendedProperties.Add(ExtendedPropertyName.ColumnMeasurement, leMeasurement)
                        End If
                    End If
                Next leMeasurement
            End If

            ' Rows for this call start after any existing rows; liSublotRows is the index of the
            ' first new row, and each measurement column is filled from there.
            Dim liSublotRows As Int32 = aoTable.Rows.Count

            Dim lnCount As Integer
            Dim lnCurrent As Integer

            ' Every definition gets a row, even one without results, so the row for definition i
            ' is always at liSublotRows + i in every column.
            For lnCount = 0 To aoSublots.Definitions.Count - 1
                Dim loRow As DataRow = aoTable.Rows.Add()

                loRow("SublotKey") = aoSublots.Definitions(lnCount).Key.GetValue
                loRow("Location") = aoSublots.Definitions(lnCount).StartDistance.GetValue
                loRow("Length") = aoSublots.Definitions(lnCount).Length.GetValue
            Next lnCount

            ' Columns are walked after all rows exist, and only measurement-tagged columns are
            ' filled, one pass per column over the definitions.
            For Each loColumn As DataColumn In aoTable.Columns
                If loColumn.ExtendedProperties.ContainsKey(ExtendedPropertyName.ColumnMeasurement) Then
                    ' Resets to the first new row for each column, so every column pass writes the
                    ' same block of rows.
                    lnCurrent = liSublotRows
                    leMeasurement = loColumn.ExtendedProperties(ExtendedPropertyName.ColumnMeasurement)

                    ' Repeats the Normal-then-SpotCoverage lookup from the schema step, so each
                    ' column reads the kind of collection it was built from. If neither exists
                    ' now, that column's cells stay DBNull.
                    If aoSublots.TryGetAnalysis(eCoverageType.Normal, leMeasurement, loResult) OrElse
                       aoSublots.TryGetAnalysis(eCoverageType.SpotCoverage, leMeasurement, loResult) Then

                        ' Walks Definitions in the same order as the row-adding loop, and
                        ' lnCurrent advances for every definition, even one without a result, so
                        ' each value lands on its own sublot's row.
                        For Each loSublot As Sublot In aoSublots.Definitions
                            loAnalysis = loResult.GetItem(loSublot.Key.GetValue)

                            If loAnalysis IsNot Nothing Then
                                ' Add the summary data if measurement has acceptance active.
                                Dim lbIncludeAcceptance As Boolean = loAnalysis.Statistics.IncludeAcceptance.GetValue

                                ' The name suffix decides what the column holds. None of the four
                                ' suffixes ends with another, so a column name matches at most one
                                ' branch.
                                If loColumn.ColumnName.EndsWith("-acceptance", StringComparison.Ordinal) Then
                                    If loAnalysis.Statistics.AcceptancePassed.GetValue Then
                                        aoTable.Rows(lnCurrent)(loColumn) = Strings.Passed
                                    Else
                                        aoTable.Rows(lnCurrent)(loColumn) = Strings.Failed
                                    End If
                                ElseIf loColumn.ColumnName.EndsWith("-average", StringComparison.Ordinal) Then
                                    aoTable.Rows(lnCurrent)(loColumn) = loAnalysis.Statistics.Mean.GetValue
                                ElseIf loColumn.ColumnName.EndsWith("-coverage-percent", StringComparison.Ordinal) Then
                                    Dim loCoverage As CoverageResults = Nothing

                                    ' Coverage values come from the entry under the empty-string
                                    ' key; a result without that entry leaves the cell DBNull.
                                    If loAnalysis.Coverage.TryGetValue(String.Empty, loCoverage) Then
                                        aoTable.Rows(lnCurrent)(loColumn) = loCoverage.SelectionPercentCovered.GetValue
                                    End If
                                ElseIf loColumn.ColumnName.EndsWith("-coverage-area", StringComparison.Ordinal) Then
                                    Dim loCoverage As CoverageResults = Nothing

                                    If loAnalysis.Coverage.TryGetValue(String.Empty, loCoverage) Then
                                        aoTable.Rows(lnCurrent)(loColumn) = loCoverage.SelectionAreaCovered.GetValue
                                    End If
                                End If
                            End If

                            lnCurrent += 1
                        Next loSublot
                    End If
                End If
            Next loColumn

            Return True

        Catch e As Exception
            Instrumentation.AddException(Of SublotReports)(e)
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds a new Location/Mean table for charting, with one row per sublot that has results.
    ''' With abForChart, each location is the sublot centre computed from the settings' uniform
    ''' length. For a length of 100, sublots at indexes 0, 1 and 3 give 50, 150 and 350, because the
    ''' index still advances past a sublot without results. A result whose Statistics is Nothing is
    ''' charted as 0. The caller owns the returned table; on failure it is disposed, logged and
    ''' rethrown.
    ''' </summary>
    Public Shared Function SummaryTableForChart(ByVal aoAnalysis As MachineAnalysisSettings,
                                                ByVal aoSublots As IReadOnlyCollection(Of Sublot),
                                                ByVal aoSublotResults As AnalysisResultsCollection,
                                                ByVal abForChart As Boolean) As DataTable
        Dim loTable As DataTable = Nothing
        Dim lfStartLocationFactor As Single
        Dim lfSublotMidpoint As Single
        Dim lfSublotLength As Single
        Dim loSubLots As Sublot
        Dim loRow As DataRow
        Dim loResults As AnalysisResults
        Dim loNumericInfo As NumericInfo

        Try
            loTable = New DataTable
            loTable.Locale = CultureInfo.CurrentCulture
            loTable.Columns.Add("Location", GetType(System.Single))
            loTable.Columns("Location").Caption = "Location" & aoAnalysis.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Symbol)
            loTable.Columns.Add("Mean", GetType(System.Single))
            ' MinimumCapacity only presizes storage from the result count; rows are still added
            ' one by one below.
            loTable.MinimumCapacity = aoSublotResults.Count

            ' Units and number format for Mean come from the first result only. When that result
            ' or its statistics are missing, the column keeps its name as caption and gets no
            ' format.
            loResults = aoSublotResults.FirstOrDefault

            If loResults IsNot Nothing AndAlso loResults.Statistics IsNot Nothing Then
                loNumericInfo = loResults.Statistics.Mean.NumericInfo

                If loNumericInfo.HasUnits Then
                    loTable.Columns("Mean").Caption = Strings.Mean & loNumericInfo.Unit.ToString(UnitFormat.Symbol)
                End If

                loTable.Columns("Mean").ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loNumericInfo.DisplayFormat)
            End If

            If abForChart Then
                lfStartLocationFactor = 0.5
            End If
            lfSublotLength = aoAnalysis.SublotLength.GetValue

            For Each loSubLots In aoSublots
                loResults = aoSublotResults.GetItem(loSubLots.Key.GetValue)

                If loResults IsNot Nothing Then
                    loRow = loTable.Rows.Add()

                    lfSublotMidpoint = lfSublotLength * lfStartLocationFactor

                    loRow("Location") = lfSublotMidpoint

                    If loResults.Statistics Is Nothing Then
                        loRow("Mean") = 0
                    Else
                        loRow("Mean") = loResults.Statistics.Mean.GetValue
                    End If
                End If

                lfStartLocationFactor += 1.0
            Next loSubLots

        Catch e As Exception
            If loTable IsNot Nothing Then
                loTable.Dispose()
            End If

            Instrumentation.AddException(Of SublotReports)(e)
            Throw
        End Try

        Return loTable
    End Function

    ''' <summary>
    ''' Draws the mean of each sublot as touching bars from SummaryTableForChart. The Y-axis title
    ''' comes from the first result's measurement, and PCI_Elevation gets fixed whole-number Y steps
    ''' from 0. Painting is suspended for the whole rebuild and resumed at the end, so every setting
    ''' shows in a single repaint. The table is bound as the DataSource and is not disposed here.
    ''' </summary>
    Public Shared Sub DrawSummary4(ByVal aoAnalysis As MachineAnalysisSettings,
                                   ByVal aoSublots As IReadOnlyCollection(Of Sublot),
                                   ByVal aoSublotResults As AnalysisResultsCollection,
                                   ByVal aoChart As ChartEx,
                                   ByVal aoMeasurementToString As Func(Of eDataSource, String))

        Dim loTable As DataTable = SummaryTableForChart(aoAnalysis, aoSublots, aoSublotResults, True)

        aoChart.SuspendPainting()

        ' Clear data and initialize.
        aoChart.ClearData()
        aoChart.Initialize()
        aoChart.ChartArea.Style.BackColor = System.Drawing.Color.White
        aoChart.ChartArea.PlotArea.BackColor = System.Drawing.Color.Linen

        ' Binding the table lets the series below read X and Y values by column name.
        aoChart.DataSource = loTable


        ' Set data series for first group. This is the summary chart group.
        aoChart.ChartGroups.Group0.ChartType = Chart2DTypeEnum.Bar
        ' A cluster width of 100 makes neighbouring bars meet, so the sublots read as a continuous
        ' strip along the location axis.
        aoChart.ChartGroups.Group0.Bar.ClusterWidth = 100

        Dim loSeries As ChartDataSeries
        loSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries

        loSeries.Label = Strings.HistogramFrequency
        loSeries.LineStyle.Color = Color.DeepSkyBlue
        loSeries.FillStyle.OutlineColor = Color.DarkBlue
        loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
        ' Columns 0 and 1 are Location and Mean, in the order SummaryTableForChart adds them.
        loSeries.X.DataField = loTable.Columns(0).ColumnName
        loSeries.Y.DataField = loTable.Columns(1).ColumnName

        ' Add axis values and labels. Use the "Small Font" tag for group 0.
        ' The X axis uses 12 instead of 10 because it is in a different coordinate system,
        ' and needs a slightly larger font.
        aoChart.ChartArea.AxisX.Font = New Font(aoChart.ChartArea.AxisX.Font.FontFamily, 12)
        aoChart.ChartArea.AxisX.GridMajor.Visible = False

        ' Set min value to 0 and let the axis author override if necessary.
        aoChart.ChartArea.AxisX.Min = 0
        aoChart.ChartArea.AxisX.TickFactorMajor = 2
        aoChart.ChartArea.AxisX.TickFactorMinor = 2
        aoChart.ChartArea.AxisX.Text = Strings.Location &
                                       aoAnalysis.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Symbol)

        Dim loResults As AnalysisResults = aoSublotResults.FirstOrDefault

        If loResults IsNot Nothing Then
            ' PCI_Elevation gets a fixed integer grid starting at 0 with whole-number labels that
            ' use a thousands separator. The automatic Y annotation at the end is skipped for it
            ' so these settings stay in force.
            If loResults.Measurement = eDataSource.PCI_Elevation Then
                aoChart.ChartArea.AxisY.GridMajor.Spacing = 1.0
                aoChart.ChartArea.AxisY.GridMinor.Visible = True
                aoChart.ChartArea.AxisY.UnitMajor = 1.0
                aoChart.ChartArea.AxisY.Min = 0.0
                aoChart.ChartArea.AxisY.AnnoFormatString = "#,0"
                aoChart.ChartArea.AxisY.AnnoFormat = FormatEnum.NumericGeneral
            End If

            ' The axis title comes from the caller's delegate, with the mean's unit symbol
            ' appended when it has one.
            aoChart.ChartArea.AxisY.Text = aoMeasurementToString(loResults.Measurement)

            If loResults.Statistics IsNot Nothing AndAlso loResults.Statistics.Mean.NumericInfo.HasUnits Then
                aoChart.ChartArea.AxisY.Text &= loResults.Statistics.Mean.NumericInfo.Unit.ToString(UnitFormat.Symbol)
            End If
        End If

        aoChart.ChartArea.AxisY.Font = New Font(aoChart.ChartArea.AxisY.Font.FontFamily, 11)

        ' Format axis annotation and arrange elements.
        aoChart.FormatAxisAnnotation(aoChart.ChartArea.AxisX, Math.Abs(aoChart.ChartGroups.Group0.ChartData.MaxX - aoChart.ChartGroups.Group0.ChartData.MinX))
        aoChart.ArrangeElements()

        ' Set axis range to bin 0.
        LORDATIX.UI.Win.ChartEx.SetAxisRange(aoChart.ChartArea.AxisX, aoChart.ChartGroups.Group0.ChartData.MinX, aoChart.ChartGroups.Group0.ChartData.MaxX)

        ' Format the Y axis annotation based on the measurement.
        If loResults IsNot Nothing AndAlso loResults.Measurement <> eDataSource.PCI_Elevation Then
            aoChart.FormatAxisAnnotation(AxisIdEnum.Y)
        End If

        ' Pairs with the SuspendPainting call above; the chart redraws here with all settings
        ' applied at once.
        aoChart.ResumePainting()

    End Sub

    ''' <summary>
    ''' Draws each sublot's acceptance percentage as touching bars on a 0–100 Y axis, then overlays
    ''' a red horizontal line at afAcceptancePercentage across the final X range. The bars come from
    ''' AcceptanceToTable in chart mode, so each one sits at its sublot's centre. The threshold line
    ''' is drawn in a second, XY chart group and has no legend entry.
    ''' </summary>
    Public Shared Sub DrawAcceptance(ByVal aoAnalysis As MachineAnalysisSettings,
                                     ByVal aoSublots As IReadOnlyCollection(Of Sublot),
                                     ByVal aoSublotResults As AnalysisResultsCollection,
                                     ByVal afAcceptancePercentage As Single,
                                     ByVal aoChart As ChartEx)

        Dim loTable As DataTable = AcceptanceToTable(aoAnalysis, aoSublots, aoSublotResults, True)

        aoChart.SuspendPainting()

        ' Clear data and initialize.
        aoChart.Initialize(True, Nothing)
        aoChart.ChartArea.Style.BackColor = System.Drawing.Color.White
        aoChart.ChartArea.PlotArea.BackColor = System.Drawing.Color.Linen

        aoChart.DataSource = loTable
        aoChart.ChartGroups.ReversedDraw = True
        aoChart.ChartGroups.Group0.ChartType = Chart2DTypeEnum.Bar
        aoChart.ChartGroups.Group0.Bar.ClusterWidth = 100
        ' Group1 is set up as an XY group to hold the threshold line, which is added after the
        ' axes are fixed.
        aoChart.ChartGroups.Group1.ChartType = Chart2DTypeEnum.XY

        Dim loSeries As ChartDataSeries
        loSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries

        loSeries.Label = Strings.HistogramFrequency
        loSeries.LineStyle.Color = Color.DeepSkyBlue
        loSeries.FillStyle.OutlineColor = Color.DarkBlue
        loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
        ' The bars use the location and acceptance percentage columns by their
        ' eAcceptanceTableColumn positions; the Length column is not plotted.
        loSeries.X.DataField = loTable.Columns(eAcceptanceTableColumn.Location).ColumnName
        loSeries.Y.DataField = loTable.Columns(eAcceptanceTableColumn.AcceptancePercentage).ColumnName

        ' Add axis values and labels. Use the "Small Font" tag for group 0.
        ' The X axis uses 12 instead of 10 because it is in a different coordinate system,
        ' and needs a slightly larger font.
        aoChart.ChartArea.AxisX.Font = New Font(aoChart.ChartArea.AxisX.Font.FontFamily, 12)
        aoChart.ChartArea.AxisX.GridMajor.Visible = False

        ' Set min value to 0 and let the axis author override if necessary.
        aoChart.ChartArea.AxisX.Min = 0
        aoChart.ChartArea.AxisX.TickFactorMajor = 2
        aoChart.ChartArea.AxisX.TickFactorMinor = 2
        aoChart.ChartArea.AxisX.Text = Strings.Location & aoAnalysis.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Symbol)

        aoChart.ChartArea.AxisY.Font = New Font(aoChart.ChartArea.AxisY.Font.FontFamily, 11)
        ' Y is pinned to 0–100 because the values are percentages; AxisY2 gets the same range but
        ' stays hidden.
        aoChart.ChartArea.AxisY.Min = 0
        aoChart.ChartArea.AxisY.Max = 100
        ' The Y title reuses the percentage column caption set in AcceptanceToTable.
        aoChart.ChartArea.AxisY.Text = loTable.Columns(eAcceptanceTableColumn.AcceptancePercentage).Caption

        aoChart.ChartArea.AxisY2.Min = 0
        aoChart.ChartArea.AxisY2.Max = 100
        aoChart.ChartArea.AxisY2.Thickness = 1
        aoChart.ChartArea.AxisY2.Visible = False

        ' Format axis annotation and arrange elements.
        aoChart.FormatAxisAnnotation(aoChart.ChartArea.AxisX, Math.Abs(aoChart.ChartGroups.Group0.ChartData.MaxX - aoChart.ChartGroups.Group0.ChartData.MinX))
        aoChart.ArrangeElements()

        ' Set axis range to bin 0.
        LORDATIX.UI.Win.ChartEx.SetAxisRange(aoChart.ChartArea.AxisX, aoChart.ChartGroups.Group0.ChartData.MinX, aoChart.ChartGroups.Group0.ChartData.MaxX)
        aoChart.FormatAxisAnnotation(AxisIdEnum.Y)

        ' Line series on second group.
        loSeries = aoChart.ChartGroups.Group1.ChartData.SeriesList.AddNewSeries
        loSeries.LegendEntry = False
        loSeries.LineStyle.Color = Color.Red
        loSeries.LineStyle.Thickness = 2
        loSeries.SymbolStyle.Shape = SymbolShapeEnum.None

        ' Two points at the current AxisX Min and Max make a flat line across the plot. They are
        ' read after SetAxisRange, so the line spans the data range just set. For a threshold of
        ' 80, the points are (Min, 80) and (Max, 80).
        loSeries.PointData.Length = 2
        loSeries.X(0) = aoChart.ChartArea.AxisX.Min
        loSeries.Y(0) = afAcceptancePercentage

        loSeries.X(1) = aoChart.ChartArea.AxisX.Max
        loSeries.Y(1) = afAcceptancePercentage

        aoChart.ResumePainting()

    End Sub

    ''' <summary>
    ''' Passing empty filter strings makes the main overload add no filter columns and write no
    ''' filter values.
    ''' </summary>
    Public Shared Function CoverageToTable(ByVal aoAnalysisSettings As MachineAnalysisSettings,
                                           ByVal aoSublots As Sublots,
                                           ByVal aoTable As DataTable,
                                           ByVal abSingleLineCaption As Boolean) As Boolean
        Return CoverageToTable(String.Empty,
                               String.Empty,
                               aoAnalysisSettings,
                               aoSublots,
                               aoTable,
                               abSingleLineCaption)
    End Function

    ''' <summary>
    ''' Appends one coverage row per sublot definition with start location, length, midpoint,
    ''' covered area and an exclusion flag. When the data has them, it also adds covered percent,
    ''' filter area, per-bin areas and percentages, and data length. The base schema is created only
    ''' on a table with no columns, while the optional columns are added whenever they are missing,
    ''' so a later batch can extend an existing table. Returns True without changing the table when
    ''' no analysis has any coverage entry.
    ''' </summary>
    Public Shared Function CoverageToTable(ByVal asFilterGroup As String,
                                           ByVal asOperationFilter As String,
                                           ByVal aoAnalysisSettings As MachineAnalysisSettings,
                                           ByVal aoSublots As Sublots,
                                           ByVal aoTable As DataTable,
                                           ByVal abSingleLineCaption As Boolean) As Boolean
        Dim loCoverage As CoverageResults = Nothing

        ' Finds the first coverage entry across all analyses; it supplies the length unit and the
        ' bin names used for the bin columns.
        For Each lPair As KeyValuePair(Of String, AnalysisResultsCollection) In aoSublots.Analyses
            For Each loAnalysis As AnalysisResults In lPair.Value
                If loAnalysis.Coverage.Count > 0 Then
                    loCoverage = loAnalysis.Coverage.First.Value
                    Exit For
                End If
            Next loAnalysis

            If loCoverage IsNot Nothing Then Exit For
        Next lPair

        If loCoverage Is Nothing Then
            Return True
        End If

        Dim lfSublotLength As Single
        Dim lsLengthUnits As String
        lsLengthUnits = loCoverage.Length.NumericInfo.Unit.ToString(UnitFormat.Full)

        Dim loResults As AnalysisResultsCollection

        ' Values are read from the first analyses collection flagged as containing coverage
        ' results; other collections are not used.
        loResults = aoSublots.Analyses.Values.First(Function(item) item.ContainsCoverageResults)

        lfSublotLength = aoAnalysisSettings.SublotLength.GetValue

        ' Each of these three flags checks every result of that collection and reads the result's
        ' empty-string coverage entry whenever it has any coverage, so a result with coverage is
        ' expected to hold that key.
        Dim lbHasCoverageArea As Boolean = loResults.Any(Function(item) item.Coverage.Count > 0 AndAlso item.Coverage(String.Empty).BinCompactionArea.Length > 0)
        Dim lbHasCoveredPercent As Boolean = loResults.Any(Function(item) item.Coverage.Count > 0 AndAlso item.Coverage(String.Empty).SelectionArea.GetValue > 0.0)
        Dim lbHasDataLength As Boolean = loResults.Any(Function(item) item.Coverage.Count > 0 AndAlso item.Coverage(String.Empty).Length.GetValue > 0.0)


        Dim lsCaptionSeparator As String

        If abSingleLineCaption Then
            lsCaptionSeparator = " "
        Else
            lsCaptionSeparator = vbCrLf
        End If

        Dim lsAreaUnits As String = String.Empty
        Dim loFormat As NumberFormatInfo = Nothing
        Dim loResult As AnalysisResults = Nothing
        Dim loRow As DataRow
        Dim lfStartLocationFactor As Single
        Dim lnCount As Integer
        Dim lnCurrent As Integer

        ' lnCount is the index of the first row this call appends.
        lnCount = aoTable.Rows.Count

        ' BeginLoadData suspends notifications, index maintenance and constraints while rows are
        ' added; the Finally block calls EndLoadData on every exit, including a thrown exception.
        aoTable.BeginLoadData()

        Try
            ' Unlike the other builders, this one builds the base schema only on a table with no
            ' columns. Filter columns exist only if their strings were non-empty at that point,
            ' and later calls that pass filter strings write into those columns.
            If aoTable.Columns.Count = 0 Then
                aoTable.Locale = CultureInfo.CurrentCulture

                If Not String.IsNullOrEmpty(asFilterGroup) Then aoTable.Columns.Add("FilterGroup", GetType(String)).Caption = "Filter group"
                If Not String.IsNullOrEmpty(asOperationFilter) Then aoTable.Columns.Add("OperationFilter", GetType(String)).Caption = Strings.OperationFilter

                aoTable.Columns.Add("SublotKey", GetType(String))

                Dim loColumn As DataColumn
                loColumn = aoTable.Columns.Add("Location", GetType(System.Single))
                loColumn.Caption = Strings.Location & lsCaptionSeparator & aoAnalysisSettings.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoAnalysisSettings.SublotLength.NumericInfo.DisplayFormat)

                loFormat = ReportUtils.CreateNumberFormatInfo(1)
                loColumn = aoTable.Columns.Add("SublotLength", GetType(System.Single))
                loColumn.Caption = Strings.Length & lsCaptionSeparator & lsLengthUnits
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)

                ' SublotMidpoint holds the centre position computed from the uniform settings
                ' length, unlike Location, which is the sublot's start distance.
                loColumn = aoTable.Columns.Add("SublotMidpoint", GetType(System.Single))
                loColumn.Caption = Strings.Location & " " & aoAnalysisSettings.SublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoAnalysisSettings.SublotLength.NumericInfo.DisplayFormat)

                ' Area units follow the unit system of the sublot length: a metric length gives
                ' square metres, otherwise square feet.
                If aoAnalysisSettings.SublotLength.NumericInfo.Unit.Metric Then
                    lsAreaUnits = LORDATIX.Units.UnitConversion.Units(eUnit.Meter2).ToString(UnitFormat.Full)
                Else
                    lsAreaUnits = LORDATIX.Units.UnitConversion.Units(eUnit.Foot2).ToString(UnitFormat.Full)
                End If

                loFormat = ReportUtils.CreateNumberFormatInfo(0)
                loColumn = aoTable.Columns.Add("CoveredArea", GetType(System.Single))
                loColumn.Caption = Strings.CoverageCoveredArea & lsCaptionSeparator & lsAreaUnits
                loColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)

                aoTable.Columns.Add("HasExclusion", GetType(String)).Caption = "Has exclusion"
            End If

            ' Percent, filter-area and bin columns appear only when some result has a positive
            ' selection area. Each is added only if missing, so repeated calls do not duplicate
            ' them.
            If lbHasCoveredPercent Then
                If Not aoTable.Columns.Contains("CoveredPercent") Then
                    loFormat = ReportUtils.CreateNumberFormatInfo(1)
                    Dim lsPercentColumnName As String = "Covered" & lsCaptionSeparator & "(%)"
                    Dim loPercentColumn As DataColumn = aoTable.Columns.Add("CoveredPercent", GetType(System.Single))
                    loPercentColumn.Caption = lsPercentColumnName
                    loPercentColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
                End If

                If Not aoTable.Columns.Contains("FilterArea") Then
                    loFormat = ReportUtils.CreateNumberFormatInfo(0)
                    Dim lsFilterAreaName As String = Strings.CoverageFilterArea & lsCaptionSeparator & lsAreaUnits
                    Dim loFilterAreaColumn As DataColumn = aoTable.Columns.Add("FilterArea", GetType(System.Single))
                    loFilterAreaColumn.Caption = lsFilterAreaName
                    loFilterAreaColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
                End If

                ' Bin columns need both a selection area and a non-empty bin array, and the
                ' BinArea0 check stands for the whole set. For three bin names the columns are
                ' BinArea0 to BinArea2, then BinPercent0 to BinPercent2. The names use the
                ' invariant culture so they match the lookups below.
                If lbHasCoverageArea AndAlso Not aoTable.Columns.Contains("BinArea0") Then
                    Dim lsNames As String() = CoverageReports.CreateBinNames(loCoverage)
                    Dim lnBin As Integer
                    Dim liCount As Int32

                    For liCount = 0 To lsNames.Length - 1
                        lnBin = liCount
                        Dim loBinColumn As DataColumn = aoTable.Columns.Add("BinArea" & lnBin.ToString(CultureInfo.InvariantCulture), GetType(System.Single))
                        loBinColumn.Caption = lsNames(lnBin) & lsCaptionSeparator & lsAreaUnits
                        loBinColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
                    Next liCount

                    loFormat = ReportUtils.CreateNumberFormatInfo(1)
                    Dim liBinCount As Int32

                    For liBinCount = 0 To lsNames.Length - 1
                        lnBin = liBinCount
                        Dim loBinColumn As DataColumn = aoTable.Columns.Add("BinPercent" & lnBin.ToString(CultureInfo.InvariantCulture), GetType(System.Single))
                        loBinColumn.Caption = lsNames(lnBin) & lsCaptionSeparator & "(%)"
                        loBinColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
                    Next liBinCount
                End If
            End If

            If lbHasDataLength AndAlso Not aoTable.Columns.Contains("DataLength") Then
                loFormat = ReportUtils.CreateNumberFormatInfo(1)
                Dim lsDataLengthName As String = "Data length" & lsCaptionSeparator & lsLengthUnits
                Dim loDataLengthColumn As DataColumn = aoTable.Columns.Add("DataLength", GetType(System.Single))
                loDataLengthColumn.Caption = lsDataLengthName
                loDataLengthColumn.ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, loFormat)
            End If

            Dim liDefinitions As Int32

            ' All rows are added first, carrying only the filter labels, and the loop below then
            ' fills them in place by index.
            For liDefinitions = 0 To aoSublots.Definitions.Count - 1
                loRow = aoTable.NewRow
                If Not String.IsNullOrEmpty(asFilterGroup) Then loRow("FilterGroup") = asFilterGroup
                If Not String.IsNullOrEmpty(asOperationFilter) Then loRow("OperationFilter") = asOperationFilter

                aoTable.Rows.Add(loRow)
            Next liDefinitions

            ' Midpoint factors run 0.5, 1.5, 2.5 and so on; with a sublot length of 20 the
            ' midpoints are 10, 30 and 50.
            lfStartLocationFactor = 0.5
            lnCurrent = lnCount

            For Each loSublot As Sublot In aoSublots.Definitions
                ' loCoverage is reset on each pass so a previous sublot's coverage is never
                ' reused.
                loCoverage = Nothing
                loResult = loResults.GetItem(loSublot.Key.GetValue)
                loRow = aoTable.Rows(lnCurrent)
                loRow("Location") = loSublot.StartDistance.GetValue
                loRow("SublotLength") = loSublot.Length.GetValue
                loRow("SublotMidpoint") = lfStartLocationFactor * lfSublotLength
                loRow("SublotKey") = loSublot.Key.GetValue

                ' A sublot without a result shows zero covered area. When percent columns exist,
                ' CoveredPercent and every column whose name starts with Bin, both areas and
                ' percentages, are also set to 0. FilterArea, DataLength and HasExclusion stay
                ' DBNull.
                If loResult Is Nothing Then
                    loRow("CoveredArea") = 0
                    If lbHasCoveredPercent Then
                        loRow("CoveredPercent") = 0

                        ' Set the remaining fields according to the data type.
                        Dim liColumn As Integer

                        For liColumn = 0 To aoTable.Columns.Count - 1
                            If aoTable.Columns(liColumn).ColumnName.StartsWith("Bin", StringComparison.InvariantCulture) Then
                                loRow(liColumn) = 0
                            End If
                        Next liColumn
                    End If
                Else
                    ' A result without the empty-key coverage entry leaves all of its coverage
                    ' cells DBNull.
                    If loResult.Coverage.TryGetValue(String.Empty, loCoverage) Then
                        loRow("CoveredArea") = loCoverage.SelectionAreaCovered.GetValue
                        If lbHasCoveredPercent Then
                            loRow("FilterArea") = loCoverage.SelectionArea.GetValue

                            Dim liBin As Int32

                            ' Both bin loops run over the length of BinCompactionArea, so
                            ' BinPercentage is read at the same indexes as the areas.
                            For liBin = 0 To loCoverage.BinCompactionArea.Length - 1
                                loRow("BinArea" & liBin.ToString(CultureInfo.InvariantCulture)) = loCoverage.BinCompactionArea.GetValue(liBin)
                            Next liBin

                            loRow("CoveredPercent") = loCoverage.SelectionPercentCovered.GetValue

                            For liBin = 0 To loCoverage.BinCompactionArea.Length - 1
                                loRow("BinPercent" & liBin.ToString(CultureInfo.InvariantCulture)) = loCoverage.BinPercentage.GetValue(liBin)
                            Next liBin
                        End If
                        If lbHasDataLength Then
                            loRow("DataLength") = loCoverage.Length.GetValue
                        End If
                        ' HasExclusion is written as the literal text Yes or No.
                        If loCoverage.ContainsExclusion.GetValue Then
                            loRow("HasExclusion") = "Yes"
                        Else
                            loRow("HasExclusion") = "No"
                        End If
                    End If
                End If

                ' The row index and the midpoint factor advance together for every definition,
                ' which keeps them aligned with the rows added above.
                lnCurrent += 1
                lfStartLocationFactor += 1.0
            Next loSublot

            Return True

        Catch e As Exception
            Instrumentation.AddException(Of SublotReports)(e)
            Throw

        Finally
            aoTable.EndLoadData()
        End Try

    End Function

    ''' <summary>
    ''' Draws per-sublot coverage as stacked bars at the sublot midpoints, using one of three
    ''' layouts. With no positive selection area anywhere, it plots covered area. With data and an
    ''' enabled aoSpec, it plots percent split into one coloured series per category plus a
    ''' transparent series for uncategorised sublots. Otherwise it plots a single percent series.
    ''' Values are copied into arrays rather than bound to a table, and the method returns without
    ''' touching the chart when no analyses collection has coverage results.
    ''' </summary>
    Public Shared Sub DrawCoverage(ByVal aoChart As ChartEx,
                                   ByVal aoSublots As Sublots,
                                   ByVal aoSublotLength As TGSingle,
                                   ByVal aoSpec As SpecThresholdCollection)

        Dim loResults As AnalysisResultsCollection

        loResults = aoSublots.Analyses.Values.FirstOrDefault(Function(item) item.ContainsCoverageResults)

        If loResults Is Nothing Then
            Exit Sub
        End If

        ' The hole value marks points that C1Chart leaves undrawn. It is read before Initialize
        ' and used to blank sublots that fall outside a series' category.
        Dim lfHole As Double = aoChart.ChartGroups.Group0.ChartData.Hole
        ' Check to see if there's anything to plot. If not space will be added and warnings displayed on everything else.
        Dim lbContainsData As Boolean = loResults.Any(Function(item) item.Coverage.Count > 0 AndAlso item.Coverage(String.Empty).SelectionArea.GetValue > 0.0)
        Dim lfStartLocationFactor As Double
        Dim laMidpoint() As Double
        Dim lfSublotLength As Double
        Dim lnCount As Integer
        Dim lnCurrent As Integer
        Dim laValues() As Double
        Dim loAnalysis As AnalysisResults
        Dim loCoverage As CoverageResults

        ' ReDim to -1 gives an empty array when there are no definitions, so the series below get
        ' zero points.
        If aoSublots.Definitions.Count > 0 Then
            ReDim laMidpoint(aoSublots.Definitions.Count - 1)
        Else
            ReDim laMidpoint(-1)
        End If

        lfStartLocationFactor = 0.5
        lfSublotLength = aoSublotLength.GetValue

        ' Midpoints depend only on the index and the uniform length passed in; a length of 30
        ' gives 15, 45 and 75.
        For lnCount = 0 To aoSublots.Definitions.Count - 1
            laMidpoint(lnCount) = lfStartLocationFactor * lfSublotLength
            lfStartLocationFactor += 1
        Next lnCount

        ' Clear data and initialize.
        aoChart.SuspendPainting()

        aoChart.Initialize(True, Nothing)
        aoChart.ChartArea.Style.BackColor = System.Drawing.Color.White
        aoChart.ChartArea.PlotArea.BackColor = System.Drawing.Color.Linen

        ' Charting properties.
        aoChart.ChartGroups.ReversedDraw = True
        aoChart.ChartGroups.Group0.ChartType = Chart2DTypeEnum.Bar
        aoChart.ChartGroups.Group0.Bar.ClusterWidth = 100
        ' Stacking lets several series share one midpoint. In category mode, a sublot whose
        ' category key matches one threshold key carries a value in that series and the hole value
        ' in the others.
        aoChart.ChartGroups.Group0.Stacked = True

        ' With no positive selection area anywhere, covered area is plotted instead of percent,
        ' and 0 stays for sublots that lack a result or a coverage entry.
        If Not lbContainsData Then
            ReDim laValues(laMidpoint.Length - 1)

            For lnCurrent = 0 To aoSublots.Definitions.Count - 1
                loCoverage = Nothing
                loAnalysis = loResults.GetItem(aoSublots.Definitions(lnCurrent).Key.GetValue)

                ' When loAnalysis is Nothing, the ?. operator makes the condition Nothing, which
                ' If treats as False, so the value stays 0.
                If loAnalysis?.Coverage.TryGetValue(String.Empty, loCoverage) Then
                    laValues(lnCurrent) = loCoverage.SelectionAreaCovered.GetValue
                End If
            Next lnCurrent

            ' Add the XY series to the chart.
            Dim loSeries As ChartDataSeries
            loSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
            loSeries.X.CopyDataIn(laMidpoint)
            loSeries.Y.CopyDataIn(laValues)

            loSeries.LineStyle.Color = System.Drawing.Color.DeepSkyBlue
            loSeries.FillStyle.OutlineColor = Color.DarkBlue
            loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
        Else
            ' Category mode makes one pass over the sublots for each threshold in the
            ' specification.
            If aoSpec IsNot Nothing AndAlso aoSpec.IsEnabled.GetValue Then
                For Each loCategory As SpecThreshold In aoSpec
                    ' We need an array the full length of the data just to start.
                    ReDim laValues(laMidpoint.Length - 1)

                    For lnCurrent = 0 To aoSublots.Definitions.Count - 1
                        loCoverage = Nothing
                        loAnalysis = loResults.GetItem(aoSublots.Definitions(lnCurrent).Key.GetValue)

                        If loAnalysis?.Coverage.TryGetValue(String.Empty, loCoverage) Then
                            ' Sublots of another category get the hole value so this series draws
                            ' nothing there, while sublots without coverage keep 0.
                            If loCoverage.CategoryKey.GetValue = loCategory.Key Then
                                laValues(lnCurrent) = loCoverage.SelectionPercentCovered.GetValue
                            Else
                                laValues(lnCurrent) = lfHole
                            End If
                        End If
                    Next lnCurrent

                    ' A category series is added only when at least one of its values differs from
                    ' the hole value.
                    If laValues.Any(Function(item) item <> lfHole) Then
                        ' Add the XY series in the color of this category to the chart.
                        Dim loSeries As ChartDataSeries
                        loSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
                        loSeries.X.CopyDataIn(laMidpoint)
                        loSeries.Y.CopyDataIn(laValues)

                        loSeries.LineStyle.Color = loCategory.Color.GetValue
                        loSeries.FillStyle.OutlineColor = Color.Black
                        loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
                    End If
                Next loCategory

                ' Add in the holes. If none were found there's no need to add a series.
                ReDim laValues(laMidpoint.Length - 1)

                For lnCurrent = 0 To aoSublots.Definitions.Count - 1
                    loCoverage = Nothing
                    loAnalysis = loResults.GetItem(aoSublots.Definitions(lnCurrent).Key.GetValue)

                    If loAnalysis?.Coverage.TryGetValue(String.Empty, loCoverage) Then
                        ' An empty CategoryKey means the sublot has no threshold category. Those
                        ' sublots go into a transparent series outlined in black, so they appear
                        ' only as outlines.
                        If loCoverage.CategoryKey.Length = 0 Then
                            laValues(lnCurrent) = loCoverage.SelectionPercentCovered.GetValue
                        Else
                            laValues(lnCurrent) = lfHole
                        End If
                    End If
                Next lnCurrent

                If laValues.Any(Function(item) item <> lfHole) Then
                    ' Add the XY series in the color of this category to the chart.
                    Dim loSeries As ChartDataSeries
                    loSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
                    loSeries.X.CopyDataIn(laMidpoint)
                    loSeries.Y.CopyDataIn(laValues)

                    loSeries.LineStyle.Color = Color.Transparent
                    loSeries.FillStyle.OutlineColor = Color.Black
                    loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
                End If
            Else
                ' Only one series for percentage.
                ReDim laValues(laMidpoint.Length - 1)

                For lnCurrent = 0 To aoSublots.Definitions.Count - 1
                    loCoverage = Nothing
                    loAnalysis = loResults.GetItem(aoSublots.Definitions(lnCurrent).Key.GetValue)

                    If loAnalysis?.Coverage.TryGetValue(String.Empty, loCoverage) Then
                        laValues(lnCurrent) = loCoverage.SelectionPercentCovered.GetValue
                    End If
                Next lnCurrent

                ' Add the XY series to the chart.
                Dim loSeries As ChartDataSeries
                loSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
                loSeries.X.CopyDataIn(laMidpoint)
                loSeries.Y.CopyDataIn(laValues)

                loSeries.LineStyle.Color = System.Drawing.Color.DeepSkyBlue
                loSeries.FillStyle.OutlineColor = Color.DarkBlue
                loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
            End If
        End If

        ' Percent data gets a fixed 0–100 axis, while covered area keeps a floor of 0 with an
        ' automatic maximum.
        If lbContainsData Then
            ' If there's data, set the range.
            aoChart.ChartArea.AxisY.Min = 0.0
            aoChart.ChartArea.AxisY.Max = 100.0
        Else
            ' If we display a 0% grid, set the minimum but let the maximum autoscale.
            aoChart.ChartArea.AxisY.Min = 0.0
            aoChart.ChartArea.AxisY.AutoMax = True
        End If

        ' Format the axes.
        aoChart.ChartArea.AxisX.Font = New Font(aoChart.ChartArea.AxisX.Font.FontFamily, 12)
        aoChart.ChartArea.AxisX.GridMajor.Visible = False

        aoChart.ChartArea.AxisX.Min = 0.0
        aoChart.ChartArea.AxisX.TickFactorMajor = 2
        aoChart.ChartArea.AxisX.TickFactorMinor = 2
        aoChart.ChartArea.AxisX.Text = Strings.Location & " " & aoSublotLength.NumericInfo.Unit.ToString(UnitFormat.Full)

        aoChart.ChartArea.AxisY.Font = New Font(aoChart.ChartArea.AxisY.Font.FontFamily, 11)

        ' Y axis with percent.
        If lbContainsData Then
            ' The title matches the layout chosen above: percent when any selection area is
            ' positive, otherwise covered area in square metres or square feet, depending on
            ' whether the sublot length unit is metric.
            aoChart.ChartArea.AxisY.Text = "Covered (%)"
        Else
            Dim lsLengthUnits As String

            If aoSublotLength.NumericInfo.Unit.Metric Then
                lsLengthUnits = LORDATIX.Units.UnitConversion.Units(eUnit.Meter2).ToString(UnitFormat.Full)
            Else
                lsLengthUnits = LORDATIX.Units.UnitConversion.Units(eUnit.Foot2).ToString(UnitFormat.Full)
            End If

            aoChart.ChartArea.AxisY.Text = Strings.CoverageCoveredArea & " " & lsLengthUnits
        End If

        ' Format axis annotation and arrange elements.
        aoChart.FormatAxisAnnotation(aoChart.ChartArea.AxisX, Math.Abs(aoChart.ChartGroups.Group0.ChartData.MaxX - aoChart.ChartGroups.Group0.ChartData.MinX))
        aoChart.ArrangeElements()

        ' Set axis range to bin 0.
        LORDATIX.UI.Win.ChartEx.SetAxisRange(aoChart.ChartArea.AxisX, aoChart.ChartGroups.Group0.ChartData.MinX, aoChart.ChartGroups.Group0.ChartData.MaxX)

        ' Format the Y axis annotation based on the measurement.
        aoChart.FormatAxisAnnotation(AxisIdEnum.Y)

        ' Resumes the painting suspended before Initialize; every path that reaches the chart
        ' setup ends here.
        aoChart.ResumePainting()
    End Sub

    ' The names of the individual columns, in book order, for the acceptance table.
    Public Enum eAcceptanceTableColumn As Integer
        ''' <summary>
        ''' The values index Columns by position, so they must match the order in which
        ''' AcceptanceToTable adds its columns.
        ''' </summary>
        Location = 0
        Length = 1
        AcceptancePercentage = 2
    End Enum
End Class
