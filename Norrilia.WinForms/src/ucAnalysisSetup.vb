' A user control that edits an analysis setup view model: text boxes, check boxes and an up-down
' control push their values into the view model, and UpdateData binds a view model, fills the
' controls from it and rebuilds the source and measurement check box lists. A Status.Ready flag
' gates every control-to-model handler, so filling controls from code writes nothing back. The
' view model's PropertyChanged event flows back to show or hide the semivariogram option.
' UpdateData must run before user edits, since the handlers dereference ViewModel.
Imports System.ComponentModel
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.WPFContent

Friend NotInheritable Class ucAnalysisSetup
    Inherits IAnalysisContent

    ''' <summary>
    ''' Shared gate checked by every control handler; it is false during construction and while
    ''' UpdateData fills the controls.
    ''' </summary>
    Private ReadOnly Property Status As New Status

    Public Sub New()
        ' Cleared before InitializeComponent so change events raised by designer-set values return
        ' early instead of touching ViewModel, which is still Nothing here.
        Status.Ready = False

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.BackColor = SystemColors.Control
        Status.Ready = True
    End Sub

    Private Property ViewModel As AnalysisMachineSetupVM
    Private Const csName = "ucAnalysisSetup"

    Private Sub txtRadius_TextChanged(sender As Object, e As EventArgs) Handles txtRadius.TextChanged
        If Status.Ready Then
            ' The raw text goes straight to the view model on every keystroke.
            ViewModel.Radius = txtRadius.Text
        End If
    End Sub

    Private Sub chkSublots_CheckedChanged(sender As Object, e As EventArgs) Handles chkSublots.CheckedChanged
        If Status.Ready Then
            ViewModel.AllowSublots = chkSublots.Checked
        End If
    End Sub

    Private Sub chkSemivariogram_CheckedChanged(sender As Object, e As EventArgs) Handles chkSemivariogram.CheckedChanged
        If Status.Ready Then
            ViewModel.AllowSemivariogram = chkSemivariogram.Checked
        End If
    End Sub

    Private Sub txtSublotLength_TextChanged(sender As Object, e As EventArgs) Handles txtSublotLength.TextChanged
        If Status.Ready Then
            ViewModel.SublotLength = txtSublotLength.Text
        End If
    End Sub

    Private Sub udMinPaverStop_ValueChanged(sender As Object, e As EventArgs) Handles udMinPaverStop.ValueChanged
        If Status.Ready Then
            ' NumericUpDown.Value is a Decimal; Convert.ToInt32 rounds half to even, so 2.5
            ' becomes 2 and 3.5 becomes 4.
            ViewModel.MinPaverStop = Convert.ToInt32(udMinPaverStop.Value)
        End If
    End Sub

    Private Sub chkRemovePaverStops_CheckedChanged(sender As Object, e As EventArgs) Handles chkRemovePaverStops.CheckedChanged
        If Status.Ready Then
            ViewModel.RemoveStops = chkRemovePaverStops.Checked
        End If
    End Sub

    ''' <summary>
    ''' Attached at runtime by UpdateData; each source check box's Tag holds its item's
    ''' eCoverageType, which finds the matching entry. Single throws if zero or several entries
    ''' match.
    ''' </summary>
    Private Sub DataSource_CheckChanged(sender As Object, e As EventArgs)
        If Status.Ready Then
            With DirectCast(sender, CheckBox)
                ViewModel.DataSourceList.Single(Function(item) item.Value = CType(.Tag, eCoverageType)).Checked = .Checked
            End With
            ViewModel.UpdateModel()
        End If
    End Sub

    ''' <summary>
    ''' Same as DataSource_CheckChanged, but matches MeasurementList entries by the eDataSource
    ''' stored in Tag.
    ''' </summary>
    Private Sub Measurement_CheckChanged(sender As Object, e As EventArgs)
        If Status.Ready Then
            With DirectCast(sender, CheckBox)
                ViewModel.MeasurementList.Single(Function(item) item.Value = CType(.Tag, eDataSource)).Checked = .Checked
            End With
            ViewModel.UpdateModel()
        End If
    End Sub

    Private Sub ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            ' Only AllowSublots is reacted to: the semivariogram option is visible only while
            ' sublots are allowed.
            Case NameOf(ViewModel.AllowSublots)
                chkSemivariogram.Visible = ViewModel.AllowSublots
        End Select
    End Sub

    Friend Overrides Sub Show()
        MyBase.Show()
    End Sub

    Friend Sub SetLanguage()
        grpSources.Text = Strings.Sources
        grpMeasurements.Text = Strings.Data
        grpAnalyses.Text = Strings.SetupAnalysisTypes
        lblSublotLength.Text = ViewModel.SublotLengthName
        txtSublotLength.AccessibleName = lblSublotLength.Text
        lblMinPaverStop.Text = Strings.MinimumStopDuration
        chkRemovePaverStops.Text = Strings.RemovePaverStops
        lblRadius.Text = ViewModel.RadiusName
        txtRadius.AccessibleName = ViewModel.RadiusName
        ttAnalysis.SetToolTip(txtRadius, Strings.RadiusHelp)
        chkSemivariogram.Text = Strings.AnalyzeSVG
        chkSublots.Text = Strings.AnalyzeSublots
    End Sub

    Friend Overrides Sub ClearData()
    End Sub

    ''' <summary>
    ''' Order matters: the old subscription is dropped, the new one added, and SetLanguage runs
    ''' after the assignment because it reads name properties from ViewModel.
    ''' </summary>
    Friend Sub UpdateData(aoViewModel As AnalysisMachineSetupVM)
        If Not ViewModel Is Nothing Then
            ' Without this, a replaced view model would keep calling into this control, and
            ' rebinding the same one would subscribe twice.
            RemoveHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        End If
        ViewModel = aoViewModel
        AddHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        SetLanguage
        ' From here until the end, filling the controls must not echo back into the view model.
        Status.Ready = False

        txtRadius.Text = aoViewModel.Radius
        txtSublotLength.Text = ViewModel.SublotLength
        ' NumericUpDown throws if the value lies outside its Minimum and Maximum.
        udMinPaverStop.Value = ViewModel.MinPaverStop
        chkRemovePaverStops.Visible = ViewModel.IsThermalProfiling
        chkRemovePaverStops.Checked = ViewModel.RemoveStops

        chkSublots.Checked = ViewModel.AllowSublots
        chkSemivariogram.Visible = ViewModel.AllowSublots
        chkSemivariogram.Checked = ViewModel.AllowSemivariogram

        lblMinPaverStop.Visible = aoViewModel.IsThermalProfiling
        udMinPaverStop.Visible = aoViewModel.IsThermalProfiling

        pnlMeasurements.SuspendLayout
        ' Lists are rebuilt from scratch on every call rather than updated in place.
        WindowsUtils.ClearControls(pnlMeasurements.Controls)
        For Each item In ViewModel.MeasurementList
            Dim chk As CheckBox = Nothing
            Try
                chk = New CheckBox With {
                    .AutoSize = True,
                    .Margin = New Padding(1),
                    .Text = item.Text,
                    .Checked = item.Checked,
                    .Tag = item.Value
                }
                ' The handler is attached after the initializer sets Checked, so the initial state
                ' raises nothing.
                AddHandler chk.CheckedChanged, AddressOf Measurement_CheckChanged
                pnlMeasurements.Controls.Add(chk)
            Catch ex As Exception
                If Not chk Is Nothing Then
                    chk.Dispose
                End If
            End Try
        Next
        pnlMeasurements.ResumeLayout

        pnlSources.SuspendLayout
        WindowsUtils.ClearControls(pnlSources.Controls)
        ' With one source or none the group is hidden, though a single source's check box is still
        ' created inside it.
        grpSources.Visible = ViewModel.DataSourceList.Count() > 1
        For Each item In ViewModel.DataSourceList
            Dim chk As CheckBox = Nothing
            Try
                chk = New CheckBox With {
                    .AutoSize = True,
                    .Margin = New Padding(1),
                    .Text = item.Text,
                    .Checked = item.Checked,
                    .Tag = item.Value
                }
                AddHandler chk.CheckedChanged, AddressOf DataSource_CheckChanged
                pnlSources.Controls.Add(chk)
            Catch ex As Exception
                chk?.Dispose
            End Try
        Next
        pnlSources.ResumeLayout

        ' Edits from the user flow to the view model again.
        Status.Ready = True
    End Sub
End Class
