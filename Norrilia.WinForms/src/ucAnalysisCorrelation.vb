Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports LORDATIX.UI.Win
Imports LORDATIX

Friend NotInheritable Class ucAnalysisCorrelation

#Region "Constants and Types" '==========================================================

    Private Const csName As String = "ucAnalysisCorrelation"

#End Region

#Region "Constructor and Destructor" '===================================================

    Public Sub New()
        'call parent constructor
        MyBase.New()

        'initialize components
        InitializeComponent()

        'add handlers
        AddHandler ddTestType.SelectedIndexChanged, AddressOf ddTestType_SelectedIndexChanged
    End Sub

#End Region

#Region "Component Event Handlers" '=====================================================

    ''' <summary>
    ''' Keeps a 3-pixel right and bottom margin, so a 697x448 control with the chart at (3, 29)
    ''' gives a 691x416 chart.
    ''' </summary>
    Private Sub ucAnalysisCorrelation_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        'define arguments
        Me.chartResults.Size = New Drawing.Size(Me.Width - Me.chartResults.Left - 3, Me.Height - Me.chartResults.Top - 3)

    End Sub
    ''' <summary>
    ''' Added in the constructor, so it also fires while UpdateTests refills the list; the Ready
    ''' check skips those calls.
    ''' </summary>
    Private Sub ddTestType_SelectedIndexChanged(sender As Object, e As EventArgs)
        'Update the graph
        If moStatus.Ready Then
            Me.SelectedTestKey = CType(Me.ddTestType.SelectedItem, ListItem(Of String)).Value
            Me.DrawChart()
        End If
    End Sub
#End Region

#Region "Private Functions" '============================================================

    ''' <summary>
    ''' draws the chart
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawChart()

        'get the selected test type item
        Dim oDDItem As ListItem(Of String) = CType(Me.ddTestType.SelectedItem, ListItem(Of String))

        CorrelationReports.DrawCorrelationChart(Me.chartResults.Chart, SpotTests, moResults.Correlations.Item(Me.SelectedTestKey), MeasurementName, oDDItem.Text)
    End Sub

#End Region

#Region "Internal Functions" '===========================================================

    ''' <summary>
    ''' localizes text on the control
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SetLanguage()
        'step one
        Me.lblTestType.Text = Strings.TestType
    End Sub

    ''' <summary>
    ''' updates control with data
    ''' </summary>
    ''' <param name="aoResults"></param>
    ''' <remarks></remarks>
    Friend Sub UpdateData(ByVal aoResults As AnalysisResults, ByVal asMeasurement As String, ByVal aoSpotTests As SpotTestCollection, ByVal aSpotTestTypes As SpotTestTypeCollection)
        'save args
        Me.MeasurementName = asMeasurement

        'save args
        Me.moResults = aoResults
        ' Must be set before UpdateTests, because UpdateTests draws the chart with these values.
        SpotTests = aoSpotTests

        'update the test type combo
        UpdateTests(aSpotTestTypes)

        'set label text
        SetLanguage()
    End Sub

    Private Sub UpdateTests(ByVal aSpotTestTypes As SpotTestTypeCollection)

        'update status to prevent recursive events
        Dim loCurrent As String = Me.SelectedTestKey
        ' Clearing and reselecting items raise SelectedIndexChanged; with Ready off those events
        ' do not redraw a half-filled list.
        moStatus.Ready = False

        'clear the current items
        Me.ddTestType.Items.Clear()

        Dim loSelected As ListItem(Of String) = Nothing

        For Each lsTestKey In Me.moResults.Correlations.Keys
            ' Every correlation key needs a matching entry in the spot test types.
            Dim loToAdd = New ListItem(Of String)(aSpotTestTypes.Items(lsTestKey).Name, lsTestKey)

            Me.ddTestType.Items.Add(loToAdd)

            ' Keeps the previous test selected when it is still among the keys.
            If Me.SelectedTestKey = lsTestKey Then
                loSelected = loToAdd
            End If
        Next

        'now set the selected index
        If Me.ddTestType.Items.Count = 0 Then
            moStatus.Ready = True
            Return
        End If

        If loSelected Is Nothing Then
            ' With no previous test among the keys, the first test is selected.
            Me.ddTestType.SelectedIndex = 0

            ' The handler is gated off here, so the key must be read back directly.
            Me.SelectedTestKey = CType(Me.ddTestType.SelectedItem, ListItem(Of String)).Value
        Else
            Me.ddTestType.SelectedItem = loSelected
        End If

        'update grid status
        Me.DrawChart()

        moStatus.Ready = True

    End Sub

#End Region

#Region "Local Variables" '==============================================================

    Private ReadOnly moStatus As New Status              'status with the control
    Private moResults As AnalysisResults        'results of the analysis
#End Region

#Region "Properties" '===================================================================

    Private Property SelectedTestKey As String = ""

    Private Property SpotTests As SpotTestCollection

    Private Property MeasurementName As String = String.Empty
#End Region
End Class
