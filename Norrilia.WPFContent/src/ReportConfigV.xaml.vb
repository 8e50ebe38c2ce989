' Opens a report dialog in which the user picks a folder, then creates the report for the selected
' machine project on a thread-pool thread. ReportConfigVM wraps each machine project of the given
' project in a MachineReportVM and subscribes to its changes. IsValid mirrors the validity of the
' selected entry and is re-evaluated on construction, on a selection change, and whenever any
' entry's IsValid changes. Each re-evaluation clears Status. CreateReport sets Status before the
' work starts and again with the outcome, using a file prefix built from the project name and,
' when set, the processed filter group's name.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports Ookii.Dialogs.Wpf
Imports LORDATIX.Extensions
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages

Public NotInheritable Class ReportConfigV
	Inherits WPFDialogWindow

	Private ReadOnly Property ViewModel As ReportConfigVM

	Public Sub New(ByVal aoViewModel As ReportConfigVM)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		DataContext = aoViewModel
		_ViewModel = aoViewModel
	End Sub

	Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)

		Close()
	End Sub

	Private Async Sub btnCreate_Click(sender As Object, e As RoutedEventArgs)

		Dim oPathDlg As Ookii.Dialogs.Wpf.VistaFolderBrowserDialog = Nothing
		Dim oResult As Boolean? = Nothing
		Dim sPath As String = Nothing

		oPathDlg = New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog()

		' The start folder is given a trailing separator, so "C:\Reports" becomes "C:\Reports\".
		If Workspace.DialogPath.EndsWith(IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
			oPathDlg.SelectedPath = Workspace.DialogPath
		Else
			oPathDlg.SelectedPath = Workspace.DialogPath & IO.Path.DirectorySeparatorChar
		End If

		oResult = oPathDlg.ShowDialog(Me)

		' A cancelled or closed dialog gives False or Nothing; sPath then stays Nothing and the
		' stored DialogPath is kept.
		If oResult = True Then
			sPath = oPathDlg.SelectedPath
			Workspace.DialogPath = sPath
		End If

		If sPath.IsNotEmpty Then
			' The report runs off the UI thread so the dialog stays responsive while it is
			' created.
			Await Task.Run(Sub() ViewModel.CreateReport(sPath)).ConfigureAwait(False)
		End If
	End Sub

End Class

Public NotInheritable Class ReportConfigVM
	Inherits ViewModelBase2

#Region "Fields"

	Private ReadOnly Property CurrentProject As Project
	Public ReadOnly Property MachineProjectsVM As Collection(Of MachineReportVM)

	Private mSelectedMachineProjectVM As MachineReportVM
	Private mIsValid As Boolean
	Private mStatus As String = String.Empty

#End Region

#Region "Properties"

	Public Property SelectedMachineProjectVM As MachineReportVM
		Get
			Return Me.mSelectedMachineProjectVM
		End Get
		Set(value As MachineReportVM)
			If [Set](mSelectedMachineProjectVM, value) Then
				ValidateSettings()
			End If
		End Set
	End Property

	Public Property IsValid As Boolean
		Get
			Return mIsValid
		End Get
		Private Set(ByVal value As Boolean)
			[Set](mIsValid, value)
		End Set
	End Property

	Public Property Status As String
		Get
			Return mStatus
		End Get
		Set(ByVal value As String)
			[Set](mStatus, value)
		End Set
	End Property

#End Region

#Region "Methods"

	Public Sub New(ByVal aoProject As Project)

		MyBase.New()

           CurrentProject = aoProject

           _MachineProjectsVM = New Collection(Of MachineReportVM)

           ' Each entry is subscribed so that a change in its IsValid re-validates the whole
           ' dialog.
           For Each oMProject As MachineProject In CurrentProject.MachineProjects

               Dim oMRVM As New MachineReportVM(CurrentProject, oMProject)
               AddHandler oMRVM.PropertyChanged, AddressOf MachineProjectVM_PropertyChanged
               MachineProjectsVM.Add(oMRVM)
           Next

           ' First throws when the project has no machine projects. Setting the selection
           ' validates only when [Set] reports a change.
           SelectedMachineProjectVM = MachineProjectsVM.First

           ' This explicit call ensures validation happens even if the assignment above reported
           ' no change.
           ValidateSettings()
       End Sub

	Private Sub MachineProjectVM_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

		If e.PropertyName = NameOf(MachineReportVM.IsValid) Then
			ValidateSettings()
		End If
	End Sub

	Friend Sub CreateReport(ByVal asPath As String)

		Status = Norrilia.Languages.Strings.CreatingReport

		' The prefix is built again for the message and gives the same value as the one passed to
		' CreateReport.
		If SelectedMachineProjectVM.CreateReport(asPath, CreateFilePrefix()) = True Then
			Status = String.Format(Norrilia.Languages.Strings.ReportFinished, CreateFilePrefix())
		Else
			Status = Norrilia.Languages.Strings.ErrorReport
		End If
	End Sub

	Private Sub ValidateSettings()
		Dim oValid As Boolean

           oValid = Me.SelectedMachineProjectVM.IsValid


           IsValid = oValid
		Status = String.Empty
	End Sub

	Private Function CreateFilePrefix() As String
		Dim oPrefix As String
		Dim oFGKey As String
		Dim oFGName As String

           ' Example: project "Line A" with filter group name "Coarse" gives "Line A - Coarse",
           ' which is then cleaned with '-' as the replacement character.
           oPrefix = CurrentProject.ProjectName.GetValue

           oFGKey = CurrentProject.ProcessedFilterGroupKey.GetValue

           If String.IsNullOrEmpty(oFGKey) = False Then
               ' The stored key is expected to exist in the filter library's groups.
               oFGName = CurrentProject.FilterLibrary.Groups.Item(oFGKey).Name

               oPrefix = $"{oPrefix} - {oFGName}"
           End If

           oPrefix = LORDATIX.Utility.CleanFileName(oPrefix, "-"c)

           Return oPrefix
       End Function

#End Region

End Class
